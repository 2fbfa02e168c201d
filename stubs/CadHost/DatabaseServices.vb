' Stand-in for the CAD host's drawing database (ZwSoft.ZwCAD.DatabaseServices): an in-memory
' drawing with model space, blocks, xrefs, dictionaries, groups and undoable transactions, only
' the members the plug-in calls. Not the host's library.
'
' DWG can't be read here, so Database.ReadDwgFile reads a small text format of this stand-in's
' own, one record a line ('#' starts a comment, numbers use '.', a point is x,y or x,y,z):
'   INSBASE x,y,z                          the drawing's base point
'   LINE x1,y1 x2,y2                       a line in model space
'   PLINE CLOSED|OPEN x,y[,bulge] ...      a polyline in model space (bulge as the host keeps it)
' Any other record, or a file that is missing, throws the host's Runtime.Exception.
Imports System.IO
Imports System.Globalization
Imports ZwSoft.ZwCAD.Geometry

Namespace ZwSoft.ZwCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum SegmentType
        Line = 0
        Arc = 1
        Coincident = 2
        Point = 3
        Empty = 4
    End Enum

    Public Enum MeasurementValue
        English = 0
        Metric = 1
    End Enum

    Public Enum FindFileHint
        [Default] = 0
        EmbeddedImageFile = 13
    End Enum

    Public Enum DxfCode
        Start = 0
    End Enum

    Public Enum ClipBoundaryType
        Rectangle = 1
        Poly = 2
    End Enum

    ''' <summary>Names a database-resident object; the default id is null and invalid.</summary>
    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(o As DBObject)
            Obj = o
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.IsErased
            End Get
        End Property
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is ObjectId AndAlso DirectCast(o, ObjectId) = Me
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return If(Obj Is Nothing, 0, System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Obj))
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
        Public Shared Operator =(a As ObjectIdCollection, b As ObjectIdCollection) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(a As ObjectIdCollection, b As ObjectIdCollection) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class DBObjectCollection
        Inherits System.Collections.ObjectModel.Collection(Of DBObject)
    End Class

    Public MustInherit Class DBObject
        Implements IDisposable
        Friend Db As Database
        Friend Trans As Transaction
        Private erased As Boolean
        Private extDict As ObjectId

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return erased
            End Get
        End Property
        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return extDict
            End Get
        End Property
        Public Sub CreateExtensionDictionary()
            If extDict.IsNull Then
                Dim d As New DBDictionary
                Db.AddObject(d)
                extDict = d.ObjectId
            End If
        End Sub
        ''' <summary>Opened for read, now for write: the transaction keeps its state for undo.</summary>
        Public Sub UpgradeOpen()
            If Trans IsNot Nothing Then Trans.Keep(Me)
        End Sub
        Public Sub [Erase]()
            [Erase](True)
        End Sub
        ''' <summary>
        ''' Erasing here only sets the flag and does not check that the object is open for write,
        ''' which the host requires (it throws otherwise). An object erased after being opened for
        ''' read is never kept, so an aborted transaction does not put it back.
        ''' </summary>
        Public Sub [Erase](erasing As Boolean)
            erased = erasing
        End Sub
        ''' <summary>A copy that is in no database, with its own lists.</summary>
        Public Overridable Function Clone() As Object
            Dim c As DBObject = Copy()
            c.Db = Nothing : c.Trans = Nothing : c.erased = False : c.extDict = Nothing
            Return c
        End Function
        Friend Function Copy() As DBObject
            Dim c As DBObject = DirectCast(MemberwiseClone(), DBObject)
            CopyFields(c, c)
            Return c
        End Function
        ''' <summary>Copies every field of src into dst, each list as a new list.</summary>
        Friend Shared Sub CopyFields(src As DBObject, dst As DBObject)
            Dim t As Type = src.GetType()
            While t IsNot Nothing
                For Each f In t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                    Dim v As Object = f.GetValue(src)
                    If v IsNot Nothing AndAlso v.GetType().IsGenericType AndAlso TypeOf v Is IList Then v = Activator.CreateInstance(v.GetType(), v)
                    f.SetValue(dst, v)
                Next
                t = t.BaseType
            End While
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Transaction
        Implements IDisposable
        Private ReadOnly kept As New List(Of KeyValuePair(Of DBObject, DBObject))
        Private committed As Boolean
        Public ReadOnly Property TransactionManager As TransactionManager
        Friend Sub New(tm As TransactionManager)
            TransactionManager = tm
        End Sub
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return GetObject(id, mode, openErased, False)
        End Function
        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            If id.IsNull Then Throw New Runtime.Exception(Runtime.ErrorStatus.NullObjectId)
            If id.IsErased AndAlso Not openErased Then Throw New Runtime.Exception(Runtime.ErrorStatus.WasErased)
            id.Obj.Trans = Me
            If mode = OpenMode.ForWrite Then Keep(id.Obj)
            Return id.Obj
        End Function
        Friend Sub Keep(o As DBObject)
            If Not kept.Exists(Function(p) p.Key Is o) Then kept.Add(New KeyValuePair(Of DBObject, DBObject)(o, o.Copy()))
        End Sub
        ''' <summary>Objects are in the database once appended or set in a dictionary.</summary>
        Public Sub AddNewlyCreatedDBObject(o As DBObject, add As Boolean)
            o.Trans = Me
        End Sub
        Public Sub Commit()
            committed = True
        End Sub
        ''' <summary>Ended without Commit, it puts back what the objects it opened for write held.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not committed Then
                For i As Integer = kept.Count - 1 To 0 Step -1
                    DBObject.CopyFields(kept(i).Value, kept(i).Key)
                Next
            End If
            kept.Clear()
            committed = True
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction(Me)
        End Function
        ''' <summary>
        ''' This does nothing here, since there is no display; in the host it queues changed
        ''' entities to be redrawn.
        ''' </summary>
        Public Sub QueueForGraphicsFlush()
        End Sub
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly ids As New List(Of ObjectId)
        Public Function Has(name As String) As Boolean
            Return Find(name).IsValid
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id As ObjectId = Find(name)
                If id.IsNull Then Throw New Runtime.Exception(Runtime.ErrorStatus.KeyNotFound)
                Return id
            End Get
        End Property
        Private Function Find(name As String) As ObjectId
            Return ids.Find(Function(i) Not i.IsErased AndAlso String.Equals(DirectCast(i.Obj, SymbolTableRecord).Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Add(record As SymbolTableRecord) As ObjectId
            If Has(record.Name) Then Throw New Runtime.Exception(Runtime.ErrorStatus.DuplicateRecordName)
            Db.AddObject(record)
            ids.Add(record.ObjectId)
            Return record.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return ids.FindAll(Function(i) Not i.IsErased).GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class RegAppTable
        Inherits SymbolTable
    End Class

    Public Class RegAppTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"
        Private ReadOnly ents As New List(Of ObjectId)
        Friend XrefDb As Database
        Public Property Origin As Point3d
        Public Property PathName As String
        Public Property IsFromExternalReference As Boolean
        Public Property IsFromOverlayReference As Boolean
        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Name = ModelSpace OrElse Name = PaperSpace
            End Get
        End Property
        Public Function AppendEntity(e As Entity) As ObjectId
            Db.AddObject(e)
            ents.Add(e.ObjectId)
            Return e.ObjectId
        End Function
        Friend Sub Clear()
            ents.Clear()
        End Sub
        Public Function GetXrefDatabase(includeUnresolved As Boolean) As Database
            Return XrefDb
        End Function
        Public ReadOnly Property HasPreviewIcon As Boolean
            Get
                Return Me.Any(Function(i) TypeOf i.Obj Is Curve)
            End Get
        End Property
        ''' <summary>The block's curves drawn in black on a white 64 by 64 picture.</summary>
        Public ReadOnly Property PreviewIcon As System.Drawing.Bitmap
            Get
                ' The picture is drawn afresh from the block's curves on every read, unlike the
                ' host, which returns the icon stored with the block. The curves' extents are
                ' fitted into 60 pixels with a 2 pixel margin and Y flipped, so a point at the
                ' minimum corner lands at (2, 62).
                Dim curves = Me.Select(Function(i) DirectCast(i.Obj, Entity)).OfType(Of Curve)().ToList()
                Dim ext As Extents3d = Extents3d.Around(curves.SelectMany(Function(c) c.Outline())).Value
                Dim size As Double = Math.Max(Math.Max(ext.MaxPoint.X - ext.MinPoint.X, ext.MaxPoint.Y - ext.MinPoint.Y), 0.000001)
                Dim bmp As New System.Drawing.Bitmap(64, 64)
                Using g = System.Drawing.Graphics.FromImage(bmp)
                    g.Clear(System.Drawing.Color.White)
                    For Each c In curves
                        Dim pts = c.Outline().Select(Function(p) New System.Drawing.PointF(CSng(2 + 60 * (p.X - ext.MinPoint.X) / size), CSng(62 - 60 * (p.Y - ext.MinPoint.Y) / size))).ToArray()
                        If pts.Length > 1 Then g.DrawLines(System.Drawing.Pens.Black, pts)
                    Next
                End Using
                Return bmp
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return ents.FindAll(Function(i) Not i.IsErased).GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
        Public Sub New(key As String, value As ObjectId)
            Me.Key = key : Me.Value = value
        End Sub
    End Structure

    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable(Of DBDictionaryEntry)
        Private ReadOnly entries As New List(Of DBDictionaryEntry)
        Public Function Contains(key As String) As Boolean
            Return entries.Exists(Function(e) String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function GetAt(key As String) As ObjectId
            If Not Contains(key) Then Throw New Runtime.Exception(Runtime.ErrorStatus.KeyNotFound)
            Return entries.Find(Function(e) String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase)).Value
        End Function
        ''' <summary>Puts the object in the database under key, replacing the entry of that key.</summary>
        Public Function SetAt(key As String, value As DBObject) As ObjectId
            If value.Db Is Nothing Then Db.AddObject(value)
            Remove(key)
            entries.Add(New DBDictionaryEntry(key, value.ObjectId))
            Return value.ObjectId
        End Function
        Public Sub Remove(key As String)
            entries.RemoveAll(Function(e) String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase))
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry) Implements IEnumerable(Of DBDictionaryEntry).GetEnumerator
            Return entries.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Group
        Inherits DBObject
        Private ReadOnly ids As New List(Of ObjectId)
        Public Property Name As String
        Public Property Selectable As Boolean
        Public Property IsAnonymous As Boolean
        Public Sub New(name As String, selectable As Boolean)
            Me.Name = name : Me.Selectable = selectable
        End Sub
        Public Sub Append(id As ObjectId)
            ids.Add(id)
        End Sub
        Public Sub SetAnonymous()
            IsAnonymous = True
        End Sub
        Public Function GetAllEntityIds() As ObjectId()
            Return ids.ToArray()
        End Function
    End Class

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Private ReadOnly values As TypedValue()
        Public Sub New(ParamArray values As TypedValue())
            Me.values = values
        End Sub
        Public Function AsArray() As TypedValue()
            Return values
        End Function
    End Class

    Public Class HostApplicationServices
        Public Shared ReadOnly Property Current As New HostApplicationServices
        ''' <summary>The active document's database.</summary>
        Public Shared ReadOnly Property WorkingDatabase As Database
            Get
                Return ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            End Get
        End Property
        ''' <summary>Looks beside the drawing, then in the current folder.</summary>
        Public Function FindFile(fileName As String, db As Database, hint As FindFileHint) As String
            ' The hint is ignored here, and the host's support file search path is never searched.
            ' A database with no Filename skips straight to the current folder.
            For Each folder In {If(String.IsNullOrEmpty(db.Filename), Nothing, Path.GetDirectoryName(db.Filename)), Directory.GetCurrentDirectory()}
                If folder IsNot Nothing AndAlso File.Exists(Path.Combine(folder, fileName)) Then Return Path.GetFullPath(Path.Combine(folder, fileName))
            Next
            Throw New Runtime.Exception(Runtime.ErrorStatus.FilePathNotFound)
        End Function
    End Class

    Public Class Database
        Implements IDisposable
        Private ReadOnly blocks As New BlockTable, nod As New DBDictionary, regApps As New RegAppTable
        Public Property Insbase As Point3d
        Public Property Ucsorg As Point3d
        Public Property Ucsxdir As Vector3d = Vector3d.XAxis
        Public Property Ucsydir As Vector3d = Vector3d.YAxis
        Public Property Measurement As MeasurementValue = MeasurementValue.Metric
        Public Property Filename As String = ""
        Public ReadOnly Property TransactionManager As New TransactionManager

        Public Sub New()
            Me.New(True, False)
        End Sub
        ''' <summary>
        ''' Both arguments are ignored here: every database starts with model space, paper space,
        ''' the ACAD_GROUP dictionary and the ACAD application record. In the host, False for
        ''' buildDefaultDrawing leaves the database without a default drawing, ready to be filled by
        ''' ReadDwgFile.
        ''' </summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            AddObject(blocks) : AddObject(nod) : AddObject(regApps)
            blocks.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            blocks.Add(New BlockTableRecord With {.Name = BlockTableRecord.PaperSpace})
            nod.SetAt("ACAD_GROUP", New DBDictionary)
            regApps.Add(New RegAppTableRecord With {.Name = "ACAD"})
        End Sub
        Friend Sub AddObject(o As DBObject)
            o.Db = Me
        End Sub
        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return blocks.ObjectId
            End Get
        End Property
        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return nod.ObjectId
            End Get
        End Property
        Public ReadOnly Property GroupDictionaryId As ObjectId
            Get
                Return nod.GetAt("ACAD_GROUP")
            End Get
        End Property
        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return regApps.ObjectId
            End Get
        End Property
        ''' <summary>
        ''' This is always model space here, while in the host it is whichever space is current,
        ''' which is paper space when a layout is active.
        ''' </summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Return blocks(BlockTableRecord.ModelSpace)
            End Get
        End Property
        Private ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return DirectCast(CurrentSpaceId.Obj, BlockTableRecord)
            End Get
        End Property

        ''' <summary>Reads the text format described at the top of this file into model space.</summary>
        Public Sub ReadDwgFile(fileName As String, share As FileShare, allowCPConversion As Boolean, password As String)
            ' The share mode, code page flag and password are ignored here. Records are added to
            ' whatever model space already holds instead of replacing the database's contents as
            ' the host does. Filename is set only once every line has parsed.
            If Not File.Exists(fileName) Then Throw New Runtime.Exception(Runtime.ErrorStatus.FileNotFound)
            For Each raw In File.ReadAllLines(fileName)
                Dim f = raw.Split("#"c)(0).Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If f.Length = 0 Then Continue For
                Try
                    Select Case f(0).ToUpperInvariant()
                        Case "INSBASE"
                            Insbase = ParsePoint(f(1))
                        Case "LINE"
                            ModelSpace.AppendEntity(New Line(ParsePoint(f(1)), ParsePoint(f(2))))
                        Case "PLINE"
                            Dim pl As New Polyline With {.Closed = f(1).ToUpperInvariant() = "CLOSED"}
                            For Each v In f.Skip(2)
                                Dim n = v.Split(","c).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
                                pl.AddVertexAt(pl.NumberOfVertices, New Point2d(n(0), n(1)), If(n.Length > 2, n(2), 0), 0, 0)
                            Next
                            ModelSpace.AppendEntity(pl)
                        Case Else
                            Throw New FormatException(f(0))
                    End Select
                Catch ex As System.Exception When Not TypeOf ex Is Runtime.Exception
                    Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidDwgVersion)
                End Try
            Next
            Me.Filename = fileName
        End Sub
        Private Shared Function ParsePoint(s As String) As Point3d
            Dim n = s.Split(","c).Select(Function(v) Double.Parse(v, CultureInfo.InvariantCulture)).ToArray()
            Return New Point3d(n(0), n(1), If(n.Length > 2, n(2), 0))
        End Function

        ''' <summary>Defines, or redefines, block name from the model space of source.</summary>
        Public Function Insert(name As String, source As Database, preserveSourceDatabase As Boolean) As ObjectId
            ' preserveSourceDatabase is ignored here: the source's model space entities are always
            ' cloned and the source is left whole, whereas the host may consume the source when
            ' the flag is False. Redefining an existing block empties it first, so the record
            ' keeps its id while its old entities drop out.
            Dim btr As BlockTableRecord
            If blocks.Has(name) Then
                btr = DirectCast(blocks(name).Obj, BlockTableRecord)
                btr.Clear()
            Else
                btr = New BlockTableRecord With {.Name = name}
                blocks.Add(btr)
            End If
            btr.Origin = source.Insbase
            For Each id In source.ModelSpace
                btr.AppendEntity(DirectCast(id.Obj.Clone(), Entity))
            Next
            Return btr.ObjectId
        End Function

        Public Function AttachXref(fileName As String, blockName As String) As ObjectId
            Return AddXref(fileName, blockName, False)
        End Function
        Public Function OverlayXref(fileName As String, blockName As String) As ObjectId
            Return AddXref(fileName, blockName, True)
        End Function
        ''' <summary>A block of an ordinary block's name can't become an xref; an xref of the name is reloaded.</summary>
        Private Function AddXref(fileName As String, blockName As String, overlay As Boolean) As ObjectId
            Dim btr As BlockTableRecord
            If blocks.Has(blockName) Then
                btr = DirectCast(blocks(blockName).Obj, BlockTableRecord)
                If Not btr.IsFromExternalReference Then Throw New Runtime.Exception(Runtime.ErrorStatus.DuplicateRecordName)
                btr.Clear()
            Else
                btr = New BlockTableRecord With {.Name = blockName}
                blocks.Add(btr)
            End If
            btr.IsFromExternalReference = True
            btr.IsFromOverlayReference = overlay
            btr.PathName = fileName
            Dim full As String = If(Path.IsPathRooted(fileName) OrElse String.IsNullOrEmpty(Me.Filename), Path.GetFullPath(fileName), Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Me.Filename), fileName)))
            btr.XrefDb = New Database(False, True)
            Try
                btr.XrefDb.ReadDwgFile(full, FileShare.Read, True, "")
                Return Insert(blockName, btr.XrefDb, True)
            Catch ex As Runtime.Exception
                btr.XrefDb.Filename = full
            End Try
            Return btr.ObjectId
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
