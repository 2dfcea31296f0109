' Stand-in for the Cadcorp SIS map control and its licensing, which can't be had here: a plain
' WinForms control with only the members that the project calls. Its licence part has no licence
' server and always refuses: Level never becomes LEVEL2, whatever key, suffix or server is given.
' Its map part holds the overlays read from stand-in layer files (a group file gives each of its
' feature layers; a map document replaces them all) and the view's extent; it draws nothing.
Imports NetTopologySuite.Geometries
Imports LayerFiles

Namespace Brimeto.BELLENO.Controls.BellenoSisControls

    Public Class BellenoSisMapControl
        Inherits UserControl

        Public Enum SISLevels
            LEVEL0 = 0
            LEVEL2 = 2
        End Enum

        Private msLicenceServer As String

        Public Property LicenceKey As String
        Public Property LicenceSuffix As String

        Public Sub setNetworkLicenceServer(ByVal sServer As String)
            msLicenceServer = sServer
        End Sub

        ''' <summary>Asking for a level needs a licence server, and there is none: the level stays LEVEL0.</summary>
        Public Property Level As SISLevels
            Get
                Return SISLevels.LEVEL0
            End Get
            Set(value As SISLevels)
            End Set
        End Property

        Public ReadOnly Property Overlays As New List(Of DataLayer)

        ''' <summary>The view, in map units.</summary>
        Public Property ViewExtent As New Envelope

        Public Sub AddOverlay(ByVal sFile As String)
            If IO.Path.GetExtension(sFile).ToLower = ".mxd" Then
                Overlays.Clear()
                Overlays.AddRange(ReadList(sFile).SelectMany(Function(l) l.FeatureLayers))
            Else
                Overlays.AddRange(ReadLayer(sFile).FeatureLayers)
            End If
        End Sub

        Public Function FullExtent() As Envelope
            Dim env As New Envelope
            Overlays.ForEach(Sub(o) env.ExpandToInclude(o.Extent))
            Return env
        End Function
    End Class
End Namespace
