Imports Brimeto.BELLENO.BellenoGisMapControls

''' <summary>The Cadcorp classes, made directly: the program's CADCORP mode stops at the licence.</summary>
Public Class CadcorpTests

    <Fact>
    Public Sub CadcorpMapControlLoadsCountsSearchesAndPans()
        Dim sData As String = NewData()
        Dim map As ItpsMapControl = New BellenoCadcorpMapControl
        map.addLayerFromFile(Path.Combine(sData, "roads.json"))
        map.addLayerFromFile(Path.Combine(sData, "town.lyr"))
        ' roads.json gives roads. town.lyr then gives each of its feature layers, roads again and
        ' sites.
        Assert.Equal({"roads", "roads", "sites"}, Enumerable.Range(0, map.layerCount).Select(AddressOf map.getLayerName))
        ' The window holds the first road in each of the two roads layers and the site at (50,60).
        ' The far road and Church lie outside it, so the count is 3.
        Assert.Equal(3, map.getNumEntities(New ItpsMapControl.Extents(0, 0, 150, 150), {"roads", "sites", Nothing}))
        ' Layer and field names match in any case, and " o'b" with False finds "O'Brien House".
        ' With True, "church" finds nothing, although a site is named Church, and gives Nothing
        ' rather than an empty list.
        Assert.Equal({"O'Brien House"}, map.search("SITES", "name", " o'b", False))
        Assert.Null(map.search("sites", "NAME", "church", True))
        Dim view As ItpsMapControl.Extents = map.getCurrentExtents
        ' The view is expected to end centred on (700,800), the point of the site named Church.
        Assert.Equal({700.0, 800.0}, {(view.xMin + view.xMax) / 2, (view.yMin + view.yMax) / 2})
        map.LayerVisibility(2) = False
        Assert.False(map.LayerVisibility(2))
        map.deleteLayer(0)
        Assert.Equal(2, map.layerCount)
        ' A map document replaces every loaded layer with the layers it lists, here sites alone.
        map.addLayerFromFile(Path.Combine(sData, "doc.mxd"))
        Assert.Equal({"sites"}, Enumerable.Range(0, map.layerCount).Select(AddressOf map.getLayerName))
    End Sub

    <Fact>
    Public Sub CadcorpBkgrndExportsTheItemsInTheWindow()
        Dim sData As String = NewData()
        Dim map As New BellenoCadcorpMapControl
        map.addLayerFromFile(Path.Combine(sData, "areas.json"))
        map.addLayerFromFile(Path.Combine(sData, "town.lyr"))
        Dim bkg As New CadcorpBkgrnd(map.getCadcorpMapControl) With {.LayerList = {"areas", "roads", "sites", Nothing}, .ExportAllFields = True}
        Dim attributes As String = vbTab & "DESCTERM=Building" & vbTab & "TOID=a1" & vbTab & "THEME=Buildings" & vbTab & "HEIGHT=7"
        ' Unlike the EsriBkgrnd export, every area ring, the triangle included, is written closed,
        ' with no MPOLY or ISHOLE. The values follow the order of the properties in areas.json.
        Assert.Equal({"POLYLINE" & vbTab & "areas" & vbTab & "closed" & vbTab & "0 0;10 0;10 10;0 10;0 0" & attributes,
                      "POLYLINE" & vbTab & "areas" & vbTab & "closed" & vbTab & "2 2;4 2;4 4;2 4;2 2" & attributes,
                      "POLYLINE" & vbTab & "areas" & vbTab & "closed" & vbTab & "20 0;30 0;30 10;20 0" & vbTab & "DESCTERM=" & vbTab & "TOID=a2" & vbTab & "THEME=" & vbTab & "HEIGHT=",
                      "POLYLINE" & vbTab & "roads" & vbTab & "open" & vbTab & "0 0;100 100;200 100" & vbTab & "TOID=r1" & vbTab & "NAME=High Street",
                      "POINT" & vbTab & "sites" & vbTab & "50 60" & vbTab & "NAME=O'Brien House" & vbTab & "TOID=p1"},
                     Export(bkg, 0, 0, 50, 60))
        bkg.TestPolylineMiddlePoint = True
        ' The road's middle point, (100,100), lies outside the window, so the middle point test
        ' drops roads while areas and sites stay.
        Assert.Equal({"areas", "sites"}, Export(bkg, 0, 0, 50, 60).Select(Function(l) l.Split(CChar(vbTab))(1)).Distinct)
    End Sub
End Class
