Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.DatabaseServices.Filters
Imports ZwSoft.ZwCAD.Geometry

Module XclipObject_Module
    '''<summary>
    ''' Clips every kept copy to the boundary points: block and xref references get a spatial
    ''' filter in their own coordinates, images a clip boundary in pixels. The boundary polyline,
    ''' which the command added, is erased once the copies are clipped.
    ''' </summary>
    Sub XclipObject(ByVal entIDs As ObjectIdCollection, ByVal BoundPlineID As ObjectId, ByVal plEntPts As Point3dCollection, ByVal tabFlag As String)
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Using doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                For Each objID As ObjectId In entIDs
                    Dim ent As Entity = tr.GetObject(objID, OpenMode.ForWrite)
                    ' Images are clipped in pixels, references in their own coordinates.
                    Dim toLocal As Matrix3d
                    If tabFlag = "Image" Then
                        toLocal = CType(ent, RasterImage).PixelToModelTransform.Inverse()
                    Else
                        toLocal = CType(ent, BlockReference).BlockTransform.Inverse()
                    End If
                    Dim clipPts As New Point2dCollection
                    For Each pt As Point3d In plEntPts
                        Dim p As Point3d = pt.TransformBy(toLocal)
                        clipPts.Add(New Point2d(p.X, p.Y))
                    Next
                    If tabFlag = "Image" Then
                        Dim img As RasterImage = ent
                        ' An image's clip polygon ends where it starts.
                        If clipPts(0) <> clipPts(clipPts.Count - 1) Then
                            clipPts.Add(clipPts(0))
                        End If
                        img.SetClipBoundary(ClipBoundaryType.Poly, clipPts)
                        img.IsClipped = True
                    Else
                        Dim spFilter As New SpatialFilter
                        spFilter.Definition = New SpatialFilterDefinition(clipPts, Vector3d.ZAxis, 0.0, 0.0, 0.0, True)
                        ' The copies come fresh from ArrayObject, so each gets a new filter dictionary.
                        ent.CreateExtensionDictionary()
                        Dim extDict As DBDictionary = tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite)
                        Dim filterDict As New DBDictionary
                        extDict.SetAt("ACAD_FILTER", filterDict)
                        tr.AddNewlyCreatedDBObject(filterDict, True)
                        filterDict.SetAt("SPATIAL", spFilter)
                        tr.AddNewlyCreatedDBObject(spFilter, True)
                    End If
                Next
                Dim bound As Entity = tr.GetObject(BoundPlineID, OpenMode.ForWrite)
                bound.Erase()
                tr.Commit()
            End Using
        End Using
    End Sub
End Module
