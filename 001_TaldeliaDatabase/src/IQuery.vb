' Declares the untyped query state that table mapping reads: conditions, joins to skip, cascade
' depth, left-join permission.
Imports System.Reflection

''' <summary>
''' メソッドチェーンを構成するオブジェクトが実装するインターフェイスです。
''' </summary>
Public Interface IQuery

    ReadOnly Property Conditions() As IList(Of ICondition)
    ReadOnly Property IgnoreJoins() As IList(Of PropertyInfo)
    Property CascadeLevel() As Integer
    Property CanLeftJoin() As Boolean
    ReadOnly Property RootType() As Type
End Interface
