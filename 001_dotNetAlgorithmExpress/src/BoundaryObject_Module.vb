' Lets the user pick internal points until a boundary is traced, then turns the last traced object
' into a polyline and appends it to the current space. It also returns, through HatchBoundExts,
' the extents of that boundary's bounding box as seen in a UCS rotated by RotationAng. Traced
' objects that are not polylines are exploded, and each piece is converted to a polyline by
' joinPlines, convertToPolyline and getAngle. The pieces are then chained end to end into one
' polyline. Picking runs under its own lock and transaction, and the database is changed under a
' second one. The UCS is set to world again before returning.
Imports ZwSoft.ZwCAD.Runtime
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.EditorInput
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.Geometry
Imports ZcApp = ZwSoft.ZwCAD.ApplicationServices.Application


Module BoundaryObject_Module
    ' merge two plines
    Private Sub joinPlines(ByRef pline As Polyline, cpl As Polyline, ByVal startIdx As Integer, ByVal endIdx As Integer, ByVal bAppToStart As Boolean)
        ' Copies vertices from startIdx toward endIdx, stopping before endIdx: 1 to 4 copies 1, 2
        ' and 3, and 2 to -1 copies 2, 1 and 0. Equal indexes copy nothing.
        Dim iStep As Integer = 1
        If startIdx > endIdx Then
            iStep = -1
        End If
        While startIdx <> endIdx
            ' exchange for specific vertex
            Dim pt2 As Point2d = cpl.GetPoint2dAt(startIdx)
            Dim bulge As Double = cpl.GetBulgeAt(startIdx)
            If bAppToStart Then
                ' Inserting each vertex at index 0 reverses the copied run, so callers choose the
                ' index direction with that in mind.
                pline.AddVertexAt(0, pt2, bulge, 0, 0)
            Else
                pline.AddVertexAt(pline.NumberOfVertices, pt2, bulge, 0, 0)
            End If
            startIdx += iStep
        End While
    End Sub

    ' compute the angle 'p2p1p3
    Private Function getAngle(pt1 As Point2d, pt2 As Point2d, pt3 As Point2d) As Double
        ' v1 and v2 meet at pt2, so the result is the change of direction at pt2.
        Dim v1 As New Vector2d(pt2.X - pt1.X, pt2.Y - pt1.Y)
        Dim v2 As New Vector2d(pt3.X - pt2.X, pt3.Y - pt2.Y)

        Dim angle As Double = Math.Abs(v1.GetAngleTo(v2))
        ' Folds the angle into 0 to pi/2, so a near reversal counts as a small angle: a 170 degree
        ' turn gives 10 degrees.
        If angle > Math.PI / 2 Then
            angle = Math.PI - angle
        End If

        Return angle
    End Function

    ' convert curve to polyline
    Private Function convertToPolyline(crv As Curve) As Polyline
        ' The default Plane is the WCS XY plane, so Convert2d keeps X and Y and drops Z.
        Dim pline As New Polyline
        Dim pl As New Plane
        If TypeOf crv Is Line Then
            Dim line As Line = crv
            pline.AddVertexAt(0, line.EndPoint.Convert2d(pl), 0, 0, 0)
            ' Both vertices go in at index 0, so the start point ends up first.
            pline.AddVertexAt(0, line.StartPoint.Convert2d(pl), 0, 0, 0)
        Else
            Try
                ' If this spline conversion throws, the Catch below builds the polyline by
                ' sampling points along the curve.
                Dim sp2pline As Polyline = crv.Spline.ToPolyline
                For i As Integer = 0 To sp2pline.NumberOfVertices - 1
                    Dim pt As Point2d = sp2pline.GetPoint2dAt(i)
                    ' The first three points and the last point are always kept. A middle point is
                    ' added only if the path turns by more than 3 degrees at the last kept vertex,
                    ' which drops nearly straight runs.
                    If pline.NumberOfVertices > 2 AndAlso i < sp2pline.NumberOfVertices - 1 Then
                        Dim lastPt As Point2d = pline.GetPoint2dAt(pline.NumberOfVertices - 1)
                        Dim angle As Double = getAngle(pline.GetPoint2dAt(pline.NumberOfVertices - 2), lastPt, pt)
                        If angle > 3 * Math.PI / 180 Then
                            pline.AddVertexAt(pline.NumberOfVertices, pt, sp2pline.GetBulgeAt(i), 0, 0)
                        End If
                    Else
                        pline.AddVertexAt(pline.NumberOfVertices, pt, sp2pline.GetBulgeAt(i), 0, 0)
                    End If
                Next
            Catch ex As ZwSoft.ZwCAD.Runtime.Exception
                ' Interval between points
                Dim dIntv As Double = (crv.EndParam - crv.StartParam) / 50
                ' The step defaults to 1/50 of the parameter span. If the length of the first step
                ' is under 1 unit, the step becomes the parameter span for a length of 1, capped at
                ' a third of the span.
                If crv.GetDistanceAtParameter(crv.StartParam + dIntv) < 1 Then
                    ' Example: span 0 to 100 gives a step of 2. If the length up to parameter 2 is
                    ' 0.5, the step becomes the parameter at length 1 minus the start, capped at
                    ' 33.3.
                    dIntv = crv.GetParameterAtDistance(1) - crv.StartParam
                    If dIntv > (crv.EndParam - crv.StartParam) / 3 Then
                        dIntv = (crv.EndParam - crv.StartParam) / 3
                    End If
                End If
                Dim i As Double = crv.StartParam
                ' Example: span 0 to 10 with step 3 samples 0, 3, 6 and 9, then the next line adds
                ' 10 so the exact end point is always present.
                While i < crv.EndParam
                    pline.AddVertexAt(pline.NumberOfVertices, crv.GetPointAtParameter(i).Convert2d(pl), 0, 0, 0)
                    i += dIntv
                End While
                pline.AddVertexAt(pline.NumberOfVertices, crv.GetPointAtParameter(crv.EndParam).Convert2d(pl), 0, 0, 0)
            End Try
        End If
        Return pline
    End Function

    ' get the polyline of the boundary entity
    Private Function getBoundPolyline(ent As Entity) As Polyline
        ' explode the entity to get elements
        Dim objs As New DBObjectCollection
        ' Explode fills objs with new objects that are not in the database.
        ent.Explode(objs)
        ' convert curve to polyline
        Dim plines As New List(Of Polyline)
        For Each obj As DBObject In objs
            ' Non-curve pieces are exploded again through recursion, and their result is chained
            ' in like any other piece.
            If Not TypeOf obj Is Curve Then
                plines.Add(getBoundPolyline(obj))
                Continue For
            End If
            Dim crv As Curve = TryCast(obj, Curve)
            If TypeOf crv Is Polyline Then
                plines.Add(TryCast(crv, Polyline))
            Else
                plines.Add(convertToPolyline(crv))
            End If
        Next
        Dim pline As Polyline
        ' With no pieces, the result is an empty polyline.
        If plines.Count = 0 Then
            pline = New Polyline(0)
        Else
            ' gather plines to one polyline
            pline = plines(0)
            ' The first piece is the seed, and each later piece is attached at whichever end it
            ' shares with the seed.
            plines.RemoveAt(0)
            Dim iLoop As Integer = 0
            ' iLoop goes back to 0 after every join so that earlier pieces are tried again against
            ' the new ends. The loop ends once a full pass finds no match, and pieces still
            ' unmatched are left out.
            While plines.Count > 0 AndAlso iLoop < plines.Count
                Dim cpl As Polyline = plines(iLoop)
                ' In each case the vertex shared with the seed is skipped so that it is not
                ' duplicated.
                If cpl.StartPoint = pline.StartPoint Then
                    ' Prepends cpl's vertices 1 to n-1, which reverses them, so the new start is
                    ' cpl's end point.
                    joinPlines(pline, cpl, 1, cpl.NumberOfVertices, True)
                    plines.Remove(cpl)
                    iLoop = 0
                ElseIf cpl.EndPoint = pline.StartPoint Then
                    ' Prepends from n-2 down to 0, which keeps cpl's order leading into the old
                    ' start.
                    joinPlines(pline, cpl, cpl.NumberOfVertices - 2, -1, True)
                    plines.Remove(cpl)
                    iLoop = 0
                ElseIf cpl.StartPoint = pline.EndPoint Then
                    ' Appends cpl's vertices 1 to n-1 in their own order after the shared end.
                    joinPlines(pline, cpl, 1, cpl.NumberOfVertices, False)
                    plines.Remove(cpl)
                    iLoop = 0
                ElseIf cpl.EndPoint = pline.EndPoint Then
                    ' Appends from n-2 down to 0, so cpl is added reversed after the shared end.
                    joinPlines(pline, cpl, cpl.NumberOfVertices - 2, -1, False)
                    plines.Remove(cpl)
                    iLoop = 0
                Else
                    iLoop += 1
                End If
            End While

            ' The loop is closed by repeating the first vertex, not by setting Closed.
            If pline.StartPoint <> pline.EndPoint Then
                ' join the last start&end point
                pline.AddVertexAt(pline.NumberOfVertices, pline.GetPoint2dAt(0), 0, 0, 0)
            End If
        End If
        Return pline
    End Function

    ''' <summary>
    ''' Returns the PromptPointResult when the user cancels or presses Enter, otherwise the ObjectId
    ''' of the boundary it appended. HatchBoundExts is assigned only when a boundary is found.
    ''' </summary>
    Public Function BoundaryObject(RotationAng As Double, ByRef HatchBoundExts As Extents3d)

        ' Object is used because this holds either the prompt result or the new ObjectId.
        Dim acRes As Object = Nothing
        ' Get the current document and database
        Dim acDoc As ZwSoft.ZwCAD.ApplicationServices.Document = ZwSoft.ZwCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As ZwSoft.ZwCAD.DatabaseServices.Database = acDoc.Database
        Dim acEd As Editor = acDoc.Editor
        Dim depts As DBObjectCollection = Nothing


        ' Ask the user to set the hatch boundaries
        Using acDocLock As DocumentLock = acDoc.LockDocument()
            Using Trans As Transaction = acCurDb.TransactionManager.StartTransaction
                ' Repeats until TraceBoundary finds at least one object. Cancel or Enter exits,
                ' leaving depts Nothing on a first pick or the empty collection from an earlier
                ' failed pick.
                Do
                    Dim opts As New PromptPointOptions(vbLf & Utils.FromZRX.LoadRes(309, "Select internal point: "))
                    opts.AllowNone = True
                    Dim res As PromptPointResult = acEd.GetPoint(opts)
                    If PromptStatus.Cancel = res.Status OrElse PromptStatus.None = res.Status Then
                        acRes = res
                        Exit Do
                    End If
                    ' False means islands are not traced. The returned objects are not yet in the
                    ' database.
                    depts = acEd.TraceBoundary(res.Value, False)
                    If depts.Count = 0 Then
                        acEd.WriteMessage(Utils.FromZRX.LoadRes(362, "Valid hatch boundary not found." & vbLf))
                    End If
                Loop While depts.Count <= 0
            End Using
        End Using


        ' Start a transaction
        Using acDocLock As DocumentLock = acDoc.LockDocument()
            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction
                ' If boundaries have been defined
                If depts IsNot Nothing Then
                    ' Open the current space for write
                    Dim acBlkTblRec As BlockTableRecord = acTrans.GetObject(HostApplicationServices.WorkingDatabase.CurrentSpaceId, OpenMode.ForWrite)

                    ' Only the last traced object is used. An empty depts runs no pass, so acRes
                    ' keeps the prompt result.
                    For i As Integer = 0 To depts.Count - 1
                        If i = depts.Count - 1 Then

                            Dim ent As Entity = TryCast(depts(i), Entity)
                            If Not TypeOf ent Is Polyline Then
                                ' A traced object that is not a polyline is replaced by the
                                ' chained polyline built from its exploded pieces.
                                ent = getBoundPolyline(ent)
                            End If
                            ' acRes now holds the new boundary's ObjectId, which overrides the
                            ' earlier prompt result.
                            acRes = acBlkTblRec.AppendEntity(ent)
                            acTrans.AddNewlyCreatedDBObject(ent, True)
                            acTrans.TransactionManager.QueueForGraphicsFlush()

                            If ent IsNot Nothing Then

                                'Create a rectangular ! Polyline Based @ Ent's Extents
                                Dim acExtents As Extents3d = ent.Bounds
                                ' Corner 1 is the maximum and corner 3 the minimum of the WCS
                                ' bounding box. Corner 2 is (maxX, minY) and corner 4 is (minX,
                                ' maxY).
                                Dim acPt3dCorner1 As Point3d = New Point3d(acExtents.MaxPoint.X, acExtents.MaxPoint.Y, 0.0)
                                Dim acPt3dCorner3 As Point3d = New Point3d(acExtents.MinPoint.X, acExtents.MinPoint.Y, 0.0)
                                'Assign 2 more points to complete the rectangle
                                Dim acPt3dCorner2 As Point3d = New Point3d(acPt3dCorner1.X, acPt3dCorner3.Y, 0.0)
                                Dim acPt3dCorner4 As Point3d = New Point3d(acPt3dCorner3.X, acPt3dCorner1.Y, 0.0)

                                'Create New Polyline
                                Dim acNewRectPoly As Polyline = New Polyline

                                'Rotate UCS
                                RotateUCS(RotationAng)

                                'Convert entities points from (WCS) to (UCS)

                                acPt3dCorner1 = acPt3dCorner1.TransformBy(acDoc.Editor.CurrentUserCoordinateSystem.Inverse)
                                ' RotateUCS rotates the database UCS axes by RotationAng, and the
                                ' inverse maps WCS points into that frame. Example from the world
                                ' UCS with pi/2: (x, y) becomes (y, -x).
                                acPt3dCorner2 = acPt3dCorner2.TransformBy(acDoc.Editor.CurrentUserCoordinateSystem.Inverse)
                                acPt3dCorner3 = acPt3dCorner3.TransformBy(acDoc.Editor.CurrentUserCoordinateSystem.Inverse)
                                acPt3dCorner4 = acPt3dCorner4.TransformBy(acDoc.Editor.CurrentUserCoordinateSystem.Inverse)

                                'Add vertex @ each point of the 4 coordinate pts1-4
                                acNewRectPoly.AddVertexAt(0, New Point2d(acPt3dCorner3.X, acPt3dCorner3.Y), 0, 0, 0)
                                ' Vertices go in the order 3, 2, 1, 4. The rectangle's Bounds is
                                ' then the box that is axis aligned in the rotated frame and holds
                                ' the WCS box. In the pi/2 example, x runs minY to maxY and y runs
                                ' -maxX to -minX.
                                acNewRectPoly.AddVertexAt(1, New Point2d(acPt3dCorner2.X, acPt3dCorner2.Y), 0, 0, 0)
                                acNewRectPoly.AddVertexAt(2, New Point2d(acPt3dCorner1.X, acPt3dCorner1.Y), 0, 0, 0)
                                acNewRectPoly.AddVertexAt(3, New Point2d(acPt3dCorner4.X, acPt3dCorner4.Y), 0, 0, 0)

                                'Close the rectangle
                                acNewRectPoly.Closed = True

                                'Get the Rotated rectangle's Extension points
                                HatchBoundExts = acNewRectPoly.Bounds

                                'Reset UCS
                                acDoc.Editor.CurrentUserCoordinateSystem = Matrix3d.Identity

                            End If

                        End If
                    Next

                    ' Commit is reached only when depts exists. Otherwise nothing was changed and
                    ' the transaction is discarded.
                    acTrans.Commit()
                End If
            End Using
        End Using


        ' Callers tell a cancel or Enter from a success by the type of this value.
        Return acRes

    End Function


End Module
