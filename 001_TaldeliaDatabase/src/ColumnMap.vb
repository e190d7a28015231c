''' <summary>
''' One selected column of a table map, aliased uniquely by table alias and index.
''' </summary>
Public Class ColumnMap

#Region "Constructor"

	''' <summary>
	''' Both arguments are required because the alias and column string are derived from them at
	''' once; index is not range-checked.
	''' </summary>
	Public Sub New(table As TableMap, index As Integer, prop As DCEngine.LiteralProperty)
		If table Is Nothing Then
			Throw New ArgumentNullException("table")
		End If
		If prop Is Nothing Then
			Throw New ArgumentNullException("prop")
		End If

		' Table and Index must be set before AliasName is computed, since it reads them through
		' the properties.
		Me.Table = table
		Me.Index = index

		' Set before the column string is built from LiteralName; e.g. table alias "t1", index 3
		' and literal name "Price" give AliasName "t1_3" and "t1.Price t1_3".
		Me.LiteralProperty = prop
		'' ColumnAliasName
		Me.AliasName = Me.Table.AliasName & "_" & Me.Index
		' Built once here, so a later change to the table's alias is not reflected.
		Me._columnString = Me.Table.AliasName + "." + Me.LiteralProperty.LiteralName + " " + Me.AliasName
	End Sub

#End Region

#Region "Properties"

	Public Property Table As TableMap
		Get
			Return _table
		End Get
		Private Set(value As TableMap)
			_table = value
		End Set
	End Property
	Private _table As TableMap

	Public Property Index As Integer
		Get
			Return _index
		End Get
		Private Set(value As Integer)
			_index = value
		End Set
	End Property
	Private _index As Integer

	''' <summary>
	''' Stays False unless code in the same assembly sets it; the constructor never does.
	''' </summary>
	Public Property IsRelated As Boolean
		Get
			Return _isRelated
		End Get
		Friend Set(value As Boolean)
			_isRelated = value
		End Set
	End Property
	Private _isRelated As Boolean

	Public Property AliasName As String
		Get
			Return _aliasName
		End Get
		Private Set(value As String)
			_aliasName = value
		End Set
	End Property
	Private _aliasName As String

	Public Property LiteralProperty As DCEngine.LiteralProperty
		Get
			Return _literalProperty
		End Get
		Private Set(value As DCEngine.LiteralProperty)
			_literalProperty = value
		End Set
	End Property
	Private _literalProperty As DCEngine.LiteralProperty

#End Region

#Region "Methods"

	Private _columnString As String

	''' <summary>
	''' Returns the text cached by the constructor.
	''' </summary>
	Public Function ToColumnString() As String
		Return _columnString
	End Function

#End Region

End Class
