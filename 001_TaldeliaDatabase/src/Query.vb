''' <summary>
''' Describes a query over entity type T, holding conditions, joins to skip, a cascade level and a
''' left-join flag that the provider reads when it builds the table map. Nothing runs until the
''' query is enumerated or ToList or ToItem is called. Each of these asks the provider to execute
''' the whole query again.
''' </summary>
Public Class Query(Of T)
    Implements IQuery(Of T), IEnumerable(Of T)

    Private Sub New()
    End Sub
    Public Sub New(ByVal source As QueryProvider)
        Me.Provider = source
    End Sub
    Public Sub New(ByVal source As QueryProvider, ByVal expression As System.Linq.Expressions.Expression)
        Me.Provider = source
    End Sub

#Region "IEnumerator(Of T)"
    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        ' Each enumeration runs a new database query, and results are not cached between calls.
        Return CType(Provider.Execute(Me), IEnumerable(Of T)).GetEnumerator()
    End Function
    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Provider.Execute(Me).GetEnumerator()
    End Function
#End Region

    Public Property Provider As QueryProvider
        Get
            Return _provider
        End Get
        Friend Set(ByVal value As QueryProvider)
            _provider = value
        End Set
    End Property
    Private _provider As QueryProvider
    Public Property CanLeftJoin As Boolean Implements IQuery.CanLeftJoin
    Public Property CascadeLevel As Integer Implements IQuery.CascadeLevel

    Private _conditions As New List(Of ICondition)
    Public ReadOnly Property Conditions As IList(Of ICondition) Implements IQuery.Conditions
        Get
            Return _conditions
        End Get
    End Property
    Private _ignoreJoins As New List(Of System.Reflection.PropertyInfo)
    Public ReadOnly Property IgnoreJoins As IList(Of System.Reflection.PropertyInfo) Implements IQuery.IgnoreJoins
        Get
            Return _ignoreJoins
        End Get
    End Property

    Public Function ToList() As IList(Of T) Implements IQuery(Of T).ToList
        ' The cast needs the provider's list to implement IList(Of T); a list of another type
        ' fails here.
        Return CType(Provider.Execute(Me), IList(Of T))
    End Function
    Public Function ToItem() As T Implements IQuery(Of T).ToItem
        Dim l As IList = Provider.Execute(Me)
        ' Zero rows and more than one row both give Nothing, the default of T, so the caller can't
        ' tell them apart.
        If l.Count <> 1 Then Return Nothing
        Return CType(l(0), T)
    End Function

    Public ReadOnly Property RootType As Type Implements IQuery.RootType
        Get
            Return GetType(T)
        End Get
    End Property

End Class
