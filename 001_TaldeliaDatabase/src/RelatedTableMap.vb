''' <summary>
''' Table map reached from another entity through related properties, carrying the relation type and
''' a nullability flag; GetInstance reads the related object from a base instance.
''' </summary>
Public Class RelatedTableMap
	Inherits TableMap

#Region "Constructor"

	Public Sub New()
	End Sub

#End Region

	Public Property RelationType As RelationTypes

#Region "Properties"

	Public ReadOnly Property RelatedProperties As IList(Of DCEngine.RelatedProperty)
		Get
			Return _relatedProperties
		End Get
	End Property
	Private _relatedProperties As New List(Of DCEngine.RelatedProperty)

	Public Function GetInstance(baseInstance As Object) As Object
		' Only the first related property is used; First() throws InvalidOperationException when
		' the list is empty.
		Return Me.RelatedProperties.First().GetValue(baseInstance, Nothing)
	End Function

	Public Property IsNullable As Boolean
		Get
			Return _isNullable
		End Get
		Friend Set(value As Boolean)
			_isNullable = value
		End Set
	End Property
	Private _isNullable As Boolean = False
#End Region
End Class
