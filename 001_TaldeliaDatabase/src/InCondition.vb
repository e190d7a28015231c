' Builds a WHERE fragment that tests one column of the root table T0 against a set of values.
' Create copies the values into an internal list. BuildSql turns each value into a placeholder
' through the caller's callback, then emits an equality test for one value or an IN list for
' several.
Imports System.Text

Public Class InCondition
	Implements ICondition

#Region "Constructor"

	Private Sub New()

	End Sub

#End Region

#Region "CreateMethod"

	Public Shared Function Create(literalName As String, values As System.Collections.IEnumerable) As Object
		If literalName Is Nothing OrElse String.IsNullOrEmpty(literalName) Then
			Throw New ArgumentNullException("literalName")
		End If
		If values Is Nothing Then
			Throw New ArgumentNullException("values")
		End If
		Dim cond As New InCondition

		cond.LiteralName = literalName

		For Each v In values
			cond.Values.Add(v)
		Next v

		Return cond
	End Function

#End Region

#Region "Properties"

	Public Property LiteralName As String

	Public ReadOnly Property Values As IList(Of Object)
		Get
			Return _values
		End Get
	End Property
	Private _values As New List(Of Object)

#End Region

	Public Function BuildSql(setParameter As Func(Of Object, String)) As String Implements Database.ICondition.BuildSql
		If setParameter Is Nothing Then
			Throw New ArgumentNullException("setParameter")
		End If

		' An empty value list yields an empty string, so the caller gets no condition at all
		' rather than an invalid "IN ()".
		If Values Is Nothing OrElse Not Values.Any() Then
			Return String.Empty
		End If

		''' {param, param, param}
		Dim inValueStatement As New System.Text.StringBuilder()
		Dim literalName = Me.LiteralName
		For Each v In Values
			''' パラメータ
			Dim value = v
			' setParameter runs once per value, in list order, and the text it returns is inserted
			' into the SQL verbatim.
			Dim param = setParameter(value)

			inValueStatement.AppendDelimiter(", ").Append(param)
		Next v
		' With values {"AAA"} and a callback returning "@P0", the result is "T0.Name = @P0". Three
		' values give "T0.Name IN (@P0, @P1, @P2)".
		If Values.Count = 1 Then
			''' t0.literalName = {param}
			''' where t0.LiteralName = 'AAA'
			Return "T0." & literalName & " = " & inValueStatement.ToString()
		End If

		''' t0.literalName in ({param, param})
		''' where t0.LiteralName in ('AAA','BBB','CCC')
		Return "T0." & literalName & " IN (" & inValueStatement.ToString() & ")"
	End Function
End Class
