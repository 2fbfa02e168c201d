' Stand-in for the CAD host's runtime API (ZwSoft.ZwCAD.Runtime, GraphicsInterface): the host's
' exception, the command attribute and the jig's drawing context. Not the host's library.
Namespace ZwSoft.ZwCAD.Runtime

    Public Enum ErrorStatus
        OK = 0
        InvalidInput = 3
        FileNotFound = 83
        FilePathNotFound = 84
        InvalidDwgVersion = 85
        NotApplicable = 6
        KeyNotFound = 80
        DuplicateRecordName = 98
        WasErased = 86
        NullObjectId = 89
    End Enum

    Public Class Exception
        Inherits System.Exception
        Public ReadOnly Property ErrorStatus As ErrorStatus
        Public Sub New(status As ErrorStatus)
            MyBase.New(status.ToString())
            ErrorStatus = status
        End Sub
    End Class

    ''' <summary>Marks a method that the host runs when its command name is typed.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

End Namespace

Namespace ZwSoft.ZwCAD.GraphicsInterface

    ''' <summary>What a jig draws on; no screen here, so drawing only succeeds.</summary>
    Public Class WorldDraw
        Public ReadOnly Property Geometry As New WorldGeometry
    End Class

    Public Class WorldGeometry
        Public Function Draw(drawable As DatabaseServices.Entity) As Boolean
            Return True
        End Function
        Public Function Polygon(points As Geometry.Point3dCollection) As Boolean
            Return True
        End Function
    End Class

End Namespace
