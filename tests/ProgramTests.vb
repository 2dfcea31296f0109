Imports FM_ESRI_Bkgnd
Imports Brimeto.BELLENO.BellenoGisMapControls

''' <summary>The exporter window, started in process with the ini beside the program.</summary>
Public Class ProgramTests

    <Fact>
    Public Sub StartsInEsriModeWithSavedLayersGridAndSearch()
        Dim sData As String = NewData()
        WriteIni("[MAPCONTROL]", "MODE=ESRI", "[SEARCH]", "LAYER=SITES", "FIELD=name",
                 "[MapControl]", "Layers=?" & sData & "/roads.json-ON?" & sData & "/sites.json-OFF")
        Using frm As New frmMain
            Assert.IsType(Of CyteTia)(frm.SplitContainer1.Panel2.Controls(0))
            Assert.Equal("500", frm.txtGridSize.Text)
            Assert.Equal({"roads", "sites"}, frm.clbLyrFiles.Items.Cast(Of String))
            Assert.Equal({"roads"}, frm.clbLyrFiles.CheckedItems.Cast(Of String))
            frm.cmbSearch.Text = "o'b"
            PumpFor(1000)
            Assert.Equal({"O'Brien House"}, frm.cmbSearch.Items.Cast(Of String))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutModeSaysGisModeNotSet()
        WriteIni("[Settings]", "GridSize=750")
        Dim frm As frmMain = Nothing
        Dim texts = MessagesShownBy(Sub() frm = New frmMain)
        Assert.Contains(texts, Function(t) t.Contains("GIS Mode not set"))
        Assert.Equal(0, frm.SplitContainer1.Panel2.Controls.Count)
    End Sub
End Class
