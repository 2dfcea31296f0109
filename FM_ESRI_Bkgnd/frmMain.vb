' Exports map layers from a GIS map control to VDF drawing files, either as one file or as a grid
' of square tiles. The constructor picks the map control from the MODE setting and adds it to the
' form. It then either restores the saved layer list for interactive use or, when an MXD argument
' is present, loads that layer and starts a timer that runs the export from command-line
' arguments. splitEsri builds a background exporter for the active mode and chosen extents, then
' calls makeVdf once per output file. The shared flag gbExportComplete carries the outcome to
' makeLogFile, which writes OK or CANCEL. Layer state lives in sLayerFileList and is stored in the
' ini file as one ?-separated string.
Imports System.IO
Imports System.ComponentModel
Imports AxVDProLib5
Imports VDProLib5
Imports Brimeto.BELLENO
Imports Brimeto.BELLENO.BellenoGisMapControls
Imports Brimeto.BELLENO.Tools
Imports Brimeto.BELLENO.Controls
Imports Brimeto.BELLENO.Controls.BellenoSisControls


Public Class frmMain


    Private VD As AxVDPro
    Private ini As New IniFile


    ''' <summary>
    ''' Maps each layer name to the file it came from plus a "-ON" or "-OFF" suffix. Only the values
    ''' are saved to the ini file, and they are replayed through AddLayerFromFile on the next start.
    ''' </summary>
    Private sLayerFileList As New Dictionary(Of String, String)
    ''' <summary>
    ''' Debounce timer for the search box: each text change restarts it, so SearchResults runs once
    ''' typing pauses. Its handler and 500 ms interval are set only when the ini file names a search
    ''' layer.
    ''' </summary>
    Private tmrSearch As New System.Windows.Forms.Timer

    Private cmd As CommandLineParser
    Private Enum EnumGisMode
        ESRI
        CadCorp
    End Enum
    ''' <summary>
    ''' Set only by the command-line VDF argument. splitEsri then writes one file at gsFile, and
    ''' btnGO_Click writes a log beside it and closes the form.
    ''' </summary>
    Private gbDoNotSplit As Boolean = False
    ''' <summary>
    ''' Selects the full extents instead of the current view, and for tiled exports also sets
    ''' TestPolylineMiddlePoint.
    ''' </summary>
    Private gbEntireDataset As Boolean = False
    Private tmrExternalCmd As New System.Windows.Forms.Timer
    Private gbFirstTime As Boolean = True
    Private gsFile As String
    Private mapControl As Control

    Private bellenoGisMapControl As BellenoGisMapControls.ItpsMapControl
    Private eGisMode As EnumGisMode
    ''' <summary>
    ''' Outcome of the last splitEsri run; it is reset at the start of each run and passed to
    ''' makeLogFile afterwards.
    ''' </summary>
    Private gbExportComplete As Boolean
    Private gsSearchLayer As String
    Private gsSearchField As String
    ''' <summary>
    ''' Blocks the calling thread, which here is the UI thread; 1.5 seconds becomes Sleep(1500).
    ''' </summary>
    Private Sub pauseForSecs(ByVal dSecs As Double)
        System.Threading.Thread.Sleep(CInt(dSecs * 1000))
    End Sub
    ''' <summary>
    ''' ValidateChildren runs clbLyrFiles_Validating, so the export starts only when at least one
    ''' layer is listed and one is checked. On the command-line VDF path the target is gsFile and
    ''' its log has the same name with a .log extension; otherwise the user picks a folder and no
    ''' log is written.
    ''' </summary>
    Private Sub btnGO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGO.Click
        If Me.ValidateChildren Then
            Dim sFolder As String
            Dim sLogFile As String = ""
            If gbDoNotSplit Then
                sFolder = gsFile
                sLogFile = Path.ChangeExtension(gsFile, "log")
            Else
                Dim fd As New System.Windows.Forms.FolderBrowserDialog
                If fd.ShowDialog = Windows.Forms.DialogResult.OK Then
                    sFolder = fd.SelectedPath
                Else
                    Exit Sub
                End If

            End If

            splitEsri(sFolder)
            ' An empty log name marks an interactive run, so the form stays open for another
            ' export.
            If sLogFile.Length > 0 Then
                makeLogFile(sLogFile, gbExportComplete)
                Me.Close()
            End If
        End If


    End Sub
    ''' <summary>
    ''' Draws the given extents of the background into a cleared drawing and saves it as sFileName.
    ''' A createBackgroundVdf result of zero or less skips saving, so no file is written for that
    ''' area. Each call pauses at least three seconds.
    ''' </summary>
    Private Sub makeVdf(ByVal bkg As BellenoGisMapControls.IMapBkgrnd, ByVal rect As ItpsMapControl.Extents, ByVal sFileName As String)
        Dim frm As frmVD
        frm = New frmVD
        If frm Is Nothing Then
            frm = New frmVD
            frm.Show()
        End If
        Trace.WriteLine("About to Create VDF")
        ' Clearing first means each saved file holds only the entities for this call's extents.
        frm.VD.ActiveDocument.Entities.EraseAll()
        bkg.StatusMessage = Path.GetFileName(sFileName)

        If bkg.createBackgroundVdf(frm.VD, rect) > 0 Then

            frm.VD.CommandAction.Zoom("ALL", "U", "U")
            pauseForSecs(1)
            Dim bFailed As Boolean = False
            Dim i As Integer = 0
            Do
                bFailed = False

                Try
                    ' A failed delete throws inside the Try, so it counts as a failed attempt and
                    ' is retried under a new name like a failed save.
                    If File.Exists(sFileName) Then File.Delete(sFileName)
                    frm.VD.ActiveDocument.SaveAs(sFileName, CType(100, VDProLib5.VdConstFileVer))
                Catch ex As Exception
                    Trace.WriteLine("ErrSaving:" & ex.Message)
                    Trace.WriteLine("Entities:" & frm.VD.ActiveDocument.Entities.Count)
                    bFailed = True
                End Try

                i += 1
                If bFailed Then

                    pauseForSecs(5)
                    Trace.WriteLine("Failure writing VDF to " & sFileName)
                    ' Clearing bFailed here only ends the loop; gbExportComplete records the
                    ' failure.
                    If i > 25 Then
                        Trace.WriteLine("Giving Up")
                        gbExportComplete = False
                        bFailed = False
                    Else
                        Trace.WriteLine("Trying again")
                        ' Each retry appends to the name already in use, so names grow as AA1.vdf,
                        ' AA1_T1.vdf, AA1_T1_T2.vdf. After 26 failed attempts, each followed by a
                        ' 5 second pause, the loop stops, no file is written and the export fails.
                        sFileName = Path.GetDirectoryName(sFileName) & "\" & Path.GetFileNameWithoutExtension(sFileName) & "_T" & i.ToString & ".vdf"
                    End If
                End If

            Loop Until Not bFailed


        End If

        ' Each call builds and releases its own form, so no drawing content carries over from one
        ' tile to the next.
        frm.Dispose()
        frm.Close()
        frm = Nothing
        pauseForSecs(2)
        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' Chooses between one file and a tiled grid. With gbDoNotSplit it writes one file at sFolder.
    ''' Otherwise it counts the entities of the checked layers in the extents and writes one file if
    ''' the count is below getMaxEntities. Any other case is tiled using txtGridSize.
    ''' </summary>
    Public Sub splitEsri(ByVal sFolder As String)
        Trace.WriteLine("Starting to Split File")
        ' This starts as success; a file that can't be saved, an invalid grid size or an error
        ' clears it.
        gbExportComplete = True
        Try

            Dim bkg As BellenoGisMapControls.IMapBkgrnd = Nothing
            Select Case eGisMode
                Case EnumGisMode.ESRI
                    ' DirectCast needs mapControl to be the type the constructor created for this
                    ' mode. A mismatch throws, and the outer Catch marks the export failed.
                    bkg = New BellenoGisMapControls.EsriBkgrnd(DirectCast(mapControl, BellenoGisMapControls.CyteTia).getEsriMapControl)
                Case EnumGisMode.CadCorp
                    bkg = New BellenoGisMapControls.CadcorpBkgrnd(DirectCast(mapControl, BellenoGisMapControls.BellenoCadcorpMapControl).getCadcorpMapControl)
            End Select
            If bkg Is Nothing Then Exit Sub
            ' Progress messages from the exporter are shown through bkg_StatusUpdate.
            AddHandler bkg.statusUpdate, AddressOf bkg_StatusUpdate

            bkg.ExportAllFields = True
            Dim sLayers(clbLyrFiles.CheckedItems.Count) As String
            For i = 0 To clbLyrFiles.CheckedItems.Count - 1
                sLayers(i) = clbLyrFiles.CheckedItems(i).ToString
            Next
            bkg.LayerList = sLayers

            Dim srExt As ItpsMapControl.Extents
            If gbEntireDataset Then
                srExt = bellenoGisMapControl.getFullExtents
            Else
                srExt = bellenoGisMapControl.getCurrentExtents
            End If


            Trace.WriteLine("Extents LowerLeft " & srExt.xMin.ToString & "," & srExt.yMin.ToString)
            Trace.WriteLine("Extents UpperRight" & srExt.xMax.ToString & "," & srExt.yMax.ToString)

            If gbDoNotSplit = False Then
                Dim iMaxEntities As Integer = getMaxEntities()
                Dim iEntities As Integer = bellenoGisMapControl.getNumEntities(srExt, sLayers)

                Trace.WriteLine("MaxEntities value = " & iMaxEntities.ToString)
                Trace.WriteLine("Number of entities = " & iEntities.ToString)

                ' With the default limit of 20000, 15000 entities give a single file and 25000
                ' give tiles. MAXENTITIES=1 always forces tiling, because the first test then
                ' fails.
                If iMaxEntities <> 1 And iEntities < iMaxEntities Then
                    Trace.WriteLine("Exporting as Single File (Entities<MaxEntities)")
                    bkg.TestPolylineMiddlePoint = False
                    ' A path without an extension is taken as a folder, and the file is named
                    ' after it: "out\Town" becomes "out\Town\Town.vdf". A path with an extension,
                    ' as on the GRP route, is used unchanged.
                    If Path.GetExtension(sFolder).Length = 0 Then
                        sFolder = sFolder & "\" & Path.GetFileName(sFolder) & ".vdf"
                    End If
                    makeVdf(bkg, srExt, sFolder)
                    Exit Sub
                End If
            End If

            ' On this path no entity count is taken, so the single file is written whatever its
            ' size.
            If gbDoNotSplit Then
                Trace.WriteLine("Exporting as Single File (doNotSplit=true)")
                bkg.TestPolylineMiddlePoint = False
                makeVdf(bkg, srExt, sFolder)
                Exit Sub
            End If

            Trace.WriteLine("Splitting")

            If gbEntireDataset Then
                bkg.TestPolylineMiddlePoint = True
            End If
            Dim dGridSize As Double
            Try
                ' A non-numeric or non-positive grid size fails the export without writing any
                ' tiles.
                dGridSize = Convert.ToDouble(txtGridSize.Text)
                If dGridSize <= 0 Then
                    gbExportComplete = False
                    Exit Sub
                End If
            Catch ex As Exception
                gbExportComplete = False
                Exit Sub
            End Try

            ' The grid size passed to the exporter is the same one used below to cut the extents.
            bkg.gridSize = dGridSize

            Dim dX As Double = srExt.xMin
            Dim dY As Double = srExt.yMin
            ' This snaps the start down to a grid multiple. For example, xMin 1234.7 with grid 500
            ' gives Floor(2.47) = 2, so tiles start at 1000 and line up across runs.
            dX = Math.Floor(dX / dGridSize)
            dY = Math.Floor(dY / dGridSize)
            dX *= dGridSize
            dY *= dGridSize
            ' Rows run upward from the snapped minimum and columns run rightward from dStartX.
            ' Each tile is dGridSize square and may reach past the extents. For example, x from
            ' 1234.7 to 2100 with grid 500 gives columns at 1000, 1500 and 2000, named AA1, AA2
            ' and AA3.
            Dim dStartX As Double = dX
            Dim dEndX As Double = srExt.xMax
            Dim dEndY As Double = srExt.yMax
            Dim sPrefix As String = "AA"
            Dim bEnd As Boolean = False
            Do While dY < dEndY And bEnd = False
                dX = dStartX
                Dim iX As Integer = 0
                Do While dX < dEndX And bEnd = False

                    iX += 1
                    srExt.xMin = dX
                    srExt.yMin = dY
                    srExt.xMax = dX + dGridSize
                    srExt.yMax = dY + dGridSize
                    Dim sSubFile As String
                    ' A target with an extension is a file path, so tiles go into that file's
                    ' directory; otherwise they go into the folder itself.
                    If Path.GetExtension(sFolder).Length = 0 Then
                        sSubFile = sFolder & "\" & sPrefix & iX.ToString & ".vdf"
                    Else
                        sSubFile = Path.GetDirectoryName(sFolder) & "\" & sPrefix & iX.ToString & ".vdf"
                    End If
                    makeVdf(bkg, srExt, sSubFile)
                    dX += dGridSize

                Loop

                dY += dGridSize
                ' Each row gets the next prefix: the second letter advances AA, AB … AZ, then the
                ' first letter advances and the second resets, so AZ is followed by BA.
                If sPrefix.EndsWith("Z") Then
                    sPrefix = Chr(Asc(sPrefix.Substring(0, 1)) + 1) & "A"
                Else
                    sPrefix = sPrefix.Substring(0, 1) & Chr(Asc(sPrefix.Substring(1, 1)) + 1)
                End If
            Loop
        Catch ex As Exception
            ' Any exception during the export marks it failed and writes the message and stack
            ' trace to the trace output. Tiles already saved stay on disk.
            gbExportComplete = False
            Trace.Write(ex.Message)
            Trace.Write(ex.StackTrace)

        End Try
        Trace.Write("End of loop")

    End Sub

    ''' <summary>
    ''' Returns 20000 unless the MAXENTITIES argument holds a positive integer; zero or a negative
    ''' value keeps the default. Non-numeric text makes Integer.Parse throw, which reaches
    ''' splitEsri's Catch and fails the export.
    ''' </summary>
    Private Function getMaxEntities() As Integer
        Dim iMax As Integer = 20000
        Dim sVal As String
        sVal = cmd.Item("MAXENTITIES")
        If sVal.Length > 0 Then
            Dim i = Integer.Parse(sVal)
            If i > 0 Then
                iMax = i
            End If
        End If
        Return iMax
    End Function
    ''' <summary>
    ''' Refresh repaints at once, because the export runs on the UI thread and the message loop
    ''' would not otherwise redraw the box until the export ends.
    ''' </summary>
    Private Sub bkg_StatusUpdate(ByVal sMessage As String)
        txtStatus.Text = sMessage
        txtStatus.Refresh()
    End Sub
    ''' <summary>
    ''' Sets the GIS mode, debug logging and map control, then takes either the interactive path or
    ''' the unattended path, depending on whether an MXD argument is given.
    ''' </summary>
    Public Sub New()
        Dim sLog As String = ""
        Try


            ' This call is required by the designer.
            InitializeComponent()
            ' Add any initialization after the InitializeComponent() call.
            cmd = New CommandLineParser

            ' The command-line MODE takes priority over the ini file. Only ESRI and CADCORP, in
            ' any case, create a map control.
            Dim sGisMode As String = cmd.Item("MODE")

            If sGisMode.Length = 0 Then
                sGisMode = ini.Item("MAPCONTROL", "MODE")
                If sGisMode.Length = 0 Then
                    MsgBox("GIS Mode not set" & vbCrLf & "Either pass a MODE parameter or set MODE= in the ini file [MAPCONTROL] section", MsgBoxStyle.Critical)
                    Me.Close()
                    Exit Sub
                End If
            End If
            sGisMode = sGisMode.ToUpper
            sLog = cmd.Item("DEBUG")
            If sLog.Length = 0 Then
                sLog = ini.Item("DEBUG", "DEBUGFILE")

            End If
            ' The debug file is deleted first, so each run starts a fresh log and does not append
            ' to the last one.
            If sLog.Length > 0 Then
                If File.Exists(sLog) Then File.Delete(sLog)
                Trace.Listeners.Add(New TextWriterTraceListener(sLog))
                ' An unattended run ends without FormClosing's flush, so every line is written at once.
                Trace.AutoFlush = True
            End If
            Trace.WriteLine("Program Started")
            Trace.WriteLine("Command: " & Command())
            If sGisMode = "ESRI" Then
                Trace.WriteLine("ESRI MODE")
                eGisMode = EnumGisMode.ESRI
                Dim bellenoESRI As New CyteTia
                mapControl = bellenoESRI
            ElseIf sGisMode = "CADCORP" Then
                Trace.WriteLine("CADCORP MODE")
                eGisMode = EnumGisMode.CadCorp
                Dim cad As New BellenoGisMapControls.BellenoCadcorpMapControl

                ' The licence string is split on '*' into key and suffix, plus an optional third
                ' part that is passed to setNetworkLicenceServer before the key is set.
                Dim sLicence As String = cmd("CCLIC")
                If sLicence.Length = 0 Then
                    sLicence = ini.Item("CADCORP", "LICENCE")
                End If
                If sLicence.Length > 0 Then
                    Trace.WriteLine("Cadcorp Licence supplied")
                    Dim sLic As String() = sLicence.Split("*"c)
                    If sLic.Length = 3 Then
                        cad.getCadcorpMapControl.setNetworkLicenceServer(sLic(2))
                    End If
                    cad.getCadcorpMapControl.LicenceKey = sLic(0)
                    cad.getCadcorpMapControl.LicenceSuffix = sLic(1)
                End If

                cad.getCadcorpMapControl.Level = BellenoSisControls.BellenoSisMapControl.SISLevels.LEVEL2

                cad.getCadcorpMapControl.Level = BellenoSisControls.BellenoSisMapControl.SISLevels.LEVEL2

                ' Reading Level back after setting it is the licence check: any level other than
                ' LEVEL2 stops the constructor before the map control is added.
                If cad.getCadcorpMapControl.Level <> BellenoSisControls.BellenoSisMapControl.SISLevels.LEVEL2 Then
                    Trace.WriteLine("Licencing error")
                    MsgBox("Cadcorp Licencing Error:" & sLicence)
                    Debugger.Break()
                    Exit Sub
                End If

                mapControl = cad
            End If
            Trace.WriteLine("4")
            ' The rest of the form talks to the map only through this ItpsMapControl view of the
            ' control created above.
            bellenoGisMapControl = DirectCast(mapControl, ItpsMapControl)

            Me.SplitContainer1.Panel2.Controls.Add(mapControl)
            mapControl.Dock = DockStyle.Fill

            Dim sMxdFile As String = ""
            sMxdFile = cmd("MXD")

            ' Without an MXD argument the form is interactive: search, grid size and the layer
            ' list all come from the ini file.
            If sMxdFile.Length = 0 Then
                Trace.WriteLine("No MXD Parameter specfied")
                Dim sLayer, sField As String
                sLayer = ini.Item("SEARCH", "LAYER")
                sField = ini.Item("SEARCH", "FIELD")
                If sLayer.Length > 0 Then
                    gsSearchLayer = sLayer
                    gsSearchField = sField
                    AddHandler tmrSearch.Tick, AddressOf SearchResults
                    tmrSearch.Interval = 500
                    tmrSearch.Stop()
                End If
                LoadSettings()
                LoadLayerList()

                setupToolTips()
            Else
                If sMxdFile.Length > 0 Then
                    AddLayerFromFile(sMxdFile)
                End If
                ' On this unattended path the controls are locked, and the external command runs
                ' 20 seconds later from tmrExternalCmd_Tick.
                Me.SplitContainer1.Enabled = False
                AddHandler tmrExternalCmd.Tick, AddressOf tmrExternalCmd_Tick
                tmrExternalCmd.Interval = 20000
                tmrExternalCmd.Start()
            End If

        Catch ex As Exception
            ' On a setup error, each trace listener is flushed and closed so the log file keeps
            ' the message.
            Trace.WriteLine(ex.Message)
            If sLog.Length > 0 Then
                For Each l As TraceListener In Trace.Listeners
                    l.Flush()
                    l.Close()
                Next
            End If

        End Try

    End Sub
    ''' <summary>
    ''' Runs once, because it stops its own timer first. A VDF argument sets up a single-file export
    ''' of the current view and unlocks the form so GO can run it. A GRP argument runs the export at
    ''' once with full extents to the GRP path with a .vdf extension, writes a matching .log, and
    ''' closes the form. If both are given, the GRP export is written as one file because
    ''' gbDoNotSplit is set.
    ''' </summary>
    Private Sub tmrExternalCmd_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        tmrExternalCmd.Stop()
        Dim sVdfFile As String = cmd.Item("VDF")
        Trace.WriteLine("VDF File: " & sVdfFile)
        If sVdfFile.Length > 0 Then
            Me.SplitContainer1.Enabled = True
            gbDoNotSplit = True
            gbEntireDataset = False
            gsFile = sVdfFile
        End If
        Dim sGridSize As String
        sGridSize = cmd.Item("GRID")
        Trace.WriteLine("Grid Size: " & sGridSize)
        If sGridSize.Length > 0 Then
            ' The GRID value goes through the text box because splitEsri reads the grid size only
            ' from there.
            txtGridSize.Text = sGridSize
        End If
        Dim gpFile As String
        gpFile = cmd.Item("GRP")
        Trace.WriteLine("Group File: " & gpFile)
        If gpFile.Length > 0 Then
            gsFile = gpFile
            gbEntireDataset = True
            splitEsri(Path.ChangeExtension(gpFile, ".vdf"))
            pauseForSecs(5)
            makeLogFile(Path.ChangeExtension(gpFile, ".log"), gbExportComplete)


            Me.Dispose()
            Me.Close()
        End If

    End Sub
    ''' <summary>
    ''' Overwrites any existing file with one line: OK on success, CANCEL otherwise.
    ''' </summary>
    Private Sub makeLogFile(ByVal sLogFile As String, ByVal bSuccess As Boolean)
        Using wr As New StreamWriter(sLogFile, False)
            If bSuccess Then
                wr.WriteLine("OK")
            Else
                wr.WriteLine("CANCEL")

            End If
        End Using
    End Sub
    Private Sub setupToolTips()

    End Sub
    ''' <summary>
    ''' The grid size comes from the ini [Settings] section and defaults to 500 when missing or
    ''' empty.
    ''' </summary>
    Private Sub LoadSettings()
        Dim sVal As String = ini("Settings", "GridSize")
        If Len(sVal) = 0 Then sVal = "500"

        Me.txtGridSize.Text = sVal
    End Sub

    ''' <summary>
    ''' Adds each chosen file not already listed in either state; a file that fails to load is
    ''' skipped silently, and the layer list is then saved once.
    ''' </summary>
    Private Sub btnAddLyr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddLyr.Click

        Dim fd As New System.Windows.Forms.OpenFileDialog

        fd.DefaultExt = "*.lyr"

        fd.Filter = bellenoGisMapControl.getLayerFilterList()
        fd.Multiselect = True
        If fd.ShowDialog = Windows.Forms.DialogResult.OK Then
            For Each f As String In fd.FileNames
                ' The dictionary values hold the path with its suffix, so both suffixed forms must
                ' be checked.
                If Not Me.sLayerFileList.ContainsValue(f & "-ON") And Not Me.sLayerFileList.ContainsValue(f & "-OFF") Then
                    Try
                        AddLayerFromFile(f)

                    Catch ex As Exception

                    End Try
                End If
            Next
            SaveLayerList()
        End If
    End Sub
    ''' <summary>
    ''' Accepts a plain path or one ending in -ON or -OFF, as stored in the ini file; a plain path
    ''' counts as visible. For example, "roads.lyr-OFF" loads roads.lyr hidden. A missing file
    ''' changes nothing, and any error is swallowed.
    ''' </summary>
    Private Sub AddLayerFromFile(ByVal sLayer As String)
        Trace.WriteLine("Opening Layer " & sLayer)
        Try
            Dim bVisible As Boolean = True
            Dim sLyr As String = sLayer
            If sLayer.EndsWith("-ON") Then
                bVisible = True
                sLyr = sLayer.Substring(0, sLayer.Length - 3)
            ElseIf sLayer.EndsWith("-OFF") Then
                bVisible = False
                sLyr = sLayer.Substring(0, sLayer.Length - 4)
            End If
            If File.Exists(sLyr) Then
                bellenoGisMapControl.addLayerFromFile(sLyr)
                If bVisible Then
                    sLayer = sLyr & "-ON"
                Else
                    sLayer = sLyr & "-OFF"
                End If
                Dim i As Integer = 0
                ' The checklist is rebuilt from every layer in the control. Each layer keeps the
                ' entry of the file it came from; a layer new to the map takes the file just
                ' added, and its -ON or -OFF state.
                clbLyrFiles.Items.Clear()
                Do While i < bellenoGisMapControl.layerCount
                    If Not Me.sLayerFileList.ContainsKey(bellenoGisMapControl.getLayerName(i)) Then
                        ' Layers already in the dictionary keep their entry and current
                        ' visibility; only new layers take this file's entry and the requested
                        ' visibility.
                        Me.sLayerFileList(bellenoGisMapControl.getLayerName(i)) = sLayer
                        bellenoGisMapControl.LayerVisibility(i) = bVisible
                    End If

                    Me.clbLyrFiles.Items.Add(bellenoGisMapControl.getLayerName(i), bellenoGisMapControl.LayerVisibility(i))
                    i += 1
                Loop
            End If
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Deletes only the first layer whose name matches exactly; an unknown name does nothing.
    ''' </summary>
    Private Sub RemoveLayer(ByVal sLayer As String)
        For i As Integer = 0 To bellenoGisMapControl.layerCount - 1
            If bellenoGisMapControl.getLayerName(i) = sLayer Then
                bellenoGisMapControl.deleteLayer(i)
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Removes the selected layer from the map and the list. The ini file is rewritten only if the
    ''' name was in the dictionary.
    ''' </summary>
    Private Sub btnRemoveLyr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveLyr.Click
        If Me.clbLyrFiles.SelectedIndex >= 0 Then
            Dim sLayer As String = CStr(clbLyrFiles.Items(clbLyrFiles.SelectedIndex))
            RemoveLayer(sLayer)
            clbLyrFiles.Items.RemoveAt(clbLyrFiles.SelectedIndex)
            If Me.sLayerFileList.ContainsKey(sLayer) Then
                Me.sLayerFileList.Remove(sLayer)
                SaveLayerList()
            End If
        End If


    End Sub
    ''' <summary>
    ''' Every value is written with a leading '?', so two layers give "?a.lyr-ON?b.lyr-OFF".
    ''' LoadLayerList's Split therefore yields an empty first entry, which its length check skips.
    ''' </summary>
    Private Sub SaveLayerList()
        Dim s As String = ""
        For Each l As String In Me.sLayerFileList.Values
            s &= "?" & l
        Next
        ini("MapControl", "Layers") = s
        ini.Save()

    End Sub
    Private Sub LoadLayerList()
        Dim sLayers() As String = Split(ini("MapControl", "Layers"), "?")

        ' All layers are removed first, so the map ends up holding only the saved layers, in saved
        ' order.
        Do While bellenoGisMapControl.layerCount > 0
            bellenoGisMapControl.deleteLayer(0)

        Loop
        For Each lyr As String In sLayers
            If lyr.Length > 0 Then

                AddLayerFromFile(lyr)

            End If
        Next
        ' Checking a layer while the list is rebuilt saves the entries made so far, so the whole
        ' list is saved once all are loaded.
        SaveLayerList()

    End Sub

    ''' <summary>
    ''' Only digits and control keys such as Backspace get through, so a typed grid size is a whole
    ''' number. Pasted text and the GRID argument bypass this filter, which is why splitEsri checks
    ''' the value again.
    ''' </summary>
    Private Sub txtGridSize_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtGridSize.KeyPress
        If Char.IsNumber(e.KeyChar) Or Char.IsControl(e.KeyChar) Then Exit Sub
        e.Handled = True

    End Sub


    ''' <summary>
    ''' Runs from ValidateChildren in btnGO_Click; setting Cancel stops the export and shows a
    ''' five-second tooltip at the control that needs attention.
    ''' </summary>
    Private Sub clbLyrFiles_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles clbLyrFiles.Validating
        If clbLyrFiles.Items.Count < 1 Then
            e.Cancel = True
            ToolTips.Show("Please add at least one lyr file", btnAddLyr, 5000)
            Exit Sub
        End If
        If clbLyrFiles.CheckedItems.Count < 1 Then
            e.Cancel = True
            ToolTips.Show("Please select at least one lyr file", clbLyrFiles, 5000)
        End If

    End Sub

    Private Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' KeyPreview lets the form see F1 whatever control has focus.
        If e.KeyValue = Keys.F1 Then
            Me.bellenoGisMapControl.showHelpInfo()
        End If
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the check state changes, so e.NewValue holds the state being applied
    ''' and the list's own state is still the old one.
    ''' </summary>
    Private Sub clbLyrFiles_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles clbLyrFiles.ItemCheck
        If e.NewValue = CheckState.Checked Then
            MakeLayerVisible(clbLyrFiles.GetItemText(clbLyrFiles.Items(e.Index)))
        Else
            MakeLayerInvisible(clbLyrFiles.GetItemText(clbLyrFiles.Items(e.Index)))
        End If
        mapControl.Refresh()

    End Sub
    ''' <summary>
    ''' Replaces the stored suffix with -OFF, hides the first layer with that name, and saves. A
    ''' name missing from the dictionary throws on lookup, and the Catch leaves everything
    ''' unchanged.
    ''' </summary>
    Private Sub MakeLayerInvisible(ByVal sLayer As String)
        Try
            Dim sFile As String = sLayerFileList(sLayer)
            If sFile.EndsWith("-OFF") Then
                sFile = sFile.Substring(0, sFile.Length - 4)
            ElseIf sFile.EndsWith("-ON") Then
                sFile = sFile.Substring(0, sFile.Length - 3)
            End If
            sLayerFileList(sLayer) = sFile & "-OFF"

            For i As Integer = 0 To Me.bellenoGisMapControl.layerCount - 1
                If bellenoGisMapControl.getLayerName(i) = sLayer Then

                    bellenoGisMapControl.LayerVisibility(i) = False
                    Exit For
                End If
            Next
            SaveLayerList()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Mirror of MakeLayerInvisible: it stores -ON, shows the first layer with that name, and
    ''' saves.
    ''' </summary>
    Private Sub MakeLayerVisible(ByVal sLayer As String)
        Try
            Dim sFile As String = sLayerFileList(sLayer)
            If sFile.EndsWith("-OFF") Then
                sFile = sFile.Substring(0, sFile.Length - 4)
            ElseIf sFile.EndsWith("-ON") Then
                sFile = sFile.Substring(0, sFile.Length - 3)
            End If
            sLayerFileList(sLayer) = sFile & "-ON"

            For i As Integer = 0 To Me.bellenoGisMapControl.layerCount - 1
                If bellenoGisMapControl.getLayerName(i) = sLayer Then

                    bellenoGisMapControl.LayerVisibility(i) = True
                    Exit For
                End If
            Next
            SaveLayerList()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Stops the timer so each pause in typing triggers one search. It then refills the list with
    ''' the non-null matches, opens the drop-down, and puts the caret back at the end of the typed
    ''' text.
    ''' </summary>
    Private Sub SearchResults(ByVal source As System.Windows.Forms.Timer, ByVal e As EventArgs)
        tmrSearch.Stop()
        If cmbSearch.Text.Length > 0 Then
            Me.cmbSearch.Items.Clear()
            Dim sFound As String

            Dim sResults As String() = bellenoGisMapControl.search(gsSearchLayer, gsSearchField, cmbSearch.Text, False)

            If sResults.Length > 0 Then

                For Each sFound In sResults
                    If Not sFound Is Nothing Then Me.cmbSearch.Items.Add(sFound)
                Next
            End If
            Me.cmbSearch.DroppedDown = True
            cmbSearch.SelectionStart = cmbSearch.Text.Length

        End If
    End Sub
    Private Sub lstSearchResults_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Text that exactly matches a listed result is taken as a pick, not typing, so no new search
    ''' is queued.
    ''' </summary>
    Private Sub cmbSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSearch.TextChanged
        If Me.cmbSearch.Items.Contains(cmbSearch.Text) Then


        Else
            Me.tmrSearch.Stop()
            Me.tmrSearch.Start()
        End If

    End Sub

    Private Sub cmbSearch_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSearch.SelectedValueChanged
        bellenoGisMapControl.search(gsSearchLayer, gsSearchField, cmbSearch.Text, True)
    End Sub

    ''' <summary>
    ''' Writes out any buffered trace output when the form closes.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Trace.Flush()
    End Sub

    Private Sub SplitContainer1_Panel2_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles SplitContainer1.Panel2.Paint

    End Sub

    Private Sub clbLyrFiles_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles clbLyrFiles.SelectedIndexChanged

    End Sub

    Private Sub txtStatus_TextChanged(sender As Object, e As EventArgs) Handles txtStatus.TextChanged

    End Sub
End Class
