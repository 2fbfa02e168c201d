' Gathers the given entities into a new group, stores it in the drawing's group dictionary and
' marks it anonymous, all inside one locked transaction.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput

Module GroupObject_Module
    '''<summary>
    ''' 组实体
    ''' </summary>
    Sub GroupObject(ByVal entIDs As ObjectIdCollection)
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Using doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                '组字典ID
                Dim dic As DBDictionary = tr.GetObject(db.GroupDictionaryId, OpenMode.ForRead)
                Dim strKey As String = "SPH_DIC_GROUP"
                '生成一个新Group组
                Dim gp As New Group("", True)
                For Each objID As ObjectId In entIDs
                    gp.Append(objID)
                Next
                ' The dictionary was opened for read, so it must be upgraded before SetAt adds the
                ' group under the fixed key.
                dic.UpgradeOpen()
                dic.SetAt(strKey, gp)
                gp.SetAnonymous()
                ' Registering the new group lets the transaction manage and commit it.
                tr.AddNewlyCreatedDBObject(gp, True)
                ed.WriteMessage(vbCrLf & Utils.FromZRX.LoadRes(311, "Done!" & vbCrLf))
                tr.Commit()
            End Using
        End Using
    End Sub

End Module
