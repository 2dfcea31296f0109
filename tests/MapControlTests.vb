Imports Brimeto.BELLENO.BellenoGisMapControls

''' <summary>CyteTia, the ArcGIS map control, as its callers use it.</summary>
Public Class MapControlTests

    ''' <summary>
    ''' Builds a fresh CyteTia and adds each named file from a new data folder, in argument order.
    ''' Layer index 0 is therefore the first file, and with no files the map starts empty.
    ''' </summary>
    Private Shared Function NewMap(ByVal ParamArray files() As String) As CyteTia
        Dim sData As String = NewData()
        Dim map As New CyteTia
        For Each sFile As String In files
            map.addLayerFromFile(Path.Combine(sData, sFile))
        Next
        Return map
    End Function

    ''' <summary>
    ''' Puts an extents into xMin, yMin, xMax, yMax order, so one array assertion can compare all
    ''' four corners.
    ''' </summary>
    Private Shared Function Corners(ByVal e As ItpsMapControl.Extents) As Double()
        Return {e.xMin, e.yMin, e.xMax, e.yMax}
    End Function

    <Fact>
    Public Sub CountsEntitiesOfFeatureLayersAndGroupChildrenInAWindow()
        Dim map As CyteTia = NewMap("roads.json", "town.lyr")
        Dim window As New ItpsMapControl.Extents(0, 0, 150, 150)
        ' Counts 3 within the 0..150 window for this list of names. A Nothing entry in the list
        ' doesn't make the call fail.
        Assert.Equal(3, map.getNumEntities(window, {"roads", "town", Nothing}))
        ' A name given twice is counted twice. Roads alone gives 1, so town and the Nothing entry
        ' together make up the other 2 of the count above.
        Assert.Equal(2, map.getNumEntities(window, {"roads", "roads"}))
        ' Layer names match by exact case, so "Roads" counts 0 instead of raising an error.
        Assert.Equal(0, map.getNumEntities(window, {"Roads"}))
        ' A group inside the group is passed over.
        Assert.Equal(2, NewMap("region.lyr").getNumEntities(window, {"region"}))
    End Sub

    <Fact>
    Public Sub SearchListsMatchesAnyCaseAndPansToAFirstPoint()
        Dim sData As String = NewData()
        ' Builds 25 points at x 1..25, y 0, named n1..n25. This lets the test check that a search
        ' can return all 25 matches.
        WriteCollection(sData, "many", Enumerable.Range(1, 25).Select(Function(i) Feature("Point", "[" & i & ",0]", """NAME"":""n" & i & """")).ToArray)
        Dim map As New CyteTia
        map.addLayerFromFile(Path.Combine(sData, "roads.json"))
        map.addLayerFromFile(Path.Combine(sData, "sites.json"))
        map.addLayerFromFile(Path.Combine(sData, "many.json"))
        map.addLayerFromFile(Path.Combine(sData, "town.lyr"))
        ' The layer and field are given in a different case, and the text has a leading space and
        ' an apostrophe, yet the call still finds O'Brien House. The returned array has Nothing in
        ' unused slots, slot 0 included, so later checks filter those out.
        Dim found As String() = map.search("SITES", "name", " o'b", False)
        Assert.Equal({Nothing, "O'Brien House"}, found.Take(2))
        Assert.Equal(1, found.Count(Function(s) s IsNot Nothing))
        Assert.Equal(25, map.search("many", "NAME", "N", False).Count(Function(s) s IsNot Nothing))
        ' With the last argument True on the roads layer, only Mill Lane matches "lane".
        Assert.Equal({"Mill Lane"}, map.search("roads", "NAME", "lane", True).Where(Function(s) s IsNot Nothing))
        ' A field that matches nothing gives no names and no error.
        Assert.Empty(map.search("sites", "HEIGHT", "1", False).Where(Function(s) s IsNot Nothing))
        ' Searching the group layer town shows a message containing "err:" instead of throwing.
        Assert.Contains(MessagesShownBy(Sub() map.search("town", "NAME", "mill", False)), Function(t) t.Contains("err:"))
        ' With True on a point layer the call returns Nothing. It centres the view on the match
        ' instead, which is Church at 700,800.
        Assert.Null(map.search("sites", "NAME", "church", True))
        Dim view As ItpsMapControl.Extents = map.getCurrentExtents
        Assert.Equal({700.0, 800.0}, {(view.xMin + view.xMax) / 2, (view.yMin + view.yMax) / 2})
    End Sub

    <Fact>
    Public Sub ExtentsVisibilityAndDeleteActOnTheMap()
        ' The map is typed as ItpsMapControl, so every call here goes through the base type.
        Dim map As ItpsMapControl = NewMap("roads.json", "town.lyr")
        Assert.Equal({0.0, 0.0, 900.0, 900.0}, Corners(map.getFullExtents))
        Assert.Equal({0.0, 0.0, 900.0, 900.0}, Corners(map.getCurrentExtents))
        ' Hiding index 1 must reach the Visible flag of the matching underlying Esri layer, while
        ' layer 0 stays visible.
        map.LayerVisibility(1) = False
        Assert.Equal({True, False}, {map.getEsriMapControl.Layer(0).Visible, map.getEsriMapControl.Layer(1).Visible})
        ' After index 0 is deleted, town moves down to index 0.
        map.deleteLayer(0)
        Assert.Equal(1, map.layerCount)
        Assert.Equal("town", map.getLayerName(0))
    End Sub

    <Fact>
    Public Sub LeftDragZoomsToTheRectangleRightDragPansAndReleaseZoomsOut()
        Dim esri = NewMap().getEsriMapControl
        ' One map unit a pixel, y upwards.
        Dim view As New ESRI.ArcGIS.Geometry.Envelope
        Dim h As Double = esri.ClientSize.Height
        ' The extent is the client size in map units, so pixel (x, y) maps to map (x, h - y). For
        ' example, pixel y 10 becomes h - 10.
        view.PutCoords(0, 0, esri.ClientSize.Width, h)
        esri.Extent = view
        Mouse(esri, "Down", MouseButtons.Left, 10, 10)
        Mouse(esri, "Move", MouseButtons.Left, 50, 40)
        Mouse(esri, "Move", MouseButtons.Left, 80, 80)
        Mouse(esri, "Up", MouseButtons.Left, 80, 80)
        ' The expected rectangle is pixels (10,10) to (50,40), which becomes x 10..50 and y
        ' h-40..h-10. The final Move and Up at (80,80) don't widen it.
        Assert.Equal({10.0, h - 40, 50.0, h - 10}, {esri.Extent.XMin, esri.Extent.YMin, esri.Extent.XMax, esri.Extent.YMax})
        esri.Extent = view
        Mouse(esri, "Down", MouseButtons.Right, 30, 30)
        Mouse(esri, "Move", MouseButtons.Right, 40, 20)
        ' The right drag moves 10 pixels right and 10 up (y 30 to 20). The view follows the
        ' grabbed point, so both minimums become -10 and both maximums drop by 10.
        Assert.Equal({-10.0, -10.0, view.XMax - 10, h - 10}, {esri.Extent.XMin, esri.Extent.YMin, esri.Extent.XMax, esri.Extent.YMax})
        Mouse(esri, "Up", MouseButtons.Right, 40, 20)
        ' Releasing the right button doubles the width and height around the panned centre. With
        ' width w, x runs from -10 - w/2 to 1.5w - 10.
        Assert.Equal({-10 - view.XMax / 2, -10 - h / 2, view.XMax * 1.5 - 10, h * 1.5 - 10}, {esri.Extent.XMin, esri.Extent.YMin, esri.Extent.XMax, esri.Extent.YMax})
    End Sub
End Class
