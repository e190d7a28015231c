' Builds, by reflection, a description of an entity class that splits its readable and writable
' properties into literal columns, single related objects (upper), collections (lower) and key
' columns, and records whether the type is a root of its inheritance chain. Create is the only way
' to obtain an instance: it classifies what GetProperties returns, then raises the shared naming
' event so handlers can replace the default name, which is the type's own Name. GetIsRoot decides
' both IsRoot and whether inherited properties are included.
Imports System.Reflection

Public Class EntityDefinition
    ''' <summary>
    ''' Shared event, so a handler added once sees the definition of every type being created and
    ''' may overwrite e.EntityName.
    ''' </summary>
    Public Shared Event OnEntityNameBuiding As EventHandler(Of EntityNameBuildingEventAtgs)

    Private _entityType As Type
    Private _entityName As String
    Private _isRoot As Boolean
    Private _literalProperties As New List(Of LiteralProperty)
    Private _upperProperties As New List(Of PropertyInfo)
    Private _lowerProperties As New List(Of PropertyInfo)
    Private _keyProperties As New List(Of LiteralProperty)

    Public Shared Function Create(entityType As Type) As EntityDefinition
        If entityType Is Nothing Then Throw New ArgumentNullException("entityType")

        Dim def As New EntityDefinition
        def.EntityType = entityType
        def.IsRoot = GetIsRoot(entityType)
        Dim props = GetProperties(entityType)
        ' One property can yield several literal properties, so each returned collection is
        ' flattened into LiteralProperties.
        For Each ps In props.Select(AddressOf PropertyInfoExtension.ToLiteralProperties)
            For Each p In ps
                def.LiteralProperties.Add(p)
            Next
        Next
        For Each p In props.Where(AddressOf PropertyInfoExtension.IsObjectValue)
            def.UpperProperties.Add(p)
        Next
        For Each p In props.Where(AddressOf PropertyInfoExtension.IsCollectiontValue)
            def.LowerProperties.Add(p)
        Next

        ' Keys are picked from the expanded literal list, so they keep the order of GetProperties,
        ' which puts key properties first.
        For Each p In def.LiteralProperties.Where(AddressOf PropertyInfoExtension.IsKey)
            def.KeyProperties.Add(p)
        Next

        Dim e As New EntityNameBuildingEventAtgs
        With e
            .EntityType = entityType
            .EntityName = entityType.Name
        End With
        ' The event is raised before EntityName is assigned, so handlers see the default name only
        ' through e.
        def.RaiseEntityNameBuildingEvent(e)
        def.EntityName = e.EntityName
        Return def
    End Function
    Private Sub New()
    End Sub
    Private Sub RaiseEntityNameBuildingEvent(e As EntityNameBuildingEventAtgs)
        RaiseEvent OnEntityNameBuiding(Me, e)
    End Sub

    Public Property EntityType As Type
        Get
            Return _entityType
        End Get
        Private Set(value As Type)
            _entityType = value
        End Set
    End Property

    Public Property EntityName As String
        Get
            Return _entityName
        End Get
        Friend Set(value As String)
            _entityName = value
        End Set
    End Property

    ''' <summary>
    ''' A root returns Nothing even when the CLR base type exists (for example an abstract base); a
    ''' non-root returns its direct base type.
    ''' </summary>
    Public ReadOnly Property BaseEntityType As Type
        Get
            If Not IsRoot Then
                Return EntityType.BaseType
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Property IsRoot As Boolean
        Get
            Return _isRoot
        End Get
        Private Set(value As Boolean)
            _isRoot = value
        End Set
    End Property

    Public ReadOnly Property LiteralProperties As ICollection(Of LiteralProperty)
        Get
            Return _literalProperties
        End Get
    End Property

    Public ReadOnly Property UpperProperties As ICollection(Of PropertyInfo)
        Get
            Return _upperProperties
        End Get
    End Property

    Public ReadOnly Property LowerProperties As ICollection(Of PropertyInfo)
        Get
            Return _lowerProperties
        End Get
    End Property

    Public ReadOnly Property KeyProperties As ICollection(Of LiteralProperty)
        Get
            Return _keyProperties
        End Get
    End Property

    ''' <summary>
    ''' A type is a root if it has no base, its base is Object, its base is abstract, or it carries
    ''' RootAttribute itself (inherit is False, so the attribute on a base does not count); class B
    ''' inheriting a concrete A without the attribute gives False.
    ''' </summary>
    Private Shared Function GetIsRoot(t As Type) As Boolean
        If t.BaseType Is Nothing Then
            Return True
        End If
        If t.BaseType.Equals(GetType(Object)) Then
            Return True
        End If
        If t.BaseType.IsAbstract Then
            Return True
        End If
        If t.GetCustomAttributes(GetType(RootAttribute), False).Any Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' For a non-root only properties declared on t itself plus key properties, even inherited
    ''' ones, are kept; IgnoreArchive and Unknown value types are dropped. Order By puts keys (1)
    ''' before others (2), keeping declared order inside each group. The query is deferred, so each
    ''' enumeration in Create reruns the reflection.
    ''' </summary>
    Private Shared Function GetProperties(t As Type) As IEnumerable(Of PropertyInfo)
        Dim hasSelfOnly = GetIsRoot(t)
        Dim props = (From p In t.GetProperties()
                     Where p.CanRead AndAlso p.CanWrite AndAlso Not p.GetCustomAttributes(GetType(IgnoreArchiveAttribute), False).Any() AndAlso
                         (hasSelfOnly OrElse p.DeclaringType.Equals(t) OrElse PropertyInfoExtension.IsKey(p)) AndAlso
                         (PropertyInfoExtension.ToValueType(p) <> ValueTypes.Unknown)
                     Order By If(PropertyInfoExtension.IsKey(p), 1, 2))
        Return props
    End Function

End Class
