Imports System
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZcApp = ZwSoft.ZwCAD.ApplicationServices.Application
Imports ZcDb = ZwSoft.ZwCAD.DatabaseServices
''' <summary>
''' Keeps the object IDs of the last array so DeleteArrayBlock can erase those copies later.
''' </summary>
Module ArrayObject_Module
    ''' <summary>
    ''' Replaced by a new empty collection at the start of each ArrayObject call, so it only ever
    ''' holds the copies from the most recent array. It stays Nothing until ArrayObject has run
    ''' once.
    ''' </summary>
    Public acDBObjCollLvlsID As ObjectIdCollection

    ''' <summary>
    ''' Makes nColumns + 1 copies along RotationAng and then nRows copies of each of them at
    ''' RotationAng + 90 degrees. That is (nColumns + 1) * (nRows + 1) copies in all. For nColumns =
    ''' 3 and nRows = 2 it makes 4 + 4 * 2 = 12 copies. The source itself is not moved, and the i =
    ''' 0 copy lies exactly on top of it.
    ''' </summary>
    Public Sub ArrayObject(RotationAng As Double, InsertedBlockID As ObjectId, ColumnOffset As Double, RowOffset As Double, nRows As Integer, nColumns As Integer)
        Dim acDoc As Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument()
        Dim acCurDb As ZcDb.Database = acDoc.Database
        Dim acBlkTblRec As ZcDb.BlockTableRecord

        acDBObjCollLvlsID = New ObjectIdCollection()

        Using acDocLock As DocumentLock = acDoc.LockDocument()
            Using acTrans As ZcDb.Transaction = acCurDb.TransactionManager.StartTransaction()
                acBlkTblRec = acTrans.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, OpenMode.ForWrite)
                Dim SrcEntity As Entity = acTrans.GetObject(InsertedBlockID, OpenMode.ForWrite)

                Dim acExtents As Extents3d = SrcEntity.Bounds.GetValueOrDefault()
                ' Only the direction and length of the move matter. CalPtMove measures the vector
                ' from this point to a point polar from it, so the point itself cancels out.
                Dim acPt2dCorner2 As Point2d = New Point2d(acExtents.MinPoint.X, acExtents.MaxPoint.Y)


                Dim dNextRowAng As Double = RotationAng
                Dim acEntObjCollClone As New DBObjectCollection()
                'Create First line of Array (From top to bottom)
                For i = 0 To nColumns
                    'Clone the source entity
                    Dim acEntClone As Entity = SrcEntity.Clone()
                    'Add the clone source entity
                    acEntObjCollClone.Add(acEntClone)
                    'Calculate Matrix and add to DB and place entity at column level (Left to Rigft)
                    CalPtMove(acPt2dCorner2, dNextRowAng, ColumnOffset, i, acEntClone, acBlkTblRec, acTrans)
                Next

                'Rotate by 90 degree from first array line
                Dim Half_pi As Double = Math.PI / 2
                ' Angles are in radians, so rows run a quarter turn counter-clockwise from the
                ' column direction.
                dNextRowAng = dNextRowAng + Half_pi

                ' These clones were already moved in the first loop, so each row copy starts from
                ' its column position. The count starts at 1 because index 0 would duplicate that
                ' clone.
                For Each acEntObject As Entity In acEntObjCollClone
                    For i As Integer = 1 To nRows
                        'Clone the source entity
                        Dim acEntClone As Entity = acEntObject.Clone()
                        'Calculate Matrix and add to DB and place entity at column level (Left to Rigft)
                        CalPtMove(acPt2dCorner2, dNextRowAng, RowOffset, i, acEntClone, acBlkTblRec, acTrans)
                    Next
                Next

                ' Every copy was appended in this one transaction, so a failure before this line
                ' leaves none of them in the drawing.
                acTrans.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Moves the clone by RowOffset * nRowsCount along dArrayAng, adds it to the space and records
    ''' its ID. For an offset of 10, an index of 3 and an angle of 0, the move is (30, 0).
    ''' </summary>
    Private Sub CalPtMove(acPt2dArrayBase As Point2d, dArrayAng As Double, RowOffset As Double, nRowsCount As Double, acEntClone As Entity, ZcBlkTblRec As BlockTableRecord, ZcTrans As Transaction)

        Dim acPt2dNextRowMatrix2 As Point2d = PolarPoints(acPt2dArrayBase, dArrayAng, RowOffset * nRowsCount)

        Dim acVecBaseToFirstPoint2 As Vector2d = acPt2dArrayBase.GetVectorTo(acPt2dNextRowMatrix2)
        Dim acVecBaseToFirstPoint_3d2 As Vector3d = New ZwSoft.ZwCAD.Geometry.Vector3d(acVecBaseToFirstPoint2.X, acVecBaseToFirstPoint2.Y, 0.0)

        acEntClone.TransformBy(Matrix3d.Displacement(acVecBaseToFirstPoint_3d2))
        ' The recorded ID is the only link DeleteArrayBlock has to this copy.
        acDBObjCollLvlsID.Add(ZcBlkTblRec.AppendEntity(acEntClone))
        ZcTrans.AddNewlyCreatedDBObject(acEntClone, True)
    End Sub

    ''' <summary>
    ''' The angle is in radians, counted counter-clockwise from +X. For (1, 1), an angle of pi/2 and
    ''' a distance of 5, the result is (1, 6).
    ''' </summary>
    Public Function PolarPoints(pPt As Point2d, dAng As Double, dDist As Double)
        Return New ZwSoft.ZwCAD.Geometry.Point2d(pPt.X + dDist * Math.Cos(dAng), pPt.Y + dDist * Math.Sin(dAng))
    End Function

End Module
