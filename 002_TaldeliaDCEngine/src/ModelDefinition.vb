' Describes a model type through reflection: which public read-write properties are archived,
' grouped as literal, object-valued (upper) and collection-valued (lower), with the key literal
' properties listed apart. Create is the only way to build a definition. Create first decides
' whether the type is a root, which controls both whether inherited properties are included and
' whether BaseModelType is set. A shared event lets handlers replace the model name before
' ModelName is set.
Imports System.Reflection

Public Class ModelDefinition
  ''' <summary>
  ''' Shared, so a handler attached once sees every definition created; whatever EntityName it
  ''' leaves in the args becomes ModelName.
  ''' </summary>
  Public Shared Event OnModelNameBuiding As EventHandler(Of EntityNameBuildingEventAtgs)
  Public Shared Function Create(ByVal modelType As Type) As ModelDefinition
    If modelType Is Nothing Then
      Throw New ArgumentNullException("modelType")
    End If
    Dim defin As New ModelDefinition
    defin.ModelType = modelType
    defin.IsRoot = GetIsRoot(modelType)

    Dim props As IEnumerable(Of PropertyInfo) = GetProperties(modelType)

    ' One property may expand into several literal properties; they are flattened in property
    ' order, and key properties come first because of GetProperties' ordering.
    For Each literalProps As IEnumerable(Of LiteralProperty) In props.Select(Function(el) el.ToLiteralProperties)
      For Each literalProperty As LiteralProperty In literalProps
        defin.LiteralProperties.Add(literalProperty)
      Next
    Next

    For Each prop As PropertyInfo In props.Where(Function(el) el.IsObjectValue())
      defin.UpperProperties.Add(prop)
    Next

    For Each prop As PropertyInfo In props.Where(Function(el) el.IsCollectiontValue())
      defin.LowerProperties.Add(prop)
    Next

    ' Taken only after all literal properties are gathered, so KeyProperties is always a subset of
    ' LiteralProperties.
    For Each keyprop As LiteralProperty In defin.LiteralProperties.Where(Function(el) el.IsKey())
      defin.KeyProperties.Add(keyprop)
    Next

    Dim args As New EntityNameBuildingEventAtgs
    args.EntityType = modelType
    ' Defaults to the short type name without namespace; it stays that way unless a handler
    ' changes it.
    args.EntityName = modelType.Name

    defin.RaiseModelNameBuildingEvent(args)
    defin.ModelName = args.EntityName

    Return defin
  End Function

  ''' <summary>
  ''' Private so that definitions come only from Create.
  ''' </summary>
  Private Sub New()

  End Sub

  Private Sub RaiseModelNameBuildingEvent(ByVal e As EntityNameBuildingEventAtgs)
    RaiseEvent OnModelNameBuiding(Me, e)
  End Sub

  Public Property ModelType As Type
    Get
      Return _modelType
    End Get
    Private Set(ByVal value As Type)
      _modelType = value
    End Set
  End Property
  Private _modelType As Type

  Public Property ModelName As String
    Get
      Return _modelName
    End Get
    Friend Set(ByVal value As String)
      _modelName = value
    End Set
  End Property
  Private _modelName As String

  ''' <summary>
  ''' Nothing for root types, which ends ModelArchiver's base recursion; otherwise the CLR base
  ''' type, e.g. Base for a class Derived that inherits a non-root Base.
  ''' </summary>
  Public ReadOnly Property BaseModelType As Type
    Get
      If IsRoot Then
        Return Nothing
      End If
      Return Me.ModelType.BaseType
    End Get
  End Property

  Public Property IsRoot As Boolean
    Get
      Return _isRoot
    End Get
    Private Set(ByVal value As Boolean)
      _isRoot = value
    End Set
  End Property
  Private _isRoot As Boolean

  ''' <summary>
  ''' Root when there is no base type, the base is Object or abstract, or RootAttribute sits
  ''' directly on the type (inherited attributes are not checked).
  ''' </summary>
  Private Shared Function GetIsRoot(ByVal t As Type) As Boolean
    If t.BaseType Is Nothing Then
      Return True
    ElseIf t.BaseType.Equals(GetType(Object)) Then
      Return True
    ElseIf t.BaseType.IsAbstract Then
      Return True
    ElseIf t.GetCustomAttributes(GetType(RootAttribute), False).Any Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Keeps readable, writable properties not marked IgnoreArchiveAttribute and whose value type is
  ''' known. On a non-root type, only properties declared on the type itself or key properties are
  ''' kept, because the base level archives the rest. The query is deferred, so Create re-runs the
  ''' reflection on each enumeration. OrderBy is stable: keys come first, and the rest stay in
  ''' GetProperties order.
  ''' </summary>
  Private Shared Function GetProperties(ByVal t As Type) As IEnumerable(Of PropertyInfo)
    Dim typeIsRoot As Boolean = GetIsRoot(t)
    Dim properties = t.GetProperties().Where(Function(el)
                                               If el.CanRead AndAlso
                                                  el.CanWrite AndAlso
                                                  Not el.GetCustomAttributes(GetType(IgnoreArchiveAttribute), False).Any Then

                                                 ' Inherited key properties pass here too, so every
                                                 ' level of a chain carries the keys.
                                                 If typeIsRoot OrElse el.DeclaringType.Equals(t) OrElse el.IsKey Then
                                                   If el.ToValueType <> ValueTypes.Unknown Then
                                                     Return True
                                                   End If
                                                 End If

                                               End If
                                               Return False
                                             End Function).OrderBy(Function(el)
                                                                     If el.IsKey Then
                                                                       Return 1
                                                                     End If
                                                                     Return 2
                                                                   End Function)
    Return properties
  End Function

  Public ReadOnly Property LiteralProperties As ICollection(Of LiteralProperty)
    Get
      Return _literalProperties
    End Get
  End Property
  Private _literalProperties As New List(Of LiteralProperty)

  Public ReadOnly Property UpperProperties As ICollection(Of PropertyInfo)
    Get
      Return _upperProperties
    End Get
  End Property
  Private _upperProperties As New List(Of PropertyInfo)

  Public ReadOnly Property LowerProperties As ICollection(Of PropertyInfo)
    Get
      Return _lowerProperties
    End Get
  End Property
  Private _lowerProperties As New List(Of PropertyInfo)

  Public ReadOnly Property KeyProperties As ICollection(Of LiteralProperty)
    Get
      Return _keyProperties
    End Get
  End Property
  Private _keyProperties As New List(Of LiteralProperty)
End Class
