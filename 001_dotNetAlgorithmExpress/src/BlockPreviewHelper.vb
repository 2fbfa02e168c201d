Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry

''' <summary>
''' Jig that previews a reference to definition objID while it is placed. Step 1 acquires the
''' insertion point (_curPt, World), step 2 the scale as a distance from pt (_scale), step 3 the
''' rotation about pt (_angle, radians). pt is in the current UCS, sc is the scale shown, msg the
''' prompt, and mtx moves the preview by the file's base point.
''' </summary>
Public Class BlockPreviewHelper
    Inherits EntityJig

    Private ReadOnly _mtx As Matrix3d
    Private ReadOnly _step As Integer
    Private ReadOnly _msg As String
    Public _curPt As Point3d
    Public _scale As Double
    Public _angle As Double

    Public Sub New(objID As ObjectId, mtx As Matrix3d, iStep As Integer, trans As Transaction, pt As Point3d, sc As Double, msg As String)
        MyBase.New(New BlockReference(Point3d.Origin, CType(trans.GetObject(objID, OpenMode.ForRead), BlockTableRecord).ObjectId))
        _mtx = mtx
        _step = iStep
        _msg = msg
        _curPt = pt.TransformBy(Application.DocumentManager.MdiActiveDocument.Editor.CurrentUserCoordinateSystem)
        _scale = sc
        _angle = 0
        Update()
    End Sub

    Protected Overrides Function Sampler(prompts As JigPrompts) As SamplerStatus
        Dim res As PromptResult
        Dim value As Object
        If _step = 1 Then
            Dim ptRes As PromptPointResult = prompts.AcquirePoint(New JigPromptPointOptions(_msg))
            res = ptRes
            value = ptRes.Value
        ElseIf _step = 2 Then
            Dim dRes As PromptDoubleResult = prompts.AcquireDistance(New JigPromptDistanceOptions(_msg) With {.UseBasePoint = True, .BasePoint = _curPt})
            res = dRes
            value = dRes.Value
        Else
            Dim aRes As PromptDoubleResult = prompts.AcquireAngle(New JigPromptAngleOptions(_msg) With {.UseBasePoint = True, .BasePoint = _curPt})
            res = aRes
            value = aRes.Value
        End If
        If res.Status <> PromptStatus.OK Then
            Return SamplerStatus.Cancel
        End If
        If _step = 1 Then
            _curPt = value
        ElseIf _step = 2 Then
            _scale = value
        Else
            _angle = value
        End If
        Return SamplerStatus.OK
    End Function

    Protected Overrides Function Update() As Boolean
        Dim blkRef As BlockReference = Entity
        blkRef.Position = _curPt
        blkRef.ScaleFactors = New Scale3d(_scale, _scale, _scale)
        blkRef.Rotation = _angle
        blkRef.TransformBy(_mtx)
        Return True
    End Function
End Class
