Imports dotNetAlgorithmExpress
Imports System.IO
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports Xunit

''' <summary>Placing on screen: the jigs, and the Google Earth import's kept choices.</summary>
Public Class PlacementTests

    ''' <summary>
    ''' Each Drag takes the next typed answer in order, so the five answers feed the corner drag,
    ''' the placement, scale and angle drags, and then the last drag.
    ''' </summary>
    <Fact>
    Public Sub JigsTakeTypedUcsPointsAsWorldPointsAndTypedScaleAndAngle()
        Dim ed As Editor = NewDrawing().Editor
        Dim src As New Database(False, True)
        src.ReadDwgFile(DrawingFile("LINE 0,0 1,1"), FileShare.Read, True, "")
        Dim def As ObjectId = Db().Insert("TILE", src, True)
        ' With the UCS given a quarter turn, a typed UCS point (x, y) reaches the drags in World
        ' coordinates as (-y, x). For example, 2,3 becomes -3,2 and 1,0 becomes 0,1, as the checks
        ' below expect.
        ChangeUCS_Module.RotateUCS(Math.PI / 2)
        Typed("2,3", "1,0", "2.5", "90", "*Cancel*")
        Dim corner As New UCSGetCornerHelper(Point3d.Origin)
        Assert.Equal(PromptStatus.OK, ed.Drag(corner).Status)
        Assert.True(New Point3d(-3, 2, 0) = corner._curPt, corner._curPt.ToString())
        Using tr As Transaction = Db().TransactionManager.StartTransaction()
            Dim place As New BlockPreviewHelper(def, Matrix3d.Identity, 1, tr, Point3d.Origin, 1, "")
            Dim scale As New BlockPreviewHelper(def, Matrix3d.Identity, 2, tr, New Point3d(1, 0, 0), 1, "")
            Dim turn As New BlockPreviewHelper(def, Matrix3d.Identity, 3, tr, New Point3d(1, 0, 0), 2.5, "")
            Assert.Equal(PromptStatus.OK, ed.Drag(place).Status)
            Assert.True(New Point3d(0, 1, 0) = place._curPt, place._curPt.ToString())
            Assert.Equal(PromptStatus.OK, ed.Drag(scale).Status)
            ' The typed 2.5 comes through unchanged as the scale. The typed 90 is in degrees, so
            ' it is expected back as PI / 2 radians, compared to 12 decimals.
            Assert.Equal(2.5, scale._scale)
            Assert.Equal(PromptStatus.OK, ed.Drag(turn).Status)
            Assert.Equal(Math.PI / 2, turn._angle, 12)
            ' The fifth answer is *Cancel*, so this drag must return Cancel before its jig can
            ' take any point.
            Assert.Equal(PromptStatus.Cancel, ed.Drag(New BlockPreviewHelper(def, Matrix3d.Identity, 1, tr, Point3d.Origin, 1, "")).Status)
        End Using
    End Sub

    <Fact>
    Public Sub GoogleEarthChoicesAreKeptInTheRegistry()
        ' A new GUID suffix gives a value name that no earlier run can have written, so the first
        ' read must return Nothing.
        Dim item As String = "ZW_GE_UNIT_" & Guid.NewGuid().ToString("N")
        Assert.Null(Regedit_Module.GetString(Microsoft.Win32.RegistryHive.CurrentUser, Utils.Utils.getConfigPath(), item))
        Regedit_Module.SetString(Microsoft.Win32.RegistryHive.CurrentUser, Utils.Utils.getConfigPath(), item, "6")
        Assert.Equal("6", Regedit_Module.GetString(Microsoft.Win32.RegistryHive.CurrentUser, Utils.Utils.getConfigPath(), item))
    End Sub
End Class
