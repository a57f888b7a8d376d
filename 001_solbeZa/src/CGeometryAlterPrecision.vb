Imports ESRI.ArcGIS.Geometry

Partial Public Class CGeometry
    ''' <summary>
    ''' Re-runs the topological operation named by strOperationType while stepping the XY units of
    ''' pInputGeometry1's spatial reference, the same walk as AlterPrecisionRel, and hands back its
    ''' result: pResult, both parts for Cut, or for Simplify the simplified geometry in place of
    ''' pInputGeometry1. When the walk gives up, strOperationType becomes "failed".
    ''' </summary>
    Public Sub AlterPrecision(ByRef strOperationType As String, ByRef pInputGeometry1 As IGeometry, ByRef pInputGeometry2 As IGeometry, _
                              ByRef pResult As IGeometry, ByRef dblBuffer As Double, ByRef ResultDimension As esriGeometryDimension, _
                              ByRef pLeftGeometry As IGeometry, ByRef pRightGeometry As IGeometry)
        ' Any error raised below, mostly by the topological operation, jumps to Err_Renamed, which
        ' counts one more try and resumes at label 20 with the next units.
        On Error GoTo Err_Renamed

        m_CLogMessage.CallingFunction = "solbeZa.AlterPrecision - " & strOperationType
        m_CLogMessage.LogMessageNew("Entering")
        Dim CSpatialRef As New CSpatialRef(m_CLogMessage.CallingFunction, _
                                           m_CLogMessage.LogCategory, _
                                           m_CLogMessage.LogPath)
        Dim dblDeltaX As Double
        Dim dblDeltaY As Double
        Dim dblNewPrecision As Double
        Dim dblFalseOriginX As Double
        Dim dblFalseOriginY As Double
        Dim dblPrecision As Double
        Dim intTimeThru As Integer = 1
        Dim pInputSpatialRef As ISpatialReference
        Dim pReferenceSpatialRef As ISpatialReference
        Dim pTopoOp As ITopologicalOperator

        ' Step factors: the units first grow by 1.1 each try, then switch to shrinking by 1/1.1 ≈
        ' 0.909 once they pass the ceiling.
        dblDeltaX = 1 / 1.1
        dblDeltaY = 1.1
        pInputSpatialRef = pInputGeometry1.SpatialReference
        If pInputSpatialRef Is Nothing Then
            m_CLogMessage.LogMessageNew("pInputSpatialRef of pInputGeometry1 Is Nothing, CANNOT to continue!!!")
            Exit Sub
        End If
        If pInputSpatialRef.HasXYPrecision = False Then
            m_CLogMessage.LogMessageNew("Input geometry's spatial reference have no precision, CANNOT to continue!!!")
            Exit Sub
        End If
        ' The walk changes a clone, so the original spatial reference object keeps its units.
        ' pInputGeometry1 is pointed back at the original on the give-up and success paths.
        pReferenceSpatialRef = CSpatialRef.CloneSpatialRef(pInputSpatialRef)
        pInputGeometry1.SpatialReference = pReferenceSpatialRef
        pReferenceSpatialRef.GetFalseOriginAndUnits(dblFalseOriginX, dblFalseOriginY, dblPrecision)
        dblNewPrecision = dblPrecision
        ' Units of 0 stay 0 under any factor, so the walk could not change them.
        If dblNewPrecision = 0 Then
            m_CLogMessage.LogMessageNew("Error: dblNewPrecision = 0 SO EXITING ALTERPRECISION***")
            Exit Sub
        End If
20:
        ' Trace for units of 1000: tries run at 1100, 1210 and so on, until about the 194th step
        ' passes 1e11. The walk then restarts at 1000 × 0.909 ≈ 909.1 and shrinks, giving up at or
        ' below 1000 / 10000 = 0.1 about 97 steps later. The original units themselves are never
        ' retried.
        dblNewPrecision = dblNewPrecision * dblDeltaY
        If dblNewPrecision >= 100000000000.0 Then
            dblDeltaY = dblDeltaX
            dblNewPrecision = dblPrecision * dblDeltaY
        ElseIf dblNewPrecision <= (dblPrecision / 10000) Then
            strOperationType = "failed"
            pInputGeometry1.SpatialReference = pInputSpatialRef
            m_CLogMessage.LogMessageNew("Exiting AlterPrecision w/o fixing the problem!!! after " _
                                        & (intTimeThru - 1) & " tries")
            Exit Sub
        End If
        pReferenceSpatialRef.SetFalseOriginAndUnits(dblFalseOriginX, dblFalseOriginY, dblNewPrecision)
        pTopoOp = DirectCast(pInputGeometry1, ITopologicalOperator)
        ' UCase makes the name case-insensitive; a name not listed here runs no operation.
        Select Case UCase(strOperationType)
            Case "BUFFER"
                pResult = pTopoOp.Buffer(dblBuffer)
            Case "CONVEXHULL"
                pResult = pTopoOp.ConvexHull
            Case "CUT"
                ' Cut fills only pLeftGeometry and pRightGeometry and leaves pResult as it was
                ' passed in.
                pTopoOp.Cut(pInputGeometry2, pLeftGeometry, pRightGeometry)
            Case "DIFFERENCE"
                pResult = pTopoOp.Difference(pInputGeometry2)
            Case "INTERSECTION"
                pResult = pTopoOp.Intersect(pInputGeometry2, ResultDimension)
            Case "SIMPLIFY"
                ' Simplify changes pInputGeometry1 itself, so the caller reads the result from
                ' that ByRef argument.
                pTopoOp.Simplify()
            Case "SYMMETRICDIFF"
                pResult = pTopoOp.SymmetricDifference(pInputGeometry2)
            Case "UNION"
                pResult = pTopoOp.Union(pInputGeometry2)
        End Select
        ' The results carry the input's own spatial reference, not the altered copy.
        pInputGeometry1.SpatialReference = pInputSpatialRef
        ' Outputs that this operation did not set may be Nothing and are skipped.
        For Each pOutput As IGeometry In New IGeometry() {pResult, pLeftGeometry, pRightGeometry}
            If pOutput IsNot Nothing Then pOutput.SpatialReference = pInputSpatialRef
        Next
        m_CLogMessage.LogMessageNew("FIXED it after " & intTimeThru & " tries")
        m_CLogMessage.LogMessageNew("Leaving")
        Exit Sub

Err_Renamed:
        ' This error means the reference has no precision to step, so retrying cannot help and the
        ' walk ends at once.
        If Err.Description = "There is no precision information for this spatial reference system." Then
            m_CLogMessage.LogMessageNew("Error: " & Err.Description)
            Exit Sub
        End If
        intTimeThru = intTimeThru + 1
        ' Resume clears the error and jumps back to label 20 for the next step.
        Resume 20
    End Sub
End Class
