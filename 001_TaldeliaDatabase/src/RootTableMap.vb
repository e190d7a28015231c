' Table map for the entity at the root of a query, always aliased T0. ToSelectQuery joins the
' column list and join text from the base class into "SELECT ... FROM table T0 ...". ToEntity
' copies an IDataRecord into a dictionary keyed by column name, creates an instance of the entity
' type, and passes both to the inherited ExecuteMapping step.
Imports System.Text
Public Class RootTableMap
	Inherits TableMap

#Region "Constructor"

	Public Sub New()
	End Sub

#End Region

	Public Overrides ReadOnly Property IsRoot As Boolean
		Get
			Return True
		End Get
	End Property

#Region "Properties"
	Public Property Query As IQuery

#End Region

#Region "Methods"

#Region "New ToSelectQuery CodeBase"

	Public Function ToSelectQuery() As String
		Dim sqlBuilder As New System.Text.StringBuilder()
		''' SELECT literalName, literalName, ...
		sqlBuilder.Append(ToSelectString())
		sqlBuilder.AppendLine()
		''' FROM tableName T0
		sqlBuilder.Append(ToFromString())

		Return sqlBuilder.ToString()
	End Function

	Private Function ToSelectString() As String
		Return "SELECT " & ToColumnString()
	End Function

	Private Function ToFromString() As String
		Dim joinSql = ToJoinString()
		Dim fromBuilder As New StringBuilder()
		fromBuilder.AppendFormat("FROM {0} T0", MyBase.Definition.EntityName)
		' The join text goes on its own line only when present; with no joins the result ends at
		' "FROM Orders T0".
		If Not String.IsNullOrEmpty(joinSql) Then
			fromBuilder.AppendLine()
			fromBuilder.Append(joinSql)
		End If
		Return fromBuilder.ToString()
	End Function

#End Region

#Region "Mapping Methods"

	Public Function ToEntity(reader As System.Data.IDataRecord) As Object
		If reader Is Nothing Then
			Throw New ArgumentNullException("reader")
		End If

		Dim row = New Dictionary(Of String, Object)()
		For i As Integer = 0 To reader.FieldCount - 1
			' Dictionary.Add throws ArgumentException on a repeated name, so the record's column
			' names must be unique.
			row.Add(reader.GetName(i), reader.GetValue(i))
		Next i

		Return ToEntity(row)
	End Function

	Private Function ToEntity(row As Dictionary(Of String, Object)) As Object
		Dim t = Me.Definition.EntityType
		' Activator.CreateInstance needs a public parameterless constructor on the entity type and
		' throws MissingMethodException otherwise.
		Dim instance = Activator.CreateInstance(t)
		ExecuteMapping(instance, row)

		Return instance
	End Function
#End Region

#End Region

End Class
