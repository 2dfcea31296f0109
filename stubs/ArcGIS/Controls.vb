' Stand-in for ArcGIS Engine's runtime binding and its map and licence ActiveX controls
' (ESRI.ArcGIS, ESRI.ArcGIS.Controls), which can't be had here: plain WinForms controls with only
' the members that the project calls. The map holds the layers read from stand-in layer files and
' keeps the view's extent, but draws nothing: a renderer is not rebuilt. Buttons are numbered as
' the engine does: 1 left, 2 right, 4 middle.
Imports System.ComponentModel
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports LayerFiles

Namespace ESRI.ArcGIS
    Public Enum ProductCode
        Engine
    End Enum

    Public Class RuntimeManager
        ''' <summary>There is no runtime to bind here.</summary>
        Public Shared Function Bind(ByVal product As ProductCode) As Boolean
            ' This stub always returns True and binds nothing, while ArcGIS Engine's Bind returns
            ' False when the product's runtime cannot be bound.
            Return True
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Controls

    Public Class IMapControlEvents2_OnMouseDownEvent
        Public button As Integer
        Public Sub New(ByVal iButton As Integer)
            button = iButton
        End Sub
    End Class

    Public Class IMapControlEvents2_OnMouseMoveEvent
        Inherits IMapControlEvents2_OnMouseDownEvent
        Public Sub New(ByVal iButton As Integer)
            MyBase.New(iButton)
        End Sub
    End Class

    Public Class IMapControlEvents2_OnMouseUpEvent
        Inherits IMapControlEvents2_OnMouseDownEvent
        Public Sub New(ByVal iButton As Integer)
            MyBase.New(iButton)
        End Sub
    End Class

    Public Class AxLicenseControl
        Inherits Control
        Implements ISupportInitialize
        Public Property OcxState As AxHost.State
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
        Public Sub ShowPropertyPages()
            MessageBox.Show("This ArcGIS Engine stand-in holds no licence.", "Licence")
        End Sub
        Public Sub ShowStatusDialog()
            MessageBox.Show("This ArcGIS Engine stand-in holds no licence.", "Licence status")
        End Sub
    End Class

    Public Class AxMapControl
        Inherits Control
        Implements ISupportInitialize

        Public Shadows Event OnMouseDown(ByVal sender As Object, ByVal e As IMapControlEvents2_OnMouseDownEvent)
        Public Shadows Event OnMouseMove(ByVal sender As Object, ByVal e As IMapControlEvents2_OnMouseMoveEvent)
        Public Shadows Event OnMouseUp(ByVal sender As Object, ByVal e As IMapControlEvents2_OnMouseUpEvent)

        Private Enum Tracking
            None
            Rectangle
            Pan
        End Enum

        Private ReadOnly mLayers As New List(Of ILayer)
        Private ReadOnly mData As New List(Of DataLayer)
        Private mExtent As New Envelope
        Private mTracking As Tracking
        Private mPress As System.Drawing.Point
        Private mCurrent As System.Drawing.Point
        Private mPanFrom As IEnvelope

        Public Property OcxState As AxHost.State
        ''' <summary>
        ''' This stub fixes the spatial reference to an unknown coordinate system and makes it
        ''' read-only, while the engine's map control lets it be set.
        ''' </summary>
        Public ReadOnly Property SpatialReference As ISpatialReference = New UnknownCoordinateSystem

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public ReadOnly Property LayerCount As Integer
            Get
                Return mLayers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer
            Get
                Return mLayers(index)
            End Get
        End Property

        ''' <summary>
        ''' This stub appends the layer at the end of the list, while the engine's AddLayerFromFile
        ''' puts it at index 0, the top, unless given another index.
        ''' </summary>
        Public Sub AddLayerFromFile(ByVal lyrPath As String)
            Dim data As DataLayer = ReadLayer(lyrPath)
            mData.Add(data)
            mLayers.Add(Layers.FromData(data))
        End Sub

        ''' <summary>The document's layers replace all the map's layers.</summary>
        Public Sub LoadMxFile(ByVal mxPath As String)
            Dim listed As List(Of DataLayer) = ReadList(mxPath)
            mData.Clear()
            mLayers.Clear()
            mData.AddRange(listed)
            mLayers.AddRange(listed.Select(AddressOf Layers.FromData))
        End Sub

        Public Sub DeleteLayer(ByVal index As Integer)
            mData.RemoveAt(index)
            mLayers.RemoveAt(index)
        End Sub

        ''' <summary>
        ''' This stub makes FullExtent read-only, while the engine's map control also lets it be
        ''' set.
        ''' </summary>
        Public ReadOnly Property FullExtent As IEnvelope
            Get
                Dim env As New NetTopologySuite.Geometries.Envelope
                mData.ForEach(Sub(d) env.ExpandToInclude(d.Extent))
                Dim full As New Envelope
                If Not env.IsNull Then full.PutCoords(env.MinX, env.MinY, env.MaxX, env.MaxY)
                Return full
            End Get
        End Property

        ''' <summary>The view: a copy is returned, and setting it moves the view.</summary>
        Public Property Extent As IEnvelope
            Get
                Dim copy As New Envelope
                copy.PutCoords(mExtent.XMin, mExtent.YMin, mExtent.XMax, mExtent.YMax)
                Return copy
            End Get
            Set(value As IEnvelope)
                ' This stub stores the new view exactly as given, while the engine fits it to the
                ' control's shape, so the engine's Extent can read back larger than what was set.
                mExtent.PutCoords(value.XMin, value.YMin, value.XMax, value.YMax)
            End Set
        End Property

        Public Sub CenterAt(ByVal centerPoint As IPoint)
            Dim dx As Double = mExtent.Width / 2
            Dim dy As Double = mExtent.Height / 2
            mExtent.PutCoords(centerPoint.X - dx, centerPoint.Y - dy, centerPoint.X + dx, centerPoint.Y + dy)
        End Sub

        ''' <summary>Follows the mouse until its button is released and gives the rectangle
        ''' dragged from where it was pressed, in map units.</summary>
        Public Function TrackRectangle() As IEnvelope
            WhileButtonHeld(Tracking.Rectangle)
            Dim a As IPoint = ToMap(mPress)
            Dim b As IPoint = ToMap(mCurrent)
            Dim env As New Envelope
            env.PutCoords(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Max(a.X, b.X), Math.Max(a.Y, b.Y))
            Return env
        End Function

        ''' <summary>Moves the view with the mouse, from where its button was pressed, until it is released.</summary>
        Public Sub Pan()
            mPanFrom = Extent
            PanToMouse()
            WhileButtonHeld(Tracking.Pan)
        End Sub

        Private Sub WhileButtonHeld(ByVal eTracking As Tracking)
            mTracking = eTracking
            Do While mTracking = eTracking AndAlso Control.MouseButtons <> MouseButtons.None
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            mTracking = Tracking.None
        End Sub

        Private Sub PanToMouse()
            Dim dx As Double = (mCurrent.X - mPress.X) * mPanFrom.Width / ClientSize.Width
            Dim dy As Double = (mCurrent.Y - mPress.Y) * mPanFrom.Height / ClientSize.Height
            mExtent.PutCoords(mPanFrom.XMin - dx, mPanFrom.YMin + dy, mPanFrom.XMax - dx, mPanFrom.YMax + dy)
        End Sub

        Private Function ToMap(ByVal pixel As System.Drawing.Point) As IPoint
            Return New Point(mExtent.XMin + pixel.X * mExtent.Width / ClientSize.Width,
                             mExtent.YMax - pixel.Y * mExtent.Height / ClientSize.Height)
        End Function

        Private Shared Function ButtonCode(ByVal button As MouseButtons) As Integer
            Return If(button.HasFlag(MouseButtons.Left), 1, 0) Or If(button.HasFlag(MouseButtons.Right), 2, 0) Or If(button.HasFlag(MouseButtons.Middle), 4, 0)
        End Function

        Private Sub MouseDownHere(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
            mPress = e.Location
            mCurrent = e.Location
            RaiseEvent OnMouseDown(Me, New IMapControlEvents2_OnMouseDownEvent(ButtonCode(e.Button)))
        End Sub

        ''' <summary>While a rectangle or a pan follows the mouse, its moves raise no event.</summary>
        Private Sub MouseMoveHere(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
            mCurrent = e.Location
            If mTracking = Tracking.Pan Then
                PanToMouse()
            ElseIf mTracking = Tracking.None Then
                RaiseEvent OnMouseMove(Me, New IMapControlEvents2_OnMouseMoveEvent(ButtonCode(e.Button)))
            End If
        End Sub

        ''' <summary>A release ends a rectangle silently; after a pan it is raised as usual.</summary>
        Private Sub MouseUpHere(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
            mCurrent = e.Location
            Dim eWas As Tracking = mTracking
            mTracking = Tracking.None
            If eWas = Tracking.Pan Then PanToMouse()
            If eWas <> Tracking.Rectangle Then
                RaiseEvent OnMouseUp(Me, New IMapControlEvents2_OnMouseUpEvent(ButtonCode(e.Button)))
            End If
        End Sub
    End Class
End Namespace
