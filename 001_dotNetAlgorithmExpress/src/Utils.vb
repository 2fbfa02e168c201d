Namespace Utils
    Public Class Utils
        ''' <summary>
        ''' The key under HKEY_CURRENT_USER that holds the Google Earth import's settings.
        ''' </summary>
        Public Shared Function getConfigPath() As String
            Return "Software\ZWSOFT\ZWCAD\GoogleEarthImport"
        End Function
    End Class
End Namespace
