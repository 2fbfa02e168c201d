' Moves an inserted block reference so that the lower-left corner of a rectangular region, the
' purple box, lands on a grid stepped by the box's own width and height, at or just below the
' hatch's minimum point. MoveObject turns the box corners into current-UCS coordinates, asks
' adjustMinPt for the snapped corner, turns that back into world coordinates and displaces the
' block by the vector from the old corner to the new one. adjustMinPt handles each axis separately
' through calNewValue.
Imports ZwSoft.ZwCAD.ApplicationServices.Application
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.GraphicsInterface
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.ApplicationServices

Module MoveObject_Module
    Sub MoveObject(ByVal InsertedBlockID As ObjectId,
                   ByVal HatchMinpoint As Point3d,
                   ByVal PurpleMin As Point3d,
                   ByVal PurpleMax As Point3d,
                   ByVal ColumnOffset As Double,
                   ByVal RowOffset As Double,
                   ByVal BlockRotationAng As Double)

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database

        Using doc.LockDocument
            Using trans As Transaction = db.TransactionManager.StartTransaction
                ' An empty ObjectId skips everything, and the transaction is disposed without a
                ' commit, so the drawing is left unchanged.
                If Not InsertedBlockID = Nothing Then

                    Dim blockEnt As Entity = trans.GetObject(InsertedBlockID, OpenMode.ForWrite)

                    If blockEnt.Visible = False Then
                        blockEnt.Visible = True
                    End If

                    Dim purpleMinPt As Point3d = PurpleMin.TransformBy(doc.Editor.CurrentUserCoordinateSystem.Inverse)
                    Dim purpleMaxPt As Point3d = PurpleMax.TransformBy(doc.Editor.CurrentUserCoordinateSystem.Inverse)
                    Dim adjustedminPt As Point3d = adjustMinPt(HatchMinpoint, purpleMinPt, purpleMaxPt)
                    Dim newMinPt As Point3d = adjustedminPt.TransformBy(doc.Editor.CurrentUserCoordinateSystem)
                    ' The vector starts at the world-space PurpleMin, so the block moves by
                    ' exactly the shift the snapping applied to the box corner.
                    Dim dispV As Vector3d = PurpleMin.GetVectorTo(newMinPt)
                    blockEnt.TransformBy(Matrix3d.Displacement(dispV))
                    trans.Commit()
                End If
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Steps newV toward oldV by dist until newV is at most oldV and no more than dist below it.
    ''' For example, newV 10, oldV 3, dist 4 steps to 6 and then 2. Going the other way, newV 0,
    ''' oldV 9, dist 4 steps to 4 and then 8.
    ''' </summary>
    Private Function calNewValue(newV As Double, oldV As Double, dist As Double) As Double
        Dim s As Integer = 1
        If newV < oldV Then
            s = -1
        End If
        While (Math.Abs(newV - oldV) > dist OrElse newV > oldV)
            newV = newV - dist * s
        End While
        Return newV
    End Function
    ''' <summary>
    ''' The snapped corner takes its Z from the hatch point, so only X and Y are snapped.
    ''' </summary>
    Private Function adjustMinPt(HatchMinpoint As Point3d, PurpleMin As Point3d, PurpleMax As Point3d) As Point3d
        Dim xwidth As Double = Math.Abs(PurpleMax.X - PurpleMin.X)
        Dim yheight As Double = Math.Abs(PurpleMax.Y - PurpleMin.Y)
        Dim newX As Double = calNewValue(PurpleMin.X, HatchMinpoint.X, xwidth)
        Dim newY As Double = calNewValue(PurpleMin.Y, HatchMinpoint.Y, yheight)
        Dim p As Point3d = New Point3d(newX, newY, HatchMinpoint.Z)
        Return p
    End Function
End Module
