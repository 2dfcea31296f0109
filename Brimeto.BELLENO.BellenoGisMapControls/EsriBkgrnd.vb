' Copies vector features from an ArcGIS map control into a VectorDraw drawing, limited to a
' rectangular window. createBackgroundVdf builds an intersects filter from the window. It then
' finds the map layers whose names appear in LayerList, going one level into group layers, and
' passes each feature layer to DumpToVD. DumpToVD opens a cursor, creates a drawing layer with the
' same name and hands every feature to CreateVD. CreateVD turns polygons, polylines and points
' into drawing entities or text labels and attaches attribute values through AddXProperties. The
' drawing given to createBackgroundVdf is kept in a field that the other methods read, so
' LayerList and the option properties must be set before that call.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports Extents = Brimeto.BELLENO.BellenoGisMapControls.ItpsMapControl.Extents
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports VDProLib5
Imports System.Windows.Forms

''' <summary>
''' Export state (the target drawing and the options) lives in instance fields, so one instance
''' should serve one export at a time.
''' </summary>
Public Class EsriBkgrnd
    Implements IMapBkgrnd

    ''' <summary>
    ''' Raised when an export starts, at most about every two seconds while features are converted,
    ''' and when it completes. VB events run handlers synchronously on the exporting thread.
    ''' </summary>
    Public Event statusUpdate(ByVal sStatus As String) Implements IMapBkgrnd.statusUpdate
    Private sVdfFile As String
    Private sGrpFile As String
    ''' <summary>
    ''' Target drawing for the current export. It is assigned at the start of createBackgroundVdf,
    ''' and DumpToVD, CreateVD and AddXProperties write every entity through it.
    ''' </summary>
    Private VD As AxVDProLib5.AxVDPro
    Private gbExportAllFields As Boolean
    Private dGridSize As Double
    Private iMaxEntities As Integer
    ''' <summary>
    ''' When True, CreateVD keeps a shape only if its chosen test point lies inside the export
    ''' window; when False, every shape the query returns is drawn.
    ''' </summary>
    Private gbTestPolylineMiddlePoint As Boolean
    ''' <summary>
    ''' Names of map layers to export, compared with each map layer's Name by string equality.
    ''' Nothing entries are skipped, but the array itself must be set before createBackgroundVdf
    ''' runs its loop.
    ''' </summary>
    Private sLayerList() As String
    Private sApplicationPath As String
    ''' <summary>
    ''' Free text appended to each status event and trace line so the current export can be
    ''' identified.
    ''' </summary>
    Private gsStatusMessage As String


    Public Property TestPolylineMiddlePoint() As Boolean Implements IMapBkgrnd.TestPolylineMiddlePoint
        Get
            Return gbTestPolylineMiddlePoint
        End Get
        Set(value As Boolean)
            gbTestPolylineMiddlePoint = value
        End Set
    End Property
    Public Property StatusMessage() As String Implements IMapBkgrnd.StatusMessage
        Get
            Return gsStatusMessage
        End Get
        Set(value As String)
            gsStatusMessage = value
        End Set
    End Property
    Public Property ApplicationPath() As String Implements IMapBkgrnd.ApplicationPath
        Get
            Return sApplicationPath
        End Get
        Set(value As String)
            sApplicationPath = value
        End Set
    End Property
    Public Property LayerList() As String() Implements IMapBkgrnd.LayerList
        Get
            Return sLayerList
        End Get
        Set(value As String())
            sLayerList = value
        End Set
    End Property

    Public Property gridSize() As Double Implements IMapBkgrnd.gridSize
        Get
            Return dGridSize
        End Get
        Set(value As Double)
            dGridSize = value
        End Set
    End Property

    ''' <summary>
    ''' When True, AddXProperties copies every field of each row, not only the six fixed attributes.
    ''' </summary>
    Public Property ExportAllFields() As Boolean Implements IMapBkgrnd.ExportAllFields
        Get
            Return gbExportAllFields
        End Get
        Set(value As Boolean)
            gbExportAllFields = value
        End Set
    End Property

    ''' <summary>
    ''' The map control supplies the layers that are searched and the spatial reference used both
    ''' for the filter window and for projecting each shape.
    ''' </summary>
    Public Sub New(ByVal mapControl As ESRI.ArcGIS.Controls.AxMapControl)
        ESRIMap = mapControl
    End Sub

    Private ESRIMap As ESRI.ArcGIS.Controls.AxMapControl

    ''' <summary>
    ''' Exports the requested layers' features that intersect the window into the given drawing.
    ''' It returns the number of features converted over all layers; an error goes to the caller.
    ''' </summary>
    Private Function createBackgroundVdf(ByVal VD As AxVDProLib5.AxVDPro, ByVal window As Extents) As Integer Implements IMapBkgrnd.createBackgroundVdf
        ' Running total of features converted across all layers. It stays 0 when no listed name
        ' matches a map layer.
        Dim RowCount As Int32
        Try
            ' Must happen before any DumpToVD call, because DumpToVD and CreateVD add entities
            ' through this field and not through the parameter.
            Me.VD = VD
            Dim sourceWindow As Envelope
            sourceWindow = New Envelope
            sourceWindow.PutCoords(window.xMin, window.yMin, window.xMax, window.yMax)
            Dim aTable As ESRI.ArcGIS.Geodatabase.ITable
            Dim spfil As ESRI.ArcGIS.Geodatabase.SpatialFilter
            spfil = New ESRI.ArcGIS.Geodatabase.SpatialFilter
            spfil.Geometry = sourceWindow
            ' Tagging the window with the map's spatial reference lets the query relate the window
            ' coordinates to each layer's own coordinate system.
            spfil.Geometry.SpatialReference = ESRIMap.SpatialReference
            ' Intersects also returns features only partly inside the window. With
            ' TestPolylineMiddlePoint, CreateVD decides per feature, from one chosen point,
            ' whether it is actually drawn; without it, every feature returned is drawn.
            spfil.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            RaiseEvent statusUpdate("Export Count " & gsStatusMessage)
            Trace.WriteLine("Exporting " & gsStatusMessage)

            ' Layers are exported in LayerList order, and every map layer is checked against each
            ' name. Two map layers sharing a name are therefore both exported, and a name listed
            ' twice is exported twice.
            For Each layer As String In sLayerList
                If layer IsNot Nothing Then
                    Trace.WriteLine("Layer " & layer)
                    For index As Integer = 0 To ESRIMap.LayerCount - 1
                        Dim lyr = ESRIMap.Layer(index)
                        aTable = Nothing
                        If lyr.Name = layer Then
                            Dim bFound As Boolean = False
                            Trace.WriteLine("Found Layer " & layer & " in ESRI")
                            If Not bFound Then
                                ' Feature layers are read through their ITable interface. If that
                                ' cast yields Nothing, the layer is still marked as handled, so
                                ' the group-layer test below is skipped for it.
                                If TypeOf (lyr) Is ESRI.ArcGIS.Carto.FeatureLayer Then
                                    Trace.WriteLine("Layer cast OK")
                                    aTable = TryCast(lyr, ESRI.ArcGIS.Geodatabase.ITable)
                                    If aTable IsNot Nothing Then
                                        Trace.WriteLine("Tab cast OK")
                                        RowCount += DumpToVD(aTable, spfil, sourceWindow, layer)
                                    End If
                                    bFound = True
                                End If
                            End If

                            ' Reached only when the matching layer is not a feature layer.
                            If Not bFound Then
                                Dim grplayer = TryCast(lyr, GroupLayer)
                                If (grplayer IsNot Nothing) Then
                                    Dim grp = TryCast(grplayer, ICompositeLayer)
                                    ' All feature-layer children of a matching group are
                                    ' exported, each under its own name rather than the group's.
                                    For childIndex As Integer = 0 To grp.Count - 1
                                        ' Children that are not feature layers, such as nested
                                        ' groups, cast to Nothing and are skipped, so only one
                                        ' level of grouping is exported.
                                        Dim featureLayer = TryCast(grp.Layer(childIndex), FeatureLayer)
                                        aTable = TryCast(featureLayer, ITable)
                                        If aTable IsNot Nothing Then
                                            RowCount += DumpToVD(aTable, spfil, sourceWindow, featureLayer.Name)
                                        End If
                                    Next
                                End If
                                bFound = True
                            End If
                        End If
                    Next
                End If

            Next

            RaiseEvent statusUpdate("Exporting " & gsStatusMessage & " (Complete @ " & Now.ToShortTimeString & ")")
            Trace.WriteLine("Exporting " & gsStatusMessage & " (Complete)")
        Catch ex As Exception
            ' A bare Throw rethrows the same exception with its stack trace, so RowCount is
            ' returned only when every layer succeeded.
            Throw
        End Try
        Return RowCount
    End Function

    ''' <summary>
    ''' Runs the filtered search on one table and puts every feature on a drawing layer named
    ''' sLayerName. It returns the number of rows that were features; CreateVD may add zero, one or
    ''' several entities for one feature, so this is not an entity count.
    ''' </summary>
    Private Function DumpToVD(ByVal tab As ESRI.ArcGIS.Geodatabase.Table, ByVal spfil As ESRI.ArcGIS.Geodatabase.SpatialFilter, ByVal Tile As IEnvelope, ByVal sLayerName As String) As Int32
        Trace.WriteLine("DumpToVD")

        Trace.WriteLine("Tile Min " & Tile.XMin.ToString & "," & Tile.YMin.ToString)
        Trace.WriteLine("Tile Max " & Tile.XMax.ToString & "," & Tile.YMax.ToString)

        ' RowCount runs the filter query a separate time only for this trace line.
        Trace.WriteLine("Filtered Entity Count=" & tab.RowCount(spfil).ToString)

        Dim FC As ESRI.ArcGIS.Geodatabase.ICursor
        ' A recycling cursor reuses one row object for each NextRow, so row and ftr are only valid
        ' until the next fetch. CreateVD therefore reads the row immediately.
        FC = tab.Search(spfil, True)
        ' Making the new layer active is what places every entity that CreateVD adds onto the
        ' layer named after the feature layer.
        VD.ActiveDocument.Layers.Add(sLayerName)
        VD.ActiveDocument.ActiveLayer = sLayerName

        Dim dclPropList As Dictionary(Of String, Int32)

        ' Field indexes are looked up once per table. FindField returns -1 for a missing field,
        ' which AddXProperties uses to skip that attribute for every row.
        dclPropList = New Dictionary(Of String, Int32)
        dclPropList.Clear()
        dclPropList.Add("TOID", tab.FindField("TOID"))
        dclPropList.Add("THEME", tab.FindField("THEME"))
        dclPropList.Add("FEATCODE", tab.FindField("FEATCODE"))
        dclPropList.Add("MAKE", tab.FindField("MAKE"))
        dclPropList.Add("DESCGROUP", tab.FindField("DESCGROUP"))
        dclPropList.Add("DESCTERM", tab.FindField("DESCTERM"))

        Dim row As ESRI.ArcGIS.Geodatabase.IRow
        Dim ftr As ESRI.ArcGIS.Geodatabase.IFeature
        Dim UpdatedEntityCount As Int32 = 0
        row = FC.NextRow
        ' Progress is throttled: an event fires only once the clock passes LastUpdate, and the
        ' deadline then moves two seconds ahead. A layer of 10,000 features raises roughly one
        ' event per two seconds rather than one per feature.
        Dim LastUpdate As DateTime = Now.AddSeconds(2)
        Dim sMsg As String = "Exporting VD Features" & gsStatusMessage
        Do While row IsNot Nothing

            ' Rows that are not features are traced and skipped, and they are not counted.
            ftr = TryCast(row, ESRI.ArcGIS.Geodatabase.IFeature)
            If ftr IsNot Nothing Then
                CreateVD(ftr.Shape, row, dclPropList, Tile)
                UpdatedEntityCount += 1
                If LastUpdate.Ticks < Now.Ticks Then
                    LastUpdate = Now.AddSeconds(2)
                    RaiseEvent statusUpdate(sMsg & " (" & UpdatedEntityCount.ToString & ") @ " & Now.ToShortTimeString)
                    Trace.WriteLine(sMsg & " (" & UpdatedEntityCount.ToString & ")")
                End If

            Else
                Trace.WriteLine("ftr cast failed")
            End If
            row = FC.NextRow
        Loop
        Trace.WriteLine("No of entities created=" & UpdatedEntityCount.ToString)

        Return UpdatedEntityCount

    End Function


    ''' <summary>
    ''' Converts one feature's shape into entities on the active drawing layer. A polygon whose
    ''' first exterior ring has holes becomes one closed polyline per ring. Other polygons,
    ''' polylines and rings become one open polyline or text label per part. Points become drawing
    ''' points, and any other geometry type shows a message and adds nothing.
    ''' </summary>
    Private Sub CreateVD(ByVal geom As IGeometry, ByVal row As IRow, ByVal xproplist As Dictionary(Of String, Int32), ByVal tile As IEnvelope)
        Dim Coordlist As Object() = Nothing
        Dim line As vdPolyline
        Dim text As vdText
        Dim point As IPoint
        ' Project changes the shape in place, so every coordinate read below is in the map's
        ' system, the same system as the window used by the middle-point tests.
        geom.Project(ESRIMap.SpatialReference)

        Trace.WriteLine("Convert EntType:" & geom.GeometryType)
        Select Case geom.GeometryType
            Case esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryRing
                Trace.WriteLine("PolyAnal")
                Dim bPolysAdded As Boolean = False
                Dim poly As IPolygon4 = Nothing
                Dim curr As IPointCollection
                If geom.GeometryType = esriGeometryType.esriGeometryPolygon Then
                    poly = TryCast(geom, IPolygon4)
                    ' Only the first exterior ring is taken from the bag, so InteriorRingCount
                    ' below counts the holes of that ring alone. A polygon whose first ring has no
                    ' holes goes to the per-part path further down.
                    Dim eRings = poly.ExteriorRingBag
                    Dim allowMPoly As Boolean = True
                    Dim o As IEnumGeometry = TryCast(eRings, IEnumGeometry)
                    o.Reset()
                    Dim ring As IRing = TryCast(o.Next, IRing)


                    Trace.WriteLine("DonutCount:" & poly.InteriorRingCount(ring))

                    If poly.InteriorRingCount(ring) = 1 And 0 Then
                        Dim ToidStr As String = ""

                        If (row.Fields.FindField("Toid") >= 0) Then
                            ToidStr = row.Value(row.Fields.FindField("Toid")).ToString
                        End If

                        If (ToidStr = "5000005101962282") Then
                            ToidStr = ToidStr
                            allowMPoly = True
                        End If
                        Dim coll As IGeometryCollection
                        coll = TryCast(poly, IGeometryCollection)
                        Dim i As Integer = 0
                        Dim iPointCount As Integer = 0

                        Do Until i >= coll.GeometryCount
                            curr = TryCast(coll.Geometry(i), IPointCollection)
                            Trace.WriteLine("Original:" & curr.PointCount)
                            iPointCount = iPointCount + curr.PointCount
                            i = i + 1
                        Loop

                        If iPointCount > 32000 Then
                            iPointCount = iPointCount
                        End If

                        poly.SimplifyEx(False, True, True)

                        Trace.WriteLine("DonutCountNow:" & poly.InteriorRingCount(ring))
                        Dim NewColl As IGeometryCollection
                        NewColl = TryCast(poly, IGeometryCollection)
                        i = 0
                        Dim FirstPt As IPoint = Nothing
                        Dim PointCumulation As Integer = 0
                        Dim PrevPointCumulation As Integer = 0
                        Do Until i >= NewColl.GeometryCount
                            curr = TryCast(NewColl.Geometry(i), IPointCollection)
                            Trace.WriteLine("New:" & curr.PointCount)
                            PrevPointCumulation = PointCumulation
                            If i = 0 Then
                                PointCumulation = curr.PointCount
                                ReDim Coordlist(curr.PointCount - 1)
                            Else
                                PointCumulation = PointCumulation + curr.PointCount + 1
                                ReDim Preserve Coordlist(PointCumulation - 1)
                            End If
                            Dim j As Integer
                            For j = 0 To curr.PointCount - 1
                                point = curr.Point(j)
                                Coordlist(PrevPointCumulation + j) = New Object() {point.X, point.Y}
                                If i = 0 Then
                                    FirstPt = point
                                End If
                            Next
                            If i > 0 Then
                                Coordlist(PointCumulation - 1) = New Object() {FirstPt.X, FirstPt.Y}
                            End If
                            i = i + 1
                        Loop
                        If Not gbTestPolylineMiddlePoint Or (testPointInsideRectangle(FirstPt, tile.LowerLeft.X, tile.LowerLeft.Y, tile.Height, tile.Width)) Then
                            If allowMPoly Then
                                line = VD.ActiveDocument.Entities.AddPolyLine(Coordlist)
                                line.Flag = vdConstPlineFlag.VD_PLINE_CLOSED
                                AddXProperties(line, row, xproplist)
                                line.XProperties.AddXProperty("MPOLY", vdConstXPropType.vdString, "True")
                            End If
                        End If
                        bPolysAdded = True

                    ElseIf poly.InteriorRingCount(ring) > 0 Then
                        Dim ToidStr As String = ""
                        If (row.Fields.FindField("Toid") >= 0) Then
                            ToidStr = row.Value(row.Fields.FindField("Toid")).ToString
                        End If

                        If (ToidStr = "5000005101962282") Then
                            ToidStr = ToidStr
                        End If
                        If (ToidStr = "1000001771530731") Then
                            ToidStr = ToidStr
                        End If
                        Dim coll As IGeometryCollection
                        coll = TryCast(poly, IGeometryCollection)
                        Dim i As Integer = 0
                        ' FirstPt is overwritten for every vertex of ring 0, so it ends as that
                        ' ring's last vertex. Because later rings reuse it, all rings of one
                        ' polygon pass or fail the window test together.
                        Dim FirstPt As IPoint = Nothing
                        If coll.GeometryCount - 1 <> poly.InteriorRingCount(ring) Then
                            ToidStr = ToidStr
                        End If
                        Do Until i >= coll.GeometryCount
                            curr = TryCast(coll.Geometry(i), IPointCollection)
                            Trace.WriteLine("New:" & curr.PointCount)
                            ' The coordinate list is rebuilt for each ring as {X, Y} pairs; Z
                            ' values are not copied.
                            ReDim Coordlist(curr.PointCount - 1)
                            Dim j As Integer
                            For j = 0 To curr.PointCount - 1
                                point = curr.Point(j)
                                Coordlist(j) = New Object() {point.X, point.Y}
                                If i = 0 Then
                                    FirstPt = point
                                End If
                            Next
                            If Not gbTestPolylineMiddlePoint Or (testPointInsideRectangle(FirstPt, tile.LowerLeft.X, tile.LowerLeft.Y, tile.Height, tile.Width)) Then
                                If allowMPoly Then
                                    line = VD.ActiveDocument.Entities.AddPolyLine(Coordlist)
                                    line.Flag = vdConstPlineFlag.VD_PLINE_CLOSED
                                    AddXProperties(line, row, xproplist)
                                    ' With three rings (one exterior and two holes), ring 0 gets
                                    ' MPOLY "2", ring 1 gets ISHOLE "1" and ring 2 gets ISHOLE
                                    ' "0". MPOLY gives how many hole polylines follow, and ISHOLE
                                    ' counts down to zero.
                                    If i = 0 Then
                                        line.XProperties.AddXProperty("MPOLY", vdConstXPropType.vdString, (coll.GeometryCount - 1).ToString)
                                    Else
                                        Dim iHoleRef As Integer = coll.GeometryCount - 1 - i
                                        line.XProperties.AddXProperty("ISHOLE", vdConstXPropType.vdString, iHoleRef.ToString)
                                    End If
                                End If

                            End If
                            i = i + 1
                        Loop
                        bPolysAdded = True
                    End If
                End If


                ' Handles polylines, rings and polygons not converted above. Each part of the
                ' geometry collection becomes its own unclosed polyline or a text label, and
                ' polylines carry the row's attributes.
                If bPolysAdded = False Then
                    Dim allowMPoly As Boolean = True
                    Dim coll = TryCast(geom, IGeometryCollection)
                    If coll IsNot Nothing Then
                        Dim i As Integer = 0
                        Dim FirstPt As IPoint = Nothing
                        Dim ToidStr As String = ""
                        If (row.Fields.FindField("Toid") >= 0) Then
                            ToidStr = row.Value(row.Fields.FindField("Toid")).ToString
                        End If
                        If (ToidStr = "1000000041355") Then
                            ToidStr = ToidStr
                            allowMPoly = True
                        End If
                        Do Until i >= coll.GeometryCount
                            curr = TryCast(coll.Geometry(i), IPointCollection)
                            ' Parts above 32,000 vertices are thinned by keeping every facCount-th
                            ' vertex plus the final one. For example, 70,000 points gives facCount
                            ' 3, because 32,000 and 64,000 are below 70,000 and 96,000 is not.
                            ' That keeps indexes 0, 3, …, 69,999 (23,334 vertices) and then the
                            ' last vertex once more, 23,335 entries in all.
                            If curr.PointCount > 32000 Then
                                ReDim Coordlist(0)
                                Dim facCount As Integer = 1
                                Do While curr.PointCount > facCount * 32000
                                    facCount = facCount + 1
                                Loop
                                ReDim Coordlist(0)

                                For j As Integer = 0 To curr.PointCount - 1 Step facCount
                                    point = curr.Point(j)
                                    ' The list always has one spare slot at its end. The current
                                    ' point fills it and ReDim Preserve adds the next slot, so
                                    ' after the loop the final assignment fills the last slot.
                                    Coordlist(Coordlist.Length - 1) = New Object() {point.X, point.Y}
                                    ReDim Preserve Coordlist(Coordlist.Length)
                                Next j
                                point = curr.Point(curr.PointCount - 1)
                                Coordlist(Coordlist.Length - 1) = New Object() {point.X, point.Y}
                            Else
                                ReDim Coordlist(curr.PointCount - 1)
                                Dim j As Integer
                                For j = 0 To curr.PointCount - 1
                                    point = curr.Point(j)
                                    Coordlist(j) = New Object() {point.X, point.Y}
                                Next
                            End If
                            ' TEXT_ is preferred over TEXT. When either field exists, each part
                            ' becomes a label instead of a polyline, and the middle-point window
                            ' test is not applied.
                            Dim iTextIndex As Int32 = row.Fields.FindField("TEXT_")
                            If iTextIndex < 0 Then iTextIndex = row.Fields.FindField("TEXT")
                            If iTextIndex >= 0 Then

                                'Create New Point
                                If curr.PointCount > 1 Then
                                    ' With two or more vertices, the label is anchored at the
                                    ' midpoint of the first segment; for example, (0,0) and (10,4)
                                    ' give (5,2). A single-vertex part uses that vertex.
                                    Coordlist(0) = New Object() {(curr.Point(0).X + curr.Point(1).X) / 2, (curr.Point(0).Y + curr.Point(1).Y) / 2}
                                End If

                                text = VD.ActiveDocument.Entities.AddText(row.Value(iTextIndex), Coordlist(0), 0)
                                text.HorJustify = VdConstHorJust.VD_JUST_BOTTOM_CENTER
                                If (Not text Is Nothing) Then
                                    If (row.Fields.FindField("TEXTHEIGHT") >= 0) Then
                                        text.Height = CDbl(row.Value(row.Fields.FindField("TEXTHEIGHT")))
                                    End If
                                    If (row.Fields.FindField("TEXTANGLE") >= 0) Then
                                        ' TEXTANGLE is read as degrees and converted to radians,
                                        ' so 90 becomes about 1.5708.
                                        text.Rotation = ((row.Value(row.Fields.FindField("TEXTANGLE")) * Math.PI) / 180)
                                    End If
                                End If

                            ElseIf Not gbTestPolylineMiddlePoint Or (testPointInsideRectangle(curr.Point(curr.PointCount \ 2), tile.LowerLeft.X, tile.LowerLeft.Y, tile.Height, tile.Width)) Then
                                If allowMPoly Then
                                    line = VD.ActiveDocument.Entities.AddPolyLine(Coordlist)
                                    AddXProperties(line, row, xproplist)
                                End If
                            End If
                            i = i + 1
                        Loop

                    End If
                End If

            Case esriGeometryType.esriGeometryPoint
                point = TryCast(geom, ESRI.ArcGIS.Geometry.IPoint)
                If point IsNot Nothing Then
                    Dim VD_Point As vdPoint
                    ' Only X and Y are passed to the drawing point.
                    VD_Point = VD.ActiveDocument.Entities.AddPoint(New Object() {point.X, point.Y})
                    AddXProperties(VD_Point, row, xproplist)
                End If
            Case Else
                ' Any other geometry type shows a blocking message box for each such feature and
                ' adds no entity, after which the export continues with the next row.
                Windows.Forms.MessageBox.Show(geom.GeometryType.ToString & "Not handled yet")
        End Select

    End Sub

    ''' <summary>
    ''' Bounds are inclusive. With dX=0, dY=0, width 100 and height 50, the point (100,50) is inside
    ''' and (100.1,50) is not. Height comes before width, matching the callers, which pass
    ''' tile.Height and then tile.Width.
    ''' </summary>
    Private Function testPointInsideRectangle(pt As IPoint, dX As Double, dY As Double, dHeight As Double, dWidth As Double) As Boolean
        If pt.X < dX Then
            Return False
        End If
        If pt.Y < dY Then
            Return False
        End If
        If pt.X > dX + dWidth Then
            Return False
        End If
        If pt.Y > dY + dHeight Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Writes the fixed attributes first, each as a string. With ExportAllFields it then writes
    ''' every other field whose name is not a fixed key. The Dictionary's default comparer is
    ''' case-sensitive, so a field named "toid" would be written again under that name.
    ''' </summary>
    Private Sub AddXProperties(ByVal fig As vdFigure, ByVal row As IRow, ByVal XPropList As Dictionary(Of String, Int32))


        For Each xprop As String In XPropList.Keys
            ' An index of -1 means FindField did not find the field in this table, so that
            ' attribute is left off every entity from the table.
            If (XPropList(xprop) > -1) Then
                fig.XProperties.AddXProperty(xprop, vdConstXPropType.vdString, row.Value(XPropList(xprop)).ToString)
            End If
        Next

        If gbExportAllFields Then
            For index As Integer = 0 To row.Fields.FieldCount - 1
                If Not XPropList.ContainsKey(row.Fields.Field(index).Name) Then
                    fig.XProperties.AddXProperty(row.Fields.Field(index).Name, vdConstXPropType.vdString, row.Value(index).ToString)
                End If

            Next
        End If

    End Sub
End Class
