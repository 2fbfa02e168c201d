Imports ZwSoft.ZwCAD.Runtime
Imports Application = ZwSoft.ZwCAD.ApplicationServices.Application

''' <summary>
''' The commands the CAD host calls.
''' </summary>
Public Class Commands
    ''' <summary>
    ''' Opens MainDlg as a modal window.
    ''' </summary>
    <CommandMethod("SUPERHATCH")>
    Public Sub SuperHatch()
        Application.ShowModalWindow(New MainDlg())
    End Sub

    ''' <summary>
    ''' Google Earth Import: GeContainer hosting a GEViewer, shown as a modal dialog so its message
    ''' filter runs.
    ''' </summary>
    <CommandMethod("GEIMPORT")>
    Public Sub GeImport()
        Using form As New GeContainer()
            Dim viewer As New GEViewer()
            viewer.m_Container = form
            form.Host1.Child = viewer
            ' A viewer that refused to start (its message already shown) leaves nothing to show.
            If viewer.isGeStarted Then Application.ShowModalDialog(form)
        End Using
    End Sub
End Class
