' Builds a WHERE fragment that matches a row by the values of selected properties of one object.
' Create stores the object and the property list. BuildSql reads each property's value, hands it
' to the caller's setParameter callback, and joins the resulting equalities with AND. It wraps
' them in parentheses when there is more than one.
Imports System.Text

Public Class InstanceCondition
	Implements ICondition

#Region "Constructor"

	Private Sub New()

	End Sub

#End Region

#Region "CreateMethod"

	Public Shared Function Create(instance As Object, props As IEnumerable(Of DCEngine.LiteralProperty)) As Object
		If instance Is Nothing Then
			Throw New ArgumentNullException("instance")
		End If
		If props Is Nothing Then
			Throw New ArgumentNullException("props")
		End If

		Dim cond As New InstanceCondition

		cond.Instance = instance
		For Each p In props
			cond.LiteralProperties.Add(p)
		Next p

		Return cond
	End Function

#End Region

#Region "Properties"

	Private Property Instance As Object

	Public ReadOnly Property LiteralProperties As IList(Of DCEngine.LiteralProperty)
		Get
			Return _literalProperties
		End Get
	End Property
	Private _literalProperties As New List(Of DCEngine.LiteralProperty)

#End Region

	Public Function BuildSql(setParameter As Func(Of Object, String)) As String Implements ICondition.BuildSql
		If setParameter Is Nothing Then
			Throw New ArgumentNullException("setParameter")
		End If

		Dim whereBuilder As New System.Text.StringBuilder()

		For Each prop In Me.LiteralProperties
			' Property values are read when BuildSql runs, not when Create stores the instance.
			Dim propValue = prop.GetLiteralValue(Me.Instance)
			Dim param = setParameter(propValue)
			Dim literalName = prop.LiteralName
			' T0.PropertyX = @P...
			whereBuilder.AppendDelimiter(" AND ").AppendFormat("T0.{0} = {1}", literalName, param)
		Next prop

		' One property gives "T0.Code = @P0". Two properties give "(T0.Code = @P0 AND T0.Branch =
		' @P1)", so the group stays intact when combined with other conditions.
		If Me.LiteralProperties.Count = 1 Then
			Return whereBuilder.ToString()
		End If

		' (T0.PropertyX = @P... AND T0.PropertyY = @P...)
		Return "(" + whereBuilder.ToString() + ")"
	End Function
End Class
