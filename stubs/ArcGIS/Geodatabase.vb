' Stand-in for ArcGIS Engine's tables and queries (ESRI.ArcGIS.Geodatabase), which can't be had
' here: only the members that the project calls. A spatial filter keeps the features whose shape
' intersects its envelope, tested exactly; a where clause is read in the one form that the project
' builds, UPPER("FIELD") Like 'PATTERN', and any other clause throws, as an engine does on SQL
' that it can't read.
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Geometry
Imports LayerFiles

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriSpatialRelEnum
        esriSpatialRelIntersects = 1
    End Enum

    Public Class QueryFilter
        Public Property WhereClause As String
    End Class

    Public Class SpatialFilter
        Inherits QueryFilter
        Public Property Geometry As IGeometry
        Public Property SpatialRel As esriSpatialRelEnum
    End Class

    Public Interface IField
        ReadOnly Property Name As String
    End Interface

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal index As Integer) As IField
        Function FindField(ByVal name As String) As Integer
    End Interface

    Public Interface IRow
        ReadOnly Property Value(ByVal index As Integer) As Object
        ReadOnly Property Fields As IFields
    End Interface

    Public Interface IFeature
        Inherits IRow
        ReadOnly Property Shape As IGeometry
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
    End Interface

    Public Interface ITable
        Function FindField(ByVal name As String) As Integer
        Function Search(ByVal filter As QueryFilter, ByVal recycling As Boolean) As ICursor
        Function RowCount(ByVal filter As QueryFilter) As Integer
    End Interface

    Public Class Field
        Implements IField
        Public Sub New(ByVal sName As String)
            Name = sName
        End Sub
        Public ReadOnly Property Name As String Implements IField.Name
    End Class

    ''' <summary>The fields of a layer; names are found whatever their case.</summary>
    Public Class Fields
        Implements IFields
        Private ReadOnly mNames As List(Of String)
        Public Sub New(ByVal names As List(Of String))
            mNames = names
        End Sub
        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return mNames.Count
            End Get
        End Property
        Public ReadOnly Property Field(ByVal index As Integer) As IField Implements IFields.Field
            Get
                Return New Field(mNames(index))
            End Get
        End Property
        Public Function FindField(ByVal name As String) As Integer Implements IFields.FindField
            Return mNames.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class Feature
        Implements IFeature
        Private ReadOnly mData As DataFeature
        Public Sub New(ByVal data As DataFeature, ByVal rowFields As IFields)
            mData = data
            Fields = rowFields
            Shape = Shapes.FromNts(data.Geometry)
        End Sub
        Public ReadOnly Property Shape As IGeometry Implements IFeature.Shape
        Public ReadOnly Property Fields As IFields Implements IRow.Fields
        ''' <summary>A value that the feature lacks reads as DBNull.</summary>
        Public ReadOnly Property Value(ByVal index As Integer) As Object Implements IRow.Value
            Get
                Return If(mData.Values(index), DBNull.Value)
            End Get
        End Property
    End Class

    Public Class Cursor
        Implements ICursor
        Private ReadOnly mRows As IEnumerator(Of IRow)
        Public Sub New(ByVal rows As IEnumerable(Of IRow))
            mRows = rows.GetEnumerator
        End Sub
        Public Function NextRow() As IRow Implements ICursor.NextRow
            Return If(mRows.MoveNext, mRows.Current, Nothing)
        End Function
    End Class

    ''' <summary>The features of one layer file.</summary>
    Public Class Table
        Implements ITable
        Protected ReadOnly mData As DataLayer
        Private ReadOnly mFields As Fields
        Private Shared ReadOnly LikeClause As New Regex("^\s*UPPER\(""(?<field>[^""]+)""\)\s+Like\s+'(?<pattern>(?:[^']|'')*)'\s*$", RegexOptions.IgnoreCase)

        Public Sub New(ByVal data As DataLayer)
            mData = data
            mFields = New Fields(data.Fields)
        End Sub

        Public Function FindField(ByVal name As String) As Integer Implements ITable.FindField
            Return mFields.FindField(name)
        End Function

        Public Function Search(ByVal filter As QueryFilter, ByVal recycling As Boolean) As ICursor Implements ITable.Search
            ' This stub ignores recycling and makes a new Feature for each row, while the engine's
            ' recycling cursor hands back one reused row object.
            Return New Cursor(Matching(filter).Select(Function(f) CType(New Feature(f, mFields), IRow)))
        End Function

        Public Function RowCount(ByVal filter As QueryFilter) As Integer Implements ITable.RowCount
            Return Matching(filter).Count
        End Function

        Private Function Matching(ByVal filter As QueryFilter) As List(Of DataFeature)
            Dim found As IEnumerable(Of DataFeature) = mData.Features
            Dim spatial = TryCast(filter, SpatialFilter)
            If spatial IsNot Nothing AndAlso spatial.Geometry IsNot Nothing Then
                ' This stub ignores SpatialRel and treats every filter as intersects. A filter
                ' geometry that is not an Envelope fails this cast here, while the engine accepts
                ' any shape.
                found = mData.FeaturesIn(DirectCast(spatial.Geometry, Envelope).ToNts)
            End If
            If Not String.IsNullOrEmpty(filter.WhereClause) Then
                Dim m As Match = LikeClause.Match(filter.WhereClause)
                ' This stub throws ArgumentException for any other clause, while the engine raises
                ' a COMException.
                If Not m.Success Then Throw New ArgumentException("Unreadable where clause: " & filter.WhereClause)
                Dim iField As Integer = FindField(m.Groups("field").Value)
                If iField < 0 Then Throw New ArgumentException("No field " & m.Groups("field").Value)
                ' LIKE's % is any text and _ any one character.
                Dim pattern As New Regex("^" & Regex.Escape(m.Groups("pattern").Value.Replace("''", "'")).Replace("%", ".*").Replace("_", ".") & "$", RegexOptions.Singleline)
                found = found.Where(Function(f) f.Values(iField) IsNot Nothing AndAlso pattern.IsMatch(f.Values(iField).ToString.ToUpper))
            End If
            Return found.ToList
        End Function
    End Class
End Namespace
