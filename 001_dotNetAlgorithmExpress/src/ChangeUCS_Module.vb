Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZcApp = ZwSoft.ZwCAD.ApplicationServices.Application

Module ChangeUCS_Module

    ''' <summary>
    ''' Sets the editor UCS to the current UCS origin with its X and Y axes turned by RotationAng
    ''' radians in the XY plane. The UCS stays changed after this call, so callers must set it back
    ''' themselves.
    ''' </summary>
    Public Sub RotateUCS(RotationAng As Double)
        'Create UCS based on ArrayAng vector
        'Get the current document and database
        Dim acDoc As Document = ZcApp.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim acEd As Editor = acDoc.Editor
        ' Setup a new UCS based on...
        '...our current UCS's origin
        Dim origin As Point3d
        '...our current UCS's axes rotated by RotationAng
        ' about its Z axis
        Dim xAxis, yAxis As Vector3d
        Dim a, b, c, d As Double


        a = acCurDb.Ucsxdir.X
        b = acCurDb.Ucsxdir.Y
        c = acCurDb.Ucsydir.X
        d = acCurDb.Ucsydir.Y

        origin = acCurDb.Ucsorg

        ' Each axis is turned by RotationAng. Starting from a world UCS this gives x = (cos, sin)
        ' and y = (-sin, cos). For pi/2 that is x = (0, 1) and y = (-1, 0).
        xAxis = New Vector3d(a * Math.Cos(RotationAng) - b * Math.Sin(RotationAng), a * Math.Sin(RotationAng) + b * Math.Cos(RotationAng), 0)

        yAxis = New Vector3d(c * Math.Cos(RotationAng) - d * Math.Sin(RotationAng), c * Math.Sin(RotationAng) + d * Math.Cos(RotationAng), 0)

        ' Taking Z as x cross y keeps the system right-handed.
        Dim Zaxis As Vector3d = xAxis.CrossProduct(yAxis)

        ' Build a transformation matrix for this UCS
        Dim ucs As Matrix3d = Matrix3d.AlignCoordinateSystem(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis, origin, xAxis, yAxis, Zaxis)

        ' And set it to be current
        acEd.CurrentUserCoordinateSystem = ucs



    End Sub

    ''' <summary>
    ''' Returns a move by the drawing's base point (Insbase). If the file cannot be read, it returns
    ''' the identity matrix.
    ''' </summary>
    Public Function getUCSTransform(filename As String) As Matrix3d
        Dim db As New Database()
        Try
            db.ReadDwgFile(filename, System.IO.FileShare.Read, True, "")
            Return Matrix3d.Displacement(New Vector3d(db.Insbase.X, db.Insbase.Y, db.Insbase.Z))
        Catch ex As ZwSoft.ZwCAD.Runtime.Exception
        Finally
            db.Dispose()
        End Try
        Return Matrix3d.Identity
    End Function

End Module
