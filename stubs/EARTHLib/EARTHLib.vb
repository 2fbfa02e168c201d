' A stand-in for Google Earth's COM API (EARTHLib), which this machine does not have: plain
' classes with the members the project calls. No Google Earth is behind it; values are only held.
Namespace EARTHLib
    Public Enum AltitudeModeGE
        RelativeToGroundAltitudeGE = 1
    End Enum

    Public Class CameraInfoGE
        Public Property FocusPointLatitude As Double
        Public Property FocusPointLongitude As Double
        Public Property FocusPointAltitudeMode As AltitudeModeGE
        Public Property Range As Double
        Public Property Tilt As Double
        Public Property Azimuth As Double
    End Class

    Public Class PointOnTerrainGE
        Public Property Latitude As Double
        Public Property Longitude As Double
    End Class

    Public Class ViewExtentsGE
    End Class

    Public Class ApplicationGE
        Private hMain As Integer
        Private hRender As Integer
        Private cam As New CameraInfoGE()
        Public Property IsOnline As Integer

        Public Function GetMainHwnd() As Integer
            Return hMain
        End Function

        Public Function GetRenderHwnd() As Integer
            Return hRender
        End Function

        Public Function GetCamera(ByVal considerTerrain As Integer) As CameraInfoGE
            Return cam
        End Function

        Public Sub SetCamera(ByVal camera As CameraInfoGE, ByVal speed As Double)
            cam = camera
        End Sub

        ''' <summary>
        ''' Google Earth's own screenshot: nothing here can render one.
        ''' </summary>
        Public Sub SaveScreenShot(ByVal fileName As String, ByVal quality As Integer)
            Throw New NotSupportedException("No Google Earth behind this stand-in.")
        End Sub

        ''' <summary>
        ''' The terrain point under a screen point: nothing here has terrain.
        ''' </summary>
        Public Function GetPointOnTerrainFromScreenCoords(ByVal screenX As Double, ByVal screenY As Double) As PointOnTerrainGE
            Throw New NotSupportedException("No Google Earth behind this stand-in.")
        End Function
    End Class
End Namespace
