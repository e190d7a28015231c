''' <summary>
''' Records one model instance at a single type level. It keeps literal and collection property
''' archives, each keyed by property key, and an optional BaseArchive for the next base type level.
''' IsDirty and the three conversions all walk the same chain: the base archive first, then this
''' level's literal properties, then its collection archives. Dirty changes become update objects,
''' while add and delete objects are produced without checking for changes. Archives returns the
''' archive itself as a one-element sequence, so an item can stand wherever an IModelArchive is
''' expected.
''' </summary>
Public Class ItemModelArchive
  Implements IModelArchive
  Implements IDirtyObjectConverter

  Public Property ClassType As Type
    Get
      Return _classType
    End Get
    Friend Set(ByVal value As Type)
      _classType = value
    End Set
  End Property
  Private _classType As Type

  Public Property ModelKey As String
    Get
      Return _modelKey
    End Get
    Friend Set(ByVal value As String)
      _modelKey = value
    End Set
  End Property
  Private _modelKey As String

  ''' <summary>
  ''' Same value as ModelKey; the collection archive uses it as the key for each element.
  ''' </summary>
  Public ReadOnly Property Key As String
    Get
      Return _modelKey
    End Get
  End Property

  Public Property BaseArchive As ItemModelArchive
    Get
      Return _baseArchive
    End Get
    Friend Set(ByVal value As ItemModelArchive)
      _baseArchive = value
    End Set
  End Property
  Private _baseArchive As ItemModelArchive

  ''' <summary>
  ''' Created on first access, so callers never get Nothing; ModelArchiver fills it with the literal
  ''' property archives.
  ''' </summary>
  Public ReadOnly Property ItemArchives As Dictionary(Of String, LiteralPropertyArchive)
    Get
      If _itemArchives Is Nothing Then
        _itemArchives = New Dictionary(Of String, LiteralPropertyArchive)
      End If
      Return _itemArchives
    End Get
  End Property
  Private _itemArchives As Dictionary(Of String, LiteralPropertyArchive)

  ''' <summary>
  ''' Created on first access like ItemArchives; it holds the archives of this level's
  ''' collection-valued properties.
  ''' </summary>
  Public ReadOnly Property CollectionArchives As Dictionary(Of String, CollectionPropertyArchive)
    Get
      If _colletionArchives Is Nothing Then
        _colletionArchives = New Dictionary(Of String, CollectionPropertyArchive)
      End If
      Return _colletionArchives
    End Get
  End Property
  Private _colletionArchives As Dictionary(Of String, CollectionPropertyArchive)

  ''' <summary>
  ''' The query is deferred, so IsDirty is evaluated again against the instance each time the result
  ''' is enumerated.
  ''' </summary>
  Private Function GetDirtyItemProperties(ByVal instance As Object) As IEnumerable(Of LiteralPropertyArchive)
    Return Me.ItemArchives.Select(Function(kv)
                                    Return kv.Value
                                  End Function).Where(Function(el) el.IsDirty(instance))
  End Function

  ''' <summary>
  ''' Short-circuits in chain order and returns True at the first dirty base level, literal property
  ''' or collection archive; with no base and empty dictionaries it returns False.
  ''' </summary>
  Public Function IsDirty(ByVal instance As Object) As Boolean
    If BaseArchive IsNot Nothing AndAlso BaseArchive.IsDirty(instance) Then
      Return True
    ElseIf GetDirtyItemProperties(instance).Any Then
      Return True
    ElseIf Me.CollectionArchives.Select(Function(kv)
                                          Return kv.Value
                                        End Function).Where(Function(el) el.IsDirty(instance)).Any Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Results come in order: base-level objects, then at most one update for this level, then each
  ''' collection archive's objects; an unchanged instance gives an empty list.
  ''' </summary>
  Public Function ToDirtyObjects(ByVal instance As Object) As ICollection(Of DirtyObject) Implements IDirtyObjectConverter.ToDirtyObjects
    Dim dirtyes As New List(Of DirtyObject)
    If BaseArchive IsNot Nothing Then
      dirtyes.AddRange(BaseArchive.ToDirtyObjects(instance))
    End If

    Dim upd As UpdateDirtyObject = ToUpdateDirtyOrNothing(instance)
    If upd IsNot Nothing Then
      dirtyes.Add(upd)
    End If

    For Each collectArchive As CollectionPropertyArchive In Me.CollectionArchives.Select(Function(kv)
                                                                                           Return kv.Value
                                                                                         End Function)
      Dim objs As ICollection(Of DirtyObject) = collectArchive.ToDirtyObjects(instance)
      dirtyes.AddRange(objs)
    Next
    Return dirtyes
  End Function

  ''' <summary>
  ''' All dirty literal properties of this level go into a single UpdateDirtyObject; Nothing tells
  ''' the caller to skip the level. ToList fixes the set so later enumeration does not re-run
  ''' IsDirty.
  ''' </summary>
  Private Function ToUpdateDirtyOrNothing(ByVal instance As Object) As UpdateDirtyObject
    Dim itemProperties As IEnumerable(Of LiteralPropertyArchive) = GetDirtyItemProperties(instance)
    If Not itemProperties.Any Then
      Return Nothing
    End If

    Dim upd As New UpdateDirtyObject(Me, instance, itemProperties.ToList)
    Return upd

  End Function


  ''' <summary>
  ''' Nothing is checked for changes here: a level with one base gives the base add object first,
  ''' then this ClassType's AddDirtyObject, then the collection archives' add objects.
  ''' </summary>
  Friend Function ToAddDirtyObjects(ByVal instance As Object) As ICollection(Of DirtyObject)
    Dim dirtyes As New List(Of DirtyObject)
    If BaseArchive IsNot Nothing Then
      dirtyes.AddRange(BaseArchive.ToAddDirtyObjects(instance))
    End If

    Dim adddirty As New AddDirtyObject(instance, Me.ClassType)
    dirtyes.Add(adddirty)

    For Each collectArchive As CollectionPropertyArchive In Me.CollectionArchives.Select(Function(kv)
                                                                                           Return kv.Value
                                                                                         End Function)
      Dim objs As ICollection(Of DirtyObject) = collectArchive.ToAddDirtyObjects(instance)
      dirtyes.AddRange(objs)
    Next
    Return dirtyes
  End Function

  ''' <summary>
  ''' Explicit interface member that forwards to the Friend method, so interface callers and
  ''' internal callers share one path.
  ''' </summary>
  Private Function ToAddDirtyObjects_Ex(ByVal instance As Object) As ICollection(Of DirtyObject) Implements IDirtyObjectConverter.ToAddDirtyObjects
    Return Me.ToAddDirtyObjects(instance)
  End Function

  ''' <summary>
  ''' Needs no instance, only the recorded archive, and keeps the same base-first order as the add
  ''' path.
  ''' </summary>
  Friend Function ToDeleteDirtyObjects() As ICollection(Of DirtyObject)
    Dim dirtyes As New List(Of DirtyObject)
    If BaseArchive IsNot Nothing Then
      dirtyes.AddRange(BaseArchive.ToDeleteDirtyObjects)
    End If

    Dim delDirty As New DeleteDirtyObject(Me)
    dirtyes.Add(delDirty)

    For Each collectArchive As CollectionPropertyArchive In Me.CollectionArchives.Select(Function(kv)
                                                                                           Return kv.Value
                                                                                         End Function)
      Dim objs As ICollection(Of DirtyObject) = collectArchive.ToDeleteDirtyObjects()
      dirtyes.AddRange(objs)
    Next
    Return dirtyes
  End Function

  Private Function ToDeleteDirtyObjects_Ex() As ICollection(Of DirtyObject) Implements IDirtyObjectConverter.ToDeleteDirtyObjects
    Return Me.ToDeleteDirtyObjects
  End Function

  Public ReadOnly Property Archives As IEnumerable(Of ItemModelArchive) Implements IModelArchive.Archives
    Get
      Dim result As ItemModelArchive = Me
      Return {result}
    End Get
  End Property

End Class
