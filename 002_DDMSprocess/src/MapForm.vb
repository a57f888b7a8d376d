' Runs one unattended GIS batch job when the form loads, then ends the process. It reads a job
' description from MapsPath.txt, checks that the named shapefiles exist, runs one of four
' operations on them, and reports the outcome by writing Tatuk_Pass.txt or Tatuk_Fail.txt. Control
' passes from MapForm_Load to DataProcess to GetMapPathData, which fills the form's input fields,
' dispatches to ProcessTc, ProcessSubBasin, CookieCut or CookieCutDual, and then calls AppExit.
' All steps share those input fields, the processError flag and a legacy VB file number for the
' log, which pLog must open before anything is logged.
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports TatukGIS_DK

''' <summary>
''' Keeps the job settings in form-level fields so that GetMapPathData and every processing method
''' see the same values; LayerIntersect is the only method that receives job data as arguments.
''' </summary>
Public Class MapForm

    ''' <summary>
    ''' Supplies the world extents (GisWholeWorld, GisNoWorld) used for import, export and build,
    ''' and GisCreateLayer for the clip layer.
    ''' </summary>
    Dim GisUtils As New XGIS_Utils
    Dim SymbolList As New XGIS_SymbolList
    Dim editLayer As XGIS_LayerAbstract
    ''' <summary>
    ''' Prefix for every working file name; MapForm_Load leaves it empty, so MapsPath.txt, the log
    ''' and the clip outputs all resolve against the current working directory.
    ''' </summary>
    Dim dPath As String
    Dim logPath As String 'name of log file
    ''' <summary>
    ''' Text that a parent shape's BASINID must equal for that shape to be processed in ProcessTc
    ''' and LayerIntersect.
    ''' </summary>
    Dim inpMajorBasinID As String
    Dim inpProcessType As String
    Dim inpPathResultsFile As String
    Dim inpPathParentFile As String
    Dim inpPathChild1File As String
    Dim inpPathChild2File As String
    Dim inpFieldName1 As String
    Dim inpFieldName2 As String
    Dim inpFieldName3 As String
    Dim inpCentroid As String
    ''' <summary>
    ''' Write flags for the three optional output fields and the centroid fields; MapForm_Load sets
    ''' them True, and GetMapPathData clears each one when its line in the job file is empty.
    ''' </summary>
    Dim bField1 As Boolean
    Dim bField2 As Boolean
    Dim bField3 As Boolean
    Dim bCentroid As Boolean
    ''' <summary>
    ''' Filled from the job file by converting a text line to Integer.
    ''' </summary>
    Dim inpXScreenCenter As Integer
    Dim inpYScreenCenter As Integer
    ''' <summary>
    ''' Intermediate and final clip outputs; before a cookie-cut run rebuilds them, each is deleted
    ''' together with its .dbf and .shx.
    ''' </summary>
    Dim tmpPathClippedFile As String
    Dim outPathClippedFile As String

    ''' <summary>
    ''' Selector codes passed to CheckInputFiles. As Integer fields they read 0 until MapForm_Load
    ''' sets them to 0–3, so they must be assigned before any check runs.
    ''' </summary>
    Dim DDMSmapfile As Integer
    Dim DDMSresult As Integer
    Dim DDMSchild As Integer
    Dim DDMSparent As Integer

    Dim mapsPath As String

    ''' <summary>
    ''' When True, message boxes trace progress through load and dispatch; every load sets it to
    ''' False.
    ''' </summary>
    Dim debug As Boolean
    ''' <summary>
    ''' Set True by any failed check or step; AppExit reads it to choose between the pass and fail
    ''' marker files.
    ''' </summary>
    Dim processError As Boolean

    '----------------------------------------------------------------------------------------------
    Private Sub MapForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        processError = False
        debug = False
        If debug = True Then MsgBox("Form Loaded")
        ' The whole job runs inside this Load handler, so the form is shown first to put the
        ' status and progress controls on screen while the work runs.
        Me.Show()
        DDMSmapfile = 0
        DDMSresult = 1
        DDMSparent = 2
        DDMSchild = 3

        dPath = ""
        inpPathResultsFile = ""
        inpPathParentFile = ""
        inpPathChild1File = ""
        inpPathChild2File = ""
        inpFieldName1 = ""
        inpFieldName2 = ""
        inpFieldName3 = ""
        ' Assigning 1 to a Boolean gives True; after this point the flags are only ever turned
        ' off.
        bField1 = 1
        bField2 = 1
        bField3 = 1
        bCentroid = 1
        ' Because dPath is empty, these are bare names such as MapsPath.txt and ClippedResult.shp.
        mapsPath = dPath & "MapsPath.txt"
        logPath = dPath & "TatukTALLEVO.txt"
        tmpPathClippedFile = dPath & "TempResult.shp"
        outPathClippedFile = dPath & "ClippedResult.shp"

        If debug = True Then MsgBox("Form Loaded [1]" & dPath)
        'Determine progress bar or not
        ProgressBar.Visible = False

        If debug = True Then MsgBox("Form Loaded [2]" & mapsPath)
        ' Opens and truncates the log and writes its header. This must come before DataProcess,
        ' because every CheckInputFiles branch writes to the file number opened here.
        pLog(1, "")

        If debug = True Then MsgBox("Form Loaded [3]" & logPath)
        ' DataProcess never returns normally: it ends in AppExit, which terminates the
        ' application.
        DataProcess()
    End Sub
    '----------------------------------------------------------------------------------------------
    Public Sub DataProcess()
        If debug = True Then MsgBox("Data Process [1]")
        ' A missing MapsPath.txt stops the run inside CheckInputFiles, so GetMapPathData only runs
        ' against a file that exists.
        CheckInputFiles(DDMSmapfile)
        If debug = True Then MsgBox("Data Process [2]")

        'Get mapsPath.txt file information
        GetMapPathData(mapsPath)
    End Sub
    '----------------------------------------------------------------------------------------------
    Private Sub ProgressBar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProgressBar.Click

    End Sub
    '----------------------------------------------------------------------------------------------
    Public Sub pLog(ByVal Mode As Integer, ByVal logMsg As String)
        ' Every pLog mode uses file number 5; AppExit uses 99, so it can write its marker while
        ' the log is still open.
        Dim pLogFile As Integer = 5 'any integer OK, but not 1 or 2

        'Mode 1 = initiate log file
        If Mode = 1 Then
            ' OpenMode.Output creates or overwrites the log, so each run starts a fresh file.
            FileOpen(pLogFile, logPath, OpenMode.Output)
            ' The header is written through recursive mode-2 calls, which need the file opened
            ' just above.
            pLog(2, "*************************")
            pLog(2, "* TALLEVO Log File")
            pLog(2, "* " & Today() & " " & TimeOfDay())
            pLog(2, "*************************")
        End If

        'Mode 2 = Add log file entry
        If Mode = 2 Then
            ' Each entry is followed by CR and then LF, printed separately, giving Windows line
            ' endings.
            Print(pLogFile, logMsg)
            Print(pLogFile, ControlChars.Cr)
            Print(pLogFile, ControlChars.Lf)
        End If

        'Mode 3 = close log file
        If Mode = 3 Then
            ' Only AppExit uses mode 3, just before the application exits.
            FileClose(pLogFile)
        End If
    End Sub
    '----------------------------------------------------------------------------------------------
    Public Sub GetMapPathData(ByVal path As String)
        StatusBar.Text = "Reading MapsPath"
        ' ReadLine returns each raw line, so the comma delimiter set below never splits these
        ' values; a path that contains commas comes through whole.
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(path)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(",")

            ' The first two lines are fixed: the major basin ID, then the process type.
            inpMajorBasinID = MyReader.ReadLine
            inpProcessType = MyReader.ReadLine

            ' InStr with CompareMethod.Text ignores case, so any type containing COOKYCUT2 in any
            ' case uses the ten-line layout below; every other type uses nine lines per block.
            If InStr(inpProcessType, "COOKYCUT2", CompareMethod.Text) = 0 Then
                ' Blocks are read until the file ends, and each block overwrites the fields, so
                ' only the last block's values reach processing. The flags are only cleared here
                ' and never set back, so a field left empty in any block stays off.
                While Not MyReader.EndOfData
                    Try
                        inpPathResultsFile = MyReader.ReadLine
                        inpPathParentFile = MyReader.ReadLine
                        inpPathChild1File = MyReader.ReadLine
                        inpFieldName1 = MyReader.ReadLine
                        inpFieldName2 = MyReader.ReadLine
                        inpFieldName3 = MyReader.ReadLine
                        ' The line text is implicitly converted to Integer; text that is not
                        ' numeric raises InvalidCastException, which falls outside the
                        ' MalformedLineException catch.
                        inpXScreenCenter = MyReader.ReadLine
                        inpYScreenCenter = MyReader.ReadLine
                        inpCentroid = MyReader.ReadLine

                        ' An empty field-name line turns that output off for the processing
                        ' methods.
                        If inpFieldName1 = "" Then
                            bField1 = 0
                        End If
                        If inpFieldName2 = "" Then
                            bField2 = 0
                        End If
                        If inpFieldName3 = "" Then
                            bField3 = 0
                        End If
                        If inpCentroid = "" Then
                            bCentroid = 0
                        End If
                    Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                        MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                    End Try
                End While
            Else
                If debug = True Then MsgBox("CookyCut2")
                While Not MyReader.EndOfData
                    Try
                        inpPathResultsFile = MyReader.ReadLine
                        inpPathParentFile = MyReader.ReadLine
                        inpPathChild1File = MyReader.ReadLine
                        ' Only the dual layout has a second child path, read between child 1 and
                        ' the first field name.
                        inpPathChild2File = MyReader.ReadLine
                        inpFieldName1 = MyReader.ReadLine
                        inpFieldName2 = MyReader.ReadLine
                        inpFieldName3 = MyReader.ReadLine
                        inpXScreenCenter = MyReader.ReadLine
                        inpYScreenCenter = MyReader.ReadLine
                        inpCentroid = MyReader.ReadLine

                        If inpFieldName1 = "" Then
                            bField1 = 0
                        End If
                        If inpFieldName2 = "" Then
                            bField2 = 0
                        End If
                        If inpFieldName3 = "" Then
                            bField3 = 0
                        End If
                        If inpCentroid = "" Then
                            bCentroid = 0
                        End If
                    Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                        MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                    End Try
                End While
            End If
        End Using

        ' The first three tests are exact and case-sensitive, while the last uses case-insensitive
        ' InStr. For example, "TC" runs ProcessTc but "tc" runs nothing, and "COOKYCUT2" matches
        ' only the last test because it is not equal to "COOKYCUT".
        If inpProcessType = "TC" Then ProcessTc()
        If inpProcessType = "SUBBASIN" Then ProcessSubBasin()
        If inpProcessType = "COOKYCUT" Then CookieCut()
        If InStr(inpProcessType, "COOKYCUT2", CompareMethod.Text) Then CookieCutDual()

        ' AppExit runs for every type, so an unrecognised type still ends the run and is reported
        ' as a pass unless an earlier check failed.
        AppExit()
    End Sub
    '----------------------------------------------------------------------------------------------
    Public Sub ProcessTc()
        Dim editLayer As New XGIS_LayerAbstract
        Dim shpChild As TatukGIS_DK.IXGIS_LayerVector
        Dim shpParent As TatukGIS_DK.IXGIS_LayerVector
        Dim nullLayer As TatukGIS_DK.IXGIS_LayerVector = Nothing
        Dim shpA As TatukGIS_DK.IXGIS_Shape
        Dim shpB As TatukGIS_DK.IXGIS_Shape

        ' Checks the child 1 path and the parent path; if either is missing, CheckInputFiles ends
        ' the application.
        CheckInputFiles(DDMSchild)
        CheckInputFiles(DDMSparent)

        If GIS Is Nothing Then
            Exit Sub
        End If

        ToolStripStatus.Text = "Processing Tc Lines"
        ' The child opened into the map is then read back as item 0 of the map's layers.
        GIS.Open(inpPathChild1File)
        shpChild = GIS.Items.Item(0)
        GIS.FullExtent()

        LogFileHeader()

        'Check for problems in child layer
        If shpChild.IsOpened = False Then
            ' Each failure path logs a tagged message, sets processError and returns to
            ' GetMapPathData, which then calls AppExit to write the fail marker.
            pLog(2, "- Child could be not opened [T1]")
            processError = True
            Exit Sub
        Else
            pLog(2, "+ Child was opened")
        End If
        If shpChild.Items.Count < 1 Then
            pLog(2, "- No records found in child [T2]")
            processError = True
            Exit Sub
        Else
            pLog(2, "+ Records found in child")
        End If
        shpChild.FindFirst(shpChild.Extent, "", Nothing, "").MakeEditable()
        GIS.FullExtent()
        'Add BasinID Field
        If shpChild.FindField("BASINID") < 0 Then
            ' Each field is added only if absent, so a rerun on a child that was already processed
            ' reuses the existing columns.
            shpChild.AddField("BASINID", XGIS_FieldType.gisFieldTypeString, 4, 0)
            pLog(2, "+ Field BASINID was Added")
        Else
            pLog(2, "+ Field BASINID already exists")
        End If

        'Add PCT landUse Field
        If shpChild.FindField(inpFieldName1) < 0 Then
            shpChild.AddField(inpFieldName1, XGIS_FieldType.gisFieldTypeString, 4, 0)
            pLog(2, "+ Field " & inpFieldName1 & " was added")
        Else
            pLog(2, "+ Field " & inpFieldName1 & " already exists")
        End If

        'Add Length Field
        If shpChild.FindField("LENGTH") < 0 Then
            shpChild.AddField("LENGTH", XGIS_FieldType.gisFieldTypeFloat, 12, 0)
            pLog(2, "+ Field LENGTH was Added")
        Else
            pLog(2, "+ Field LENGTH already exists")
        End If

        'Add Centroid X Field
        If bCentroid = True Then
            If shpChild.FindField("Cent_X") < 0 Then
                shpChild.AddField("Cent_X", XGIS_FieldType.gisFieldTypeFloat, 12, 2)
            End If

            'Add Centroid Y field
            If shpChild.FindField("Cent_Y") < 0 Then
                shpChild.AddField("Cent_Y", XGIS_FieldType.gisFieldTypeFloat, 12, 2)
            End If
        End If

        'Open basinID file for searching
        shpParent = New XGIS_LayerSHP
        ' The parent is loaded as a separate shapefile layer and added to the map alongside the
        ' child, so it is not item 0.
        shpParent.Path = inpPathParentFile
        shpParent.ImportLayer(nullLayer, GisUtils.GisWholeWorld, XGIS_ShapeType.gisShapeTypePolygon, "", False)
        GIS.Add(shpParent)
        GIS.FullExtent()
        If shpParent.IsOpened = False Then
            pLog(2, "- Parent could be not opened [T3]")
            processError = True
            Exit Sub
        Else
            pLog(2, "+ Parent was opened")
        End If
        GIS.FullExtent()
        If shpParent.Items.Count < 1 Then
            pLog(2, "- No records found in parent [T4]")
            processError = True
            Exit Sub
        Else
            pLog(2, "+ Records found in parent")
        End If

        ' shpB and shpA start at the first child shape and the first parent shape; the loops below
        ' move each one forward with FindNext on its own layer.
        shpB = shpChild.FindFirst(shpChild.Extent, "", shpB, "")

        shpA = shpParent.FindFirst(shpParent.Extent, "", shpA, "")
        'Initiate progress bar
        ProgressBar.Visible = True
        ProgressBar.Minimum = 1
        ' Maximum is the child count, but the bar steps once per parent shape; PerformStep stops
        ' at Maximum, so the value never goes past it.
        ProgressBar.Maximum = shpChild.Items.Count
        ProgressBar.Value = 1
        ProgressBar.Step = 1

        'loop thru ChooseBasin
        While Not shpA Is Nothing
            ' Only parents whose BASINID equals the job's major basin ID are paired with children;
            ' the others are skipped but still step the bar.
            If shpA.GetField("BASINID") = inpMajorBasinID Then
                'loop thru active bsubiasins
                While Not shpB Is Nothing
                    shpA = shpA.MakeEditable
                    'Compare center and boundries of small subbasins to big subbasin
                    If shpB.IsInsidePolygon(shpA, XGIS_InsideType.gisInsideTypePartial) = True Then
                        shpB = shpB.MakeEditable
                        shpB.SetField(inpFieldName1, shpA.GetField(inpFieldName1))
                        shpB.SetField("BASINID", shpA.GetField("BASINID"))
                        ' The ########.## pattern rounds to two decimals without leading zeros, so
                        ' 1234.567 becomes 1234.57.
                        shpB.SetField("Length", Format(shpB.Length, "########.##"))
                        If bCentroid Then
                            shpB.SetField("Cent_X", Format(CType(shpB.Centroid, TatukGIS_DK.IXGIS_Point).X, "########.##"))
                            shpB.SetField("Cent_Y", Format(CType(shpB.Centroid, TatukGIS_DK.IXGIS_Point).Y, "########.##"))
                        End If
                        shpB = Nothing
                    Else
                        shpB = shpChild.FindNext
                    End If
                End While
                ' Restarts the child scan so the next matching parent begins again at the first
                ' child.
                shpB = shpChild.FindFirst(shpChild.Extent, "", shpB, "")
            End If
            ProgressBar.PerformStep()
            shpA = shpParent.FindNext
        End While
        ProgressBar.Visible = False
        pLog(2, "+ Tc mapped to subbasins")
        GIS.Update()
        GIS.FullExtent()
        ' Exports the edited child back over its own input path as an arc (line) layer.
        shpChild.Path = inpPathChild1File
        shpChild.ExportLayer(shpChild, GisUtils.GisWholeWorld, XGIS_ShapeType.gisShapeTypeArc, "", False)
        pLog(2, "+ Tc Completed successfully")
        shpParent = Nothing
        shpChild = Nothing
        ToolStripStatus.Text = "Processing Complete"
    End Sub
    '----------------------------------------------------------------------------------------------
    Public Sub ProcessSubBasin()
        Dim shpChild As TatukGIS_DK.IXGIS_LayerVector
        Dim shpParent As TatukGIS_DK.IXGIS_LayerVector
        Dim shpA As TatukGIS_DK.IXGIS_Shape
        Dim editUtils As TatukGIS_DK.XGIS_Utils
        Dim editLayer As TatukGIS_DK.XGIS_LayerAbstract
        Dim dec As String
        Dim RecordCount As Long

        editUtils = New TatukGIS_DK.XGIS_UtilsClass
        editLayer = New TatukGIS_DK.XGIS_LayerAbstractClass

        ' Only the parent path is checked, because this operation reads no child layer.
        CheckInputFiles(DDMSparent)

        If GIS Is Nothing Then
            pLog(2, "- GIS not found")
            processError = True
            Exit Sub
        End If

        ToolStripStatus.Text = "Processing SubBasins"
        GIS.Open(inpPathParentFile)
        shpParent = GIS.Items.Item(0)
        GIS.FullExtent()

        LogFileHeader()

        If shpParent.IsOpened = False Then
            pLog(2, "- Parent could not be opened [B1]")
            processError = True
            Exit Sub
        Else
            pLog(2, "+ Parent was opened")
        End If
        ' Counts the shapes by walking FindFirst and FindNext; the count drives both the empty
        ' check and the progress bar range.
        RecordCount = 0
        shpA = shpParent.FindFirst(shpParent.Extent, "", Nothing, "")
        While Not shpA Is Nothing
            RecordCount = RecordCount + 1
            shpA = shpParent.FindNext
        End While

        If RecordCount < 1 Then
            pLog(2, "- No records found in parent [B2]")
            processError = True
            Exit Sub
        Else
            pLog(2, "+ Records found in parent")
        End If
        shpParent.FindFirst(shpParent.Extent, "", shpA, "").MakeEditable()

        ' The area goes into inpFieldName1 as a 12-character string field; the identical check
        ' below then finds the field present and only logs that.
        If shpParent.FindField(inpFieldName1) < 0 Then
            shpParent.AddField(inpFieldName1, XGIS_FieldType.gisFieldTypeString, 12, 0)
            pLog(2, "+ Field " & inpFieldName1 & " was added")
        Else
            pLog(2, "+ Field " & inpFieldName1 & " already exists")
        End If

        If shpParent.FindField(inpFieldName1) < 0 Then
            shpParent.AddField(inpFieldName1, XGIS_FieldType.gisFieldTypeString, 12, 0)
            pLog(2, "+ Field " & inpFieldName1 & " was added")
        Else
            pLog(2, "+ Field " & inpFieldName1 & " already exists")
        End If

        shpA = shpParent.FindFirst(shpParent.Extent, "", Nothing, "")

        'Initiate progress bar
        ProgressBar.Visible = True
        ProgressBar.Minimum = 1
        ' Maximum is count+1 because the bar starts at 1 and steps once per shape; with 3 shapes
        ' it goes from 1 to 4.
        ProgressBar.Maximum = RecordCount + 1
        ProgressBar.Value = 1
        ProgressBar.Step = 1

        While Not shpA Is Nothing
            shpA = shpA.MakeEditable
            ' Each shape's area fill is set to blue as the shape is processed.
            CType(shpA.Params, TatukGIS_DK.IXGIS_ParamsSectionVector).Area.Color = RGB(0, 0, 255)
            If bField1 = True Then
                ' The ########## pattern rounds the area to a whole number, so 1523.6 becomes
                ' 1524.
                shpA.SetField(inpFieldName1, Format(shpA.Area, "##########"))
            End If
            shpA = shpParent.FindNext
            ProgressBar.PerformStep()
        End While

        pLog(2, "+ Processed all shapes to add area")

        ' Writes the layer back over the parent file it was read from.
        shpParent.Path = inpPathParentFile
        dec = ""
        shpParent.ExportLayer(shpParent, editUtils.GisWholeWorld, XGIS_ShapeType.gisShapeTypePolygon, dec, False)
        ProgressBar.Visible = False

        pLog(2, "+ SubBasins Completed successfully")

        shpChild = Nothing
        shpParent = Nothing

        ToolStripStatus.Text = "Processing Complete"
    End Sub
    '----------------------------------------------------------------------------------------------
    ' Creates a copy of the parent layer and adds a dbf corresponding to the clipped file
    Public Sub CookieCut()
        ' The old result is deleted first because Build in LayerIntersect fails when the file
        ' already exists, which would end that step with the C3 error.
        DeleteLayer(outPathClippedFile)
        LayerIntersect(inpPathParentFile, inpPathChild1File, inpFieldName1, inpFieldName2, inpFieldName3, bField1, bField2, bField3, outPathClippedFile, True)
    End Sub
    '----------------------------------------------------------------------------------------------
    Public Sub CookieCutDual()
        DeleteLayer(outPathClippedFile)
        DeleteLayer(tmpPathClippedFile)
        ' The first pass cuts the parent by child 1 into TempResult and writes only field 2, taken
        ' from child 1; no results .dbf is copied.
        LayerIntersect(inpPathParentFile, inpPathChild1File, inpFieldName1, inpFieldName2, inpFieldName3, 0, bField2, 0, tmpPathClippedFile, False)
        ' The second pass cuts TempResult by child 2. Field 2 carries over through CopyFields,
        ' while area (field 1) and field 3 from child 2 are written; the final .dbf is then copied
        ' to the results path.
        LayerIntersect(tmpPathClippedFile, inpPathChild2File, inpFieldName1, inpFieldName2, inpFieldName3, bField1, 0, bField3, outPathClippedFile, True)
    End Sub

    '----------------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------------
    Public Sub LayerIntersect(ByVal inpShpTarget As String, ByVal inpShpClip As String, ByVal inpField1 As String, ByVal inpField2 As String, ByVal inpField3 As String, ByVal bProc1 As Boolean, ByVal bProc2 As Boolean, ByVal bProc3 As Boolean, ByVal inpShpResult As String, ByVal bCreateResult As Boolean)
        Dim shpTarget As TatukGIS_DK.IXGIS_LayerVector
        Dim shpClip As TatukGIS_DK.IXGIS_LayerVector
        Dim shpTmp As TatukGIS_DK.IXGIS_Shape
        Dim shpResult As TatukGIS_DK.IXGIS_LayerSHP
        Dim t As TatukGIS_DK.XGIS_Topology
        Dim AB As TatukGIS_DK.IXGIS_Shape
        Dim A As TatukGIS_DK.IXGIS_Shape
        Dim run_cnt As Long

        t = New TatukGIS_DK.XGIS_TopologyClass

        ' These checks test the global parent and child 1 paths, not inpShpTarget or inpShpClip,
        ' so the temp target of the second dual pass is not checked here.
        CheckInputFiles(DDMSparent)
        CheckInputFiles(DDMSchild)

        ToolStripStatus.Text = "Processing Polygon Intersect"

        LogFileHeader()

        'Check for problems in target layer
        GIS.Open(inpShpTarget)
        shpTarget = GIS.Items.Item(0)
        If shpTarget.IsOpened = False Then
            pLog(2, "- Target could be not opened [C1]")
            processError = True
            ' An early return leaves the caller running; in CookieCutDual the second pass still
            ' starts, and processError carries the failure to AppExit.
            Exit Sub
        Else
            pLog(2, "+ Target was opened")
        End If

        'Open cut layer
        shpClip = GisUtils.GisCreateLayer("", inpShpClip)
        shpClip.Open()
        If shpClip.IsOpened = False Then
            pLog(2, "- Cut could be not opened [C2]")
            processError = True
            Exit Sub
        Else
            pLog(2, "+ Cut was opened")
        End If

        'Open/Create result file
        shpResult = New TatukGIS_DK.XGIS_LayerSHPClass
        Try
            ' Build with GisNoWorld creates an empty polygon shapefile, and ImportStructure copies
            ' the target's attribute columns so that CopyFields below can carry every target value
            ' across.
            shpResult.Build(inpShpResult, GisUtils.GisNoWorld, XGIS_ShapeType.gisShapeTypePolygon)
            shpResult.ImportStructure(shpTarget)
            pLog(2, "+ Result was opened")
        Catch ex As Exception
            MessageBox.Show(ex.Message + vbCr + vbCr + "Delete this file first!", "Error")
            pLog(2, "- Result file must be deleted first. Result could be not opened [C3]")
            processError = True
            Exit Sub
        End Try

        'Add output fields
        If bProc1 = True Then
            If shpResult.FindField(inpField1) < 0 Then
                shpResult.AddField(inpField1, XGIS_FieldType.gisFieldTypeString, 12, 0)
                pLog(2, "+ Field " & inpField1 & " was added")
            Else
                pLog(2, "- Field " & inpField1 & " already exists")
            End If
        End If

        If bProc2 = True Then
            If shpResult.FindField(inpField2) < 0 Then
                shpResult.AddField(inpField2, XGIS_FieldType.gisFieldTypeString, 12, 0)
                pLog(2, "+ Field " & inpField2 & " was added")
            Else
                pLog(2, "- Field " & inpField2 & " already exists")
            End If
        End If

        If bProc3 = True Then
            If shpResult.FindField(inpField3) < 0 Then
                shpResult.AddField(inpField3, XGIS_FieldType.gisFieldTypeString, 12, 0)
                pLog(2, "+ Field " & inpField3 & " was added")
            Else
                pLog(2, "- Field " & inpField3 & " already exists")
            End If
        End If

        ' The shape count sets the progress bar range, with the same count+1 rule as
        ' ProcessSubBasin.
        run_cnt = 0
        shpTmp = shpTarget.FindFirst(shpTarget.Extent, "", Nothing, "")
        While Not shpTmp Is Nothing
            run_cnt = run_cnt + 1
            shpTmp = shpTarget.FindNext
        End While

        'Initiate progress bar
        ProgressBar.Visible = True
        ProgressBar.Minimum = 1
        ProgressBar.Maximum = run_cnt + 1
        ProgressBar.Value = 1
        ProgressBar.Step = 1

        shpTmp = shpTarget.FindFirst(shpTarget.Extent, "", Nothing, "")
        'loop thru ChooseBasin
        While Not shpTmp Is Nothing

            If shpTmp.GetField("BASINID") = inpMajorBasinID Then
                ' Candidate clip shapes are found by FindFirst over the target layer's extent,
                ' with the current target shape passed in, and are then walked with FindNext.
                A = shpClip.FindFirst(shpTarget.Extent, "", shpTmp, "T")

                'loop thru active bsubiasins
                While Not A Is Nothing
                    ' Combine returns the overlap of the target shape and the clip shape, or
                    ' Nothing when they do not overlap, in which case nothing is written.
                    AB = t.Combine(shpTmp, A, TatukGIS_DK.XGIS_TopologyCombineType.gisTopologyCombineTypeIntersection, False)
                    If Not AB Is Nothing Then
                        ' Fields are written on the shape returned by AddShape, which belongs to
                        ' the result layer.
                        AB = shpResult.AddShape(AB, False)
                        ' Target attributes are copied first, then the enabled outputs overwrite
                        ' them: field 1 gets the piece's area to two decimals, and fields 2 and 3
                        ' get the clip shape's values.
                        AB.CopyFields(shpTmp)
                        AB = AB.MakeEditable
                        If bProc1 = True Then AB.SetField(inpField1, Format(AB.Area, "##########.##"))
                        If bProc2 = True Then AB.SetField(inpField2, A.GetField(inpField2))
                        If bProc3 = True Then AB.SetField(inpField3, A.GetField(inpField3))
                    End If
                    A = shpClip.FindNext
                End While
            End If
            shpTmp = shpTarget.FindNext
            ProgressBar.PerformStep()
        End While
        ProgressBar.Visible = False
        pLog(2, "+ Clipped landuse for each basin")

        ' SaveAll writes the result to disk before it is reopened in the map and before its .dbf
        ' is copied.
        shpResult.SaveAll()
        GIS.Open(inpShpResult)
        pLog(2, "+ Clip completed successfully")
        ' Only a pass called with bCreateResult copies the .dbf to the results path.
        If bCreateResult Then
            CopyDBF(inpShpResult, inpPathResultsFile)
        End If

        ToolStripStatus.Text = "Processing Complete"
    End Sub

    ' Deletes shpFileName, Dbf_Name, and shx files associated with shpFileName
    Public Sub DeleteLayer(ByVal shpFileName As String)
        Dim Dbf_Name As String
        Dim dot_location As Integer
        Dim shp_File_Name As String
        Dim shx_File_Name As String

        'Get the portion of the name before the dot.
        dot_location = InStrRev(shpFileName, ".")
        shpFileName = Mid$(shpFileName, 1, dot_location)
        shp_File_Name = shpFileName & "shp"
        Dbf_Name = shpFileName & "dbf"
        shx_File_Name = shpFileName & "shx"

        ' If the file exists, delete it.
        If My.Computer.FileSystem.FileExists(shp_File_Name) = True Then
            My.Computer.FileSystem.DeleteFile(shp_File_Name)
        End If

        If My.Computer.FileSystem.FileExists(Dbf_Name) = True Then
            My.Computer.FileSystem.DeleteFile(Dbf_Name)
        End If

        If My.Computer.FileSystem.FileExists(shx_File_Name) = True Then
            My.Computer.FileSystem.DeleteFile(shx_File_Name)
        End If
    End Sub

    ''' <summary>
    ''' Copies the .dbf that sits beside shpFileName to DBF_Name, replacing any existing file, using
    ''' the same stem rule as DeleteLayer.
    ''' </summary>
    Public Sub CopyDBF(ByVal shpFileName As String, ByVal DBF_Name As String)
        Dim dbf_File_Name As String
        Dim dot_location As Integer

        'Get the portion of the name before the dot.
        dot_location = InStrRev(shpFileName, ".")
        shpFileName = Mid$(shpFileName, 1, dot_location)
        dbf_File_Name = shpFileName & "dbf"

        ' If the file exists, delete it.
        If My.Computer.FileSystem.FileExists(DBF_Name) = True Then
            My.Computer.FileSystem.DeleteFile(DBF_Name)
        End If

        ' Copy dbf file.
        My.Computer.FileSystem.CopyFile(dbf_File_Name, DBF_Name)
    End Sub

    Private Sub MapForm_SystemColorsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SystemColorsChanged

    End Sub
    '----------------------------------------------------------------------------------------------
    Public Sub AppExit()
        Dim pLogFile As Integer = 99 'any integer OK, but not 1 or 2
        ' Exactly one marker file is written into the working directory: Tatuk_Pass.txt containing
        ' True, or Tatuk_Fail.txt containing False; a marker from an earlier run is left in place.
        If processError = False Then
            FileOpen(pLogFile, "Tatuk_Pass.txt", OpenMode.Output)
            Print(pLogFile, "True")
            Print(pLogFile, ControlChars.Cr)
            Print(pLogFile, ControlChars.Lf)
            FileClose(pLogFile)
        Else
            FileOpen(pLogFile, "Tatuk_Fail.txt", OpenMode.Output)
            Print(pLogFile, "False")
            Print(pLogFile, ControlChars.Cr)
            Print(pLogFile, ControlChars.Lf)
            FileClose(pLogFile)
        End If
        ' The log is closed and the run ends here, so no caller goes on after a checked mistake.
        pLog(3, "")
        Application.Exit()
        End
    End Sub


    '----------------------------------------------------------------------------------------------
    Public Sub LogFileHeader()
        ' Records the current job inputs in the log at the start of each process; in a dual cookie
        ' cut it appears twice, once per LayerIntersect pass.
        pLog(2, "*************************")
        pLog(2, "* " & inpProcessType)
        pLog(2, "* " & inpPathResultsFile)
        pLog(2, "* " & inpPathParentFile)
        pLog(2, "* " & inpPathChild1File)
        pLog(2, "* " & inpPathChild2File)
        pLog(2, "* " & inpFieldName1)
        pLog(2, "* " & inpFieldName2)
        pLog(2, "* " & inpFieldName3)
        pLog(2, "*************************")
    End Sub
    '----------------------------------------------------------------------------------------------
    Public Sub CheckInputFiles(ByVal fileCode As Integer)
        'fileCode 0 means check mapsPath file
        If fileCode = DDMSmapfile Then
            ' FileExists returns a Boolean, and comparing it with 0 tests for False.
            If My.Computer.FileSystem.FileExists(mapsPath) = 0 Then
                pLog(2, "- Map file path could not be found")
                processError = True
                ' A missing file calls AppExit, which writes the fail marker and ends the process,
                ' so a failed check never returns to its caller.
                AppExit()
            Else
                pLog(2, "+ Map file found")
            End If
        End If

        'fileCode 1 means check result file
        If fileCode = DDMSresult Then
            If My.Computer.FileSystem.FileExists(inpPathResultsFile) = 0 Then
                pLog(2, "- Results file path could not be found")
                processError = True
                AppExit()
            Else
                pLog(2, "+ Results file found")
            End If
        End If

        'fileCode 2 means check parent file
        If fileCode = DDMSparent Then
            If My.Computer.FileSystem.FileExists(inpPathParentFile) = 0 Then
                pLog(2, "- Parent file path could not be found")
                processError = True
                AppExit()
            Else
                pLog(2, "+ Parent file found")
            End If
        End If

        'fileCode 3 means check child file
        If fileCode = DDMSchild Then
            If My.Computer.FileSystem.FileExists(inpPathChild1File) = 0 Then
                pLog(2, "- Child file path could not be found")
                processError = True
                AppExit()
            Else
                pLog(2, "+ Child file found")
            End If
        End If
    End Sub

End Class
