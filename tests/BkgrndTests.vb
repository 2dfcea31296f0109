Imports Brimeto.BELLENO.BellenoGisMapControls

''' <summary>EsriBkgrnd, exporting a CyteTia map's layers into a VectorDraw drawing.</summary>
Public Class BkgrndTests

    Private Shared Function NewExport(ByVal sData As String, ByVal ParamArray layers() As String) As EsriBkgrnd
        Dim map As New CyteTia
        For Each sLayer As String In layers
            map.addLayerFromFile(Path.Combine(sData, sLayer & ".json"))
        Next
        ' ExportAllFields makes the export write each feature's values as x-properties, which the
        ' expected lines below compare.
        Return New EsriBkgrnd(map.getEsriMapControl) With {.LayerList = layers.Concat({Nothing}).ToArray, .ExportAllFields = True}
    End Function

    <Fact>
    Public Sub PolygonsWithHolesBecomeClosedPolylinesAndTextsTakeTheirAngle()
        Dim sData As String = NewData()
        ' The label is a line from (0,0) to (10,4). Its text is expected at the line's middle,
        ' (5,2), taken from TEXT_ rather than TEXT, and its 90 degrees are expected as π/2
        ' radians.
        WriteCollection(sData, "labels", Feature("LineString", "[[0,0],[10,4]]", """TEXT_"":""Mill"",""TEXT"":""ignored"",""TEXTHEIGHT"":2.5,""TEXTANGLE"":90"))
        Dim bkg As EsriBkgrnd = NewExport(sData, "areas", "labels")
        Dim statuses As New List(Of String)
        AddHandler bkg.statusUpdate, Sub(s) statuses.Add(s)
        bkg.StatusMessage = "job"
        ' The values are expected in the order TOID, THEME, DESCTERM, HEIGHT, not in the order of
        ' the properties in areas.json.
        Dim attributes As String = vbTab & "TOID=a1" & vbTab & "THEME=Buildings" & vbTab & "DESCTERM=Building" & vbTab & "HEIGHT=7"
        ' The shell carries MPOLY=1 and its hole ISHOLE=0. The triangle without a hole is written
        ' open, with empty values for the properties it lacks.
        Assert.Equal({"POLYLINE" & vbTab & "areas" & vbTab & "closed" & vbTab & "0 0;10 0;10 10;0 10;0 0" & attributes & vbTab & "MPOLY=1",
                      "POLYLINE" & vbTab & "areas" & vbTab & "closed" & vbTab & "2 2;4 2;4 4;2 4;2 2" & attributes & vbTab & "ISHOLE=0",
                      "POLYLINE" & vbTab & "areas" & vbTab & "open" & vbTab & "20 0;30 0;30 10;20 0" & vbTab & "TOID=a2" & vbTab & "THEME=" & vbTab & "DESCTERM=" & vbTab & "HEIGHT=",
                      "TEXT" & vbTab & "labels" & vbTab & "Mill" & vbTab & "5 2" & vbTab & "2.5" & vbTab & (Math.PI / 2).ToString(Globalization.CultureInfo.InvariantCulture)},
                     Export(bkg, 0, 0, 100, 100))
        Assert.Equal("Export Count job", statuses.First)
        Assert.Contains("job (Complete @", statuses.Last)
    End Sub

    <Fact>
    Public Sub GroupsInAGroupAndNullToidsArePassedOverAndABadValueFailsTheExport()
        Dim sData As String = NewData()
        WriteCollection(sData, "plots", Feature("LineString", "[[0,0],[5,5]]", """TOID"":""t1"""), Feature("LineString", "[[1,1],[6,6]]", """NAME"":""lot"""))
        WriteCollection(sData, "labels", Feature("LineString", "[[0,0],[10,4]]", """TEXT"":""Mill"",""TEXTHEIGHT"":""tall"""))
        Dim map As New CyteTia
        For Each sFile As String In {"region.lyr", "plots.json", "labels.json"}
            map.addLayerFromFile(Path.Combine(sData, sFile))
        Next
        Dim bkg As New EsriBkgrnd(map.getEsriMapControl) With {.LayerList = {"region", "plots"}}
        ' region.lyr holds the group town.lyr and areas.json. Only the two rings of the first area
        ' lie in the 10 by 10 window. Both plots lines are written, including the one without a
        ' TOID.
        Assert.Equal({"areas", "areas", "plots", "plots"}, Export(bkg, 0, 0, 10, 10).Select(Function(l) l.Split(CChar(vbTab))(1)))
        bkg.LayerList = {"labels"}
        ' The label's height "tall" can't be read as a number, so the whole export throws.
        Assert.Throws(Of InvalidCastException)(Function() Export(bkg, 0, 0, 10, 10))
    End Sub

    <Fact>
    Public Sub TheMiddlePointTestKeepsALineInTheTileHoldingItsMiddleOnly()
        Dim sData As String = NewData()
        WriteCollection(sData, "long", Feature("LineString", "[[0,5],[600,5],[900,5]]", """TOID"":""l1"""))
        Dim bkg As EsriBkgrnd = NewExport(sData, "long")
        Assert.Single(Export(bkg, 0, 0, 500, 500))
        bkg.TestPolylineMiddlePoint = True
        ' The middle is expected to be the line's middle point, (600,5), which lies in the second
        ' tile. The halfway point along the line, (450,5), would lie in the first.
        Assert.Empty(Export(bkg, 0, 0, 500, 500))
        Assert.Single(Export(bkg, 500, 0, 1000, 500))
    End Sub

    <Fact>
    Public Sub PartsOver32000PointsAreThinnedKeepingTheLastPoint()
        Dim sData As String = NewData()
        WriteCollection(sData, "wiggle", Feature("LineString", "[" & String.Join(",", Enumerable.Range(0, 70001).Select(Function(i) "[" & i & "," & (i Mod 2) & "]")) & "]", ""))
        Dim points As String() = Export(NewExport(sData, "wiggle"), 0, 0, 70000, 1).Single.Split(CChar(vbTab))(3).Split(";"c)
        ' Every third point is expected to be kept: indices 0, 3, up to 69999 give 23334 points,
        ' and the last point, 70000, makes 23335.
        Assert.Equal(23335, points.Length)
        Assert.Equal({"0 0", "3 1", "69999 1", "70000 0"}, {points(0), points(1), points(23333), points(23334)})
    End Sub
End Class
