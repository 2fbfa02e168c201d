Imports System.IO
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
Imports Xunit

' The CAD stand-in keeps one active document and reads Console.In: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Makes the drawings and the typed input the tests run on.</summary>
Module Drawing
    Function NewDrawing() As Document
        Return Application.DocumentManager.Add("")
    End Function

    Function Db() As Database
        Return Application.DocumentManager.MdiActiveDocument.Database
    End Function

    ''' <summary>Answers the host's prompts with these lines, one a prompt.</summary>
    Sub Typed(ParamArray lines As String())
        Console.SetIn(New StringReader(String.Join(vbLf, lines) & vbLf))
    End Sub

    Function Append(ent As Entity) As ObjectId
        Using tr As Transaction = Db().TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(Db().CurrentSpaceId, OpenMode.ForWrite)
            Dim id As ObjectId = ms.AppendEntity(ent)
            tr.AddNewlyCreatedDBObject(ent, True)
            tr.Commit()
            Return id
        End Using
    End Function

    Function Rectangle(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Polyline
        Dim pl As New Polyline
        pl.AddVertexAt(0, New Point2d(x0, y0), 0, 0, 0)
        pl.AddVertexAt(1, New Point2d(x1, y0), 0, 0, 0)
        pl.AddVertexAt(2, New Point2d(x1, y1), 0, 0, 0)
        pl.AddVertexAt(3, New Point2d(x0, y1), 0, 0, 0)
        pl.Closed = True
        Return pl
    End Function

    ''' <summary>A drawing file in the stand-in's text format.</summary>
    Function DrawingFile(ParamArray records As String()) As String
        Dim f As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".dwg")
        File.WriteAllLines(f, records)
        Return f
    End Function

    Function Open(Of T As DBObject)(id As ObjectId) As T
        Using tr As Transaction = Db().TransactionManager.StartTransaction()
            Return CType(tr.GetObject(id, OpenMode.ForRead, True), T)
        End Using
    End Function

    Function ModelSpaceIds() As List(Of ObjectId)
        Return Open(Of BlockTableRecord)(Db().CurrentSpaceId).ToList()
    End Function
End Module
