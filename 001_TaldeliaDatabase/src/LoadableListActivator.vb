' Builds a child list for an entity property whose type is generic, such as IList(Of T). The
' constructor takes the element type from the property's first generic argument. It then looks for
' the one key property on that type whose type equals the owner's runtime type, and uses it as the
' parent link. The two-argument Activate returns the list alone. The three-argument form also
' attaches a query bound to the loader through a FetchQueryProvider, filtered on that parent, so
' the list can load its rows later.
Imports System.Linq.Expressions
Imports System.Reflection
Imports Taldelia.DCEngine

Public Class LoadableListActivator

    Public Shared Function Activate(ByVal current As Object, ByVal lowerProperty As PropertyInfo) As ILoadableList
        If current Is Nothing Then
            Throw New ArgumentNullException("current")
        End If
        If lowerProperty Is Nothing Then
            Throw New ArgumentNullException("lowerProperty")
        End If
        Dim listActivator = New LoadableListActivator(current, lowerProperty)
        Return listActivator.ActivateLoadableList
    End Function

    Public Shared Function Activate(ByVal current As Object, ByVal lowerProperty As PropertyInfo, ByVal loader As Loader) As ILoadableList
        If current Is Nothing Then
            Throw New ArgumentNullException("current")
        End If
        If lowerProperty Is Nothing Then
            Throw New ArgumentNullException("lowerProperty")
        End If
        If loader Is Nothing Then
            Throw New ArgumentNullException("loader")
        End If
        Dim listActivator = New LoadableListActivator(current, lowerProperty)
        Dim list = listActivator.ActivateLoadableList
        Dim provider = New FetchQueryProvider(loader, list)
        ' The query type for the element type is created by reflection, with the provider as its
        ' only constructor argument.
        Dim query = DirectCast(Activator.CreateInstance(listActivator.LowerT.ToQueryGenericType(), New Object() {provider}), IQuery)
        ' TableMapFactory skips Upper properties listed in IgnoreJoins, so the owner is not mapped
        ' as a joined table beneath its own children.
        query.IgnoreJoins.Add(listActivator.ParentProperty)
        ' A fresh element instance with only its parent property set to current serves as the
        ' template the condition is built from.
        Dim filter = Activator.CreateInstance(listActivator.LowerT)
        listActivator.ParentProperty.SetValue(filter, current, Nothing)
        Dim condition = InstanceCondition.Create(filter, listActivator.ParentProperty.ToLiteralProperties.ToList)
        query.Conditions.Add(condition)
        list.SetQuery(query)
        Return list
    End Function

    Private Sub New(ByVal current As Object, ByVal lowerProperty As PropertyInfo)
        Me.Current = current
        Me.LowerT = lowerProperty.PropertyType.GetGenericArguments.First
        Dim list = LowerT.GetProperties _
            .Where(Function(el) el.IsKey AndAlso el.PropertyType.Equals(current.GetType)) _
            .ToList
        ' No match, or several matches, leaves the parent link unresolved. For example, two key
        ' properties typed as the owner give a count of 2, and construction throws.
        If list.Count <> 1 Then
            Throw New InvalidOperationException
        End If
        Me.ParentProperty = list.First
    End Sub

    Private Property Current() As Object
    Private Property LowerT() As Type
    Private Property ParentProperty() As PropertyInfo

    Private Function ActivateLoadableList() As ILoadableList
        Dim listType = LowerT.ToLoadableListGenericType()
        ' The list type must have a constructor taking the owner and then the parent property, in
        ' that order.
        Return Activator.CreateInstance(listType, Current, ParentProperty)
    End Function

End Class
