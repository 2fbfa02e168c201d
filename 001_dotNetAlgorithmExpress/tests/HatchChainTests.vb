Imports dotNetAlgorithmExpress
Imports System.IO
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports Xunit

''' <summary>The OK jobs of the three tabs: the hatch chain in ComOpara's order.</summary>
Public Class HatchChainTests

    ''' <summary>
    ''' ComOpara after the window step, with the window left at the item's extents: the picked
    ''' boundaries, then per boundary move, array, filter, delete, clip, the item erased and the group.
    ''' </summary>
    Private Shared Function RunChain(itemId As ObjectId, tabFlag As String) As Group
        ' The item's World bounds serve as the tile window, so w and h below are the item's own
        ' width and height.
        Dim ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim window As Extents3d = Open(Of Entity)(itemId).Bounds.Value
        ' With the UCS at World, the boundary picks and their extents are in the same frame as the
        ' window.
        ed.CurrentUserCoordinateSystem = Matrix3d.Identity
        Dim bounds As New List(Of ObjectId)
        Dim exts As New Dictionary(Of ObjectId, Extents3d)
        Dim result As Object
        ' Each pick inside a boundary returns the traced polyline's ObjectId; any other result, a
        ' PromptPointResult, ends the loop, and the next line requires it to be Enter (None), not
        ' Cancel.
        Do
            Dim ext As Extents3d
            result = BoundaryObject_Module.BoundaryObject(0, ext)
            If Not TypeOf result Is ObjectId Then Exit Do
            bounds.Add(result)
            exts.Add(result, ext)
        Loop
        Assert.Equal(PromptStatus.None, CType(result, PromptPointResult).Status)
        Dim entColl As New ObjectIdCollection
        For Each boundId As ObjectId In bounds
            Dim pts As New Point3dCollection
            Dim pl As Polyline = Open(Of Polyline)(boundId)
            For i As Integer = 0 To pl.NumberOfVertices - 1
                pts.Add(pl.GetPoint3dAt(i))
            Next
            ' Each boundary's vertices are fed to the filter and clip steps unchanged; only the
            ' array size depends on the boundary.
            Dim w As Double = window.MaxPoint.X - window.MinPoint.X, h As Double = window.MaxPoint.Y - window.MinPoint.Y
            Dim hb As Extents3d = exts(boundId)
            MoveObject_Module.MoveObject(itemId, hb.MinPoint, window.MinPoint, window.MaxPoint, w, h, 0)
            ' Rows come from the boundary's height over h, columns from its width over w, each
            ' plus 2 so the grid reaches past the boundary; in the block test w 2 and h 1 over a
            ' 10 by 10 boundary give 12 rows and 7 columns.
            ArrayObject_Module.ArrayObject(0, itemId, w, h, CInt((hb.MaxPoint.Y - hb.MinPoint.Y) / h + 2), CInt((hb.MaxPoint.X - hb.MinPoint.X) / w + 2))
            ' The order matters: FilterObject needs the boundary polyline that XclipObject erases,
            ' and DeleteArrayBlock erases every copy of this array that FilterObject did not keep.
            Dim kept As ObjectIdCollection = FilterObject_Module.FilterObject(boundId, pts, tabFlag)
            DeleteArrayBlock_Module.DeleteArrayBlock(kept)
            XclipObject_Module.XclipObject(kept, boundId, pts, tabFlag)
            For Each id As ObjectId In kept
                entColl.Add(id)
            Next
        Next
        ' The source item is erased only after the last boundary, because every boundary's move
        ' and array starts from it.
        Using tr As Transaction = Db().TransactionManager.StartTransaction()
            tr.GetObject(itemId, OpenMode.ForWrite).Erase()
            tr.Commit()
        End Using
        ' The kept copies of all boundaries go into one group, read back from the group dictionary
        ' under SPH_DIC_GROUP.
        GroupObject_Module.GroupObject(entColl)
        Dim groups As DBDictionary = Open(Of DBDictionary)(Db().GroupDictionaryId)
        Return Open(Of Group)(groups.GetAt("SPH_DIC_GROUP"))
    End Function

    ''' <summary>The copies in the group lie in the boundary and together cover it; every other copy is erased.</summary>
    Private Shared Sub AssertFills(grp As Group, x0 As Double, y0 As Double, x1 As Double, y1 As Double, tabFlag As String)
        Dim ids = grp.GetAllEntityIds()
        Assert.NotEmpty(ids)
        Dim area As Double = 0
        For Each id In ids
            Dim b As Extents3d = Open(Of Entity)(id).Bounds.Value
            Assert.False(id.IsErased)
            ' Each clipped copy's box must lie inside the boundary, with a tolerance of 1e-6 on
            ' the outer edges.
            Assert.InRange(b.MinPoint.X, x0 - 0.000001, x1) : Assert.InRange(b.MaxPoint.X, x0, x1 + 0.000001)
            Assert.InRange(b.MinPoint.Y, y0 - 0.000001, y1) : Assert.InRange(b.MaxPoint.Y, y0, y1 + 0.000001)
            area += (b.MaxPoint.X - b.MinPoint.X) * (b.MaxPoint.Y - b.MinPoint.Y)
        Next
        ' With every box inside the boundary, a total area equal to the boundary's area to six
        ' decimals means the copies, if they don't overlap, leave no gaps.
        Assert.Equal((x1 - x0) * (y1 - y0), area, 6)
        Dim kind As String = If(tabFlag = "Image", "RasterImage", "BlockReference")
        ' The model space's entities of this kind must be exactly the group's, so the unkept
        ' copies and the source item are gone; sorting by hash code makes the comparison ignore
        ' order.
        Dim live = ModelSpaceIds().Where(Function(i) Open(Of Entity)(i).GetType().Name = kind)
        Assert.Equal(ids.OrderBy(Function(i) i.GetHashCode()), live.OrderBy(Function(i) i.GetHashCode()))
    End Sub

    <Fact>
    Public Sub BlockFillsTheBoundaryWithClippedCopies()
        NewDrawing()
        Dim src As New Database(False, True)
        ' The source drawing has its base point at the origin and a closed 2 by 1 rectangle,
        ' inserted as block TILE.
        src.ReadDwgFile(DrawingFile("INSBASE 0,0", "PLINE CLOSED 0,0 2,0 2,1 0,1"), FileShare.Read, True, "")
        Dim tile As ObjectId = Db().Insert("TILE", src, True)
        Append(Rectangle(0, 0, 10, 10))
        ' Placed at (1,1), the item's bounds, and so the window, run from (1,1) to (3,2).
        Dim item As ObjectId = Append(New BlockReference(New Point3d(1, 1, 0), tile))
        ' One pick inside the 10 by 10 rectangle, then an empty line as Enter.
        Typed("5,5", "")
        AssertFills(RunChain(item, "Block"), 0, 0, 10, 10, "Block")
    End Sub

    <Fact>
    Public Sub XrefFillsEachPickedBoundary()
        NewDrawing()
        Dim xref As ObjectId = Db().AttachXref(DrawingFile("INSBASE 1,1", "PLINE CLOSED 1,1 4,1 4,3 1,3"), "XR")
        Append(Rectangle(0, 0, 10, 10))
        Append(Rectangle(20, 0, 27, 5))
        Dim item As ObjectId = Append(New BlockReference(New Point3d(2, 2, 0), xref))
        ' One pick in each rectangle, so the chain runs once per boundary.
        Typed("5,5", "21,1", "")
        Dim grp As Group = RunChain(item, "Xref")
        ' Copies whose right edge is at most 10 belong to the first boundary; the range 1 to n-1
        ' requires each boundary to hold at least one copy.
        Dim inFirst = grp.GetAllEntityIds().Count(Function(i) Open(Of Entity)(i).Bounds.Value.MaxPoint.X <= 10)
        Assert.InRange(inFirst, 1, grp.GetAllEntityIds().Length - 1)
    End Sub

    <Fact>
    Public Sub ImageFillsTheBoundaryWithClippedCopies()
        NewDrawing()
        Dim def As New RasterImageDef With {.SourceFileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "tile.png")}
        def.Load()
        Dim defId As ObjectId
        Using tr As Transaction = Db().TransactionManager.StartTransaction()
            Dim dict As DBDictionary = tr.GetObject(RasterImageDef.CreateImageDictionary(Db()), OpenMode.ForWrite)
            defId = dict.SetAt("tile", def)
            tr.Commit()
        End Using
        Append(Rectangle(0, 0, 100, 50))
        Dim img As New RasterImage With {.ImageDefId = defId}
        ' Origin (5,5), with U and V sized as pixel count times millimetres per pixel, so the
        ' image's extents match its pixel size.
        img.Orientation = New CoordinateSystem3d(New Point3d(5, 5, 0), New Vector3d(def.ResolutionMMPerPixel.X * img.ImageWidth, 0, 0), New Vector3d(0, def.ResolutionMMPerPixel.Y * img.ImageHeight, 0))
        Dim item As ObjectId = Append(img)
        Typed("50,25", "")
        AssertFills(RunChain(item, "Image"), 0, 0, 100, 50, "Image")
    End Sub
End Class
