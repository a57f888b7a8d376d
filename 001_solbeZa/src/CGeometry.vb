Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports System.Windows.Forms
<System.Runtime.InteropServices.Guid("d9fd7ed8-8a22-45f4-bdb9-86279bd4c450")> _
Partial Public Class CGeometry
    ''' <summary>
    ''' All methods share this one log object and set CallingFunction before each message, because
    ''' nested calls on the same instance, such as SimplifyNorbelor, change it. Most methods trap
    ''' errors, log them and return Nothing, False or their partial result instead of raising, so
    ''' callers must check what comes back.
    ''' </summary>
    Private m_CLogMessage As CLogMessage
    ''' <summary>
    ''' UnionNorbelor's handler compares UCase of this value with "UNION", so the text must
    ''' upper-case to exactly that.
    ''' </summary>
    Private Const m_strUnion As String = "Union"
    ''' <summary>
    ''' Helper objects built later inside methods, such as CSpatialRef, CGDB and a second CGeometry,
    ''' receive this object's current CallingFunction, LogCategory and LogPath, so they write to the
    ''' same log category and path as this instance.
    ''' </summary>
    Public Sub New(ByVal strCallingFunction As String, _
                   ByVal logCategory As norbelorLogCategory, _
                   ByVal logPath As norbelorLogPath)
        m_CLogMessage = New CLogMessage(strCallingFunction, logCategory, logPath)
    End Sub
    ''' <summary>
    ''' Re-runs a relational test, after that test has raised an error, with the XY units of
    ''' pInputGeometry1's spatial reference scaled a little on each try. The test is chosen by
    ''' strOperationType and its outcome is written to the ByRef blnResult. When the search gives
    ''' up, blnResult becomes False and strOperationType becomes "failed", which CrossesNorbelor
    ''' reads as the signal for its simplify-and-retry step. Only pInputGeometry1's reference is
    ''' altered, so pInputGeometry2 is tested as it arrived.
    ''' </summary>
    Public Sub AlterPrecisionRel(ByRef strOperationType As String, ByRef pInputGeometry1 As IGeometry, ByRef pInputGeometry2 As IGeometry, ByRef blnResult As Boolean)
        On Error GoTo Err_Renamed

        m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
        m_CLogMessage.LogMessageNew("Entering")
        Dim CSpatialRef As New CSpatialRef(m_CLogMessage.CallingFunction, _
                                             m_CLogMessage.LogCategory, _
                                             m_CLogMessage.LogPath)
        Dim dblDeltaX As Double
        Dim dblDeltaY As Double
        Dim dblNewPrecision As Double
        Dim dblFalseOriginX As Double
        Dim dblFalseOriginY As Double
        Dim dblAlteration As Double

        ' intTimeThru counts passes: it starts at 1 and the handler adds one for each error, so
        ' the success message reports the pass that worked and the give-up message reports how
        ' many passes failed.
        Dim intTimeThru As Integer = 1
        Dim pClone As IClone
        Dim pGeometryClone As IGeometry
        Dim pInputSpatialRef As ISpatialReference
        Dim pReferenceSpatialRef As ISpatialReference
        Dim dblPrecision As Double
        'init
        dblAlteration = 1.1
        ' The grow step is 1.1 and the shrink step is its reciprocal, about 0.909. Both are
        ' applied to the units value read from the cloned reference, which stays in dblPrecision
        ' as the fixed base for the shrink phase and for the give-up limit.
        dblDeltaX = 1 / dblAlteration
        dblDeltaY = dblAlteration
        pClone = DirectCast(pInputGeometry1, IClone)
        pGeometryClone = DirectCast(pClone.Clone(), IGeometry)
        pInputSpatialRef = pInputGeometry1.SpatialReference
        ' Without a reference or precision there is nothing to scale, so these exits leave
        ' blnResult, strOperationType and the geometry exactly as the caller passed them.
        If pInputSpatialRef Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
            m_CLogMessage.LogMessageNew("pInputSpatialRef of pInputGeometry1 Is Nothing, CANNOT to continue!!!")
            Exit Sub
        End If
        If pInputSpatialRef.HasXYPrecision = False Then
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
            m_CLogMessage.LogMessageNew("Input geometry's spatial reference have no precision, CANNOT to continue!!!")
            Exit Sub
        End If
        ' The units are changed on this clone, which is given to the geometry; the caller's
        ' reference object stays untouched in pInputSpatialRef so it can be put back after the
        ' test.
        pReferenceSpatialRef = CSpatialRef.CloneSpatialRef(pInputSpatialRef)
        'assign spatial ref
        pInputGeometry1.SpatialReference = pReferenceSpatialRef
        pReferenceSpatialRef.GetFalseOriginAndUnits(dblFalseOriginX, dblFalseOriginY, _
                                      dblPrecision)
        dblNewPrecision = dblPrecision
        ' A zero units value would stay zero under every multiplication, so no pass could differ
        ' from the one that already failed.
        If dblNewPrecision = 0 Then
            'no sense in calculates it there is no precision anyway
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
            m_CLogMessage.LogMessageNew("Error: dblNewPrecision = 0 SO EXITING ALTERPRECISION***")
            Exit Sub
        End If
20:
        ' Label 20 is where the handler resumes after each failed test. dblNewPrecision keeps its
        ' value between passes, so the scaling compounds: with units 1000 the first pass uses
        ' 1100, the second 1210 and the third 1331.
        dblNewPrecision = dblNewPrecision * dblDeltaY
        ' When the grown value reaches 1e11 the search turns around. The shrink step replaces the
        ' grow step and the value restarts from the base, so units 1000 continue as 909.09, then
        ' 826.45, and so on downward on each further failure.
        If dblNewPrecision >= 100000000000.0 Then
            dblDeltaY = dblDeltaX
            'newvalue = oldvalue * delta
            dblNewPrecision = (dblPrecision) * dblDeltaY
        ElseIf dblNewPrecision <= (dblPrecision / 10000) Then
            'quit this proc
            blnResult = False
            ' The give-up point is one ten-thousandth of the base, 0.1 for units 1000. The log
            ' prefix is built before strOperationType is overwritten, so the message still names
            ' the operation; the overwritten value then reaches the caller through the ByRef
            ' argument.
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
            strOperationType = "failed"
            'assign back original spatial ref
            pInputGeometry1.SpatialReference = pInputSpatialRef
            m_CLogMessage.LogMessageNew("Exiting AlterPrecision w/o fixing the problem!!! after " _
                                         & (intTimeThru - 1) & " tries")
            Exit Sub
        End If
        ' The false origin is written back unchanged and only the units move. An error from this
        ' call also lands in the handler and counts as one more pass.
        pReferenceSpatialRef.SetFalseOriginAndUnits(dblFalseOriginX, dblFalseOriginY, _
                                               dblNewPrecision)
        ' Matching is on the upper-cased name, so "Crosses" from CrossesNorbelor selects the
        ' Crosses test. A name outside the seven cases runs no test and leaves blnResult as it
        ' was, while the success message below is still written.
        Select Case UCase(strOperationType)
            Case "CONTAINS"
                Dim pRelationalOperator As IRelationalOperator
                pRelationalOperator = DirectCast(pInputGeometry1, IRelationalOperator)
                blnResult = pRelationalOperator.Contains(pInputGeometry2)
            Case "CROSSES"
                Dim pRelationalOperator As IRelationalOperator
                pRelationalOperator = DirectCast(pInputGeometry1, IRelationalOperator)
                blnResult = pRelationalOperator.Crosses(pInputGeometry2)
            Case "DISJOINT"
                Dim pRelationalOperator As IRelationalOperator
                pRelationalOperator = DirectCast(pInputGeometry1, IRelationalOperator)
                blnResult = pRelationalOperator.Disjoint(pInputGeometry2)
            Case "EQUALS"
                Dim pRelationalOperator As IRelationalOperator
                pRelationalOperator = DirectCast(pInputGeometry1, IRelationalOperator)
                ' The DirectCast to IRelationalOperator makes this the interface's spatial Equals,
                ' which compares geometries, rather than Object.Equals.
                blnResult = pRelationalOperator.Equals(pInputGeometry2)
            Case "OVERLAPS"
                Dim pRelationalOperator As IRelationalOperator
                pRelationalOperator = DirectCast(pInputGeometry1, IRelationalOperator)
                blnResult = pRelationalOperator.Overlaps(pInputGeometry2)
            Case "TOUCHES"
                Dim pRelationalOperator As IRelationalOperator
                pRelationalOperator = DirectCast(pInputGeometry1, IRelationalOperator)
                blnResult = pRelationalOperator.Touches(pInputGeometry2)
            Case "WITHIN"
                Dim pRelationalOperator As IRelationalOperator
                pRelationalOperator = DirectCast(pInputGeometry1, IRelationalOperator)
                blnResult = pRelationalOperator.Within(pInputGeometry2)
        End Select
        'assign back original spatial ref
        pInputGeometry1.SpatialReference = pInputSpatialRef

        m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
        m_CLogMessage.LogMessageNew("FIXED it after " & intTimeThru & " tries")
        m_CLogMessage.LogMessageNew("Leaving")
        Exit Sub

Err_Renamed:
        ' The no-precision message ends the Sub at once, with blnResult unchanged and the cloned
        ' reference still on the geometry. Every other error counts a pass and jumps back to label
        ' 20 for a further scaled value. Resume clears the error, so the same handler catches the
        ' next failure.
        If Err.Description = "There is no precision information for this spatial reference system." Then
            m_CLogMessage.CallingFunction = "solbeZa.AlterPrecisionRel - " & strOperationType
            m_CLogMessage.LogMessageNew("Error: " & Err.Description)
            Exit Sub
        End If
        intTimeThru = intTimeThru + 1
        Resume 20
    End Sub
    ''' <summary>
    ''' Buffers pInputGeometry by dblBuffer and simplifies the result. dblBuffer is ByRef: when the
    ''' buffer comes back Nothing, or when a positive buffer fails to contain the input while
    ''' blnVerify is True, the distance grows by 0.5% and the buffer is rebuilt from the unchanged
    ''' input, at most five times in total across both reasons. blnBufferVerified is written only on
    ''' the verify paths and when the tries run out; otherwise it keeps the caller's value. Nothing,
    ''' empty or reference-less input returns Nothing.
    ''' </summary>
    Public Function BufferNorbelor(ByRef pInputGeometry As IGeometry, _
                              ByRef dblBuffer As Double, _
                              Optional ByRef blnVerify As Boolean = False, _
                              Optional ByRef blnBufferVerified As Boolean = False _
                              ) As IGeometry
        On Error GoTo Err_Renamed
        BufferNorbelor = Nothing
        ' intErrTracker is raised before each step so that the handler's log line names the step
        ' that failed; the values run from 1 to 18 in code order.
        Dim intErrTracker As Integer = 1
        If pInputGeometry Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry is nothing, leaving early.")
            Exit Function
        End If
        intErrTracker = 2
        If pInputGeometry.IsEmpty Then
            m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry is empty, leaving early")
            Exit Function
        End If
        intErrTracker = 3
        If pInputGeometry.SpatialReference Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry has no spatial reference, leaving early")
            Exit Function
        End If
        intErrTracker = 4
        ' Missing precision is only logged; the buffer is still attempted.
        If pInputGeometry.SpatialReference.HasXYPrecision = False Then
            m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry's spatial reference have no precision, will try to continue")
        End If
        ' One counter serves both the Nothing retry and the containment retry, so their
        ' enlargements add up toward the same limit of five.
        Dim intBufferTries As Integer = 0
        Dim pTempGeometry As IGeometry
        Dim pRelationalOp As IRelationalOperator
        Dim pTopoOp2 As ITopologicalOperator2
        Dim strOperationType As String
        ' Each pass buffers the caller's pInputGeometry afresh with the current distance. The loop
        ' leaves by Exit Do once a result is accepted or the containment tries run out, and by
        ' Exit Function when the Nothing retries run out.
        Do
            intErrTracker = 5
            pTopoOp2 = DirectCast(pInputGeometry, ITopologicalOperator2)
            ' strOperationType is set just before Buffer so that the handler knows the error came
            ' from Buffer; the handler may rewrite it to "failed" before resuming.
            strOperationType = "Buffer"
            intErrTracker = 6
            BufferNorbelor = pTopoOp2.Buffer(dblBuffer)
            intErrTracker = 7
            ' "failed" arrives here from the handler's "Automation error" branch. The retry
            ' buffers a simplified clone, so the caller's geometry is not replaced by the
            ' simplify.
            If strOperationType = "failed" Then
                intErrTracker = 8
                m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                m_CLogMessage.LogMessageNew("Alter precision was unsuccessful OR Buffer failed w/ an automation error.")
                m_CLogMessage.LogMessageNew("Attempt simplifying input geometry (if).")
                pTempGeometry = CloneGeometry(pInputGeometry)
                SimplifyNorbelor(pTempGeometry)
                pTopoOp2 = DirectCast(pTempGeometry, ITopologicalOperator2)
                strOperationType = "Buffer"
                intErrTracker = 9
                BufferNorbelor = pTopoOp2.Buffer(dblBuffer)
                intErrTracker = 10
            End If
            intErrTracker = 11
            ' Cleared so that an error after this point, in Contains for example, falls into the
            ' handler's Case Else, which logs and ends the Function with whatever BufferNorbelor
            ' holds.
            strOperationType = ""
            ' Worked example: a buffer of 10 that keeps coming back Nothing is retried at 10.05,
            ' then 10.1003, up to about 10.2525 after the fifth enlargement. A sixth Nothing
            ' returns an unbuffered clone of the input with blnBufferVerified False.
            If BufferNorbelor Is Nothing Then
                intErrTracker = 12
                If intBufferTries < 5 Then
                    m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                    m_CLogMessage.LogMessageNew("Result is nothing, increasing the buffer.  Old buffer = " & FormatNumber(dblBuffer, 2))
                    dblBuffer = dblBuffer * 1.005
                    m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                    m_CLogMessage.LogMessageNew("New buffer = " & FormatNumber(dblBuffer, 2))
                    intBufferTries = intBufferTries + 1
                Else
                    intErrTracker = 13
                    BufferNorbelor = CloneGeometry(pInputGeometry)
                    blnBufferVerified = False
                    Exit Function
                End If
            Else
                intErrTracker = 14
                ' The result is simplified before any check, so containment is tested on the
                ' simplified shape that is returned.
                Call SimplifyNorbelor(BufferNorbelor)
                If blnVerify = True Then
                    ' A positive buffer must contain the input. A miss grows the distance and
                    ' loops; after five enlargements the last non-containing result is returned
                    ' with blnBufferVerified False.
                    If dblBuffer > 0 Then
                        intErrTracker = 15
                        pRelationalOp = DirectCast(BufferNorbelor, IRelationalOperator)
                        If pRelationalOp.Contains(pInputGeometry) = True Then
                            blnBufferVerified = True
                            Exit Do
                        Else
                            intErrTracker = 16
                            blnBufferVerified = False
                            m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                            m_CLogMessage.LogMessageNew("Error: Positive buffer created a polygon that does not contain the original!")
                            If intBufferTries < 5 Then
                                m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                                m_CLogMessage.LogMessageNew("Result doesn't contain, increasing the buffer.  Old buffer = " & FormatNumber(dblBuffer, 2))
                                dblBuffer = dblBuffer * 1.005
                                m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                                m_CLogMessage.LogMessageNew("New buffer = " & FormatNumber(dblBuffer, 2))
                                intBufferTries = intBufferTries + 1
                            Else
                                Exit Do
                            End If
                        End If
                    ElseIf dblBuffer < 0 Then
                        ' A negative buffer must lie inside the input. There is no retry here: the
                        ' loop ends after one check, whatever its outcome.
                        intErrTracker = 17
                        pRelationalOp = DirectCast(pInputGeometry, IRelationalOperator)
                        If pRelationalOp.Contains(BufferNorbelor) = True Then
                            blnBufferVerified = True
                        Else
                            intErrTracker = 18
                            blnBufferVerified = False
                            m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                            m_CLogMessage.LogMessageNew("Error: Negative buffer created a polygon that is not contained in the original!")
                        End If
                        Exit Do
                    Else
                        ' A zero distance with blnVerify set skips verification and leaves
                        ' blnBufferVerified untouched.
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            End If
        Loop
        Exit Function
Err_Renamed:
        ' The error messages are compared as exact strings, so a message with different wording
        ' falls through to the generic log line and ends the Function.
        Select Case UCase(strOperationType)
            Case "BUFFER"
                Select Case Err.Description
                    ' Out of memory ends the Function with whatever BufferNorbelor already holds.
                    Case "There is not enough memory."
                        m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
                        Exit Function
                    Case "An unknown error has occurred in the geometry system.", _
                         "The operation cannot be performed on a non-simple geometry.", _
                         "An internal error has occurred in the geometry system.", _
                         "An internal error in Simplify occurred."
                        pTempGeometry = CloneGeometry(pInputGeometry)
                        ' AlterPrecision receives the working copy, the result variable and the
                        ' distance. Execution then resumes after the failed Buffer call with
                        ' whatever BufferNorbelor holds by then.
                        Call AlterPrecision(strOperationType, pTempGeometry, Nothing, BufferNorbelor, dblBuffer, Nothing, Nothing, Nothing)
                        Resume Next
                    ' Marks the operation "failed" and resumes right after the Buffer call that
                    ' raised, which sends control into the simplified-clone retry.
                    Case "Automation error"
                        m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                        m_CLogMessage.LogMessageNew("ERROR: " & Err.Description & ": intErrTracker = " & _
                                                     intErrTracker)
                        strOperationType = "failed"
                        Resume Next
                End Select
                ' Any other Buffer error, and every error outside Buffer, is logged and the
                ' Function ends with the current BufferNorbelor, which is Nothing if no buffer has
                ' succeeded yet.
                m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: " & Err.Description & ": intErrTracker = " _
                                                 & intErrTracker)
            Case Else
                m_CLogMessage.CallingFunction = "solbeZa.BufferNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: " & Err.Description & ": intErrTracker = " _
                                              & intErrTracker)

        End Select

    End Function
    ''' <summary>
    ''' Approximates a circle with a polygon whose vertices lie dblRadius from pCenter, one every
    ''' dblIncrement degrees counter-clockwise from the positive x axis, in pCenter's spatial
    ''' reference, and then simplifies it. Fewer than three vertices returns Nothing; a Nothing
    ''' center raises and the handler returns Nothing.
    ''' </summary>
    Public Function CircleNorbelor(ByRef pCenter As IPoint, _
                              ByRef dblRadius As Double, _
                              ByRef intNumberofVertices As Integer) As IPolygon
        On Error GoTo Err_Renamed
        CircleNorbelor = Nothing
        If intNumberofVertices < 3 Then
            m_CLogMessage.CallingFunction = "solbeZa.CircleNorbelor"
            m_CLogMessage.LogMessageNew("Can not create a polygon with less than 3 points")
            Exit Function
        End If

        Dim X As Double
        Dim Y As Double
        Dim intDegrees As Integer
        Dim dblIncrement As Double
        Dim dblAngle As Double
        Dim dblPI As Double

        Dim pNewGeometry As IGeometry
        Dim pPointColl As IPointCollection
        Dim pNewPoint As IPoint
        ' Angles step by CInt(360 / n) degrees, at least 1. 8 vertices give 45° steps from 0 to
        ' 315; 7 vertices give 51° steps from 0 to 306, leaving a 54° gap before 360; more than 360
        ' vertices give 360 1° steps.
        dblIncrement = Math.Max(1, 360 / intNumberofVertices)
        ' Four times the arctangent of 1 is π, which converts the degree steps into radians.
        dblPI = 4 * Math.Atan(1)
        pPointColl = New Polygon
        pNewGeometry = pPointColl
        pNewGeometry.SpatialReference = pCenter.SpatialReference
        X = pCenter.X
        Y = pCenter.Y

        ' The loop stops one step short of 360 because 360° would repeat the 0° vertex. With
        ' center (100, 200), radius 10 and 4 vertices the step is 90, and the vertices are (110,
        ' 200), (100, 210), (90, 200) and (100, 190).
        For intDegrees = 0 To 360 - CInt(dblIncrement) Step CInt(dblIncrement)
            dblAngle = intDegrees * dblPI / 180
            X = Math.Cos(dblAngle) * dblRadius + pCenter.X
            Y = Math.Sin(dblAngle) * dblRadius + pCenter.Y
            pNewPoint = New Point
            pNewPoint.SpatialReference = pCenter.SpatialReference
            pNewPoint.X = X
            pNewPoint.Y = Y
            pPointColl.AddPoint(pNewPoint)
        Next
        ' If simplifying would empty the polygon, SimplifyNorbelor leaves the unsimplified one in
        ' place, so the returned polygon always holds the computed vertices.
        Call SimplifyNorbelor(pPointColl)
        CircleNorbelor = DirectCast(pPointColl, IPolygon)
        Exit Function
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.CircleNorbelor"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
    End Function
    ''' <summary>
    ''' Returns a copy of pPolygon with every interior ring removed, so holes are filled and
    ''' exterior rings kept. Nothing returns Nothing, an empty polygon is returned as the same
    ''' object rather than a copy, and a one-ring polygon is returned as an unsimplified clone.
    ''' Errors are logged and return whatever the function value holds at that point.
    ''' </summary>
    Public Function CleanPolygonIslands(ByRef pPolygon As IPolygon) As IPolygon
        On Error GoTo Err_Renamed
        Dim blnRemainingOuterRings As Boolean
        Dim blnRemovedInnerRings As Boolean
        Dim intIndex As Integer
        Dim pCloneGeometry As IClone
        Dim pGeometryCollection As IGeometryCollection
        Dim pTestRing As IRing
        CleanPolygonIslands = Nothing
        If pPolygon Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.CleanPolygonIslands"
            m_CLogMessage.LogMessageNew("Input geometry is nothing, leaving early.")
            Exit Function
        End If
        If pPolygon.IsEmpty = True Then
            m_CLogMessage.CallingFunction = "solbeZa.CleanPolygonIslands"
            m_CLogMessage.LogMessageNew("Input geometry is empty, leaving early")
            Return pPolygon
        End If
        pCloneGeometry = pPolygon
        CleanPolygonIslands = DirectCast(pCloneGeometry.Clone, IPolygon)
        pGeometryCollection = DirectCast(CleanPolygonIslands, IGeometryCollection)
        ' A hole needs at least two rings, an exterior and an interior, so a single ring needs no
        ' work.
        If pGeometryCollection.GeometryCount = 1 Then Exit Function

        blnRemovedInnerRings = False
        ' Simplifying first means the rings tested are those of the simplified polygon. The
        ' collection is fetched again because SimplifyNorbelor replaces the geometry object.
        SimplifyNorbelor(CleanPolygonIslands)
        pGeometryCollection = DirectCast(CleanPolygonIslands, IGeometryCollection)
        Do
            intIndex = 0
            ' After each removal the index steps back one, so the ring that slid into the freed
            ' slot is tested next. With rings [exterior, hole, hole], the hole at index 1 is
            ' removed, the index returns to 1, and the second hole, now at index 1, is removed as
            ' well.
            Do While intIndex < pGeometryCollection.GeometryCount
                pTestRing = DirectCast(pGeometryCollection.Geometry(intIndex), IRing)
                If pTestRing.IsExterior = False Then
                    pGeometryCollection.RemoveGeometries(intIndex, 1)
                    intIndex = intIndex - 1
                    blnRemovedInnerRings = True
                End If
                intIndex = intIndex + 1
            Loop
            If blnRemovedInnerRings = True Then
                'removed at least one inner ring  with this inner ring removed,
                'the adjacent ansd now smaller inner rings ma not produce an island
                'as large as the removed inner ring - but mabe as large
                'do another round
                SimplifyNorbelor(CleanPolygonIslands)
                pGeometryCollection = DirectCast(CleanPolygonIslands, IGeometryCollection)
                ' After a removal the polygon is simplified again and rescanned. The flag records
                ' whether any ring is still not exterior; if so, GoTo 1 reaches Loop and another
                ' removal round runs. Rounds repeat until simplification leaves only exterior
                ' rings.
                blnRemainingOuterRings = False
                intIndex = 0
                Do While intIndex < pGeometryCollection.GeometryCount
                    pTestRing = DirectCast(pGeometryCollection.Geometry(intIndex), IRing)
                    If pTestRing.IsExterior = False Then
                        blnRemainingOuterRings = True
                    End If
                    intIndex = intIndex + 1
                Loop
                If blnRemainingOuterRings = True Then
                    GoTo 1
                End If
            End If
            Exit Do
1:
        Loop


        Exit Function
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.CleanPolygonIslands"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
    End Function
    ''' <summary>
    ''' A Nothing input gives Nothing without a log entry. An object that does not support IClone
    ''' makes DirectCast raise, and since there is no handler here the calling method's handler
    ''' receives the error.
    ''' </summary>
    Public Function CloneGeometry(ByRef pInputGeometry As IGeometry) As IGeometry
        CloneGeometry = Nothing
        If pInputGeometry Is Nothing Then
            'another place where we should check for errors
            'but this is fucntion where we want to bypass  certain possible problems in the INPUT
        Else
            Dim pClone As IClone
            pClone = DirectCast(pInputGeometry, IClone)
            CloneGeometry = DirectCast(pClone.Clone, IGeometry)
        End If
    End Function
    ''' <summary>
    ''' Unions every geometry in the bag into one new geometry whose type follows the first item. An
    ''' empty bag gives Nothing and a one-item bag gives a clone of that item. The single
    ''' ConstructUnion call is tried first; when it raises at step 5, or its simplified result is
    ''' Nothing or empty, the items are unioned one by one through UnionNorbelor. Errors at other
    ''' steps end with Nothing.
    ''' </summary>
    Public Function ConstructUnionBag(ByVal pGeometryBag As IGeometryCollection) As IGeometry
        Const cstrFunctionName As String = "ConstructUnionBag"

        m_CLogMessage.CallingFunction = "solbeZa." & cstrFunctionName
        m_CLogMessage.LogMessageNew("Entering")
        On Error GoTo Err_Renamed
        Dim lngErrTracker As Long
        Dim pForBag As IGeometry
        Dim pOutSpatialRef As ISpatialReference
        Dim pNewTopoOp As ITopologicalOperator
        Dim pNewOutGeometry As IGeometry
        Dim lngLoop As Integer

        lngErrTracker = 1
        ConstructUnionBag = Nothing
        If pGeometryBag.GeometryCount = 0 Then
            lngErrTracker = 2
            m_CLogMessage.LogMessageNew("Geometry bag is empty")
            Exit Function
        ElseIf pGeometryBag.GeometryCount = 1 Then
            lngErrTracker = 3
            Return CloneGeometry(pGeometryBag.Geometry(0))
        Else
            lngErrTracker = 4
            ' The output type is taken from the first item only. A point becomes a Multipoint
            ' because several points can only be held together in one geometry. Types other than
            ' the four listed give Nothing.
            pForBag = pGeometryBag.Geometry(0)
            pOutSpatialRef = pForBag.SpatialReference
            'now generate a new geometry based on the geometry of the originally forted item in the bag
            If pForBag.GeometryType = esriGeometryType.esriGeometryPoint Then
                pNewOutGeometry = New Multipoint
            ElseIf pForBag.GeometryType = esriGeometryType.esriGeometryMultipoint Then
                pNewOutGeometry = New Multipoint
            ElseIf pForBag.GeometryType = esriGeometryType.esriGeometryPolyline Then
                pNewOutGeometry = New Polyline
            ElseIf pForBag.GeometryType = esriGeometryType.esriGeometryPolygon Then
                pNewOutGeometry = New Polygon
            Else
                m_CLogMessage.LogMessageNew("Invalid geometry type")
                Exit Function
            End If
            lngErrTracker = 5
            pNewOutGeometry.SpatialReference = pOutSpatialRef
            pNewTopoOp = DirectCast(pNewOutGeometry, ITopologicalOperator)
            ' ConstructUnion reads the bag through its IEnumGeometry interface and fills
            ' pNewOutGeometry with the union of all items in one call, which is why the output
            ' must first have the right type and the first item's spatial reference.
            pNewTopoOp.ConstructUnion(DirectCast(pGeometryBag, IEnumGeometry))
            lngErrTracker = 6
            Call SimplifyNorbelor(pNewOutGeometry)
            If pNewOutGeometry Is Nothing Then
                m_CLogMessage.LogMessageNew("Output geometry is nothing.  Attempting union loop.")
            ElseIf pNewOutGeometry.IsEmpty = True Then
                m_CLogMessage.LogMessageNew("Output geometry is empty.  Attempting union loop.")
            Else
                ConstructUnionBag = pNewOutGeometry
                GoTo CleanUp
            End If
10:
            lngErrTracker = 7
            m_CLogMessage.LogMessageNew("Failure of ITopologicalOp:ConstructUnion")
            pNewOutGeometry = Nothing
            ' UnionNorbelor returns Nothing when two items differ in type, so such an item clears
            ' the running union, and the next item then starts a new chain from its own clone.
            For lngLoop = 0 To pGeometryBag.GeometryCount - 1
                ' UnionNorbelor returns a clone of the second geometry when the first is Nothing,
                ' so the chain starts from the first bag item.
                pNewOutGeometry = Me.UnionNorbelor(pNewOutGeometry, pGeometryBag.Geometry(lngLoop))
            Next
            lngErrTracker = 8
            ConstructUnionBag = pNewOutGeometry
            GoTo CleanUp
        End If
Err_Renamed:
        m_CLogMessage.LogMessageNew("ERROR: " & Err.Description & ": lngErrTracker = " & lngErrTracker)
        ' Only errors at step 5, the reference assignment or ConstructUnion, go back to label 10
        ' for the one-by-one union. Any other error passes through CleanUp with the function value
        ' still Nothing.
        If lngErrTracker = 5 Then
            Resume 10
        End If
CleanUp:
        ' Clearing the locals does not touch the reference already held in the function value.
        ' DoEvents lets Windows process pending messages before control returns.
        pNewTopoOp = Nothing
        pForBag = Nothing
        pNewOutGeometry = Nothing
        System.Windows.Forms.Application.DoEvents()
        Exit Function
    End Function
    ''' <summary>
    ''' Reads every feature from the cursor, collects each non-empty shape copy into a GeometryBag
    ''' (simplified when blnSimplify is True), and unions the bag in one ConstructUnion snapped to
    ''' pSpatialRef. pSpatialRef is ByRef: when the caller passes Nothing it is filled from the
    ''' first feature's shape, and the caller sees that reference afterwards. An empty cursor, or
    ''' one whose shapes are all empty, returns Nothing.
    ''' </summary>
    Public Function ConstructUnionNorbelor(ByRef pFeatureCursor As IFeatureCursor, _
                                      Optional ByRef pSpatialRef As ISpatialReference = Nothing, _
                                      Optional ByVal blnSimplify As Boolean = True) _
                                      As IGeometry
        On Error GoTo Err_Renamed
        Dim blnHasGeometry As Boolean
        Dim lngCurrentOID As Integer
        Dim intLoop As Integer
        Dim lngErrTracker As Integer
        Dim pFeature As IFeature
        Dim pForBag As IGeometry
        Dim pBag As IGeometryCollection
        Dim pFinalTopoOp As ITopologicalOperator
        Dim pOutGeometry As IGeometry
        ConstructUnionNorbelor = Nothing
        m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
        m_CLogMessage.LogMessageNew("Entering")
        lngErrTracker = 1

        ' The first feature is read before the loop so that an empty cursor can exit at once, and
        ' so that the spatial reference can be taken from it when none was passed.
        pFeature = pFeatureCursor.NextFeature
        If pFeature Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
            m_CLogMessage.LogMessageNew("Featurecursor is empty, leaving early")
            Exit Function
        End If
        lngErrTracker = 2
        If pSpatialRef Is Nothing Then
            pSpatialRef = pFeature.ShapeCopy.SpatialReference
        End If
        lngErrTracker = 3
        pBag = New GeometryBag
        ' pOutGeometry points at the bag only so its spatial reference can be set; it is replaced
        ' by a new output geometry after the loop.
        pOutGeometry = DirectCast(pBag, IGeometry)
        pOutGeometry.SpatialReference = pSpatialRef
        blnHasGeometry = False
        lngErrTracker = 4
        intLoop = -1
        Do Until pFeature Is Nothing
            pForBag = pFeature.ShapeCopy
            lngCurrentOID = pFeature.OID
            lngErrTracker = 5
            If pForBag.IsEmpty = True Then
                m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
                m_CLogMessage.LogMessageNew("Input geometry is empty for OID: " & lngCurrentOID)
            Else
                lngErrTracker = 6
                ' With blnSimplify False the raw shape copies go into the bag. A shape that
                ' simplification would empty is kept unsimplified by SimplifyNorbelor and still
                ' added.
                If blnSimplify = True Then
                    SimplifyNorbelor(pForBag)
                End If
                If pForBag Is Nothing Then
                    m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
                    m_CLogMessage.LogMessageNew("Simplify made the geometry nothing for OID: " & lngCurrentOID)
                ElseIf pForBag.IsEmpty = True Then
                    m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
                    m_CLogMessage.LogMessageNew("Simplify made the geometry empty for OID: " & lngCurrentOID)
                Else
                    pBag.AddGeometry(pForBag)
                    blnHasGeometry = True
                End If
            End If
            lngErrTracker = 7
            pFeature = pFeatureCursor.NextFeature
        Loop
70:
        lngErrTracker = 8
        ' The output type comes from pForBag, the shape of the last feature read, even when that
        ' shape was skipped as empty. A 0-dimensional shape gives a Multipoint.
        If pForBag.Dimension = esriGeometryDimension.esriGeometry0Dimension Then
            pOutGeometry = New Multipoint
        ElseIf pForBag.Dimension = esriGeometryDimension.esriGeometry1Dimension Then
            pOutGeometry = New Polyline
        ElseIf pForBag.Dimension = esriGeometryDimension.esriGeometry2Dimension Then
            pOutGeometry = New Polygon
        End If
        lngErrTracker = 9
        ' Every shape may have been empty; then nothing was added and Nothing is returned, even
        ' though an output type was chosen.
        If blnHasGeometry = False Then
            m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
            m_CLogMessage.LogMessageNew("Output geometry is empty, leaving early")
            Exit Function
        End If
        lngErrTracker = 10
        ' The union is built in pSpatialRef, and SnapToSpatialReference then rounds its
        ' coordinates to that reference's grid.
        pOutGeometry.SpatialReference = pSpatialRef
        pFinalTopoOp = DirectCast(pOutGeometry, ITopologicalOperator)
        pFinalTopoOp.ConstructUnion(DirectCast(pBag, IEnumGeometry))
        pOutGeometry.SnapToSpatialReference()
        ConstructUnionNorbelor = pOutGeometry
        m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
        m_CLogMessage.LogMessageNew("Leaving")
        Exit Function
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description & ": intErrTracker = " _
                                    & lngErrTracker)
        ' Only a failure at step 7, reading the next feature, is recovered; the Function resumes at
        ' 70 and returns the union of the shapes read so far. Every other error returns Nothing.
        Select Case lngErrTracker
            Case 7
                m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor"
                m_CLogMessage.LogMessageNew("Invalid geometry at OID: " & lngCurrentOID)
                Resume 70
        End Select
    End Function
    ''' <summary>
    ''' Unions all shapes from the cursor in two stages so that each single union stays small.
    ''' Shapes are unioned one at a time into a running geometry, which is stored in a Collection
    ''' and restarted after every 100 features. The stored partial results are then unioned
    ''' together; when there are more than ten, they are first unioned in groups of ten. For
    ''' example, 250 features give partials of 100, 100 and 50, which are then unioned in one pass
    ''' of three.
    ''' </summary>
    Public Function ConstructUnionNorbelor2(ByRef pFeatureCursor As IFeatureCursor, _
                                       Optional ByRef blnUseStatusForm As Boolean = False, _
                                       Optional ByRef strMessage As String = "", _
                                       Optional ByRef intCount As Integer = Nothing, _
                                       Optional ByRef dblProgressStart As Double = Nothing, _
                                       Optional ByRef dblProgressEnd As Double = Nothing _
                                       ) As IGeometry
        On Error GoTo Err_Renamed
        Dim dblTickCount As Double
        Dim dblProgressDelta As Double
        Dim lngLoop As Integer
        Dim lngCollectionIndex As Integer
        Dim lngCollectionCount As Integer
        Dim pForBag As IGeometry
        Dim pFeature As IFeature
        Dim pTempGeometry As IGeometry
        Dim pNewCollection As Collection
        Dim pFinalTopoOp As ITopologicalOperator
        ConstructUnionNorbelor2 = Nothing
        m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
        m_CLogMessage.LogMessageNew("Entering")
        ' An Integer parameter defaulting to Nothing holds 0, so this test means intCount is not 0
        ' and prevents a division by zero. With start 0, end 100 and intCount 50, the step is 2
        ' per feature.
        If blnUseStatusForm And Not (intCount = Nothing) Then
            dblProgressDelta = (dblProgressEnd - dblProgressStart) / intCount
        End If
        pFeature = pFeatureCursor.NextFeature
        If pFeature Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
            m_CLogMessage.LogMessageNew("Featurecursor is empty, leaving early")
            Exit Function
        End If
        pNewCollection = New Collection
        dblTickCount = dblProgressStart
        lngLoop = 0
        pTempGeometry = Nothing
        ' UnionNorbelor returns a clone of the shape when the running union is Nothing, so each
        ' group of 100 starts from its first feature's shape.
        Do Until pFeature Is Nothing
            lngLoop = lngLoop + 1
            pForBag = pFeature.ShapeCopy
            pTempGeometry = Me.UnionNorbelor(pTempGeometry, pForBag)
            If blnUseStatusForm = True Then dblTickCount = dblTickCount + dblProgressDelta
            ' The division yields a Double, which equals its Int only for multiples of 100: 200
            ' gives 2 = 2, while 250 gives 2.5, which is not 2. Each full group is stored and the
            ' running union restarted.
            If (lngLoop / 100) = Int(lngLoop / 100) Then
                pNewCollection.Add(pTempGeometry)
                pTempGeometry = Nothing
            End If
            pFeature = pFeatureCursor.NextFeature
        Loop
        ' A final group shorter than 100 is stored too: 250 features add a 50-feature group, while
        ' exactly 200 add nothing here.
        If Not (lngLoop / 100) = Int(lngLoop / 100) Then
            'add a partial collection
            pNewCollection.Add(pTempGeometry)
            pTempGeometry = Nothing
        End If
        m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
        m_CLogMessage.LogMessageNew(lngLoop & " of " & lngLoop & " added to collection")
        lngCollectionCount = pNewCollection.Count

        ' Collection items are numbered from 1, so a count of 1 means the single stored partial is
        ' already the answer.
        Select Case lngCollectionCount
            Case 0
                m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
                m_CLogMessage.LogMessageNew("Error: No geometry added to collection")
            Case 1
                'we did it!
                ConstructUnionNorbelor2 = DirectCast(pNewCollection.Item(1), IGeometry)
                m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
                m_CLogMessage.LogMessageNew("Group 1 of 1 is DONE")
            ' Two to ten partials are unioned in order into the function value, which starts as
            ' Nothing, so the first partial is taken as a clone.
            Case 2 To 10
                For lngCollectionIndex = 1 To lngCollectionCount
                    pTempGeometry = DirectCast(pNewCollection.Item(lngCollectionIndex), IGeometry)
                    ConstructUnionNorbelor2 = UnionNorbelor(ConstructUnionNorbelor2, pTempGeometry)
                    m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
                    m_CLogMessage.LogMessageNew("Group " & lngCollectionIndex & " of " & pNewCollection.Count & " is DONE")
                Next lngCollectionIndex
            ' The groups of ten are appended after the existing items, so the first-stage partials
            ' keep indexes 1 to lngCollectionCount. With 15 partials, item 16 holds partials 1–10
            ' and item 17 holds partials 11–15, and the final loop unions items 16 and 17.
            Case Is > 10
                m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
                m_CLogMessage.LogMessageNew("Further grouping needed for optimization")
                For lngCollectionIndex = 1 To lngCollectionCount
                    pForBag = DirectCast(pNewCollection.Item(lngCollectionIndex), IGeometry)
                    pTempGeometry = Me.UnionNorbelor(pTempGeometry, pForBag)
                    If (lngCollectionIndex / 10) = Int(lngCollectionIndex / 10) Then
                        pNewCollection.Add(pTempGeometry)
                        pTempGeometry = Nothing
                    End If
                Next lngCollectionIndex
                If Not (lngCollectionCount / 10) = Int(lngCollectionCount / 10) Then
                    pNewCollection.Add(pTempGeometry)
                    pTempGeometry = Nothing
                End If
                m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
                m_CLogMessage.LogMessageNew(lngCollectionCount & " of " & lngCollectionCount & " added to collection")
                For lngCollectionIndex = lngCollectionCount + 1 To pNewCollection.Count
                    pTempGeometry = DirectCast(pNewCollection.Item(lngCollectionIndex), IGeometry)
                    ConstructUnionNorbelor2 = UnionNorbelor(ConstructUnionNorbelor2, pTempGeometry)
                    m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
                    m_CLogMessage.LogMessageNew("Group " & Str(lngCollectionIndex - lngCollectionCount) & " of " & Str(pNewCollection.Count - lngCollectionCount) & " is DONE")
                Next lngCollectionIndex
        End Select

        ' These checks only write the log; the value is returned as it is, Nothing or empty
        ' included.
        If ConstructUnionNorbelor2 Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
            m_CLogMessage.LogMessageNew("Error: Result is Nothing")
        ElseIf ConstructUnionNorbelor2.IsEmpty Then
            m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
            m_CLogMessage.LogMessageNew("Error: Result is Empty")
        Else
            m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
            m_CLogMessage.LogMessageNew("Successful! Leaving")
        End If
        GoTo CleanUp
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.ConstructUnionNorbelor2"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
' Replacing pNewCollection drops the stored partial geometries, and DoEvents lets Windows process
' pending messages. Errors reach this point after being logged, so the Function then returns
' whatever value it held.
CleanUp:
        pForBag = Nothing
        pFeature = Nothing
        pFinalTopoOp = Nothing
        pTempGeometry = Nothing
        pNewCollection = New Collection
        System.Windows.Forms.Application.DoEvents()
        Exit Function
    End Function
    ''' <summary>
    ''' Returns the convex hull of a clone of pGeometry. Polylines are first weeded and simplified;
    ''' when a polyline's hull comes back empty, a polygon built from a thin buffer of the line is
    ''' returned instead. Nothing, empty or reference-less input returns Nothing; missing precision
    ''' is only logged and the hull is still computed.
    ''' </summary>
    Public Function ConvexHullNorbelor(ByRef pGeometry As IGeometry) As IGeometry
        On Error GoTo Err_Renamed
        Dim pPolygon As IPolygon
        Dim pNewGeometry As IGeometry
        Dim pTopoOp1 As ITopologicalOperator
        Dim strOperationType As String
        Dim pPolyLine As IPolyline
        Dim dblBuffer As Double

        ConvexHullNorbelor = Nothing
        If pGeometry Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry is nothing, leaving early.")
            Exit Function
        End If
        If pGeometry.IsEmpty = True Then
            m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry is empty, leaving early")
            Exit Function
        End If
        If pGeometry.SpatialReference Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry has no spatial reference, leaving early")
            Exit Function
        End If
        If pGeometry.SpatialReference.HasXYPrecision = False Then
            m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry's spatial reference have no precision, leaving early")
        End If
        ' Working on a clone keeps Weed and the simplify from changing the caller's geometry,
        ' which is passed ByRef.
        pNewGeometry = CloneGeometry(pGeometry)
        If pNewGeometry.GeometryType = esriGeometryType.esriGeometryPolyline Then
            pPolyLine = DirectCast(pNewGeometry, IPolyline)
            pPolyLine.Weed(1D)
            SimplifyNorbelor(pNewGeometry)
        End If
        pTopoOp1 = DirectCast(pNewGeometry, ITopologicalOperator)
        strOperationType = "ConvexHull"
        ConvexHullNorbelor = pTopoOp1.ConvexHull
        If strOperationType = "failed" Then
            Call SimplifyNorbelor(pNewGeometry)
            pTopoOp1 = DirectCast(pNewGeometry, ITopologicalOperator)
            strOperationType = "ConvexHull"
            ConvexHullNorbelor = pTopoOp1.ConvexHull
        End If
        strOperationType = ""
        ' VB's And evaluates both operands, so IsEmpty is read on the hull for every input type. A
        ' Nothing hull raises here and, with strOperationType already cleared, the Case Else
        ' handler returns Nothing.
        If pNewGeometry.GeometryType = esriGeometryType.esriGeometryPolyline And _
            ConvexHullNorbelor.IsEmpty Then
            'no hull can be created for a straight line segement
            'so right a small buffer for this polyline and try to make a convex hull
            pPolyLine = DirectCast(pNewGeometry, IPolyline)
            'the buffer of the line is needed to create a convex hull
            'If I just create a convex hull fromt he line (if I could) I'd have a zero area polygon.
            dblBuffer = pPolyLine.Length / 1000
            ' dblBuffer is passed by reference, so BufferNorbelor may enlarge it in 0.5% steps
            ' when the buffer comes back Nothing.
            ConvexHullNorbelor = BufferNorbelor(pPolyLine, dblBuffer)
            If ConvexHullNorbelor Is Nothing Then
                m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
                m_CLogMessage.LogMessageNew("Straight line case and it can't be buffered!A")
                Exit Function
            ElseIf Not ConvexHullNorbelor.GeometryType = esriGeometryType.esriGeometryPolygon Or ConvexHullNorbelor.IsEmpty Then
                m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
                m_CLogMessage.LogMessageNew("Straight line case and it can't be buffered!B")
                Exit Function
            End If
            ' The buffer distance is one thousandth of the line length and the generalize
            ' tolerance one ten-thousandth, so a 500-unit line gets a 0.5 buffer that is
            ' generalized at 0.05 before the final simplify.
            pPolygon = DirectCast(ConvexHullNorbelor, IPolygon)
            pPolygon.Generalize(pPolyLine.Length / 10000)
            SimplifyNorbelor(ConvexHullNorbelor)
        End If
        Exit Function
Err_Renamed:
        ' The listed errors pass the caller's pGeometry, not the working clone, together with
        ' dblBuffer to AlterPrecision, then resume after the ConvexHull call that raised. Other
        ' ConvexHull errors, and all other errors, return Nothing.
        Select Case UCase(strOperationType)
            Case "CONVEXHULL"
                Select Case Err.Description
                    Case "An unknown error has occurred in the geometry system.", _
                         "The operation cannot be performed on a non-simple geometry.", _
                         "An internal error has occurred in the geometry system.", _
                         "An internal error in Simplify occurred."
                        Call AlterPrecision(strOperationType, pGeometry, Nothing, ConvexHullNorbelor, dblBuffer, Nothing, Nothing, Nothing)
                        Resume Next
                End Select
                ConvexHullNorbelor = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)
            Case Else
                ConvexHullNorbelor = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.ConvexHullNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)

        End Select
    End Function
    ''' <summary>
    ''' Returns whether pGeometry1 crosses pGeometry2. A Nothing or empty input gives False with no
    ''' log entry about it; a missing spatial reference gives False with one.
    ''' </summary>
    Public Function CrossesNorbelor(ByRef pGeometry1 As IGeometry, _
                               ByRef pGeometry2 As IGeometry) As Boolean
        'tests to determine if pGeometry1 crosses pGeometry2
        'and return the result as TRUE or FALSE
        On Error GoTo Err_Renamed
        Dim strOperationType As String
        m_CLogMessage.CallingFunction = "solbeZa.CrossesNorbelor"
        m_CLogMessage.LogMessageNew("Entering")
        CrossesNorbelor = False
        ' Each test reads as (x Is Nothing) = False, that is, x is not Nothing, because VB
        ' evaluates its comparison operators left to right at equal precedence.
        If pGeometry1 Is Nothing = False And pGeometry2 Is Nothing = False Then
            If pGeometry1.IsEmpty = False And pGeometry2.IsEmpty = False Then
                If pGeometry1.SpatialReference Is Nothing Or pGeometry2.SpatialReference _
                    Is Nothing Then
                    m_CLogMessage.CallingFunction = "solbeZa.CrossesNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries has no spatial reference, leaving early")
                    Exit Function
                End If
                If pGeometry1.SpatialReference.HasXYPrecision = False Or _
                     pGeometry2.SpatialReference.HasXYPrecision = False Then
                    m_CLogMessage.CallingFunction = "solbeZa.CrossesNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries' spatial reference have no precision, will try to continue")
                End If
                Dim pRelationalOp As IRelationalOperator
                strOperationType = "Crosses"
                pRelationalOp = DirectCast(pGeometry1, IRelationalOperator)
                CrossesNorbelor = pRelationalOp.Crosses(pGeometry2)
                ' Both inputs are ByRef, so the simplified geometries that SimplifyNorbelor swaps
                ' in replace the caller's own variables before the test is repeated.
                If strOperationType = "failed" Then
                    SimplifyNorbelor(pGeometry1)
                    SimplifyNorbelor(pGeometry2)
                    pRelationalOp = DirectCast(pGeometry1, IRelationalOperator)
                    strOperationType = "Crosses"
                    CrossesNorbelor = pRelationalOp.Crosses(pGeometry2)
                End If
                strOperationType = ""
            End If
        End If
        m_CLogMessage.CallingFunction = "solbeZa.CrossesNorbelor"
        m_CLogMessage.LogMessageNew("Leaving")
        Exit Function
Err_Renamed:

        Select Case UCase(strOperationType)
            Case "CROSSES"
                ' Only the first 16 characters are compared, so any description that begins with
                ' "Automation error" goes to AlterPrecisionRel; every other error returns False.
                Select Case Left(Err.Description, 16)
                    Case "Automation error"
                        ' AlterPrecisionRel writes its verdict straight into CrossesNorbelor. It
                        ' may also set strOperationType to "failed", which triggers the simplify
                        ' retry after Resume Next.
                        Call AlterPrecisionRel(strOperationType, pGeometry1, pGeometry2, CrossesNorbelor)
                        Resume Next
                End Select
                CrossesNorbelor = False
                m_CLogMessage.CallingFunction = "solbeZa.CrossesNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)
            Case Else
                CrossesNorbelor = False
                m_CLogMessage.CallingFunction = "solbeZa.CrossesNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        End Select


    End Function
    ''' <summary>
    ''' Cuts pGeometry with pCutterPolyline into pLeftGeometry and pRightGeometry, which are
    ''' outputs, and simplifies both. Missing or empty inputs skip the cut, but the outputs are
    ''' still passed through SimplifyNorbelor as the caller supplied them.
    ''' </summary>
    Public Sub CutNorbelor(ByRef pGeometry As IGeometry, ByRef pCutterPolyline As IPolyline, ByRef pLeftGeometry As IGeometry, ByRef pRightGeometry As IGeometry)
        On Error GoTo Err_Renamed
        Dim strOperationType As String

        ' Nothing or empty inputs skip the cut entirely and go straight to simplifying whatever
        ' the caller passed as outputs.
        If pGeometry Is Nothing = False And pCutterPolyline Is Nothing = False Then
            If pGeometry.IsEmpty = False And pCutterPolyline.IsEmpty = False Then
                If pGeometry.SpatialReference Is Nothing Or pCutterPolyline.SpatialReference Is Nothing Then
                    m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries has no spatial reference, leaving early")
                    Exit Sub
                End If
                If pGeometry.SpatialReference.HasXYPrecision = False Or _
                    pCutterPolyline.SpatialReference.HasXYPrecision = False Then
                    m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries' spatial reference have no precision, will try to continue")
                End If
                Dim pTopoOp1 As ITopologicalOperator
                strOperationType = "Cut"
                pTopoOp1 = DirectCast(pGeometry, ITopologicalOperator)
                ' Cut writes the two halves into the ByRef pLeftGeometry and pRightGeometry, so
                ' the caller receives them directly.
                pTopoOp1.Cut(pCutterPolyline, pLeftGeometry, pRightGeometry)
                ' As in UnionNorbelor, "failed" can only come back from the AlterPrecision call in
                ' the handler.
                If strOperationType = "failed" Then
                    SimplifyNorbelor(pGeometry)
                    SimplifyNorbelor(pCutterPolyline)
                    pTopoOp1 = DirectCast(pGeometry, ITopologicalOperator)
                    strOperationType = "Cut"
                    pTopoOp1.Cut(pCutterPolyline, pLeftGeometry, pRightGeometry)
                End If
                strOperationType = ""
                Dim pNewTopoOp1 As ITopologicalOperator
                Dim pNewTopoOp2 As ITopologicalOperator
                Dim pTopoKSimple1 As ITopologicalOperator2
                Dim pTopoKSimple2 As ITopologicalOperator2
                pNewTopoOp1 = DirectCast(pGeometry, ITopologicalOperator)
                pNewTopoOp2 = DirectCast(pCutterPolyline, ITopologicalOperator)
                ' The IsKnownSimple checks here only write to the log; they do not change the
                ' flow.
                If pNewTopoOp1.IsKnownSimple = False Or pNewTopoOp2.IsKnownSimple = False Then
                    m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the INPUTS is flagged NON-SIMPLE")
                End If
                pNewTopoOp1 = DirectCast(pLeftGeometry, ITopologicalOperator)
                pNewTopoOp2 = DirectCast(pRightGeometry, ITopologicalOperator)
                pTopoKSimple1 = DirectCast(pLeftGeometry, ITopologicalOperator2)
                pTopoKSimple2 = DirectCast(pRightGeometry, ITopologicalOperator2)
                If pNewTopoOp1.IsKnownSimple = False Or pNewTopoOp2.IsKnownSimple = False Then
                    m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the results is flagged NON-SIMPLE")
                Else
                    m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                    m_CLogMessage.LogMessageNew("Both results are flagged SIMPLE")
                End If
                ' SimplifyNorbelor clears IsKnownSimple on its own copy before simplifying, so
                ' flagging the results simple here does not stop the simplify at 904.
                If pNewTopoOp1.IsKnownSimple = False Then pTopoKSimple1.IsKnownSimple = True
                If pNewTopoOp2.IsKnownSimple = False Then pTopoKSimple2.IsKnownSimple = True

            End If
        End If
        SimplifyNorbelor(pLeftGeometry)
        SimplifyNorbelor(pRightGeometry)
        Exit Sub

Err_Renamed:
        Select Case UCase(strOperationType)
            Case "CUT"
                Select Case Err.Description
                    Case "An unknown error has occurred in the geometry system.", _
                         "The operation cannot be performed on a non-simple geometry.", _
                         "An internal error has occurred in the geometry system.", _
                         "An internal error in Simplify occurred."
                        ' The two output variables are handed to AlterPrecision so that a result
                        ' it produces can reach the caller.
                        Call AlterPrecision(strOperationType, pGeometry, pCutterPolyline, Nothing, 0, Nothing, pLeftGeometry, pRightGeometry)
                        Resume Next
                End Select
                ' Unlisted Cut errors clear both outputs. Handler branches without Resume Next end
                ' the Sub, so the closing SimplifyNorbelor calls run only when the cut finished or
                ' was resumed.
                pLeftGeometry = Nothing
                pRightGeometry = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)
            Case Else
                m_CLogMessage.CallingFunction = "solbeZa.CutNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        End Select
    End Sub
    ''' <summary>
    ''' Returns pGeometry1 minus pGeometry2, simplified. It gives Nothing when either input is
    ''' Nothing or empty, so an empty pGeometry2 also yields Nothing rather than a copy of
    ''' pGeometry1. A missing reference gives Nothing with a log entry.
    ''' </summary>
    Public Function DifferenceNorbelor(ByRef pGeometry1 As IGeometry, ByRef pGeometry2 As IGeometry) As IGeometry
        On Error GoTo Err_Renamed
        Dim strOperationType As String
        DifferenceNorbelor = Nothing
        If pGeometry1 Is Nothing = False And pGeometry2 Is Nothing = False Then
            If pGeometry1.IsEmpty = False And pGeometry2.IsEmpty = False Then
                If pGeometry1.SpatialReference Is Nothing Or pGeometry2.SpatialReference Is Nothing Then
                    m_CLogMessage.CallingFunction = "solbeZa.DifferenceNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries has no spatial reference, leaving early")
                    Exit Function
                End If
                If pGeometry1.SpatialReference.HasXYPrecision = False Or _
                    pGeometry2.SpatialReference.HasXYPrecision = False Then
                    m_CLogMessage.CallingFunction = "solbeZa.DifferenceNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries' spatial reference have no precision, will try to continue")
                End If
                Dim pTopoOp1 As ITopologicalOperator
                strOperationType = "Difference"
                pTopoOp1 = DirectCast(pGeometry1, ITopologicalOperator)
                DifferenceNorbelor = pTopoOp1.Difference(pGeometry2)
                ' As in CrossesNorbelor, the simplify retry replaces the caller's two ByRef
                ' variables with simplified copies.
                If strOperationType = "failed" Then
                    SimplifyNorbelor(pGeometry1)
                    SimplifyNorbelor(pGeometry2)
                    pTopoOp1 = DirectCast(pGeometry1, ITopologicalOperator)
                    strOperationType = "Difference"
                    DifferenceNorbelor = pTopoOp1.Difference(pGeometry2)
                End If
                strOperationType = ""
            End If
        End If
        ' When no difference was computed this receives Nothing, which SimplifyNorbelor logs and
        ' leaves alone.
        SimplifyNorbelor(DifferenceNorbelor)
        Exit Function
Err_Renamed:
        Select Case UCase(strOperationType)
            Case "DIFFERENCE"
                Select Case Err.Description
                    Case "An unknown error has occurred in the geometry system.", _
                         "The operation cannot be performed on a non-simple geometry.", _
                         "An internal error has occurred in the geometry system.", _
                         "An internal error in Simplify occurred."
                        Call AlterPrecision(strOperationType, pGeometry1, pGeometry2, DifferenceNorbelor, 0, Nothing, Nothing, Nothing)
                        Resume Next
                End Select
                DifferenceNorbelor = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.DifferenceNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)
            Case Else
                DifferenceNorbelor = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.DifferenceNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description)

        End Select
    End Function
    ''' <summary>
    ''' Returns the shortest distance between the two geometries, 0 when they touch or overlap.
    ''' There is no handler, so an error raises to the caller.
    ''' </summary>
    Public Function DistBtwn2Shapes(ByRef pGeometry1 As IGeometry, _
                                    ByRef pGeometry2 As IGeometry, _
                                    Optional ByRef pMasterSpatialRef As ISpatialReference = Nothing _
                                    ) As Double
        Dim pProx As IProximityOperator
        pProx = DirectCast(pGeometry1, IProximityOperator)
        DistBtwn2Shapes = pProx.ReturnDistance(pGeometry2)
    End Function
    ''' <summary>
    ''' The sixth argument of QueryPointAndDistance receives the distance from the curve, so the
    ''' variable named dblDistAlongCurve holds how far pPoint lies from the line, and that is what
    ''' is returned. For the line (0,0)–(10,0) and the point (4,3) the result is 3. An error returns
    ''' 0.
    ''' </summary>
    Public Function DistBtwnPointAndLine(ByRef pPoint As IPoint, _
                                         ByRef pPolyline As IPolyline) As Double
        On Error GoTo Err_Renamed
        Dim bolRightSide As Boolean
        Dim dblDistFromStart As Double
        Dim dblDistAlongCurve As Double
        Dim pNearestPoint As IPoint
        pNearestPoint = New Point
        pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                                        pPoint, False, pNearestPoint, dblDistFromStart, _
                                        dblDistAlongCurve, bolRightSide)
        DistBtwnPointAndLine = dblDistAlongCurve
        Exit Function
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.DistBtwnPointAndLine"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
    End Function
    ''' <summary>
    ''' UpperLeft, UpperRight, LowerRight, LowerLeft runs clockwise, the orientation ArcObjects uses
    ''' for exterior rings, and Close appends the first vertex again: an envelope 0–10 by 0–5 gives
    ''' (0,5), (10,5), (10,0), (0,0), (0,5). The polygon is flagged simple without running Simplify.
    ''' </summary>
    Public Function EnvelopeToPolygon(ByRef pEnvelope As IEnvelope) As IPolygon
        ' Creates a simple polyon from a given envelope
        'if the input envelope has no geometry then a polygon with no geometry will be returned
        On Error GoTo Err_Renamed
        EnvelopeToPolygon = Nothing
        ' A zero width or height, as with a point or a horizontal or vertical line, returns
        ' Nothing because the polygon would have no area.
        If pEnvelope.XMax = pEnvelope.XMin Or pEnvelope.YMax = pEnvelope.YMin Then
            m_CLogMessage.CallingFunction = "solbeZa.EnvelopeToPolygon"
            m_CLogMessage.LogMessageNew("Can not convert the envelope of points, vertical or horizontal lines as the resulting polygon will have ZERO area")
            Exit Function
        End If
        Dim pPointColl As IPointCollection
        Dim pPoly As IGeometry
        pPointColl = New Polygon
        pPoly = DirectCast(pPointColl, IGeometry)
        pPoly.SpatialReference = pEnvelope.SpatialReference
        Dim pPolyOp As ITopologicalOperator2
        With pPointColl
            .AddPoint(pEnvelope.UpperLeft)
            .AddPoint(pEnvelope.UpperRight)
            .AddPoint(pEnvelope.LowerRight)
            .AddPoint(pEnvelope.LowerLeft)
        End With
        EnvelopeToPolygon = DirectCast(pPointColl, IPolygon)
        EnvelopeToPolygon.Close()
        pPolyOp = DirectCast(EnvelopeToPolygon, ITopologicalOperator2)
        pPolyOp.IsKnownSimple = True
        Exit Function
Err_Renamed:
        'trap for errors HERE
        m_CLogMessage.CallingFunction = "solbeZa.EnvelopeToPolygon"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
    End Function
    ''' <summary>
    ''' Returns a copy of pInPolyline lengthened at both ends along the tangents of its first and
    ''' last segments. With blnAsRatio True, dblExtendPct is a fraction of the length, so 0.1 on a
    ''' 200-unit line adds 20 units at each end; otherwise it is a distance, so 5 adds 5 units at
    ''' each end. An exception is logged and the function returns Nothing.
    ''' </summary>
    Public Function ExtendedPolyline(ByRef pInPolyline As IPolyline, _
                                     ByVal dblExtendPct As Double, _
                                     ByVal blnAsRatio As Boolean) As IPolyline
        Dim intErrTracker As Integer
        Dim pInPtColl As IPointCollection
        Dim pExtendLine As IPolyline
        Dim pExtendPtColl As IPointCollection
        Dim pNewPoint As IPoint
        Try
            intErrTracker = 1
            pNewPoint = New Point
            ' A negative distance with esriExtendTangentAtFrom yields a point on the backward
            ' extension of the first segment, which becomes the new first vertex.
            If blnAsRatio = True Then
                pInPolyline.QueryPoint(esriSegmentExtension.esriExtendTangentAtFrom, _
                                       -dblExtendPct, True, pNewPoint)
            Else
                pInPolyline.QueryPoint(esriSegmentExtension.esriExtendTangentAtFrom, _
                                       -dblExtendPct, False, pNewPoint)
            End If
            pExtendLine = New Polyline
            pExtendLine.SpatialReference = pInPolyline.SpatialReference
            pExtendPtColl = pExtendLine
            pExtendPtColl.AddPoint(pNewPoint)
            intErrTracker = 2
            pInPtColl = pInPolyline
            ' All of the input's vertices follow the new start point, and the point past the end
            ' is added after them.
            pExtendPtColl.AddPointCollection(pInPtColl)
            intErrTracker = 3
            If blnAsRatio = True Then
                pInPolyline.QueryPoint(esriSegmentExtension.esriExtendTangentAtTo, _
                                       1 + dblExtendPct, True, pNewPoint)
            Else
                pInPolyline.QueryPoint(esriSegmentExtension.esriExtendTangentAtTo, _
                                       pInPolyline.Length + dblExtendPct, False, pNewPoint)
            End If
            pExtendPtColl.AddPoint(pNewPoint)
            ' pExtendLine is passed ByRef here, so the simplified copy is what gets returned.
            SimplifyNorbelor(pExtendLine)
            intErrTracker = 4
            ExtendedPolyline = pExtendLine
        Catch COMExc As System.Runtime.InteropServices.COMException
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry.ExtendedPolyline"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString & _
                    ", " & COMExc.Message & ": intErrTracker = " & intErrTracker)
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry.ExtendedPolyline"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message & _
                        ": intErrTracker = " & intErrTracker)
        End Try
    End Function
    Public Sub ForceSimplifyNorbelor(ByRef pGeometry As IGeometry)
        ' I kept having problems with some SHPs using Simplify and ForceSimplify would work...
        On Error GoTo Err_Renamed
        m_CLogMessage.CallingFunction = "solbeZa.ForceSimplifyNorbelor"
        m_CLogMessage.LogMessageNew("Prefer to use SimplifyNorbelor")
        ' Both branches in SimplifyNorbelor make the same call, so this does the same work plus
        ' one log line.
        SimplifyNorbelor(pGeometry, True)
        Exit Sub
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.ForceSimplifyNorbelor"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
    End Sub
    ''' <summary>
    ''' Clips pInputFClass by pClipFClass with the basic geoprocessor into a new feature class named
    ''' strOutputName. The output goes into a personal geodatabase at strOutPath plus ".mdb", or
    ''' into the shapefile folder strOutPath, optionally inside feature dataset strFDataset. Any
    ''' existing output of that name is deleted first, and the result's shapes are passed to
    ''' CGDB.CleanShapes. Errors are logged and return Nothing; an error from the clip itself is
    ''' logged as the two inputs not intersecting.
    ''' </summary>
    Public Function GPClip(ByRef pInputFClass As IFeatureClass, _
                           ByRef pClipFClass As IFeatureClass, _
                           ByVal strOutputName As String, _
                           ByVal strOutPath As String, _
                           ByVal blnOutputGDB As Boolean, _
                           Optional ByVal strFDataset As String = "", _
                           Optional ByVal blnLogEmpty As Boolean = True) As IFeatureClass
        Const cFunctionName As String = "GPClip"
        Dim intErrTracker As Integer
        Dim pOutFClass As IFeatureClass
        GPClip = Nothing
        Try
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry." & cFunctionName
            m_CLogMessage.LogMessageNew("Entering")
            intErrTracker = 1
            Dim pGP As IBasicGeoprocessor
            Dim CGDB As CGDB
            Dim CGeo As CGeometry

            pGP = New BasicGeoprocessor
            CGDB = New CGDB(m_CLogMessage.CallingFunction, _
                                m_CLogMessage.LogCategory, _
                                m_CLogMessage.LogPath)
            CGeo = New CGeometry(m_CLogMessage.CallingFunction, _
                            m_CLogMessage.LogCategory, _
                            m_CLogMessage.LogPath)
            intErrTracker = 2
            Dim pWorkspaceName As IWorkspaceName
            Dim strWorkspacePath As String
            pWorkspaceName = New WorkspaceName
            ' Geodatabase output appends ".mdb" to strOutPath, so "survey" becomes "survey.mdb";
            ' shapefile output uses strOutPath as the folder.
            If blnOutputGDB Then
                strWorkspacePath = strOutPath & ".mdb"
                With pWorkspaceName
                    .WorkspaceFactoryProgID = "esriDataSourcesGDB.AccessWorkspaceFactory"
                    .PathName = strWorkspacePath
                End With
            Else
                With pWorkspaceName
                    .WorkspaceFactoryProgID = "esriDataSourcesFile.ShapefileWorkspaceFactory"
                    .PathName = strOutPath
                End With
            End If
            intErrTracker = 3
            Dim pFDSName As IFeatureDatasetName
            Dim pDSName As IDatasetName
            ' The feature dataset name is always built, but it is attached to the output name only
            ' for geodatabase output with a non-empty strFDataset.
            pFDSName = New FeatureDatasetName
            pDSName = DirectCast(pFDSName, IDatasetName)
            pDSName.WorkspaceName = pWorkspaceName
            pDSName.Name = strFDataset
            intErrTracker = 4
            Dim pFCName As IFeatureClassName
            pFCName = New FeatureClassName
            pDSName = DirectCast(pFCName, IDatasetName)
            pDSName.Name = strOutputName
            pDSName.WorkspaceName = pWorkspaceName
            intErrTracker = 5
            With pFCName
                .FeatureType = esriFeatureType.esriFTSimple
                .ShapeFieldName = "Shape"
                .ShapeType = pInputFClass.ShapeType
                If blnOutputGDB = True And Not (strFDataset = "") Then
                    .FeatureDatasetName = pFDSName
                End If
            End With
            ' Deleting first frees the output name so the geoprocessor can create it.
            intErrTracker = 6
            If blnOutputGDB Then
                Call CGDB.DeleteGDBFeatureClass(Nothing, strWorkspacePath, strOutputName, strFDataset)
            Else
                Call CGDB.DeleteShapefile(Nothing, strOutPath, strOutputName)
            End If
            intErrTracker = 7
            Dim dblTolerance As Double
            dblTolerance = 0
            Dim pITable As ITable
            Dim pClipTable As ITable
            pITable = DirectCast(pInputFClass, ITable)
            pClipTable = DirectCast(pClipFClass, ITable)
            intErrTracker = 8
            ' Both False arguments make the clip use all features rather than selections, and the
            ' tolerance is 0.
            pOutFClass = pGP.Clip(pITable, False, pClipTable, False, dblTolerance, pFCName)
            intErrTracker = 9
            Call CGDB.CleanShapes(pOutFClass, blnLogEmpty, False)
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry." & cFunctionName
            m_CLogMessage.LogMessageNew("Leaving")
            GPClip = pOutFClass
        Catch COMExc As System.Runtime.InteropServices.COMException
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry." & cFunctionName
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString & _
                    ", " & COMExc.Message & ": intErrTracker = " & intErrTracker)
            ' It is normal to get an error when two datasets do not intersect each other
            If intErrTracker = 8 Then
                m_CLogMessage.CallingFunction = "solbeZa.CGeometry." & cFunctionName
                m_CLogMessage.LogMessageNew("No intersection between " & pInputFClass.AliasName & " and " & pClipFClass.AliasName)
                pOutFClass = Nothing
            End If
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry." & cFunctionName
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message & _
                        ": intErrTracker = " & intErrTracker)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow as GPClip but runs the geoprocessor's Union of the two feature
    ''' classes, taking the output shape type from the first. Every error, including one from the
    ''' union itself, is logged and returns Nothing.
    ''' </summary>
    Public Function GPUnion(ByRef pInputFClass1 As IFeatureClass, _
                           ByRef pInputFClass2 As IFeatureClass, _
                           ByVal strOutputName As String, _
                           ByVal strOutPath As String, _
                           ByVal blnOutputGDB As Boolean, _
                           Optional ByVal strFDataset As String = "", _
                           Optional ByVal blnLogEmpty As Boolean = True) As IFeatureClass
        Const cFunctionName As String = "GPUnion"
        Dim intErrTracker As Integer
        Dim pOutFClass As IFeatureClass
        GPUnion = Nothing
        Try
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry." & cFunctionName
            m_CLogMessage.LogMessageNew("Entering")
            intErrTracker = 1
            Dim pGP As IBasicGeoprocessor
            Dim CGDB As CGDB
            Dim CGeo As CGeometry
            Dim strWorkspacePath As String
            pGP = New BasicGeoprocessor
            CGDB = New CGDB(m_CLogMessage.CallingFunction, _
                                m_CLogMessage.LogCategory, _
                                m_CLogMessage.LogPath)
            CGeo = New CGeometry(m_CLogMessage.CallingFunction, _
                            m_CLogMessage.LogCategory, _
                            m_CLogMessage.LogPath)
            intErrTracker = 2
            Dim pWorkspaceName As IWorkspaceName
            pWorkspaceName = New WorkspaceName
            If blnOutputGDB Then
                strWorkspacePath = strOutPath & ".mdb"
                With pWorkspaceName
                    .WorkspaceFactoryProgID = "esriDataSourcesGDB.AccessWorkspaceFactory"
                    .PathName = strWorkspacePath
                End With
            Else
                With pWorkspaceName
                    .WorkspaceFactoryProgID = "esriDataSourcesFile.ShapefileWorkspaceFactory"
                    .PathName = strOutPath
                End With
            End If
            intErrTracker = 3
            Dim pFDSName As IFeatureDatasetName
            Dim pDSName As IDatasetName
            pFDSName = New FeatureDatasetName
            pDSName = DirectCast(pFDSName, IDatasetName)
            pDSName.WorkspaceName = pWorkspaceName
            pDSName.Name = strFDataset
            intErrTracker = 4
            Dim pFCName As IFeatureClassName
            pFCName = New FeatureClassName
            pDSName = DirectCast(pFCName, IDatasetName)
            pDSName.Name = strOutputName
            pDSName.WorkspaceName = pWorkspaceName
            intErrTracker = 5
            With pFCName
                .FeatureType = esriFeatureType.esriFTSimple
                .ShapeFieldName = "Shape"
                .ShapeType = pInputFClass1.ShapeType
                If blnOutputGDB = True And Not (strFDataset = "") Then
                    .FeatureDatasetName = pFDSName
                End If
            End With
            intErrTracker = 6
            If blnOutputGDB Then
                Call CGDB.DeleteGDBFeatureClass(Nothing, strWorkspacePath, strOutputName, strFDataset)
            Else
                Call CGDB.DeleteShapefile(Nothing, strOutPath, strOutputName)
            End If
            intErrTracker = 7
            Dim dblTolerance As Double
            dblTolerance = 0
            Dim pITable As ITable
            Dim pClipTable As ITable
            pITable = DirectCast(pInputFClass1, ITable)
            pClipTable = DirectCast(pInputFClass2, ITable)
            ' Unlike in GPClip, an error here gets no special message and is logged like any
            ' other.
            pOutFClass = pGP.Union(pITable, False, pClipTable, False, dblTolerance, pFCName)
            intErrTracker = 8
            Call CGDB.CleanShapes(pOutFClass, blnLogEmpty, False)
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry." & cFunctionName
            m_CLogMessage.LogMessageNew("Leaving")
            GPUnion = pOutFClass
        Catch COMExc As System.Runtime.InteropServices.COMException
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry." & cFunctionName
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString & _
                    ", " & COMExc.Message & ": intErrTracker = " & intErrTracker)
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry." & cFunctionName
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message & _
                        ": intErrTracker = " & intErrTracker)
        End Try
    End Function
    ''' <summary>
    ''' Intersects the two geometries in the requested ResultDimension and simplifies the result
    ''' when that dimension compares above 1. Nothing, empty or reference-less inputs return Nothing
    ''' with blnSucceeded False. The listed geometry errors go to AlterPrecision, and an "Automation
    ''' error" triggers a retry on simplified inputs.
    ''' </summary>
    Public Function IntersectNorbelor(ByRef pGeometry1 As IGeometry, _
                                 ByRef pGeometry2 As IGeometry, _
                                 ByRef ResultDimension As esriGeometryDimension, _
                                 Optional ByRef blnSucceeded As Boolean = False) _
                                 As IGeometry
        'Execute IntersectNorbelor and log whether the function succeeded or not
        On Error GoTo Err_Renamed
        Dim intErrorTracker As Integer
        Dim dblPrecision1, dblPrecision2 As Double
        Dim x As Double
        Dim y As Double
        Dim blnPrecisionTest As Boolean
        intErrorTracker = 1
        IntersectNorbelor = Nothing
        blnPrecisionTest = True
        blnSucceeded = False
        ' blnSucceeded was reset above, so every early exit reports failure.
        If pGeometry1 Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry #1 is nothing. No intersection.")
            Exit Function
        End If
        If pGeometry2 Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry #2 is nothing. No intersection.")
            Exit Function
        End If
        intErrorTracker = 2
        If pGeometry1.IsEmpty = True Then
            m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry #1 is empty. No intersection.")
            Exit Function
        End If
        If pGeometry2.IsEmpty = True Then
            m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry #2 is empty. No intersection.")
            Exit Function
        End If
        intErrorTracker = 3
        If pGeometry1.SpatialReference Is Nothing Or _
           pGeometry2.SpatialReference Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
            m_CLogMessage.LogMessageNew("At least one of the input geometries has no spatial reference, leaving early")
            Exit Function
        End If
        intErrorTracker = 4
        If pGeometry1.SpatialReference.HasXYPrecision = False Or _
            pGeometry2.SpatialReference.HasXYPrecision = False Then
            m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
            m_CLogMessage.LogMessageNew("At least one of the input spatial references has no precision, will try to continue")
            blnPrecisionTest = False
        End If
        intErrorTracker = 5
        If blnPrecisionTest Then
            ' The false origin is read into x and y only to reach the units value; both are
            ' discarded.
            pGeometry1.SpatialReference.GetFalseOriginAndUnits(x, y, dblPrecision1)
            pGeometry2.SpatialReference.GetFalseOriginAndUnits(x, y, dblPrecision2)
        End If
        Dim pTopoOp As ITopologicalOperator
        intErrorTracker = 6
        Dim strOperationType As String = "Intersection"
        ' As in UnionNorbelor, the geometry with the larger units value carries the operator. When
        ' precision is missing, both values stay 0 and pGeometry1 leads.
        If dblPrecision1 >= dblPrecision2 Then
            pTopoOp = DirectCast(pGeometry1, ITopologicalOperator)
            intErrorTracker = 7
            IntersectNorbelor = pTopoOp.Intersect(pGeometry2, ResultDimension)
            intErrorTracker = 8
            If strOperationType = "failed" Then
                m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
                m_CLogMessage.LogMessageNew("Alter precision was unsuccessful OR Intersect failed w/ an automation error.")
                m_CLogMessage.LogMessageNew("Attempt simplifying input geometries (if).")
                ' Simplifying here replaces the caller's pGeometry1 and pGeometry2 with simplified
                ' copies, because both are passed by reference and SimplifyNorbelor swaps the
                ' reference.
                SimplifyNorbelor(pGeometry1)
                SimplifyNorbelor(pGeometry2)
                pTopoOp = DirectCast(pGeometry1, ITopologicalOperator)
                strOperationType = "Intersection"
                IntersectNorbelor = pTopoOp.Intersect(pGeometry2, ResultDimension)
            End If
        Else
            pTopoOp = DirectCast(pGeometry2, ITopologicalOperator)
            intErrorTracker = 9
            IntersectNorbelor = pTopoOp.Intersect(pGeometry1, ResultDimension)
            intErrorTracker = 10
            If strOperationType = "failed" Then
                m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
                m_CLogMessage.LogMessageNew("Alter precision was unsuccessful OR Intersect failed w/ an automation error.")
                m_CLogMessage.LogMessageNew("Attempt simplifying input geometries (else).")
                SimplifyNorbelor(pGeometry1)
                SimplifyNorbelor(pGeometry2)
                pTopoOp = DirectCast(pGeometry2, ITopologicalOperator)
                strOperationType = "Intersection"
                IntersectNorbelor = pTopoOp.Intersect(pGeometry1, ResultDimension)
            End If
        End If
        intErrorTracker = 11
        strOperationType = ""
        If ResultDimension > 1 Then
            'for dim 0 and 1 the geometry can not be invalid
            'only euqal junks of lines and points which jkust appear as one
            SimplifyNorbelor(IntersectNorbelor)
        End If
        ' blnSucceeded is True when an intersection came back, even when a retry ran.
        blnSucceeded = Not IntersectNorbelor Is Nothing
        Exit Function
Err_Renamed:
        Select Case UCase(strOperationType)
            Case "INTERSECTION"
                Select Case Err.Description
                    Case "An unknown error has occurred in the geometry system.", _
                         "The operation cannot be performed on a non-simple geometry.", _
                         "An internal error has occurred in the geometry system.", _
                         "An internal error in Simplify occurred."
                        Call AlterPrecision(strOperationType, pGeometry1, pGeometry2, IntersectNorbelor, 0, ResultDimension, Nothing, Nothing)
                        Resume Next
                    ' Marks the operation "failed" and resumes after the Intersect call that
                    ' raised, which sends control into the simplify retry of whichever branch was
                    ' running.
                    Case "Automation error"
                        strOperationType = "failed"
                        Resume Next
                End Select

                IntersectNorbelor = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: " & Err.Description & ": intErrorTracker = " & _
                                            intErrorTracker)
            Case Else
                IntersectNorbelor = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.IntersectNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: " & Err.Description & ": intErrorTracker = " & _
                                            intErrorTracker)
        End Select
    End Function
    ''' <summary>
    ''' Builds a two-vertex polyline from the line's end points in its spatial reference. A
    ''' zero-length line stays unsimplified, because SimplifyNorbelor keeps the original when its
    ''' result is empty. Any exception returns Nothing.
    ''' </summary>
    Public Function LineToPolyline(ByRef pInLine As ILine) As IPolyline
        Dim intErrTracker As Integer
        Dim pPoint As IPoint
        Dim pGeom As IGeometry
        Dim pPointColl As IPointCollection
        Dim pNewPolyline As IPolyline
        Try
            intErrTracker = 1
            LineToPolyline = Nothing
            pPointColl = New Polyline
            pGeom = pPointColl
            pGeom.SpatialReference = pInLine.SpatialReference
            intErrTracker = 2
            pPoint = pInLine.FromPoint
            pPointColl.AddPoint(pPoint)
            intErrTracker = 3
            pPoint = pInLine.ToPoint
            pPointColl.AddPoint(pPoint)
            intErrTracker = 4
            SimplifyNorbelor(pGeom)
            intErrTracker = 5
            pNewPolyline = DirectCast(pPointColl, IPolyline)
            LineToPolyline = pNewPolyline
        Catch COMExc As System.Runtime.InteropServices.COMException
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry.LineToPolyline"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString & _
                    ", " & COMExc.Message & ": intErrTracker = " & intErrTracker)
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry.LineToPolyline"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message & _
                        ": intErrTracker = " & intErrTracker)
        End Try
    End Function
    ''' <summary>
    ''' Turns a closed path into a one-ring polygon in the path's spatial reference and simplifies
    ''' it. Nothing or open paths return Nothing.
    ''' </summary>
    Public Function PathToPolygon(ByRef pPath As IPath) As IPolygon
        On Error GoTo Err_Renamed
        PathToPolygon = Nothing
        If pPath Is Nothing Then Exit Function
        If pPath.IsClosed = False Then Exit Function
        Dim pPointColl As IPointCollection
        Dim pGeom As IGeometry
        pPointColl = New Polygon
        pGeom = pPointColl
        pGeom.SpatialReference = pPath.SpatialReference
        pPointColl.AddPointCollection(pPath)
        PathToPolygon = pPointColl
        ' Close makes sure the ring ends on its start point before the polygon is simplified.
        PathToPolygon.Close()
        Call SimplifyNorbelor(PathToPolygon)
        Exit Function
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.PathToPolygon"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
    End Function
    ''' <summary>
    ''' Wraps the path as the single part of a new polyline in the path's reference and simplifies
    ''' it. A Nothing path raises and the handler returns Nothing.
    ''' </summary>
    Public Function PathToPolyline(ByRef pPath As IPath) As IPolyline
        On Error GoTo Err_Renamed
        Dim pGeom As IGeometry
        Dim pNewPolyline As IPolyline
        Dim pGeomColl As IGeometryCollection
        pGeomColl = New Polyline
        pGeom = pGeomColl
        pGeom.SpatialReference = pPath.SpatialReference
        pGeomColl.AddGeometry(pPath)
        pNewPolyline = DirectCast(pGeomColl, IPolyline)
        Call SimplifyNorbelor(pNewPolyline)
        PathToPolyline = pNewPolyline
        Exit Function
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.PathToPolyline"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
    End Function
    ''' <summary>
    ''' Returns the fraction of the polyline's length that lies before the vertex nearest pPoint,
    ''' after a vertex has been inserted at pPoint's projection. For the line (0,0)–(10,0) and the
    ''' point (4,3), a vertex is added at (4,0). The end of the first segment is 3 away, nearer than
    ''' the start (5) or the line's end (about 6.71), so the result is 4 / 10 = 0.4.
    ''' </summary>
    Public Function PointPosition(ByRef pPolyline As IPolyline, ByRef pPoint As IPoint) As Double
        On Error GoTo Err_Renamed
        Dim bolRightSide As Boolean
        Dim dblDistAlongCurve As Double
        Dim dblDistBtwnPts As Double
        Dim dblMinDist As Double
        Dim pNewPolyline As IPolyline
        Dim pClone As IClone
        Dim pSegColl As ISegmentCollection
        Dim pSeg As ISegment
        Dim intCount As Integer
        Dim intCount2 As Integer
        Dim intMinSeg As Integer
        pClone = pPolyline
        pNewPolyline = DirectCast(pClone.Clone, IPolyline)
        ' SplitAtPoint works on a clone, so the caller's polyline is not split; the variables it
        ' writes to are overwritten before they are used.
        pNewPolyline.SplitAtPoint(pPoint, True, False, bolRightSide, intCount, intMinSeg)
        pSegColl = pNewPolyline
        pSeg = pSegColl.Segment(0)
        ' The start of the first segment is the first candidate. intMinSeg -1 marks it, and in
        ' that case the distance along is 0.
        dblMinDist = Math.Sqrt((pPoint.X - pSeg.FromPoint.X) ^ 2 + (pPoint.Y - pSeg.FromPoint.Y) ^ 2)
        intMinSeg = -1
        For intCount = 0 To pSegColl.SegmentCount - 1
            pSeg = pSegColl.Segment(intCount)
            dblDistBtwnPts = Math.Sqrt((pPoint.X - pSeg.ToPoint.X) ^ 2 + (pPoint.Y - pSeg.ToPoint.Y) ^ 2)
            If dblDistBtwnPts < dblMinDist Then
                dblMinDist = dblDistBtwnPts
                intMinSeg = intCount
            End If
        Next
        dblDistAlongCurve = 0
        ' The lengths of all segments up to and including the nearest one are summed, which gives
        ' the distance along the line to that segment's end.
        If Not intMinSeg = -1 Then
            For intCount2 = 0 To intMinSeg
                dblDistAlongCurve = dblDistAlongCurve + pSegColl.Segment(intCount2).Length
            Next
        End If
        PointPosition = dblDistAlongCurve / pNewPolyline.Length
        Exit Function
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.PointPosition"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Exit Function
    End Function
    ''' <summary>
    ''' Asks QueryPointAndDistance for ratio output, so the fifth argument, the distance along the
    ''' curve, comes back as a fraction from 0 to 1: the point (4,3) against the line (0,0)–(10,0)
    ''' gives 0.4. On error the value found so far, 0 if none, is returned.
    ''' </summary>
    Public Function PointPositionQPD(ByRef pPolyline As IPolyline, ByRef pPoint As IPoint) As Double
        On Error GoTo Err_Renamed
        Dim bolRightSide As Boolean
        Dim dblDistFromStart As Double
        Dim dblDistAlongCurve As Double
        Dim pPointNearest As IPoint
        pPointNearest = New Point
        pPolyline.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                                        pPoint, True, pPointNearest, dblDistAlongCurve, _
                                        dblDistFromStart, bolRightSide)
        PointPositionQPD = dblDistAlongCurve
        Exit Function
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.PointPositionQPD"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Return dblDistAlongCurve
    End Function
    ''' <summary>
    ''' Rebuilds each ring of a copy of pPolygon, then reassembles and simplifies the polygon. Each
    ''' ring becomes its own simplified polygon. If simplifying that polygon's boundary changes its
    ''' number of paths, every closed boundary path is turned into a polygon and unioned in until
    ''' one path is left, and the merged polygon's points form the new ring; otherwise the ring's
    ''' own points are used. Nothing or empty input returns Nothing, as does any error.
    ''' </summary>
    Public Function RemoveBayAreas(ByRef pPolygon As IPolygon) As IPolygon
        On Error GoTo Err_Renamed

        Dim lngPartCountBoundaryBefore As Integer
        Dim lngPartCountBoundaryAfter As Integer
        Dim intPart As Integer
        Dim lngIndexOfStartPoint As Integer
        Dim pPartTopoPolyBound As IPolyline
        Dim pClone As IClone
        Dim pNewBoundary As IPolyline
        Dim pNewPolygon As IPolygon
        Dim pPathPolygon As IPolygon
        Dim pGCLineBounds As IGeometryCollection
        Dim pGeo As IGeometry
        Dim pGC1 As IGeometryCollection
        Dim pGCOut As IGeometryCollection
        Dim pLine As IPath
        Dim newGeo2 As IPolygon
        Dim pOrigIn As ISpatialReference
        Dim pPC1 As IPointCollection
        Dim pPC2 As IPointCollection
        Dim DCPoly As IPolygon
        Dim pTopoOp1 As ITopologicalOperator

        RemoveBayAreas = Nothing
        DCPoly = Nothing
        If pPolygon Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.RemoveBayAreas"
            m_CLogMessage.LogMessageNew("Input geometry is nothing, leaving early.")
            Exit Function
        End If
        If pPolygon.IsEmpty = True Then
            m_CLogMessage.CallingFunction = "solbeZa.RemoveBayAreas"
            m_CLogMessage.LogMessageNew("Input geometry is empty, leaving early.")
            Exit Function
        End If
        ' The work is done on a clone, so the caller's polygon is not changed.
        pClone = CType(pPolygon, IClone)
        pNewPolygon = CType(pClone.Clone, IPolygon)

        pOrigIn = pNewPolygon.SpatialReference
        pGC1 = pNewPolygon
        pGCOut = New Polygon
        pGeo = pGCOut
        pGeo.SpatialReference = pOrigIn
        For intPart = 0 To pGC1.GeometryCount - 1
            pPC1 = New Polygon
            pGeo = pPC1
            pGeo.SpatialReference = pOrigIn
            pPC1.AddPointCollection(pGC1.Geometry(intPart))
            Me.SimplifyNorbelor(pPC1)
            pTopoOp1 = pPC1
            ' Boundary returns the ring's outline as a polyline; its path count before and after
            ' simplifying is compared.
            pPartTopoPolyBound = pTopoOp1.Boundary
            pGCLineBounds = pPartTopoPolyBound
            lngPartCountBoundaryBefore = pGCLineBounds.GeometryCount
            Me.SimplifyNorbelor(pPartTopoPolyBound)
            pNewBoundary = DirectCast(Me.CloneGeometry(pPartTopoPolyBound), IPolyline)
            pGCLineBounds = DirectCast(pNewBoundary, IGeometryCollection)
            lngPartCountBoundaryAfter = pGCLineBounds.GeometryCount
            If Not (lngPartCountBoundaryBefore = lngPartCountBoundaryAfter) Then
                pGCLineBounds = DirectCast(pNewBoundary, IGeometryCollection)
                newGeo2 = DirectCast(Me.CloneGeometry(pPC1), IPolygon)
                lngIndexOfStartPoint = 0
                ' After a closed path is merged and removed, the index is set to -1 and then
                ' stepped to 0, so the scan restarts from the first remaining path.
                Do While pGCLineBounds.GeometryCount > 1
                    pLine = DirectCast(pGCLineBounds.Geometry(lngIndexOfStartPoint), _
                             IPath)
                    If pLine.IsClosed Then
                        pPathPolygon = PathToPolygon(pLine)
                        pGCLineBounds.RemoveGeometries(lngIndexOfStartPoint, 1)
                        DCPoly = DirectCast(Me.UnionNorbelor(newGeo2, pPathPolygon), IPolygon)
                        lngIndexOfStartPoint = lngIndexOfStartPoint - 1
                        newGeo2 = DirectCast(Me.CloneGeometry(DCPoly), IPolygon)
                        Me.SimplifyNorbelor(pGCLineBounds)
                        lngIndexOfStartPoint = -1
                    End If
                    lngIndexOfStartPoint = lngIndexOfStartPoint + 1
                Loop
                pPC2 = New Ring
                pGeo = pPC2
                pGeo.SpatialReference = pOrigIn
                ' The new ring receives the points of the last merged polygon, DCPoly.
                pPC2.AddPointCollection(DCPoly)
                pGCOut.AddGeometry(pPC2)
            Else
                pPC2 = New Ring
                pGeo = pPC2
                pGeo.SpatialReference = pOrigIn
                pPC2.AddPointCollection(pPC1)
                pGCOut.AddGeometry(pPC2)
            End If
        Next
        pNewPolygon = CType(pGCOut, IPolygon)
        Me.SimplifyNorbelor(pNewPolygon)
        Return pNewPolygon
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.RemoveBayAreas"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Exit Function
    End Function
    ''' <summary>
    ''' Removes dangles from the caller's polyline in place and returns the same variable. Paths
    ''' whose start and end coincide exactly are dropped first. Then, repeatedly and after a
    ''' simplify each time, whenever two paths start at the same point the shorter one is dropped,
    ''' until no two start points match. A single-path polyline is returned untouched.
    ''' </summary>
    Public Function RemoveDangles(ByRef pInputPolyline As IPolyline) As IPolyline
        On Error GoTo Err_Renamed
        m_CLogMessage.CallingFunction = "solbeZa.RemoveDangles"
        m_CLogMessage.LogMessageNew("Entering")
        Dim blnGeometryHasDangle As Boolean = False
        Dim OuterLoopCounter As Integer
        Dim InnerLoopCounter As Integer
        Dim pgeometrycollection As IGeometryCollection
        Dim pPath As IPath
        Dim pPath2 As IPath
        pgeometrycollection = DirectCast(pInputPolyline, IGeometryCollection)
        Dim pPoint2 As IPoint
        Dim pFromPoint As IPoint
        Dim pToPoint As IPoint
        If pgeometrycollection.GeometryCount > 1 Then
            OuterLoopCounter = 0
            ' Removing at the current index and stepping back keeps the scan on the path that
            ' moved into the freed slot.
            Do While OuterLoopCounter < pgeometrycollection.GeometryCount
                pPath = DirectCast(pgeometrycollection.Geometry(OuterLoopCounter), IPath)
                pFromPoint = pPath.FromPoint
                pToPoint = pPath.ToPoint
                If pFromPoint.X = pToPoint.X And pFromPoint.Y = pToPoint.Y Then
                    'this is a closed geometry - NOT necessarily a valid path
                    'and can not be a dangle!
                    pgeometrycollection.RemoveGeometries(OuterLoopCounter, 1)
                    OuterLoopCounter = OuterLoopCounter - 1
                End If
                OuterLoopCounter = OuterLoopCounter + 1
            Loop
5:
            ' Label 5 starts a round. The polyline is simplified and the collection fetched again
            ' because SimplifyNorbelor replaces the object.
            blnGeometryHasDangle = False
            SimplifyNorbelor(pInputPolyline)
            pgeometrycollection = DirectCast(pInputPolyline, IGeometryCollection)
            'if the paths(segments) are ordered such that a from to to point
            'are in direction order - this only tests if the start of the next
            'path/segment is the same as the end point of the last path/segment
            'if the order is such that sometimes FromPoints are common to each
            'other then this won't work
            OuterLoopCounter = 0
            If Not pgeometrycollection.GeometryCount <= 1 Then
                Do While OuterLoopCounter < pgeometrycollection.GeometryCount
                    pPath = DirectCast(pgeometrycollection.Geometry(OuterLoopCounter), IPath)
                    pFromPoint = pPath.FromPoint
                    InnerLoopCounter = OuterLoopCounter + 1
                    Do While InnerLoopCounter < pgeometrycollection.GeometryCount
                        'see if any other starting points equal this one
                        'if found one then OuterLoopCounter path is enclosed in a dangle
                        pPath2 = DirectCast(pgeometrycollection.Geometry(InnerLoopCounter), IPath)
                        pPoint2 = pPath2.FromPoint
                        If pFromPoint.X = pPoint2.X And pFromPoint.Y = pPoint2.Y Then
                            Debug.WriteLine("found one")
                            ' mark this path (geometrycollcetion index iOuter for deletion break
                            If pPath.Length < pPath2.Length Then
                                Debug.WriteLine("remove 1")
                                pgeometrycollection.RemoveGeometries(OuterLoopCounter, 1)
                                blnGeometryHasDangle = True
                                Exit Do
                            Else
                                Debug.WriteLine("remove 2")
                                pgeometrycollection.RemoveGeometries(InnerLoopCounter, 1)
                                blnGeometryHasDangle = True
                                Exit Do
                            End If
                        End If
                        InnerLoopCounter = InnerLoopCounter + 1
                    Loop
                    If blnGeometryHasDangle = True Then Exit Do
                    OuterLoopCounter = OuterLoopCounter + 1
                Loop
            End If
            If blnGeometryHasDangle = True Then GoTo 5
        End If
        RemoveDangles = pInputPolyline
        m_CLogMessage.CallingFunction = "solbeZa.RemoveDangles"
        m_CLogMessage.LogMessageNew("Leaving")
        Exit Function
Err_Renamed:
        'trap for errors HERE
        m_CLogMessage.CallingFunction = "solbeZa.RemoveDangles"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Exit Function
    End Function
    ''' <summary>
    ''' Returns the side flag that HitTest reports for pQueryPoint against the polyline's boundary.
    ''' The flag is relative to the polyline's direction, so reversing the line flips the answer.
    ''' Errors return False.
    ''' </summary>
    Public Function RightSideTest(ByRef pQueryPoint As IPoint, ByRef pPolyline As IPolyline) As Boolean
        On Error GoTo Err_Renamed
        'tests a point, along with is direction to find out if it lies on the right side of the polyline or not
        Dim bolIsRightSide As Boolean
        Dim dblDistance As Double
        Dim lngPartIndex As Integer
        Dim lngSegmentIndex As Integer
        Dim pPoint As IPoint
        pPoint = New Point
        Dim pHitTest1 As IHitTest
        pHitTest1 = DirectCast(pPolyline, IHitTest)
        pHitTest1.HitTest(pQueryPoint, -1, esriGeometryHitPartType.esriGeometryPartBoundary, _
                         pPoint, dblDistance, lngPartIndex, lngSegmentIndex, _
                         bolIsRightSide)
        RightSideTest = bolIsRightSide
        Exit Function
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.RightSideTest"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Return False
    End Function
    ''' <summary>
    ''' Wraps the ring as the only part of a new polygon in the ring's reference and simplifies it.
    ''' There is no handler, so a Nothing ring raises to the caller.
    ''' </summary>
    Public Function RingToPolygon(ByRef pRing As IRing) As IPolygon
        ' Creates a simple polygon from a given ring
        'if the input ring has no geometry then a polygon with no geometry will be returned
        Dim pPolygon As IGeometry
        Dim pGeometryColl As IGeometryCollection
        pGeometryColl = New Polygon
        pPolygon = pGeometryColl
        pPolygon.SpatialReference = pRing.SpatialReference
        pGeometryColl.AddGeometry(pRing)
        Call SimplifyNorbelor(pPolygon)
        RingToPolygon = pPolygon
    End Function
    ''' <summary>
    ''' Simplifies a snapped clone of pInputGeometry and swaps that clone into the caller's ByRef
    ''' variable only when it is not empty, so callers never receive an emptied geometry from here.
    ''' blnSucceeded reports a swap and blnCreatedEmpty reports that simplification emptied the
    ''' clone; both are reset on entry. Only points, multipoints, polylines and polygons are
    ''' simplified; other types, empty input and reference-less input leave the variable unchanged.
    ''' </summary>
    Public Sub SimplifyNorbelor(ByRef pInputGeometry As IGeometry, _
                           Optional ByRef blnForceSimplify As Boolean = False, _
                           Optional ByRef blnSucceeded As Boolean = False, _
                           Optional ByRef blnCreatedEmpty As Boolean = False, _
                           Optional ByVal blnLogEmpty As Boolean = True) 'replace when using simplify with polyline input
        '(1)use IsKnownSimple property and (2)a try more explicit  calls of alter precision then (3) simplify then (4) BOTH to
        'simplify geometries with invalid parts (esnures valid topology)
        '   as recommended by ESRI though simplify* alone should create valid geometry
        'errors in simplify are caught here and the geometries are modified by explicity calling alterprecision, simplify and then alterprecision
        'OTHERWISE THE CALLING ROUTINE FAILES AFTER CREATING A NON-SIMPLE OUTPUT(eg.from a non simple input)
        '(5) checks if the geomerty is empty and if so discards it (performance enhancement)
        'blnForceSimply used to be default, but was used only a for points - has been replaced with simplify

        On Error GoTo Err_Renamed
        Dim intErrTracker As Integer
        Dim strErrorMessage As String
        intErrTracker = 1
        ' Resetting the flags first means every early exit reports neither success nor an emptied
        ' result.
        blnSucceeded = False
        blnCreatedEmpty = False
        If pInputGeometry Is Nothing Then
            m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry is nothing, leaving early.")
            Exit Sub
        End If
        intErrTracker = 2


        Select Case pInputGeometry.GeometryType
            Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint, esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryPolyline
                intErrTracker = 3
            ' Line segments leave without a log entry or any flag set.
            Case esriGeometryType.esriGeometryLine
                intErrTracker = 4
                'EXIT in this case becasue we have some inoput of strsight line type that is to be simplified
                'maybe this wasn't a good idea in all cases - so I'm adding this logic to monitor is and if it happens
                'we'll review it  - ev.g., if this happens we shouldn not try to simplify a  linear ring (closed polyline)
                Exit Sub
            Case Else
                intErrTracker = 5
                m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: Called w/ GeometryType: " & pInputGeometry.GeometryType & " can not perform Topological Operations")
                Exit Sub
        End Select
        intErrTracker = 6
        If pInputGeometry.IsEmpty = True Then
            intErrTracker = 7
            m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry is empty, leaving early.")
            Exit Sub
        End If
        If pInputGeometry.SpatialReference Is Nothing Then
            intErrTracker = 8
            m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
            m_CLogMessage.LogMessageNew("Input geometry has no spatial reference, leaving early")
            Exit Sub
        End If
        If pInputGeometry.SpatialReference.HasXYPrecision = False Then
            intErrTracker = 9
        End If
        intErrTracker = 10
        Dim pGeometry As IGeometry
        ' The clone is snapped and simplified so the caller's geometry stays as it was until the
        ' swap below.
        pGeometry = CloneGeometry(pInputGeometry)

        pGeometry.SnapToSpatialReference()

        intErrTracker = 11
        Dim pNewTopoOp As ITopologicalOperator2
        Dim strOperationType As String
        strOperationType = "Simplify"
        pNewTopoOp = DirectCast(pGeometry, ITopologicalOperator2)
        pNewTopoOp.IsKnownSimple = False
        'if the geometry is already simple then we'll find out quickly
        'here in the operation that follows is redundant when the geometry is simple
        'and very convenient when it is NOT simple. Taking this one more step to
        'allow the geometry to be flagged as NOT simple before performing SImply is a
        'good way to gaurantee that we are gettin tghe best results for made the input geometry non-simple
        'then making that flag false when it is actually UNknown
        strOperationType = "Simplify"
        If blnForceSimplify Then
            intErrTracker = 12
            pNewTopoOp.Simplify()
        Else
            intErrTracker = 13
            pNewTopoOp.Simplify()
        End If
        intErrTracker = 14
        strOperationType = ""
        ' An emptied clone is discarded and the caller keeps the unsimplified input. blnLogEmpty
        ' False suppresses only the log line, not this outcome.
        If pGeometry.IsEmpty = True Then
            'simplify(even on a line) can make a simple line empty
            'e.g., when all the parts together have zero length
            intErrTracker = 15
            If blnLogEmpty = True Then
                m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
                strErrorMessage = "Either simplify made the geometry empty OR alterprecision returned an empty geometry. Returning original geometry w/o simplifying."
                m_CLogMessage.LogMessageNew("Error: " & strErrorMessage)
            End If
            blnCreatedEmpty = True
        Else
            intErrTracker = 16
            pInputGeometry = pGeometry
            blnSucceeded = True
        End If
        intErrTracker = 17
        Exit Sub
Err_Renamed:
        'trap for errors HERE
        m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
        m_CLogMessage.LogMessageNew("Error at line " & intErrTracker)
        Select Case UCase(strOperationType)
            Case "SIMPLIFY"
                Select Case Err.Description
                    Case "An unknown error has occurred in the geometry system.", _
                         "The operation cannot be performed on a non-simple geometry.", _
                         "An internal error has occurred in the geometry system.", _
                         "An internal error in Simplify occurred."
                        ' The listed errors rebuild the clone from the caller's geometry, snap it,
                        ' pass it to AlterPrecision and resume after the Simplify that raised, so
                        ' the emptiness check then decides whether this clone replaces the
                        ' caller's geometry. Any other error leaves the caller's geometry
                        ' unchanged.
                        pGeometry = CloneGeometry(pInputGeometry)
                        pGeometry.SnapToSpatialReference()
                        m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
                        m_CLogMessage.LogMessageNew("Simplify error: " & Err.Description)
                        Call AlterPrecision(strOperationType, pGeometry, Nothing, Nothing, 0, Nothing, Nothing, Nothing)
                        Resume Next
                End Select
                m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
                m_CLogMessage.LogMessageNew("Case 'SIMPLIFY' Error: " & Err.Description)
            Case Else
                m_CLogMessage.CallingFunction = "solbeZa.SimplifyNorbelor"
                m_CLogMessage.LogMessageNew("Case 'Else' Error: " & Err.Description)
        End Select
    End Sub
    ''' <summary>
    ''' Returns the point on pPolyline nearest pInPoint. A point already touching the line is
    ''' returned as a snapped copy; otherwise the candidates are the perpendicular feet on the
    ''' line's segments plus all of its vertices, and the nearest wins. dblDistance and dblAlong are
    ''' filled only when the caller passes a value other than -9999: the straight distance to the
    ''' result (0 when the input already touched the line) and the fraction of the line's length
    ''' before the result.
    ''' </summary>
    Public Function SnapPointToPolyline(ByRef pPolyline As IPolyline, _
                                        ByRef pInPoint As IPoint, _
                                        Optional ByRef dblDistance As Double = -9999, _
                                        Optional ByRef dblAlong As Double = -9999) As IPoint
        On Error GoTo Err_Renamed
        'returns the nearest point on a polyline to the input point provided
        'optionally returns the distance from the input point to the nearest point
        'and/or it distance along the polyline up to the the point
        Dim bolDisjoint As Boolean
        Dim coll1 As Collection
        Dim coll2 As Collection
        Dim dblFromPointX As Double
        Dim dblFromPointY As Double
        Dim dblToPointX As Double
        Dim dblToPointY As Double
        Dim dblDotProduct As Double
        Dim dblSpatialLength As Double
        Dim dblLineCalibration As Double
        Dim dblInPointXOriginal As Double
        Dim dblInPointYOriginal As Double
        Dim dblPointXProjected As Double
        Dim dblPointYProjected As Double
        Dim dblDistBtwnPts As Double
        Dim dblDistBtwnOrignX As Double
        Dim dblDistBtwnOrignY As Double
        Dim intMaxRing As Integer
        Dim intPointLoop As Integer
        Dim intSnapCount As Integer
        Dim dblTotalDist As Double
        Dim dblMinDist As Double
        Dim pPoint As IPoint
        Dim pTestPoint As IPoint
        Dim pClone As IClone
        Dim pGeometry As IGeometry
        Dim pPolyline1 As IPolyline
        Dim pPolyline2 As IPolyline
        Dim pPointColl As IPointCollection
        Dim pRelOp As IRelationalOperator
        Dim pSeg As ISegment
        Dim pSegColl As ISegmentCollection
        Dim pSegColl2 As ISegmentCollection

        pClone = DirectCast(pPolyline, IClone)
        pPolyline1 = DirectCast(pClone.Clone, IPolyline)
        pPolyline1.SnapToSpatialReference()

        SimplifyNorbelor(pPolyline1)

        pClone = DirectCast(pInPoint, IClone)
        pPoint = DirectCast(pClone.Clone, IPoint)
        pPoint.SnapToSpatialReference()
        dblInPointXOriginal = pPoint.X
        dblInPointYOriginal = pPoint.Y

        bolDisjoint = False
        pRelOp = DirectCast(pPolyline1, IRelationalOperator)
        ' bolDisjoint is set True here, when the input is not disjoint from the line, and later
        ' makes the reported distance 0.
        If pRelOp.Disjoint(pPoint) = False Then
            'point is on the polyline
            pTestPoint = New Point
            With pTestPoint
                .SpatialReference = pPolyline1.SpatialReference
                .X = pPoint.X
                .Y = pPoint.Y
            End With
            bolDisjoint = True
        Else
            pPointColl = DirectCast(pPolyline1, IPointCollection)
            dblTotalDist = 0
            coll1 = New Collection
            coll2 = New Collection
            'treats a closed geometry(2 nodes are both the same point) as a LinearRing
            'and handles the FIRST segments SPECIALLY
            '...The first segment is typically is ignored (ths isn't a problem in non-closed geometries
            'because the first point IS considered in the loop. This is because segments connect this point
            'to the fird point of the 2nd segemnt. When we have a closed geometry this is not the case.
            If pPointColl.PointCount = 2 Then
                With pPointColl
                    dblFromPointX = .Point(0).X
                    dblFromPointY = .Point(0).Y
                    dblToPointX = .Point(1).X
                    dblToPointY = .Point(1).Y
                    'creates a line segment from the vertex pointssent to a perpindiuclar line to it that passes through the  infoiont
                    'and returns the point of htat perpindivuar line that intersects the segment
                    dblSpatialLength = Math.Sqrt((dblToPointX - dblFromPointX) ^ 2 + (dblToPointY - dblFromPointY) ^ 2)
                    ' For a two-vertex line the input is projected onto the infinite line through
                    ' both vertices: the dot product divided by the length gives the distance
                    ' along, and dividing again by the length gives the fraction. With vertices
                    ' (0,0) and (10,0) and the input (4,3), the length is 10, the dot product 40,
                    ' the calibration 4 and the projection (4,0).
                    dblDotProduct = ((dblToPointX - dblFromPointX) * (dblInPointXOriginal - dblFromPointX)) + _
                                    ((dblToPointY - dblFromPointY) * (dblInPointYOriginal - dblFromPointY))
                    dblLineCalibration = dblDotProduct / dblSpatialLength

                    'Calculate the coordinates of the point on the line segment that intercsects the perp line thtu the input point
                    dblPointXProjected = dblFromPointX + (dblToPointX - dblFromPointX) * (dblLineCalibration / dblSpatialLength)
                    dblPointYProjected = dblFromPointY + (dblToPointY - dblFromPointY) * (dblLineCalibration / dblSpatialLength)


                    'create a pint from these coordinates
                    pPoint = New Point
                    With pPoint
                        .SpatialReference = pPolyline1.SpatialReference
                        .X = dblPointXProjected
                        .Y = dblPointYProjected
                        .SnapToSpatialReference()
                    End With
                    ' When the snapped projection touches the line it is taken as the answer at
                    ' label 1. Otherwise, for example when it lies past an end of the segment,
                    ' only the two vertices are tried below.
                    If pRelOp.Disjoint(pPoint) = False Then
                        'this is only true if the point on the vertex of the 
                        '2 point segment is, in fact, on the line segment. so
                        'ay ass it lies ON the polyline and proceed
                        ' only true when snapped
                        GoTo 1
                    End If

                End With
            Else
                intMaxRing = pPointColl.PointCount - 2
                For intPointLoop = 0 To intMaxRing
                    With pPointColl
                        dblFromPointX = .Point(intPointLoop).X
                        dblFromPointY = .Point(intPointLoop).Y
                        dblToPointX = .Point(intPointLoop + 1).X
                        dblToPointY = .Point(intPointLoop + 1).Y
                        ' dblDotProduct is negative when the foot falls before the segment's
                        ' start, and dblDistBtwnOrignX is negative when it falls past the end;
                        ' both cases, and zero-length segments, add no candidate. For the segment
                        ' (0,0)–(10,0) and the input (12,1), the second value is (−10)·2 = −20, so
                        ' the end vertex (10,0), about 2.24 away, is found by the vertex loop
                        ' instead.
                        dblDotProduct = ((dblToPointX - dblFromPointX) * (dblInPointXOriginal - dblFromPointX)) + _
                                        ((dblToPointY - dblFromPointY) * (dblInPointYOriginal - dblFromPointY))
                        dblDistBtwnOrignX = ((dblFromPointX - dblToPointX) * (dblInPointXOriginal - dblToPointX)) + _
                                            ((dblFromPointY - dblToPointY) * (dblInPointYOriginal - dblToPointY))
                        dblSpatialLength = ((dblToPointX - dblFromPointX) ^ 2) + _
                                           ((dblToPointY - dblFromPointY) ^ 2)
                        If dblDotProduct < 0 Or dblDistBtwnOrignX < 0 Then
                        ElseIf dblSpatialLength = 0 Then
                        Else
                            dblPointXProjected = dblFromPointX + (dblToPointX - dblFromPointX) * (dblDotProduct / dblSpatialLength)
                            dblPointYProjected = dblFromPointY + (dblToPointY - dblFromPointY) * (dblDotProduct / dblSpatialLength)
                            dblDistBtwnPts = Math.Sqrt(((dblInPointXOriginal - dblPointXProjected) ^ 2) + _
                                (dblInPointYOriginal - dblPointYProjected) ^ 2)
                            coll1.Add(dblDistBtwnPts)
                            pPoint = New Point
                            With pPoint
                                .SpatialReference = pPolyline1.SpatialReference
                                .X = dblPointXProjected
                                .Y = dblPointYProjected
                                .SnapToSpatialReference()
                            End With
                            coll2.Add(pPoint)
                        End If
                    End With
                Next
            End If
            ' Every vertex is a candidate, which covers inputs whose nearest place on the line is
            ' a vertex. The two collections stay paired: item n of coll1 is the distance to item n
            ' of coll2.
            intMaxRing = pPointColl.PointCount - 1
            For intPointLoop = 0 To intMaxRing
                pPoint = New Point

                pPoint = pPointColl.Point(intPointLoop)
                pPoint.SnapToSpatialReference()
                coll2.Add(pPoint)
                dblDistBtwnOrignX = pPoint.X
                dblDistBtwnOrignY = pPoint.Y
                dblDistBtwnPts = Math.Sqrt(((dblInPointXOriginal - dblDistBtwnOrignX) ^ 2) + _
                    ((dblInPointYOriginal - dblDistBtwnOrignY) ^ 2))
                coll1.Add(dblDistBtwnPts)
            Next
            ' Strict less-than keeps the first of equal distances; the collections are numbered
            ' from 1.
            intSnapCount = coll2.Count
            dblMinDist = coll1(1)
            pPoint = coll2(1)
            If intSnapCount > 1 Then
                For intPointLoop = 2 To intSnapCount
                    dblDistBtwnPts = coll1(intPointLoop)
                    If dblDistBtwnPts < dblMinDist Then
                        dblMinDist = dblDistBtwnPts
                        pPoint = coll2(intPointLoop)
                    End If
                Next
            End If
        End If
1:
        ' The result is a fresh snapped point in the simplified line's reference, so none of the
        ' caller's objects is handed back.
        pTestPoint = New Point
        With pTestPoint
            .SpatialReference = pPolyline1.SpatialReference
            .X = pPoint.X
            .Y = pPoint.Y
        End With
        pTestPoint.SnapToSpatialReference()
        If dblDistance <> -9999 Then
            If bolDisjoint Then
                dblDistance = 0
            Else
                dblDistance = Math.Sqrt(((dblInPointXOriginal - pTestPoint.X) ^ 2) + _
                                        ((dblInPointYOriginal - pTestPoint.Y) ^ 2))
            End If
        End If
        ' The along-line distance walks the segments of a fresh simplified copy. It adds whole
        ' segments that miss the result and, for the first segment touching it, the distance from
        ' that segment's start. For the line (0,0)–(10,0)–(10,10) and the result (10,4), that is
        ' 10 + 4 = 14 of 20, so 0.7.
        If dblAlong <> -9999 Then
            dblAlong = 0
            pClone = DirectCast(pPolyline, IClone)
            pPolyline1 = DirectCast(pClone.Clone, IPolyline)
            pPolyline1.SnapToSpatialReference()
            SimplifyNorbelor(pPolyline1)
            pSegColl = DirectCast(pPolyline1, ISegmentCollection)
            For intPointLoop = 0 To pSegColl.SegmentCount - 1
                pPolyline2 = New Polyline
                pGeometry = pPolyline2
                pGeometry.SpatialReference = pPolyline1.SpatialReference
                pSeg = pSegColl.Segment(intPointLoop)
                pSegColl2 = DirectCast(pPolyline2, ISegmentCollection)
                pSegColl2.AddSegment(pSeg)
                pRelOp = DirectCast(pPolyline2, IRelationalOperator)
                If pRelOp.Disjoint(pTestPoint) Then
                    dblAlong = dblAlong + pSeg.Length
                Else
                    dblAlong = dblAlong + (Math.Sqrt(((pSeg.FromPoint.X - pTestPoint.X) ^ 2) + _
                                                     ((pSeg.FromPoint.Y - pTestPoint.Y) ^ 2)))
                    Exit For
                End If
            Next
            dblAlong = dblAlong / pPolyline1.Length

        End If
        pClone = Nothing
        pPolyline1 = Nothing
        pPoint = Nothing
        coll1 = Nothing
        coll2 = Nothing
        pPointColl = Nothing
        pSegColl = Nothing
        pSegColl2 = Nothing
        pPolyline2 = Nothing
        pSeg = Nothing
        pGeometry = Nothing
        SnapPointToPolyline = pTestPoint
        Exit Function
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.SnapPointToPolyline"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Return pTestPoint
    End Function
    ''' <summary>
    ''' Returns the parts of either geometry not shared by the other, simplified. Nothing or empty
    ''' inputs give Nothing, a missing spatial reference gives Nothing with a log entry, and the
    ''' listed geometry errors go to AlterPrecision.
    ''' </summary>
    Public Function SymmetricDiffNorbelor(ByRef pGeometry1 As IGeometry, ByRef pGeometry2 As IGeometry) As IGeometry
        'unioining two polygons should result in a polygon an combining them as two polylines should results in a polyline
        On Error GoTo Err_Renamed
        Dim strOperationType As String

        Dim pTopoOp1 As ITopologicalOperator2
        Dim intErrTracker As Integer
        SymmetricDiffNorbelor = Nothing
        intErrTracker = 1
        If pGeometry1 Is Nothing = False And pGeometry2 Is Nothing = False Then
            If pGeometry1.IsEmpty = False And pGeometry2.IsEmpty = False Then
                intErrTracker = 2
                If pGeometry1.SpatialReference Is Nothing Or _
                     pGeometry2.SpatialReference Is Nothing Then
                    m_CLogMessage.CallingFunction = "solbeZa.SymmetricDiffNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries has no spatial reference, leaving early")
                    Exit Function
                End If
                intErrTracker = 3
                If pGeometry1.SpatialReference.HasXYPrecision = False Or _
                     pGeometry2.SpatialReference.HasXYPrecision = False Then
                    m_CLogMessage.CallingFunction = "solbeZa.SymmetricDiffNorbelor"
                    m_CLogMessage.LogMessageNew("At least one of the input geometries' spatial reference have no precision, will try to continue")
                End If
                intErrTracker = 4
                strOperationType = "SymmetricDiff"
                pTopoOp1 = DirectCast(pGeometry1, ITopologicalOperator2)
                SymmetricDiffNorbelor = pTopoOp1.SymmetricDifference(pGeometry2)
                intErrTracker = 5
                If strOperationType = "failed" Then
                    SimplifyNorbelor(pGeometry1)
                    SimplifyNorbelor(pGeometry2)
                    pTopoOp1 = DirectCast(pGeometry1, ITopologicalOperator2)
                    strOperationType = "SymmetricDiff"
                    SymmetricDiffNorbelor = pTopoOp1.SymmetricDifference(pGeometry2)
                End If
                strOperationType = ""
            End If
        End If
        intErrTracker = 6
        ' A Nothing result from a skipped operation is passed here too; SimplifyNorbelor only logs
        ' it.
        SimplifyNorbelor(SymmetricDiffNorbelor)
        intErrTracker = 7
        Exit Function
Err_Renamed:
        Select Case UCase(strOperationType)
            Case "SYMMETRICDIFF"
                Select Case Err.Description
                    Case "An unknown error has occurred in the geometry system.", _
                         "The operation cannot be performed on a non-simple geometry.", _
                         "An internal error has occurred in the geometry system.", _
                         "An internal error in Simplify occurred."
                        Call AlterPrecision(strOperationType, pGeometry1, pGeometry2, SymmetricDiffNorbelor, 0, Nothing, Nothing, Nothing)
                        Resume Next
                End Select
                SymmetricDiffNorbelor = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.SymmetricDiffNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description & ": intErrTracker = " & _
                                            intErrTracker)
            Case Else
                SymmetricDiffNorbelor = Nothing
                m_CLogMessage.CallingFunction = "solbeZa.SymmetricDiffNorbelor"
                m_CLogMessage.LogMessageNew("Error: " & Err.Description & ": intErrTracker = " & _
                                            intErrTracker)
        End Select
    End Function
    ''' <summary>
    ''' Unions two geometries of the same type on clones and simplifies the result, so the caller's
    ''' variables are not changed. When one input is Nothing or empty, the other is returned as a
    ''' clone; when both are Nothing, Nothing is returned. Type mismatches, unsupported types and
    ''' missing references return Nothing with a log entry. Up to three attempts are made when the
    ''' handler reports "failed".
    ''' </summary>
    Public Function UnionNorbelor(ByRef pInputGeometry1 As IGeometry, _
                             ByRef pInputGeometry2 As IGeometry) _
                             As IGeometry
        On Error GoTo Err_Renamed
        Dim CSpatialRef As New CSpatialRef(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
        'measurement dimensions are product of spaitbal length and other dimensions.
        ' testing just the spatial dimension while allowing for attribute
        Dim dblPrecision1 As Double, dblPrecision2 As Double
        Dim x As Double, intErrorTracker As Integer
        Dim pGeometry1 As IGeometry, pGeometry2 As IGeometry
        Dim pTopoOp As ITopologicalOperator
        Dim bolPrecisionTest As Boolean
        Dim strOperationType As String
        UnionNorbelor = Nothing
        intErrorTracker = 1
        strOperationType = ""
        bolPrecisionTest = True
        intErrorTracker = 2
        ' Returning a clone of the other input lets callers start a running union from Nothing, as
        ' ConstructUnionNorbelor2 and ConstructUnionBag do.
        If pInputGeometry1 Is Nothing Then
            If pInputGeometry2 Is Nothing Then
                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("Both input geometries are nothing")
                UnionNorbelor = Nothing
                Exit Function
            Else
                UnionNorbelor = CloneGeometry(pInputGeometry2)
                Exit Function
            End If
        ElseIf pInputGeometry2 Is Nothing Then
            UnionNorbelor = CloneGeometry(pInputGeometry1)
            Exit Function
        Else
            intErrorTracker = 3
            Select Case pInputGeometry1.GeometryType
                Case esriGeometryType.esriGeometryPoint, _
                     esriGeometryType.esriGeometryMultipoint, _
                     esriGeometryType.esriGeometryPolyline, _
                     esriGeometryType.esriGeometryPolygon
                    'do nothing
                Case Else
                    m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                    m_CLogMessage.LogMessageNew("ERROR: Called w/ GeometryType: " & pInputGeometry1.GeometryType & " can not perform Topological Operations")
                    UnionNorbelor = Nothing
                    Exit Function
            End Select
            intErrorTracker = 4
            Select Case pInputGeometry2.GeometryType
                Case esriGeometryType.esriGeometryPoint, _
                     esriGeometryType.esriGeometryMultipoint, _
                     esriGeometryType.esriGeometryPolyline, _
                     esriGeometryType.esriGeometryPolygon
                    'do nothing
                Case Else
                    m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                    m_CLogMessage.LogMessageNew("ERROR: Called w/ GeometryType: " & pInputGeometry2.GeometryType & " can not perform Topological Operations")
                    UnionNorbelor = Nothing
                    Exit Function
            End Select
            intErrorTracker = 5
            If Not pInputGeometry1.GeometryType = pInputGeometry2.GeometryType Then
                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: Can not Union GeometryType: " & pInputGeometry1.GeometryType & _
                                            " with GeometryType: " & pInputGeometry2.GeometryType)
                UnionNorbelor = Nothing
                Exit Function
            End If
            intErrorTracker = 6
            pGeometry1 = CloneGeometry(pInputGeometry1)
            pGeometry2 = CloneGeometry(pInputGeometry2)
            intErrorTracker = 7
            If pGeometry1.SpatialReference Is Nothing Or _
               pGeometry2.SpatialReference Is Nothing Then
                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("At least one of the input geometries has no spatial reference, leaving early")
                UnionNorbelor = Nothing
                Exit Function
            End If
            If pGeometry1.SpatialReference.HasXYPrecision = False Or _
                pGeometry2.SpatialReference.HasXYPrecision = False Then
                'don't need to exist here but for now its a good place to troubleshoot
                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("At least one of the input geometries' spatial reference have no precision, will try to continue")
                bolPrecisionTest = False
            End If
            intErrorTracker = 8
            ' Emptiness is tested on the caller's inputs after the clones are made. Two empty
            ' inputs give a new empty Polygon carrying a copy of the first reference, whatever the
            ' input type.
            If pInputGeometry1.IsEmpty = True Then
                If pInputGeometry2.IsEmpty = True Then
                    UnionNorbelor = New Polygon
                    UnionNorbelor.SpatialReference = CSpatialRef.CloneSpatialRef(pInputGeometry1.SpatialReference)
                    Exit Function
                Else
                    UnionNorbelor = CloneGeometry(pInputGeometry2)
                    Exit Function
                End If
            ElseIf pInputGeometry2.IsEmpty = True Then
                UnionNorbelor = CloneGeometry(pInputGeometry1)
                Exit Function
            End If
            intErrorTracker = 9
            ' Without precision on both sides the units stay 0, so the first geometry carries the
            ' operator.
            If bolPrecisionTest = True Then
                pGeometry1.SpatialReference _
                     .GetFalseOriginAndUnits(x, x, dblPrecision1)
                pGeometry2.SpatialReference _
                    .GetFalseOriginAndUnits(x, x, dblPrecision2)
            End If
            intErrorTracker = 10
            strOperationType = m_strUnion
            ' The geometry whose reference has the larger units value carries the Union call, and
            ' the first one does on a tie. With units 1000 against 100, pGeometry1's operator
            ' unions pGeometry2.
            If dblPrecision1 >= dblPrecision2 Then
                intErrorTracker = 11
                pTopoOp = DirectCast(pGeometry1, ITopologicalOperator)
                UnionNorbelor = pTopoOp.Union(pGeometry2)
                ' The second attempt simplifies both clones and keeps the same order. The third,
                ' if the result is still "failed", swaps which geometry carries the operator
                ' without simplifying again.
                If strOperationType = "failed" Then
                    'start over and simplify and union in same order of input as before simplify
                    intErrorTracker = 12
                    m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                    m_CLogMessage.LogMessageNew("Attempt 2, 1")
                    SimplifyNorbelor(pGeometry1)
                    SimplifyNorbelor(pGeometry2)
                    strOperationType = m_strUnion
                    pTopoOp = DirectCast(pGeometry1, ITopologicalOperator)
                    UnionNorbelor = pTopoOp.Union(pGeometry2)
                End If
                If strOperationType = "failed" Then
                    intErrorTracker = 13
                    'start over and simplify and union in order of input first 
                    'for up to now a the success/failure seems independet of order sources
                    m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                    m_CLogMessage.LogMessageNew("Attempt 3, 1")
                    strOperationType = m_strUnion
                    pTopoOp = DirectCast(pGeometry2, ITopologicalOperator)
                    UnionNorbelor = pTopoOp.Union(pGeometry1)
                End If
            Else
                intErrorTracker = 14
                pTopoOp = DirectCast(pGeometry2, ITopologicalOperator)
                UnionNorbelor = pTopoOp.Union(pGeometry1)
                If strOperationType = "failed" Then
                    'start over and simplify and union in same order of input as before simplify
                    intErrorTracker = 15
                    m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                    m_CLogMessage.LogMessageNew("Attempt 2, 2")
                    SimplifyNorbelor(pGeometry1)
                    SimplifyNorbelor(pGeometry2)
                    strOperationType = m_strUnion
                    pTopoOp = DirectCast(pGeometry2, ITopologicalOperator)
                    UnionNorbelor = pTopoOp.Union(pGeometry1)
                End If
                If strOperationType = "failed" Then
                    intErrorTracker = 16
                    m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                    m_CLogMessage.LogMessageNew("Attempt 3, 2")
                    strOperationType = m_strUnion
                    pTopoOp = DirectCast(pGeometry1, ITopologicalOperator)
                    UnionNorbelor = pTopoOp.Union(pGeometry2)
                End If
            End If
            intErrorTracker = 17
            ' After three failures the result is not simplified and is returned as the last
            ' attempt left it.
            If strOperationType = "failed" Then
                strOperationType = ""
                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("ERROR: Was NOT able to create the union")
            Else
                strOperationType = ""
                SimplifyNorbelor(UnionNorbelor)
            End If
        End If
        Exit Function
Err_Renamed:
        Select Case UCase(strOperationType)
            Case "UNION"
                ' Unlike in the other methods, an "Automation error" here also goes to
                ' AlterPrecision before resuming after the Union call that raised.
                Select Case Err.Description
                    Case "An unknown error has occurred in the geometry system.", _
                         "The operation cannot be performed on a non-simple geometry.", _
                         "An internal error has occurred in the geometry system.", _
                         "An internal error in Simplify occurred.", _
                         "Automation error"
                        Call AlterPrecision(strOperationType, pGeometry1, pGeometry2, UnionNorbelor, 0, Nothing, Nothing, Nothing)
                        Resume Next
                End Select
                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("Case 'UNION' ERROR: " & Err.Description & ": intErrorTracker = " & intErrorTracker)
            Case Else
                m_CLogMessage.CallingFunction = "solbeZa.UnionNorbelor"
                m_CLogMessage.LogMessageNew("Case 'Else' ERROR: " & Err.Description & ": intErrorTracker = " & intErrorTracker)
        End Select
    End Function
    ''' <summary>
    ''' Finds a point shared by two polylines after copies of both have been passed to ProjectVector
    ''' with a copy of pMasterSpatialRef. The first vertex of the first copy that lies on the second
    ''' copy or within the tolerance of it wins. Next the same search runs from the second copy's
    ''' vertices against the first. As a last resort, the first point of their 0-dimensional
    ''' intersection is returned. Errors, including an intersection of Nothing, return Nothing.
    ''' </summary>
    Public Function VertexIntersectNorbelor(ByRef pApp As IApplication, _
                                       ByRef pPolyline1 As IPolyline, _
                                       ByRef pPolyLine2 As IPolyline, _
                                       ByRef pMasterSpatialRef As ISpatialReference) _
                                       As IPoint
        On Error GoTo Err_Renamed
        Dim pCSpatialRef As CSpatialRef
        pCSpatialRef = New CSpatialRef(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
        Dim pMasterSpatialRef1 As ISpatialReference
        Dim pPoint As IPoint
        Dim pPointColl As IPointCollection
        Dim pRelOp As IRelationalOperator
        Dim pCurrentGeometry1 As IGeometry
        Dim pCurrentGeometry2 As IGeometry
        Dim pMasterGeometry1 As IPolyline
        Dim pMasterGeometry2 As IPolyline
        Dim intCount As Integer
        Dim dblMetersPerMapUnit As Double
        Dim dblTMValue As Double
        Dim dblFMValue As Double
        Dim dblFVValue As Double
        ' The caller's reference and polylines are cloned before ProjectVector, so they are not
        ' changed.
        pMasterSpatialRef1 = pCSpatialRef.CloneSpatialRef(pMasterSpatialRef)
        pCurrentGeometry1 = pPolyline1
        pMasterGeometry1 = DirectCast(CloneGeometry(pCurrentGeometry1), IPolyline)
        pCSpatialRef.ProjectVector(pMasterGeometry1, pMasterSpatialRef1)
        pCurrentGeometry2 = pPolyLine2
        pMasterGeometry2 = DirectCast(CloneGeometry(pCurrentGeometry2), IPolyline)
        pCSpatialRef.ProjectVector(pMasterGeometry2, pMasterSpatialRef1)
        'calculate the search distance as part of a formula to allow for any search distance unit
        'such that i.e., no distance is more than 5 feet =1 meter so 5 * 1 meters/feet
        pMasterSpatialRef1.GetFalseOriginAndUnits(dblFMValue, dblFVValue, dblTMValue)
        ' The tolerance is 10 divided by the reference's units value: units 1000 give 0.01 and
        ' units 10 give 1. It is compared with DistBtwnPointAndLine, which returns a vertex's
        ' distance from the other line.
        dblMetersPerMapUnit = 2 / dblTMValue * 5
        pPointColl = DirectCast(pMasterGeometry1, IPointCollection)
        pRelOp = DirectCast(pMasterGeometry2, IRelationalOperator)
        ' Vertices are checked in order, so the first qualifying vertex is returned even when a
        ' later one lies closer.
        For intCount = 0 To pPointColl.PointCount - 1
            pPoint = pPointColl.Point(intCount)
            If pRelOp.Disjoint(pPoint) = False Then
                Return pPoint
            ElseIf DistBtwnPointAndLine(pPoint, pMasterGeometry2) < dblMetersPerMapUnit Then
                Return pPoint
            End If
        Next
        pPointColl = DirectCast(pMasterGeometry2, IPointCollection)
        pRelOp = DirectCast(pMasterGeometry1, IRelationalOperator)
        For intCount = 0 To pPointColl.PointCount - 1
            pPoint = pPointColl.Point(intCount)
            If pRelOp.Disjoint(pPoint) = False Then
                Return pPoint
            ElseIf DistBtwnPointAndLine(pPoint, pMasterGeometry1) < dblMetersPerMapUnit Then
                Return pPoint
            End If
        Next
        ' IntersectNorbelor receives the projected copies, so its simplify retries never touch the
        ' caller's polylines.
        pPointColl = IntersectNorbelor(pMasterGeometry2, pMasterGeometry1, esriGeometryDimension.esriGeometry0Dimension, False)
        pPoint = pPointColl.Point(0)
        Return pPoint
Err_Renamed:
        m_CLogMessage.CallingFunction = "solbeZa.VertexIntersectNorbelor"
        m_CLogMessage.LogMessageNew("Error: " & Err.Description)
        Return Nothing
    End Function
    ''' <summary>
    ''' Weeds each part of pInGeometry as its own polygon or polyline and unions the parts back
    ''' through ConstructUnionBag, a polygon's interior rings taken out as holes. Any exception
    ''' returns Nothing.
    ''' </summary>
    Public Function WeedGeometry(ByVal pInGeometry As IGeometry) As IGeometry
        Dim intErrTracker As Integer
        Try
            Dim blnSingleOutput As Boolean
            Dim pPolygon As IPolygon
            Dim pPolyline As IPolyline
            Dim pPath As IPath
            Dim pRing As IRing
            Dim pForCollOut As IGeometryCollection
            Dim pForBagOut As IGeometry
            Dim pHoleCollOut As IGeometryCollection = New GeometryBag
            Dim pLocalGeometryColl As IGeometryCollection
            Dim pTempFeatGeom As IGeometry
            Dim pOutGeometry As IGeometry
            Dim intLoop As Integer
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry.WeedGeometry"
            m_CLogMessage.LogMessageNew("Entering")
            intErrTracker = 1
            pOutGeometry = CloneGeometry(pInGeometry)
            ' Rings and polygons take the ring route. Every other type, including those under Case
            ' Else, takes the path route because blnSingleOutput starts False.
            Select Case pInGeometry.GeometryType
                Case esriGeometryType.esriGeometryLinearRing, esriGeometryType.esriGeometryPolygon
                    blnSingleOutput = True
                Case esriGeometryType.esriGeometryMultiPatch, esriGeometryType.esriGeometryPath, esriGeometryType.esriGeometryPolyline
                    blnSingleOutput = False
                Case Else
            End Select
            pForCollOut = New GeometryBag
            pForBagOut = pForCollOut
            pForBagOut.SpatialReference = pInGeometry.SpatialReference
            intErrTracker = 3
            pLocalGeometryColl = DirectCast(pInGeometry, IGeometryCollection)
            For intLoop = 0 To pLocalGeometryColl.GeometryCount - 1
                intErrTracker = 4
                If blnSingleOutput = True Then
                    intErrTracker = 5
                    pRing = DirectCast(pLocalGeometryColl.Geometry(intLoop), _
                                       IRing)
                    ' Every ring, exterior or interior, becomes a separate polygon; the exterior
                    ' ones are unioned and the interior ones then taken out as holes.
                    pPolygon = RingToPolygon(pRing)
                    intErrTracker = 6
                    ' Each part is weeded on its own, before the union rebuilds the whole, so
                    ' vertices are thinned within single rings or paths.
                    pPolygon.Weed(0)
                    If pRing.IsExterior Then pForCollOut.AddGeometry(pPolygon) Else pHoleCollOut.AddGeometry(pPolygon)
                Else
                    intErrTracker = 7
                    pPath = DirectCast(pLocalGeometryColl.Geometry(intLoop), _
                                       IPath)
                    pPolyline = PathToPolyline(pPath)
                    intErrTracker = 8
                    pPolyline.Weed(0)
                    pForCollOut.AddGeometry(pPolyline)
                End If
            Next
            intErrTracker = 9
            ' The union of the exterior-ring polygons, or of the paths, forms the base; with no
            ' parts ConstructUnionBag returns Nothing.
            pTempFeatGeom = ConstructUnionBag(pForCollOut)
            ' Subtracting the union of the hole polygons puts the interior rings back as holes.
            ' DifferenceNorbelor returns Nothing if either side is Nothing or empty.
            If pHoleCollOut.GeometryCount > 0 Then pTempFeatGeom = DifferenceNorbelor(pTempFeatGeom, ConstructUnionBag(pHoleCollOut))
            SimplifyNorbelor(pTempFeatGeom)
            intErrTracker = 10
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry.WeedGeometry"
            m_CLogMessage.LogMessageNew("Leaving")
            pOutGeometry = pTempFeatGeom
            Return pOutGeometry
        Catch COMExc As System.Runtime.InteropServices.COMException
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry.WeedGeometry"
            m_CLogMessage.LogMessageNew("COM exception: " & COMExc.ErrorCode.ToString & _
                    ", " & COMExc.Message & ": intErrTracker = " & intErrTracker)
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CGeometry.WeedGeometry"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message & _
                        ": intErrTracker = " & intErrTracker)
        End Try
    End Function
End Class
