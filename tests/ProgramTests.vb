Imports FM_ESRI_Bkgnd
Imports Brimeto.BELLENO.BellenoGisMapControls

''' <summary>The exporter window, started in process with the ini beside the program.</summary>
Public Class ProgramTests

    ''' <summary>
    ''' Takes the first control in the right panel, where ESRI mode places the map. The cast fails
    ''' if that panel is empty.
    ''' </summary>
    Private Shared Function Map(ByVal frm As frmMain) As ItpsMapControl
        Return DirectCast(frm.SplitContainer1.Panel2.Controls(0), ItpsMapControl)
    End Function

    Private Shared Function IniLayers() As String
        ' Single throws when there is no Layers= line or there are two, so every caller also
        ' checks that exactly one was written.
        Return File.ReadAllLines(IniPath).Single(Function(l) l.StartsWith("Layers="))
    End Function

    <Fact>
    Public Sub StartsInEsriModeWithSavedLayersGridAndSearch()
        Dim sData As String = NewData()
        ' Each Layers entry is "?", then a path, then -ON or -OFF. The search layer and field are
        ' given in a different case from the layer and field names.
        WriteIni("[MAPCONTROL]", "MODE=ESRI", "[SEARCH]", "LAYER=SITES", "FIELD=name",
                 "[MapControl]", "Layers=?" & sData & "/roads.json-ON?" & sData & "/sites.json-OFF")
        Using frm As New frmMain
            ' With no GridSize in the ini, the box shows 500.
            Assert.Equal("500", frm.txtGridSize.Text)
            ' The list shows each file name without its extension. Only entries marked -ON are
            ' checked.
            Assert.Equal({"roads", "sites"}, frm.clbLyrFiles.Items.Cast(Of String))
            Assert.Equal({"roads"}, frm.clbLyrFiles.CheckedItems.Cast(Of String))
            frm.cmbSearch.Text = "o'b"
            ' The match list fills only after messages are pumped, so the search isn't finished by
            ' the moment Text is set.
            PumpFor(1000)
            Assert.Equal({"O'Brien House"}, frm.cmbSearch.Items.Cast(Of String))
            frm.cmbSearch.SelectedIndex = 0
            Dim view = Map(frm).getCurrentExtents
            ' Picking the match centres the map on its point at 50,60.
            Assert.Equal({50.0, 60.0}, {(view.xMin + view.xMax) / 2, (view.yMin + view.yMax) / 2})
        End Using
    End Sub

    <Fact>
    Public Sub WithoutModeSaysGisModeNotSet()
        WriteIni("[Settings]", "GridSize=750")
        Dim frm As frmMain = Nothing
        ' The form is assigned inside the lambda so the test can inspect it after its messages are
        ' captured.
        Dim texts = MessagesShownBy(Sub() frm = New frmMain)
        Assert.Contains(texts, Function(t) t.Contains("GIS Mode not set"))
        ' With no mode set, no map control is added to the panel.
        Assert.Equal(0, frm.SplitContainer1.Panel2.Controls.Count)
    End Sub

    <Fact>
    Public Sub CadcorpModeEndsInTheLicencingError()
        WriteIni("[MAPCONTROL]", "MODE=CADCORP", "[CADCORP]", "LICENCE=key*suffix*server")
        Dim frm As frmMain = Nothing
        Dim texts = MessagesShownBy(Sub() frm = New frmMain)
        ' The LICENCE value, asterisks included, appears unchanged in the error text.
        Assert.Contains(texts, Function(t) t.Contains("Cadcorp Licencing Error:key*suffix*server"))
        Assert.Equal(0, frm.SplitContainer1.Panel2.Controls.Count)
    End Sub

    <Fact>
    Public Sub DebugFileIsMadeAnewEachStart()
        Dim sLog As String = Path.Combine(NewData(), "trace.log")
        ' This old content must be gone after start, which shows the file is rewritten rather than
        ' appended to.
        File.WriteAllText(sLog, "last run" & vbLf)
        WriteIni("[MAPCONTROL]", "MODE=ESRI", "[DEBUG]", "DEBUGFILE=" & sLog)
        Try
            Using frm As New frmMain
            End Using
            Assert.StartsWith("Program Started", File.ReadAllText(sLog))
        Finally
            ' Closes and removes every text-writer trace listener so the log file is released.
            ' Without this, later tests could keep writing into it.
            Trace.Listeners.OfType(Of TextWriterTraceListener).ToList.ForEach(Sub(l)
                                                                                   l.Close()
                                                                                   Trace.Listeners.Remove(l)
                                                                               End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub EachLayerKeepsItsFileAndItsUncheckedStateAcrossRestarts()
        Dim sData As String = NewData()
        WriteIni("[MAPCONTROL]", "MODE=ESRI", "[Settings]", "GridSize=750",
                 "[MapControl]", "Layers=?" & sData & "/roads.json-ON?" & sData & "/town.lyr-ON")
        Using frm As New frmMain
            Assert.Equal("750", frm.txtGridSize.Text)
            frm.clbLyrFiles.SetItemChecked(1, False)
            ' Unchecking list item 1 hides map layer 1, because list and map share indexes.
            Assert.False(Map(frm).LayerVisibility(1))
        End Using
        ' Disposing the form rewrites the ini. Order and paths are kept, and only town switches to
        ' -OFF.
        Assert.Equal("Layers=?" & sData & "/roads.json-ON?" & sData & "/town.lyr-OFF", IniLayers)
        ' Two restarts show the saved state is read back and written out again unchanged.
        For restart As Integer = 1 To 2
            Using frm As New frmMain
                Assert.Equal({"roads", "town"}, frm.clbLyrFiles.Items.Cast(Of String))
                Assert.Equal({"roads"}, frm.clbLyrFiles.CheckedItems.Cast(Of String))
                Assert.Equal({True, False}, {Map(frm).LayerVisibility(0), Map(frm).LayerVisibility(1)})
            End Using
        Next
    End Sub

    <Fact>
    Public Sub MapDocumentReplacesTheLayers()
        Dim sData As String = NewData()
        WriteIni("[MAPCONTROL]", "MODE=ESRI", "[MapControl]", "Layers=?" & sData & "/roads.json-ON?" & sData & "/doc.mxd-ON")
        Using frm As New frmMain
            ' The map document listed after roads replaces every layer, leaving only sites in both
            ' the list and the map.
            Assert.Equal({"sites"}, frm.clbLyrFiles.Items.Cast(Of String))
            Assert.Equal(1, Map(frm).layerCount)
        End Using
    End Sub

    <Fact>
    Public Sub RemoveTakesTheSelectedLayerFromMapListAndIni()
        Dim sData As String = NewData()
        WriteIni("[MAPCONTROL]", "MODE=ESRI", "[MapControl]", "Layers=?" & sData & "/roads.json-ON?" & sData & "/sites.json-ON")
        Using frm As New frmMain
            ' PerformClick does nothing on a button that can't be selected, so the form must be
            ' shown first.
            frm.Show()
            frm.clbLyrFiles.SelectedIndex = 0
            frm.btnRemoveLyr.PerformClick()
            Assert.Equal({"sites"}, frm.clbLyrFiles.Items.Cast(Of String))
            Assert.Equal("sites", Map(frm).getLayerName(0))
            Assert.Equal(1, Map(frm).layerCount)
        End Using
        ' Removing roads drops its entry from the ini written on dispose.
        Assert.Equal("Layers=?" & sData & "/sites.json-ON", IniLayers)
    End Sub

    <Fact>
    Public Sub ExportWritesTheViewIntoOneFileNamedAfterTheFolder()
        Dim sData As String = NewData()
        Dim sOut As String = Path.Combine(sData, "Town")
        Directory.CreateDirectory(sOut)
        WriteIni("[MAPCONTROL]", "MODE=ESRI", "[MapControl]", "Layers=?" & sData & "/roads.json-ON?" & sData & "/sites.json-ON")
        Using frm As New frmMain
            ' Writes one file named after the target folder's last part, here Town.vdf.
            frm.splitEsri(sOut)
            ' Each line holds tab-separated fields: type, layer, "open" for polylines, then
            ' vertices as "x y" joined by ";", then FIELD=value pairs. A missing TOID is still
            ' written as "TOID=".
            Assert.Equal({"POLYLINE" & vbTab & "roads" & vbTab & "open" & vbTab & "0 0;100 100;200 100" & vbTab & "TOID=r1" & vbTab & "NAME=High Street",
                          "POLYLINE" & vbTab & "roads" & vbTab & "open" & vbTab & "600 600;900 900" & vbTab & "TOID=r2" & vbTab & "NAME=Mill Lane",
                          "POINT" & vbTab & "sites" & vbTab & "50 60" & vbTab & "TOID=p1" & vbTab & "NAME=O'Brien House",
                          "POINT" & vbTab & "sites" & vbTab & "700 800" & vbTab & "TOID=" & vbTab & "NAME=Church"},
                         File.ReadAllLines(Path.Combine(sOut, "Town.vdf")))
            Assert.Contains("Town.vdf (Complete @", frm.txtStatus.Text)
            ' A file that can't be saved, after every retry, fails the export.
            File.WriteAllText(Path.Combine(sData, "plain"), "")
            ' "plain" is a file, so a path beneath it can't be created.
            frm.splitEsri(Path.Combine(sData, "plain", "Town"))
            ' The private flag is read by reflection because the failure isn't exposed any other
            ' way.
            Assert.False(CBool(Field(frm, "gbExportComplete").GetValue(frm)))
        End Using
    End Sub

    <Fact>
    Public Sub ExportWantsACheckedLayer()
        Dim sData As String = NewData()
        WriteIni("[MAPCONTROL]", "MODE=ESRI", "[MapControl]", "Layers=?" & sData & "/roads.json-OFF")
        Using frm As New frmMain
            frm.Show()
            ' With the only layer unchecked, the click shows no message box.
            Assert.Empty(MessagesShownBy(Sub() frm.btnGO.PerformClick()))
        End Using
    End Sub

    <Fact>
    Public Sub VdfRunExportsTheViewToThatFileLogsAndCloses()
        Dim sData As String = NewData()
        WriteIni("[MAPCONTROL]", "MODE=ESRI", "[MapControl]", "Layers=?" & sData & "/sites.json-ON")
        Dim frm As New frmMain
        frm.Show()
        ' What the VDF parameter sets when the unattended timer fires.
        Field(frm, "gbDoNotSplit").SetValue(frm, True)
        Field(frm, "gsFile").SetValue(frm, Path.Combine(sData, "view.vdf"))
        frm.btnGO.PerformClick()
        ' Sites holds two points, so the file has two lines.
        Assert.Equal(2, File.ReadAllLines(Path.Combine(sData, "view.vdf")).Length)
        ' The log is named after the output file with a .log extension.
        Assert.Equal("OK", File.ReadAllText(Path.Combine(sData, "view.log")).Trim)
        ' After an unattended export, the form disposes itself.
        Assert.True(frm.IsDisposed)
    End Sub

    <Fact>
    Public Sub GridSizeTakesDigitsOnly()
        WriteIni("[MAPCONTROL]", "MODE=ESRI")
        Using frm As New frmMain
            Dim letter As New KeyPressEventArgs("x"c)
            Dim digit As New KeyPressEventArgs("7"c)
            Raise(frm.txtGridSize, "OnKeyPress", letter)
            Raise(frm.txtGridSize, "OnKeyPress", digit)
            ' A letter is marked handled and so rejected, while a digit passes through.
            Assert.Equal({True, False}, {letter.Handled, digit.Handled})
        End Using
    End Sub

    <Fact>
    Public Sub F1ShowsTheLicencePagesAndStatus()
        WriteIni("[MAPCONTROL]", "MODE=ESRI")
        Using frm As New frmMain
            ' F1 shows exactly two message boxes.
            Assert.Equal(2, MessagesShownBy(Sub() Raise(frm, "OnKeyDown", New KeyEventArgs(Keys.F1))).Count)
        End Using
    End Sub
End Class
