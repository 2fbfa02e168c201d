' Stand-in for the CAD host's application API (ZwSoft.ZwCAD.ApplicationServices): the document
' collection, documents with their database and editor, system variables and modal windows,
' only the members the plug-in calls. Not the host's library.
Imports System.IO
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput

Namespace ZwSoft.ZwCAD.ApplicationServices

    Public NotInheritable Class Application
        Private Sub New()
        End Sub
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        ''' <summary>The late-bound application object.</summary>
        Public Shared ReadOnly Property ZcadApplication As Object = New ZcadApplication
        Public Shared Function GetSystemVariable(name As String) As Object
            Dim doc As Document = DocumentManager.MdiActiveDocument
            Select Case name.ToUpperInvariant()
                Case "DWGNAME"
                    Return Path.GetFileName(doc.Name)
                Case "DWGPREFIX"
                    Dim dir As String = Path.GetDirectoryName(doc.Name)
                    Return If(dir = "", Directory.GetCurrentDirectory(), dir) & Path.DirectorySeparatorChar
            End Select
            Throw New Runtime.Exception(Runtime.ErrorStatus.InvalidInput)
        End Function
        Public Shared Sub ShowModalWindow(window As System.Windows.Window)
            window.ShowDialog()
        End Sub
        Public Shared Function ShowModalDialog(form As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
            Return form.ShowDialog()
        End Function
    End Class

    ''' <summary>No view here: ZoomWindow only keeps the window it was given.</summary>
    Public Class ZcadApplication
        Public Property LastZoomWindow As Double()()
        Public Sub ZoomWindow(lowerLeft As Double(), upperRight As Double())
            LastZoomWindow = {lowerLeft, upperRight}
        End Sub
    End Class

    Public Class DocumentCollection
        Private active As Document
        Private count As Integer
        ''' <summary>A new drawing is opened when none is.</summary>
        Public Property MdiActiveDocument As Document
            Get
                If active Is Nothing Then Add("")
                Return active
            End Get
            Set(value As Document)
                active = value
            End Set
        End Property
        ''' <summary>Opens a new, unsaved drawing and makes it active.</summary>
        Public Function Add(templateFileName As String) As Document
            count += 1
            active = New Document(New Database(), "Drawing" & count & ".dwg")
            Return active
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        Public ReadOnly Property Name As String
        Friend Sub New(db As Database, name As String)
            Database = db : Me.Name = name
            Editor = New Editor(Me)
        End Sub
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
