' Turns a polyline into a list of 3D points for use as a selection polygon. A straight segment
' adds its start vertex, and an arc segment is sampled at several parameter steps so the curve is
' approximated. A point equal to the one just added is skipped.
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry

Module GetBoundPts_Module
    '''<summary>
    ''' 获取多段线点集
    ''' </summary>
    Function GetBoundPts(ByVal HatchBoundEnt As Polyline)
        Dim plEntPts As New Point3dCollection()
        For i As Integer = 0 To HatchBoundEnt.NumberOfVertices - 1
            Dim acSegType As SegmentType = HatchBoundEnt.GetSegmentType(i)
            Dim plEntPt As Point3d = HatchBoundEnt.GetPoint3dAt(i)
            If acSegType = SegmentType.Arc Then
                Dim arc As CircularArc2d = HatchBoundEnt.GetArcSegment2dAt(i)
                ' This rough length only chooses the sampling step: above 50 and below 100 gives
                ' 0.1, above 20 up to 50 gives 0.15, 20 or less gives 0.2, and anything else keeps
                ' 1/20 = 0.05.
                Dim roughArcLen As Double = arc.EndAngle * arc.Radius * Math.PI
                ' A polyline's parameter at vertex i is i, so the segment runs from i to i + 1;
                ' for the closing segment of a closed polyline that is EndParam.
                Dim nextParam As Double = i + 1
                Dim curParam As Double = i
                Dim startParam As Double = curParam
                Dim deltaParams As Double = (nextParam - curParam) / 20
                If 50 < roughArcLen And roughArcLen < 100 Then
                    deltaParams = 0.1
                ElseIf 20 < roughArcLen And roughArcLen <= 50 Then
                    deltaParams = 0.15
                ElseIf roughArcLen <= 20 Then
                    deltaParams = 0.2
                End If
                ' Example: with step 0.15 on the segment from vertex 2, samples fall near
                ' parameters 2, 2.15, … 2.9, and the loop stops at about 3.05.
                Do While startParam <= nextParam
                    Dim temPt As Point3d = HatchBoundEnt.GetPointAtParameter(startParam)
                    startParam += deltaParams
                    If plEntPts.Count = 0 OrElse Not temPt = plEntPts(plEntPts.Count - 1) Then
                        plEntPts.Add(temPt)
                    End If
                Loop
            Else
                If plEntPts.Count = 0 OrElse Not plEntPt = plEntPts(plEntPts.Count - 1) Then
                    plEntPts.Add(plEntPt)
                End If
            End If
        Next
        Return plEntPts
    End Function

End Module
