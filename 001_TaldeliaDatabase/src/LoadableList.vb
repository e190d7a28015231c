' Observable collection of child entities whose contents come from a query and are fetched on
' demand. When items are added, it writes its owner into each item's parent property. Its Loader
' lives on the query's provider, so Query must be set before Loader or Fetch is used.
Imports System.Collections.ObjectModel

Public Class LoadableList(Of T)
    Inherits ObservableCollection(Of T)
    Implements ILoadableList

    Public Sub New(ByVal owner As Object, ByVal ownerProp As System.Reflection.PropertyInfo)
        _parentInstance = owner
        _parentProp = ownerProp
    End Sub
    Friend Property Loader As Loader
        Get
            Return Query.Provider.Loader
        End Get
        Set(ByVal value As Loader)
            Query.Provider.Loader = value
        End Set
    End Property
    Public Property Query As Query(Of T)
    Private Sub SetQuery(ByVal newQuery As IQuery) Implements ILoadableList.SetQuery
        Me.Query = DirectCast(newQuery, Query(Of T))
    End Sub
    Private _isFetched As Boolean = False
    Public Sub Fetch() Implements ILoadableList.Fetch
        ' A non-empty list counts as fetched even if Fetch never ran. The fetched flag is set
        ' before the query runs.
        If IsFetched Then Exit Sub

        If Loader.Connection.State = ConnectionState.Closed Then _
            Throw New InvalidOperationException
        _isFetched = True
        ' The returned list is not kept. Results land here only if the provider writes into this
        ' collection, as FetchQueryProvider does with its target.
        Query.ToList()
    End Sub
    Public ReadOnly Property IsFetched As Boolean Implements ILoadableList.IsFetched
        Get
            If Not Me.Any AndAlso Not _isFetched Then Return False
            Return True
        End Get
    End Property

    Private _parentInstance As Object
    Public ReadOnly Property ParentInstance As Object
        Get
            Return _parentInstance
        End Get
    End Property
    Private _parentProp As System.Reflection.PropertyInfo
    Public ReadOnly Property ParentProp As System.Reflection.PropertyInfo
        Get
            Return _parentProp
        End Get
    End Property
    Private Sub LoadableList_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles MyBase.CollectionChanged
        If e Is Nothing Then Throw New ArgumentNullException("e")
        ' Only Add is handled, so removed or replaced items keep their parent property unchanged.
        If Not e.Action = Specialized.NotifyCollectionChangedAction.Add Then Exit Sub
        If ParentProp Is Nothing Then Exit Sub
        For Each item As Object In e.NewItems
            ParentProp.SetValue(item, ParentInstance, Nothing)
        Next
    End Sub

End Class
