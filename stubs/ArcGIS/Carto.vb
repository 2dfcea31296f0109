' Stand-in for ArcGIS Engine's map layers (ESRI.ArcGIS.Carto), which can't be had here: only the
' members that the project calls. A feature layer is also the table of its features.
Imports ESRI.ArcGIS.Geodatabase
Imports LayerFiles

Namespace ESRI.ArcGIS.Carto

    Public Interface ILayer
        ''' <summary>
        ''' Name is read-only in this stub, while ArcGIS Engine's ILayer.Name can also be set.
        ''' </summary>
        ReadOnly Property Name As String
        Property Visible As Boolean
    End Interface

    Public Interface ICompositeLayer
        ReadOnly Property Count As Integer
        Default ReadOnly Property Layer(ByVal index As Integer) As ILayer
    End Interface

    Public Class FeatureLayer
        Inherits Table
        Implements ILayer
        Public Sub New(ByVal data As DataLayer)
            MyBase.New(data)
        End Sub
        Public ReadOnly Property Name As String Implements ILayer.Name
            Get
                Return mData.Name
            End Get
        End Property
        Public Property Visible As Boolean Implements ILayer.Visible
            Get
                Return mData.Visible
            End Get
            Set(value As Boolean)
                mData.Visible = value
            End Set
        End Property
    End Class

    Public Class GroupLayer
        Implements ILayer, ICompositeLayer
        Private ReadOnly mData As DataLayer
        Private ReadOnly mLayers As List(Of ILayer)
        Public Sub New(ByVal data As DataLayer)
            mData = data
            mLayers = data.Children.Select(AddressOf Layers.FromData).ToList
        End Sub
        Public ReadOnly Property Name As String Implements ILayer.Name
            Get
                Return mData.Name
            End Get
        End Property
        Public Property Visible As Boolean Implements ILayer.Visible
            Get
                Return mData.Visible
            End Get
            Set(value As Boolean)
                mData.Visible = value
            End Set
        End Property
        Public ReadOnly Property Count As Integer Implements ICompositeLayer.Count
            Get
                Return mLayers.Count
            End Get
        End Property
        Default Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return mLayers(index)
            End Get
        End Property
    End Class

    Friend Module Layers
        ''' <summary>The map layer of a layer read from a file: a group or a feature layer.</summary>
        Friend Function FromData(ByVal data As DataLayer) As ILayer
            If data.Children IsNot Nothing Then Return New GroupLayer(data)
            Return New FeatureLayer(data)
        End Function
    End Module
End Namespace
