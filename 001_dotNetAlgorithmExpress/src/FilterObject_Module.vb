' Picks IMAGE or INSERT entities that cross a polygon and whose extents overlap a boundary
' polyline, and returns their ObjectIds. If the selection fails, it erases the boundary and every
' entity listed in the shared acDBObjCollLvlsID collection instead. Each id it returns is removed
' from that collection, so a later call will not return it again unless it is re-added.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.Geometry

Module FilterObject_Module
    '''<summary>
    ''' 通过选择区域筛选对象
    ''' </summary>
    Function FilterObject(ByVal NewBoundPlineID As ObjectId, ByVal plEntPts As Point3dCollection, ByVal tabFlag As String)
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim ObjectIDs As New ObjectIdCollection
        Using doc.LockDocument()
            Using acTrans As Transaction = db.TransactionManager.StartTransaction()
                ' With a null boundary id nothing is selected or erased, and an empty collection
                ' is returned.
                If NewBoundPlineID <> Nothing Then
                    Dim sfPrompt As PromptSelectionResult = Nothing
                    Dim rbValues(0) As TypedValue
                    ' The filter keeps a single entity type: IMAGE for "Image", or INSERT (block
                    ' references) for "Block" or "Xref".
                    If tabFlag = "Image" Then
                        rbValues(0) = New TypedValue(DxfCode.Start, "IMAGE")
                    ElseIf tabFlag = "Block" Or tabFlag = "Xref" Then
                        rbValues(0) = New TypedValue(DxfCode.Start, "INSERT")
                    End If
                    Dim Filter As New SelectionFilter(rbValues)
                    ' A crossing selection takes entities inside the polygon or touching its
                    ' edges.
                    sfPrompt = ed.SelectCrossingPolygon(plEntPts, Filter)
                    If sfPrompt.Status = PromptStatus.OK Then
                        Dim plBound As Polyline = acTrans.GetObject(NewBoundPlineID, OpenMode.ForRead)
                        Dim selectedObjIDs() As ObjectId = sfPrompt.Value.GetObjectIds()
                        For Each objID As ObjectId In selectedObjIDs
                            Dim selectedEnt As Entity = acTrans.GetObject(objID, OpenMode.ForRead)
                            ' The four nested tests are an extents-overlap check: the entity is
                            ' kept unless its box lies wholly right of, above, left of or below
                            ' the boundary's box, and touching edges do not count as overlap.
                            ' Example: an entity with X from 10 to 20 against a boundary with X
                            ' from 20 to 30 fails the third test, because 20 <= 20.
                            If Not selectedEnt.Bounds.Value.MinPoint.X >= plBound.Bounds.Value.MaxPoint.X Then
                                If Not selectedEnt.Bounds.Value.MinPoint.Y >= plBound.Bounds.Value.MaxPoint.Y Then
                                    If Not selectedEnt.Bounds.Value.MaxPoint.X <= plBound.Bounds.Value.MinPoint.X Then
                                        If Not selectedEnt.Bounds.Value.MaxPoint.Y <= plBound.Bounds.Value.MinPoint.Y AndAlso acDBObjCollLvlsID.Contains(objID) Then
                                            ObjectIDs.Add(objID)
                                            acDBObjCollLvlsID.Remove(objID)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' When the selection does not succeed, the boundary polyline and every
                        ' entity still listed in acDBObjCollLvlsID are erased before the message
                        ' is written.
                        Dim plBound As Polyline = acTrans.GetObject(NewBoundPlineID, OpenMode.ForWrite)
                        plBound.Erase()
                        For Each objID As ObjectId In acDBObjCollLvlsID
                            Dim copyEnt As Entity = acTrans.GetObject(objID, OpenMode.ForWrite)
                            copyEnt.Erase()
                        Next
                        ed.WriteMessage(vbCrLf & Utils.FromZRX.LoadRes(310, "Did not find entities" & vbCrLf))
                    End If
                End If
                ' Committing makes those erasures permanent, and it also runs on the success path.
                acTrans.Commit()
            End Using
        End Using
        Return ObjectIDs
    End Function
End Module
