' A WinForms window hosts a GEViewer in Host1 and registers itself as an application-wide message
' filter on load. It unregisters the filter on closing and then calls releaseGERender. While
' registered, the filter reposts mouse wheel messages to the viewer's render window once the
' viewer is started. It also discards system-command double-clicks and calls setUp or setNorth
' when U or N is released.
Imports System.Windows.Forms.Integration
Imports System.Windows.Forms
Imports dotNetAlgorithmExpress.Utils


Public Class GeContainer
    Implements IMessageFilter

    Const WM_MouseWheel As Int32 = &H20A
    Const WM_SYSCOMMAND As Int32 = &H112
    Const SC_DOUBLECLICK As Int32 = &HF132
    Const WM_KEYUP As Int32 = &H101

    ''' <summary>
    ''' 同InitializeComponent
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Text = FromZRX.LoadRes(249, "Import to ZWCAD+")
        Application.AddMessageFilter(Me)

    End Sub

    Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
        Dim ge = CType(Host1.Child, GEViewer)

        If m.Msg = WM_MouseWheel And ge.isGeStarted Then
            ' The wheel message is reposted but not consumed, because the function still returns
            ' False.
            NativeMethods.PostMessage(ge.GEHrender, WM_MouseWheel, m.WParam, m.LParam)
        Else
            If m.Msg = WM_SYSCOMMAND AndAlso CType(m.WParam, Integer) = SC_DOUBLECLICK Then
                ' Returning True discards the message, so the form never receives this
                ' double-click.
                Return True
            End If

            If m.Msg = WM_KEYUP Then
                If CType(m.WParam, Integer) = Keys.U Then
                    ge.setUp()
                ElseIf CType(m.WParam, Integer) = Keys.N Then
                    ge.setNorth()
                End If
            End If
        End If


        Return False
    End Function


    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Removing the filter first stops PreFilterMessage from calling into the viewer after
        ' releaseGERender runs.
        Application.RemoveMessageFilter(Me)
        CType(Host1.Child, GEViewer).releaseGERender()
    End Sub

    Private Sub GeContainer_KeyUp(sender As Object, e As KeyEventArgs)

    End Sub
End Class
