Imports dotNetAlgorithmExpress
Imports System.IO
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports Xunit

''' <summary>The rules the hatch chain rests on, module by module.</summary>
Public Class ModuleRulesTests

    ''' <summary>
    ''' Only the first call in a drawing defines UNIT, a closed 1 by 1 square; later calls just add
    ''' another reference.
    ''' </summary>
    Private Shared Function UnitBlockAt(x As Double, y As Double) As ObjectId
        Dim src As New Database(False, True)
        src.ReadDwgFile(DrawingFile("PLINE CLOSED 0,0 1,0 1,1 0,1"), FileShare.Read, True, "")
        If Not Open(Of BlockTable)(Db().BlockTableId).Has("UNIT") Then Db().Insert("UNIT", src, True)
        Return Append(New BlockReference(New Point3d(x, y, 0), Open(Of BlockTable)(Db().BlockTableId)("UNIT")))
    End Function

    Private Shared Function PositionOf(id As ObjectId) As Point3d
        Return Open(Of BlockReference)(id).Position
    End Function

    <Fact>
    Public Sub ArrayObjectMakesColumnsThenRowsAQuarterTurnOn()
        NewDrawing()
        Dim src As ObjectId = UnitBlockAt(0, 0)
        ' Width 2, height 3, rows 2 and columns 3 give 3 rows by 4 columns, 12 copies; at a
        ' quarter turn a column step of 2 runs along +Y and a row step of 3 along -X, so row 2,
        ' column 3 lands at (-6,6).
        ArrayObject_Module.ArrayObject(Math.PI / 2, src, 2, 3, 2, 3)
        Dim got = ArrayObject_Module.acDBObjCollLvlsID.Cast(Of ObjectId)().Select(Function(i) PositionOf(i)).ToList()
        Assert.Equal(12, got.Count)
        For col As Integer = 0 To 3
            For row As Integer = 0 To 2
                Dim want As New Point3d(-3 * row, 2 * col, 0)
                Assert.Contains(got, Function(p) p = want)
            Next
        Next
        ' The source reference itself stays where it was.
        Assert.Equal(Point3d.Origin, PositionOf(src))
    End Sub

    <Fact>
    Public Sub MoveObjectSnapsTheWindowCornerToTheHatchCornerAndShowsTheItem()
        NewDrawing()
        Dim item As ObjectId = UnitBlockAt(10, 0)
        Using tr As Transaction = Db().TransactionManager.StartTransaction()
            CType(tr.GetObject(item, OpenMode.ForWrite), Entity).Visible = False
            tr.Commit()
        End Using
        ' Window (10,0) to (14,3), w 4, h 3, hatch corner (3,7): the item placed at (10,0) must
        ' end at (2,6) and be visible again.
        MoveObject_Module.MoveObject(item, New Point3d(3, 7, 0), New Point3d(10, 0, 0), New Point3d(14, 3, 0), 4, 3, 0)
        Assert.True(New Point3d(2, 6, 0) = PositionOf(item), PositionOf(item).ToString())
        Assert.True(Open(Of Entity)(item).Visible)
    End Sub

    <Fact>
    Public Sub GetBoundPtsSamplesArcsByParameterAndKeepsLineVertices()
        Dim pl As New Polyline
        ' Bulge 1 makes the first segment a half circle from (0,0) to (10,0) about (5,0), radius
        ' 5; the closing segment is straight.
        pl.AddVertexAt(0, New Point2d(0, 0), 1, 0, 0)
        pl.AddVertexAt(1, New Point2d(10, 0), 0, 0, 0)
        pl.Closed = True
        Dim pts As Point3dCollection = GetBoundPts_Module.GetBoundPts(pl)
        ' A half circle of radius 5 is about 49.3 long by the rough rule, so it is sampled every 0.15.
        Assert.Equal(8, pts.Count)
        ' Samples at parameters 0 to 0.9 lie on the arc; the next step, 1.05, would pass the
        ' vertex, so the vertex (10,0) follows as the eighth point.
        For i As Integer = 0 To 6
            Assert.Equal(5, pts(i).DistanceTo(New Point3d(5, 0, 0)), 9)
            Assert.True(pl.GetPointAtParameter(0.15 * i) = pts(i))
        Next
        Assert.True(New Point3d(10, 0, 0) = pts(7))
        ' Open, ending where it starts: the closing half circle is sampled too, not cut by a chord.
        Dim open As New Polyline
        open.AddVertexAt(0, New Point2d(0, 0), 0, 0, 0)
        open.AddVertexAt(1, New Point2d(10, 0), 1, 0, 0)
        open.AddVertexAt(2, New Point2d(0, 0), 0, 0, 0)
        pts = GetBoundPts_Module.GetBoundPts(open)
        Assert.Equal(9, pts.Count)
        ' Index 0 is the start vertex of the straight first segment; the arc samples from
        ' parameter 1 follow.
        For i As Integer = 1 To 7
            Assert.True(open.GetPointAtParameter(1 + 0.15 * (i - 1)) = pts(i))
        Next
    End Sub

    <Fact>
    Public Sub RotateUCSTurnsTheCurrentAxesFromARotatedUcs()
        Dim ed As Editor = NewDrawing().Editor
        ' Two quarter turns must make a half turn, (1,2) to (-1,-2), so each call turns from the
        ' current UCS, not from World.
        ChangeUCS_Module.RotateUCS(Math.PI / 2)
        ChangeUCS_Module.RotateUCS(Math.PI / 2)
        Dim p As Point3d = New Point3d(1, 2, 0).TransformBy(ed.CurrentUserCoordinateSystem)
        Assert.True(New Point3d(-1, -2, 0) = p, p.ToString())
    End Sub

    <Fact>
    Public Sub BoundaryObjectAppendsTheTracedBoundaryWithExtentsAlongTheRotatedAxes()
        NewDrawing()
        ' The pick at (5,5) lies in both rectangles; the trace must return the inner one.
        Append(Rectangle(0, 0, 10, 10))
        Append(Rectangle(-50, -50, 50, 50))
        Typed("5,5")
        Dim ext As Extents3d
        ' At 45 degrees a corner maps to x' = (x+y)/sqrt 2 and y' = (y-x)/sqrt 2: (10,0) gives (5
        ' sqrt 2, -5 sqrt 2) and (10,10) gives (10 sqrt 2, 0), hence the extents checked below.
        Dim res As Object = BoundaryObject_Module.BoundaryObject(Math.PI / 4, ext)
        Dim traced As Polyline = Open(Of Polyline)(CType(res, ObjectId))
        Assert.Equal(New Extents3d(New Point3d(0, 0, 0), New Point3d(10, 10, 0)), traced.Bounds.Value)
        Assert.True(New Point3d(0, -5 * Math.Sqrt(2), 0) = ext.MinPoint, ext.MinPoint.ToString())
        Assert.True(New Point3d(10 * Math.Sqrt(2), 5 * Math.Sqrt(2), 0) = ext.MaxPoint, ext.MaxPoint.ToString())
        ' The UCS is set back to World.
        Assert.Equal(Vector3d.XAxis, Db().Ucsxdir)
    End Sub

    <Fact>
    Public Sub BoundaryObjectEndsOnEnterOrCancelAndAsksAgainOutsideAnyBoundary()
        NewDrawing()
        Append(Rectangle(0, 0, 10, 10))
        Dim ext As Extents3d
        ' A pick outside every boundary is asked again, and the Enter after it ends with None.
        Typed("20,20", "")
        Dim enter As PromptPointResult = BoundaryObject_Module.BoundaryObject(0, ext)
        Assert.Equal(PromptStatus.None, enter.Status)
        Typed("*Cancel*")
        Assert.Equal(PromptStatus.Cancel, CType(BoundaryObject_Module.BoundaryObject(0, ext), PromptPointResult).Status)
        ' Neither ending adds a boundary: only the rectangle is left.
        Assert.Single(ModelSpaceIds())
    End Sub

    <Fact>
    Public Sub FilterObjectWithNothingInsideErasesTheBoundaryAndEveryCopy()
        NewDrawing()
        Dim bound As ObjectId = Append(Rectangle(0, 0, 10, 10))
        ' The four copies sit near (100,100), well outside the 10 by 10 boundary.
        ArrayObject_Module.ArrayObject(0, UnitBlockAt(100, 100), 1, 1, 1, 1)
        Dim pts As New Point3dCollection From {New Point3d(0, 0, 0), New Point3d(10, 0, 0), New Point3d(10, 10, 0), New Point3d(0, 10, 0)}
        Dim kept As ObjectIdCollection = FilterObject_Module.FilterObject(bound, pts, "Block")
        Assert.Empty(kept)
        Assert.True(bound.IsErased)
        Assert.All(ArrayObject_Module.acDBObjCollLvlsID, Sub(i) Assert.True(i.IsErased))
    End Sub

    <Fact>
    Public Sub DeleteArrayBlockErasesTheCopiesNotKept()
        NewDrawing()
        ArrayObject_Module.ArrayObject(0, UnitBlockAt(0, 0), 1, 1, 1, 1)
        Dim all = ArrayObject_Module.acDBObjCollLvlsID.ToList()
        ' The second and third copies are kept, so only the first and last are erased.
        Dim keep As New ObjectIdCollection From {all(1), all(2)}
        DeleteArrayBlock_Module.DeleteArrayBlock(keep)
        Assert.Equal({True, False, False, True}, all.Select(Function(i) i.IsErased).ToArray())
    End Sub

    <Fact>
    Public Sub GetUCSTransformMovesByTheBasePointOrIsIdentityForAnUnreadableFile()
        ' With base point (3,4,5) the transform moves by that offset: (1,1,1) becomes (4,5,6).
        Dim m As Matrix3d = ChangeUCS_Module.getUCSTransform(DrawingFile("INSBASE 3,4,5", "LINE 0,0 1,1"))
        Assert.True(New Point3d(4, 5, 6) = New Point3d(1, 1, 1).TransformBy(m))
        ' A file that cannot be read as the text format, and a path with no file, both give the
        ' identity.
        For Each f In {DrawingFile("AC1032 binary"), Path.Combine(Path.GetTempPath(), "missing.dwg")}
            Assert.True(New Point3d(1, 2, 3) = New Point3d(1, 2, 3).TransformBy(ChangeUCS_Module.getUCSTransform(f)))
        Next
    End Sub
End Class
