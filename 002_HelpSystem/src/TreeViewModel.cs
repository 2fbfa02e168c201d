using System;
using System.Collections.Generic;

namespace HelpSystem
{
    /// <summary>
    /// One topic of the help: a node of the content tree, an index entry, a search result or a favorite
    /// </summary>
    public class TreeViewModel
    {
        public int id { get; set; }
        public int ParentId { get; set; }
        public string Title { get; set; }
        public string FileName { get; set; }
        public string FilePath { get; set; }
        public string KeyName { get; set; }
        public string Position { get; set; }
        public Categories Category { get; set; }
        public int ImageType { get; set; }
        public string strHtmlInnerText { get; set; }
        public List<TreeViewModel> Nodes { get; set; } = new List<TreeViewModel>();
    }

    //Category attribute of ZALDELIXHelp.xml: Index topics are in the tree and the index, Procedure topics in neither
    public enum Categories
    {
        Index = 0,
        Procedure = 1
    }

    public class MenuItemModel
    {
        public int Id { get; set; }
        public string FilePath { get; set; }
        public string FileDisplayName { get; set; }
    }

    public class OneFileContent
    {
        public string strFileName;
        public string strFileContent;
    }

    public class DinoCompare : IComparer<TreeViewModel>
    {
        public int Compare(TreeViewModel x, TreeViewModel y)
        {
            return string.Compare(x.FileName, y.FileName, StringComparison.OrdinalIgnoreCase);
        }
    }
}
