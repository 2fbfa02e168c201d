' Erases the copies that ArrayObject recorded in acDBObjCollLvlsID, keeping any whose ID also
' appears in inEntID. The work happens in one transaction under a document lock.
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZcApp = ZwSoft.ZwCAD.ApplicationServices.Application


Module DeleteArrayBlock_Module

    Public Sub DeleteArrayBlock(inEntID As ObjectIdCollection)
        ' Get the current document and database
        Dim acDoc As Document = ZcApp.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database


        ' Start a transaction
        Using acDocLock As DocumentLock = acDoc.LockDocument()

            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction
                Dim lLen As Integer
                Dim bToDeleteObject As Boolean
                ' acDBObjCollLvlsID is filled by ArrayObject, so ArrayObject must have run first.
                For Each acCurObjID As ObjectId In acDBObjCollLvlsID
                    bToDeleteObject = False
                    ' A linear search through the keep list. Example: three recorded copies and a
                    ' keep list with one of them erases the other two.
                    For lLen = 0 To inEntID.Count - 1
                        If acCurObjID = inEntID(lLen) Then
                            bToDeleteObject = True
                            Exit For
                        End If
                    Next

                    If Not bToDeleteObject Then
                        Dim acEnt As Entity
                        ' The last argument allows opening an object that is already erased.
                        acEnt = acTrans.GetObject(acCurObjID, OpenMode.ForWrite, False, True)
                        acEnt.Erase(True)
                    End If
                Next


                ' Commit the changes and dispose of the transaction
                acTrans.Commit()
            End Using

        End Using

    End Sub

End Module
