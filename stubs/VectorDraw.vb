' Stand-in for the VectorDraw control (VDProLib5, AxVDProLib5), a CAD renderer that can't be had
' here: a plain WinForms control with only the members that the project calls. Its document keeps
' the entities added to it, each on the layer active when it was added, and SaveAs writes them as
' plain text, one line an entity, fields split by tabs: the kind (POINT, POLYLINE, TEXT), the
' layer, the entity's own values (a polyline: closed or open, then its points as "x y" joined by
' ";"; a text: the text, its point, height and rotation; a point: its point), then each
' x-property as NAME=VALUE.
Imports System.Globalization
Imports System.IO

Namespace VDProLib5

    Public Enum vdConstPlineFlag
        VD_PLINE_CLOSED = 1
    End Enum

    Public Enum vdConstXPropType
        vdString = 8
    End Enum

    Public Enum VdConstHorJust
        VD_JUST_BOTTOM_CENTER = 1
    End Enum

    ''' <summary>The version of the file that SaveAs writes; this stand-in has one form.</summary>
    Public Enum VdConstFileVer
        VD_FILE_TEXT = 0
    End Enum

    Public Class vdXProperties
        Friend ReadOnly Items As New List(Of String)
        Public Sub AddXProperty(ByVal name As String, ByVal type As vdConstXPropType, ByVal value As Object)
            Items.Add(name & "=" & Convert.ToString(value, CultureInfo.InvariantCulture))
        End Sub
    End Class

    Public MustInherit Class vdFigure
        Friend Layer As String
        Public ReadOnly Property XProperties As New vdXProperties
        ''' <summary>The kind and the entity's own values, as SaveAs writes them.</summary>
        Friend MustOverride Function Fields() As String()

        Friend Shared Function XY(ByVal point As Object) As String
            Return String.Format(CultureInfo.InvariantCulture, "{0} {1}", CDbl(point(0)), CDbl(point(1)))
        End Function
    End Class

    Public Class vdPolyline
        Inherits vdFigure
        Friend Points As Object()
        Public Property Flag As vdConstPlineFlag
        Friend Overrides Function Fields() As String()
            Return {"POLYLINE", If(Flag = vdConstPlineFlag.VD_PLINE_CLOSED, "closed", "open"),
                    String.Join(";", Points.Select(AddressOf XY))}
        End Function
    End Class

    Public Class vdText
        Inherits vdFigure
        Friend TextString As String
        Friend InsertionPoint As Object
        Public Property HorJustify As VdConstHorJust
        Public Property Height As Double
        Public Property Rotation As Double
        Friend Overrides Function Fields() As String()
            Return {"TEXT", TextString, XY(InsertionPoint), Height.ToString(CultureInfo.InvariantCulture), Rotation.ToString(CultureInfo.InvariantCulture)}
        End Function
    End Class

    Public Class vdPoint
        Inherits vdFigure
        Friend InsertionPoint As Object
        Friend Overrides Function Fields() As String()
            Return {"POINT", XY(InsertionPoint)}
        End Function
    End Class

    Public Class vdLayers
        Friend ReadOnly Names As New List(Of String)
        Public Sub Add(ByVal name As String)
            If Not Names.Contains(name) Then Names.Add(name)
        End Sub
    End Class

    Public Class vdEntities
        Private ReadOnly mDocument As vdDocument
        Friend ReadOnly Items As New List(Of vdFigure)
        Friend Sub New(ByVal document As vdDocument)
            mDocument = document
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Public Sub EraseAll()
            Items.Clear()
        End Sub
        ''' <summary>The points come as an array of {x, y} arrays.</summary>
        Public Function AddPolyLine(ByVal points As Object) As vdPolyline
            Return Add(New vdPolyline With {.Points = CType(points, Object())})
        End Function
        Public Function AddText(ByVal text As Object, ByVal point As Object, ByVal height As Double) As vdText
            Return Add(New vdText With {.TextString = Convert.ToString(text, CultureInfo.InvariantCulture), .InsertionPoint = point, .Height = height})
        End Function
        Public Function AddPoint(ByVal point As Object) As vdPoint
            Return Add(New vdPoint With {.InsertionPoint = point})
        End Function
        Private Function Add(Of T As vdFigure)(ByVal figure As T) As T
            figure.Layer = mDocument.ActiveLayer
            Items.Add(figure)
            Return figure
        End Function
    End Class

    Public Class vdDocument
        Public ReadOnly Property Layers As New vdLayers
        ''' <summary>The name of the layer that new entities go on.</summary>
        Public Property ActiveLayer As String = "0"
        Public ReadOnly Property Entities As vdEntities
        Public Sub New()
            Entities = New vdEntities(Me)
        End Sub
        ''' <summary>Writes the drawing as text; a file that can't be written throws.</summary>
        Public Function SaveAs(ByVal fileName As String, ByVal version As VdConstFileVer) As Boolean
            File.WriteAllLines(fileName, Entities.Items.Select(Function(f)
                Dim fields As String() = f.Fields
                Return String.Join(vbTab, {fields(0), f.Layer}.Concat(fields.Skip(1)).Concat(f.XProperties.Items))
            End Function))
            Return True
        End Function
    End Class

    Public Class vdCommandAction
        ''' <summary>A view change: there is nothing to draw here.</summary>
        Public Sub Zoom(ByVal what As Object, ByVal first As Object, ByVal second As Object)
        End Sub
    End Class
End Namespace

Namespace AxVDProLib5
    Public Class AxVDPro
        Inherits Control
        Public ReadOnly Property ActiveDocument As New VDProLib5.vdDocument
        Public ReadOnly Property CommandAction As New VDProLib5.vdCommandAction
    End Class
End Namespace
