' Wraps an ArcGIS Engine map control (ESRIMAP) behind the ItpsMapControl interface, so callers can
' load layers or map documents, query extents, search attributes and count features without
' touching ArcObjects directly. The constructor binds the Engine runtime before the designer
' builds the controls. Most other methods read or change ESRIMAP directly and keep no state of
' their own. The only shared state is gDragStatus: OnMouseDown sets it from the pressed button,
' and OnMouseMove reads it to start a zoom rectangle or a pan once per press.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geometry

Public Class CyteTia
    Implements ItpsMapControl
#Region "constructor"
    Public Sub New()
        MyBase.New()

        ' The runtime must be bound before InitializeComponent creates the ESRI controls, so this
        ' call has to stay ahead of the Try block.
        RuntimeManager.Bind(ESRI.ArcGIS.ProductCode.Engine)

        Try
            InitializeComponent()

        Catch ex As Exception
            ' A failure here is only shown to the user, so the object is still returned even if
            ' its controls were not fully created.
            MessageBox.Show("err:" & ex.Message)
        End Try

    End Sub
#End Region
#Region "methods"
    Public Function search(ByVal sLayer As String, ByVal sField As String, ByVal sSearch As String, ByVal bPanToFirstResult As Boolean) As String() Implements ItpsMapControl.search
        ' This holds 21 slots, and index 0 is never filled because the counter is incremented
        ' before each store. Slots that are not used stay Nothing. The same array is returned for
        ' an empty field name, when no layer matches, or after an error has been shown.
        Dim sArray(20) As String
        Try
            Dim lCtr As Integer
            Dim lRowCtr As Integer
            Dim lLayer As ESRI.ArcGIS.Carto.ILayer
            Dim lTable As ESRI.ArcGIS.Geodatabase.ITable
            Dim qf As ESRI.ArcGIS.Geodatabase.QueryFilter
            Dim lCursor As ESRI.ArcGIS.Geodatabase.ICursor
            Dim lField As Integer
            Dim lRow As ESRI.ArcGIS.Geodatabase.IRow
            Dim lFeature As ESRI.ArcGIS.Geodatabase.IFeature

            ' An empty field name returns at once, so no layer is searched.
            If sField.Length = 0 Then Return sArray
            For lCtr = 0 To ESRIMAP.LayerCount - 1
                lLayer = ESRIMAP.Layer(lCtr)
                ' Names are compared without regard to case, and the Exit For below means only the
                ' first layer with a matching name is searched.
                If String.Compare(lLayer.Name, sLayer, True) = 0 Then
                    'found it
                    lTable = TryCast(lLayer, ESRI.ArcGIS.Geodatabase.ITable)
                    ' FindField returns -1 when the field is absent, which skips the search and
                    ' leaves the array empty.
                    lField = lTable.FindField(sField)
                    If lField > -1 Then
                        'search the layer table
                        qf = New ESRI.ArcGIS.Geodatabase.QueryFilter
                        ' The term is trimmed, upper-cased and has its single quotes doubled, then
                        ' matched as a substring; for example, field NAME with " o'hara " gives
                        ' UPPER("NAME") Like '%O''HARA%'.
                        qf.WhereClause = "UPPER(""" & sField & """) Like '%" & sSearch.ToUpper.Trim.Replace("'", "''") & "%'"
                        lCursor = lTable.Search(qf, True)
                        lRowCtr = 0
                        lRow = lCursor.NextRow
                        ' When panning is asked for and the first match is a point feature, the
                        ' map is centred on it and the function returns Nothing instead of any
                        ' names.
                        If bPanToFirstResult AndAlso lRow IsNot Nothing Then
                            lFeature = TryCast(lRow, ESRI.ArcGIS.Geodatabase.Feature)
                            If lFeature IsNot Nothing Then
                                If lFeature.Shape IsNot Nothing Then
                                    If lFeature.Shape.GeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint Then
                                        ESRIMAP.CenterAt(CType(lFeature.Shape, ESRI.ArcGIS.Geometry.IPoint))
                                        Return Nothing
                                    End If
                                End If
                            End If
                        End If
                        Do Until lRow Is Nothing
                            lRowCtr += 1
                            ' The first growth happens at row 21, because index 20 is the last
                            ' slot; the array then grows to upper bound 71, giving 50 more free
                            ' slots.
                            If lRowCtr >= sArray.Length Then
                                ReDim Preserve sArray(lRowCtr + 50)
                            End If
                            sArray(lRowCtr) = lRow.Value(lField)
                            lRow = lCursor.NextRow
                        Loop
                    End If
                    Exit For
                End If
            Next lCtr
        Catch ex As Exception
            ' Any exception is shown to the user and the rows stored before it are still returned.
            MessageBox.Show("err:" & ex.Message)
        End Try
        Return sArray

    End Function

    Public Function getLayerFilterList() As String Implements ItpsMapControl.getLayerFilterList
        ' Filter pairs of description and pattern for a file dialog, covering the .lyr and .mxd
        ' kinds that addLayerFromFile handles.
        Return "Layer Files|*.lyr|Document Files|*.mxd|All Files|*.*"
    End Function

    Public Function getFullExtents() As ItpsMapControl.Extents Implements ItpsMapControl.getFullExtents
        Dim tempEnv As ESRI.ArcGIS.Geometry.IEnvelope
        tempEnv = ESRIMAP.FullExtent
        Trace.WriteLine("ESRI Window=" & tempEnv.LowerLeft.X.ToString & "," & tempEnv.LowerLeft.Y.ToString & " ->" _
                            & tempEnv.UpperRight.X.ToString & "," & tempEnv.UpperRight.Y.ToString)
        Return New ItpsMapControl.Extents(tempEnv.LowerLeft.X, tempEnv.LowerLeft.Y _
                            , tempEnv.UpperRight.X, tempEnv.UpperRight.Y)
    End Function

    Public Function getCurrentExtents() As ItpsMapControl.Extents Implements ItpsMapControl.getCurrentExtents
        System.Diagnostics.Trace.WriteLine("Checking Full Extents")
        Dim tempEnv As ESRI.ArcGIS.Geometry.IEnvelope

        ' The returned value is discarded, so this call only writes the full extent to the trace
        ' output.
        getFullExtents()

        tempEnv = ESRIMAP.Extent
        Trace.WriteLine("ESRI Current Window=" & tempEnv.LowerLeft.X.ToString & "," & tempEnv.LowerLeft.Y.ToString & " ->" _
                            & tempEnv.UpperRight.X.ToString & "," & tempEnv.UpperRight.Y.ToString)
        Return New ItpsMapControl.Extents(tempEnv.LowerLeft.X, tempEnv.LowerLeft.Y _
                            , tempEnv.UpperRight.X, tempEnv.UpperRight.Y)

    End Function

    Public Function getNumEntities(ByVal window As ItpsMapControl.Extents, ByVal sLayerlist() As String) As Integer Implements ItpsMapControl.getNumEntities
        Dim numEntities As Integer
        Dim spatialFilter As ESRI.ArcGIS.Geodatabase.SpatialFilter
        spatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter()

        Dim filterEnvelope As Envelope
        filterEnvelope = New Envelope

        ' The window becomes an envelope in the map's spatial reference, and features that
        ' intersect it are counted.
        filterEnvelope.PutCoords(window.xMin, window.yMin, window.xMax, window.yMax)
        spatialFilter.Geometry = filterEnvelope
        spatialFilter.Geometry.SpatialReference = ESRIMAP.SpatialReference
        spatialFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects

        Dim sLayer As String
        For Each sLayer In sLayerlist
            ' In Visual Basic a string compared to Nothing also equals the empty string, so both
            ' null and empty names are skipped.
            If sLayer = Nothing Then
            Else
                System.Diagnostics.Trace.WriteLine(sLayer)
                For iCtr As Integer = 0 To ESRIMAP.LayerCount - 1
                    Dim eLayer As ESRI.ArcGIS.Carto.ILayer

                    eLayer = ESRIMAP.Layer(iCtr)

                    ' Unlike search, this comparison is case-sensitive and does not stop at the
                    ' first match, so every top-level layer with this name is counted, and a name
                    ' listed twice is counted twice.
                    If eLayer.Name = sLayer Then

                        Dim bFound As Boolean = False

                        ' bFound is always False here because it was just set, so the
                        ' feature-layer test always runs first.
                        If Not bFound Then

                            System.Diagnostics.Trace.WriteLine("About to cast to FeatureLayer")
                            If TypeOf eLayer Is ESRI.ArcGIS.Carto.FeatureLayer Then
                                System.Diagnostics.Trace.WriteLine("About to cast to TABLE")
                                Dim eTable As ESRI.ArcGIS.Geodatabase.ITable
                                eTable = TryCast(eLayer, ESRI.ArcGIS.Geodatabase.ITable)
                                If eTable Is Nothing Then
                                Else
                                    System.Diagnostics.Trace.WriteLine("About to get Rowcount")
                                    If spatialFilter Is Nothing Then
                                        System.Diagnostics.Trace.WriteLine("Filter is NOTHING")
                                    End If
                                    numEntities = numEntities + eTable.RowCount(spatialFilter)
                                End If

                                bFound = True
                            End If

                        End If
                        ' Only layers that are not feature layers reach this point; group layers
                        ' add the counts of their direct child tables, and layers nested inside
                        ' child groups are not searched.
                        If Not bFound Then
                            Dim group As ESRI.ArcGIS.Carto.GroupLayer
                            group = TryCast(eLayer, ESRI.ArcGIS.Carto.GroupLayer)
                            If Not group Is Nothing Then
                                Dim composite As ESRI.ArcGIS.Carto.ICompositeLayer
                                composite = TryCast(group, ESRI.ArcGIS.Carto.ICompositeLayer)
                                For ctr As Integer = 0 To composite.Count - 1
                                    Dim eTable As ESRI.ArcGIS.Geodatabase.ITable
                                    eTable = TryCast(composite(ctr), ESRI.ArcGIS.Geodatabase.ITable)
                                    If eTable Is Nothing Then
                                    Else
                                        numEntities = numEntities + eTable.RowCount(spatialFilter)
                                    End If
                                Next ctr
                            End If
                            ' Any layer that is not a group layer contributes nothing to the
                            ' count.
                            bFound = True
                        End If

                    End If
                Next iCtr
            End If
        Next sLayer
        Return numEntities
    End Function

    Public Function BellenoGetMapControl() As ESRI.ArcGIS.Controls.AxMapControl Implements ItpsMapControl.BellenoGetMapControl
        Return ESRIMAP
    End Function

    Public Function layerCount() As Integer Implements ItpsMapControl.layerCount
        Return ESRIMAP.LayerCount
    End Function
    Public Sub showHelpInfo() Implements ItpsMapControl.showHelpInfo
        ' The license control's property pages open first, then its status dialog.
        AxLicenseControl1.ShowPropertyPages()
        AxLicenseControl1.ShowStatusDialog()
    End Sub
    Public Sub addLayerFromFile(ByVal sFile As String) Implements ItpsMapControl.addLayerFromFile
        ' The extension check ignores case, so ".MXD" also loads as a map document, which replaces
        ' the map's contents; any other file is added as a layer.
        If System.IO.Path.GetExtension(sFile).ToLower = ".mxd" Then
            ESRIMAP.LoadMxFile(sFile)
        Else
            ESRIMAP.AddLayerFromFile(sFile)
        End If
        ' After loading, the view zooms to the full extent of the map.
        ESRIMAP.Extent = ESRIMAP.FullExtent

        Dim tempRef As ISpatialReference
        tempRef = ESRIMAP.SpatialReference

        System.Diagnostics.Trace.WriteLine("Spatial Ref=" & tempRef.Abbreviation & " " & tempRef.Name)
        System.Diagnostics.Trace.WriteLine(tempRef.Alias)
        System.Diagnostics.Trace.WriteLine(tempRef.ToString)

    End Sub
    Public Function getLayerName(ByVal index As Integer) As String Implements ItpsMapControl.getLayerName
        Return ESRIMAP.Layer(index).Name
    End Function
    ''' <summary>
    ''' Because it is Private, this property can only be reached through an ItpsMapControl
    ''' reference.
    ''' </summary>
    Private Property LayerVisibility(ByVal index As Integer) As Boolean Implements ItpsMapControl.LayerVisibility
        Get
            Return ESRIMAP.Layer(index).Visible
        End Get
        Set(value As Boolean)
            ESRIMAP.Layer(index).Visible = value
        End Set
    End Property
    Public Sub deleteLayer(ByVal index As Integer) Implements ItpsMapControl.deleteLayer
        ESRIMAP.DeleteLayer(index)
    End Sub
#End Region
#Region "additional"
    Public Function getEsriMapControl() As ESRI.ArcGIS.Controls.AxMapControl Implements ItpsMapControl.getEsriMapControl
        Return ESRIMAP
    End Function

#End Region
#Region "map functionality"
    ''' <summary>
    ''' Set on mouse down and read on mouse move, so that one press starts at most one rectangle
    ''' zoom or pan.
    ''' </summary>
    Private gDragStatus As eDragStatus  'tt 5309
    Private Enum eDragStatus    'tt 5309
        NotDragging     'tt 5309
        StartDrag     'tt 5309
        Dragging    'tt 5309
        Panning 'tt 5309
    End Enum 'tt 5309

    Private Sub ESRIMap_OnMouseDown(ByVal sender As Object, ByVal e As ESRI.ArcGIS.Controls.IMapControlEvents2_OnMouseDownEvent) Handles ESRIMAP.OnMouseDown 'tt 5309
        ' Button values other than 1 and 2 leave the state at NotDragging, and button value 4
        ' starts a pan at once.
        gDragStatus = eDragStatus.NotDragging 'tt 5309
        Select Case e.button  'tt 5309
            Case 1  'tt 5309
                gDragStatus = eDragStatus.StartDrag 'tt 5309
            Case 2  'tt 5309
                gDragStatus = eDragStatus.Panning  'tt 5309
            Case 3  'tt 5309
            Case 4  'tt 5309
                ESRIMAP.Pan() 'tt 5309
        End Select 'tt 5309
    End Sub 'tt 5309

    Private Sub ESRIMap_OnMouseMove(ByVal sender As Object, ByVal e As ESRI.ArcGIS.Controls.IMapControlEvents2_OnMouseMoveEvent) Handles ESRIMAP.OnMouseMove 'tt 5309
        Select Case e.button  'tt 5309
            Case 1  'tt 5309
                If gDragStatus = eDragStatus.StartDrag Then  'tt 5309
                    gDragStatus = eDragStatus.StartDrag 'tt 5309
                    ' TrackRectangle lets the user drag a box, and the box becomes the new extent;
                    ' the state then changes to Dragging, so later moves during the same press do
                    ' not start another box.
                    ESRIMAP.Extent = ESRIMAP.TrackRectangle() 'tt 5309
                    gDragStatus = eDragStatus.Dragging 'tt 5309
                End If  'tt 5309
                Return   'tt 5309
            Case 2  'tt 5309
                ' The state is reset before Pan is called, so the pan starts only once for each
                ' button-2 press.
                If gDragStatus = eDragStatus.Panning Then   'tt 5309
                    gDragStatus = eDragStatus.NotDragging   'tt 5309
                    ESRIMAP.Pan()   'tt 5309
                End If  'tt 5309
        End Select 'tt 5309
    End Sub 'tt 5309

    Private Sub ESRIMap_OnMouseUp(ByVal sender As Object, ByVal e As ESRI.ArcGIS.Controls.IMapControlEvents2_OnMouseUpEvent) Handles ESRIMAP.OnMouseUp 'tt 5309
        Select Case e.button 'tt 5309
            Case 2 'tt 5309
                Dim pEnv As IEnvelope 'tt 5309
                pEnv = ESRIMAP.Extent 'tt 5309
                ' Expanding by 2 as a ratio doubles the width and height about the centre, so a
                ' 100 by 50 view becomes 200 by 100; this zoom-out runs on every button-2 release,
                ' including one that follows a pan.
                pEnv.Expand(2.0, 2.0, True) 'tt 5309
                ESRIMAP.Extent = pEnv 'tt 5309
        End Select 'tt 5309
    End Sub 'tt 5309
#End Region

End Class
