Imports System.Runtime.InteropServices
Imports System.Text

Namespace Utils
    ''' <summary>
    ''' Calls into the CAD host and Windows.
    ''' </summary>
    Public Class FromZRX
        Private Declare Unicode Function GetModuleHandle Lib "kernel32.dll" (ByVal lpModuleName As String) As IntPtr
        Private Declare Unicode Function LoadString Lib "user32.dll" (ByVal hInstance As IntPtr, ByVal uID As Integer, ByVal lpBuffer As StringBuilder, ByVal nBufferMax As Integer) As Integer

        ''' <summary>
        ''' The host's string resource id, or sText where the host has none or its native calls
        ''' cannot be reached (as on a machine without Windows).
        ''' </summary>
        Public Shared Function LoadRes(ByVal id As Integer, ByVal sText As String) As String
            Try
                Dim sb As New StringBuilder(1024)
                If LoadString(GetModuleHandle(Nothing), id, sb, sb.Capacity) > 0 Then Return sb.ToString()
            Catch ex As DllNotFoundException
            Catch ex As EntryPointNotFoundException
            End Try
            Return sText
        End Function

        ''' <summary>
        ''' The host's own help call: opens topic szTopic of help file szFilename.
        ''' </summary>
        <DllImport("ZWCAD.exe", CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function zcedHelp(ByVal szFilename As String, ByVal szTopic As String, ByVal iCmd As Integer) As Integer
        End Function

        Public Declare Function InternetGetConnectedState Lib "wininet.dll" (ByRef lpdwFlags As Integer, ByVal dwReserved As Integer) As Boolean
    End Class
End Namespace
