Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.GraphicsInterface
Imports dotNetAlgorithmExpress.Utils

''' <summary>
''' Jig for the magenta window's other corner. The base point is the first corner in the current
''' UCS; _curPt is the picked corner in World coordinates, and the window between them is drawn
''' as a rectangle in the current UCS.
''' </summary>
Public Class UCSGetCornerHelper
    Inherits DrawJig

    Private ReadOnly _basePt As Point3d
    Public _curPt As Point3d

    Public Sub New(basePoint As Point3d)
        _basePt = basePoint
        _curPt = basePoint.TransformBy(Ucs())
    End Sub

    Private Shared Function Ucs() As Matrix3d
        Return Application.DocumentManager.MdiActiveDocument.Editor.CurrentUserCoordinateSystem
    End Function

    Protected Overrides Function Sampler(prompts As JigPrompts) As SamplerStatus
        Dim opts As New JigPromptPointOptions(vbLf & FromZRX.LoadRes(334, "Other corner:"))
        opts.UseBasePoint = True
        opts.BasePoint = _basePt.TransformBy(Ucs())
        Dim res As PromptPointResult = prompts.AcquirePoint(opts)
        If res.Status <> PromptStatus.OK Then
            Return SamplerStatus.Cancel
        End If
        If res.Value = _curPt Then
            Return SamplerStatus.NoChange
        End If
        _curPt = res.Value
        Return SamplerStatus.OK
    End Function

    Protected Overrides Function WorldDraw(draw As WorldDraw) As Boolean
        ' The corners are taken in the UCS, so the rectangle follows its axes.
        Dim p2 As Point3d = _curPt.TransformBy(Ucs().Inverse())
        Dim pts As New Point3dCollection
        pts.Add(_basePt.TransformBy(Ucs()))
        pts.Add(New Point3d(p2.X, _basePt.Y, _basePt.Z).TransformBy(Ucs()))
        pts.Add(_curPt)
        pts.Add(New Point3d(_basePt.X, p2.Y, _basePt.Z).TransformBy(Ucs()))
        Return draw.Geometry.Polygon(pts)
    End Function
End Class
