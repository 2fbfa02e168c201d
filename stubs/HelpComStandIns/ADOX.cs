// Stand-in for the Windows COM library ADOX (ADO Extensions for DDL): only the members the help viewer calls.
// It keeps the catalog's schema (tables, columns, keys, column properties) in memory; it writes no database file.
using System;
using System.Collections.Generic;

namespace ADOX
{
    public enum DataTypeEnum
    {
        adInteger = 3,
        adBoolean = 11,
        adVarWChar = 202,
        adLongVarWChar = 203
    }

    public enum KeyTypeEnum
    {
        adKeyPrimary = 1
    }

    public enum ColumnAttributesEnum
    {
        adColNullable = 2
    }

    public class Catalog
    {
        public object ActiveConnection;
        public Tables Tables = new Tables();

        public object Create(string ConnectString)
        {
            ADODB.ConnectionClass connection = new ADODB.ConnectionClass();
            connection.Open(ConnectString, null, null, -1);
            ActiveConnection = connection;
            return connection;
        }
    }

    public class Tables
    {
        public List<Table> Items = new List<Table>();

        public void Append(object Item)
        {
            Table table = (Table)Item;
            if (Items.Exists(t => string.Equals(t.Name, table.Name, StringComparison.OrdinalIgnoreCase)))
                throw new InvalidOperationException("Table '" + table.Name + "' already exists.");
            Items.Add(table);
        }
    }

    public class Table
    {
        public string Name;
        public Catalog ParentCatalog;
        public Columns Columns = new Columns();
        public Keys Keys = new Keys();
    }

    public class Column
    {
        public string Name;
        public Catalog ParentCatalog;
        public DataTypeEnum Type = DataTypeEnum.adVarWChar;
        public int DefinedSize;
        public ColumnAttributesEnum Attributes;
        public Properties Properties = new Properties();
    }

    public class Columns
    {
        public List<Column> Items = new List<Column>();

        public void Append(object Item, DataTypeEnum Type, int DefinedSize)
        {
            Column column = Item as Column ?? new Column { Name = (string)Item };
            column.Type = Type;
            column.DefinedSize = DefinedSize;
            Items.Add(column);
        }
    }

    public class Key
    {
        public string Name;
        public KeyTypeEnum Type;
        public string Column;
    }

    public class Keys
    {
        public List<Key> Items = new List<Key>();

        /// <summary>
        /// RelatedTable and RelatedColumn are ignored here, and only one column name is kept. ADOX
        /// uses the related table and column to build foreign keys.
        /// </summary>
        public void Append(object Item, KeyTypeEnum Type, object Column, string RelatedTable, string RelatedColumn)
        {
            Items.Add(new Key { Name = (string)Item, Type = Type, Column = (string)Column });
        }
    }

    public class Property
    {
        public object Value;
    }

    public class Properties
    {
        Dictionary<string, Property> items = new Dictionary<string, Property>(StringComparer.OrdinalIgnoreCase);

        public Property this[object Item]
        {
            get
            {
                Property property;
                // An unknown property name creates a new empty Property in this stub. ADOX instead
                // raises an error for a name its collection does not hold.
                if (!items.TryGetValue((string)Item, out property))
                    items[(string)Item] = property = new Property();
                return property;
            }
        }
    }
}
