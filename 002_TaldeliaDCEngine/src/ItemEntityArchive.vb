' Keeps a snapshot of one entity instance for one class level and turns differences from it into
' DirtyObject change records. Each archive covers one class in the inheritance chain and links to
' the base class's archive through BaseArchive; literal columns live in ItemArchives and child
' collections in CollectionArchives. Every change method recurses into the base first, then adds
' this level's own record, then the records of each collection, so base-level records precede
' derived ones and parent records precede child ones.
Imports System.Runtime.CompilerServices

Public Class ItemEntityArchive
    Implements IEntityArchive
    Implements IDirtyObjectConverter

    Private _classType As Type
    Private _entitylKey As String
    Private _baseArchive As ItemEntityArchive

    Public Property ClassType As Type
        Get
            Return _classType
        End Get
        Friend Set(value As Type)
            _classType = value
        End Set
    End Property

    Public Property EntityKey As String
        Get
            Return _entitylKey
        End Get
        Friend Set(value As String)
            _entitylKey = value
        End Set
    End Property

    Public ReadOnly Property Key As String
        Get
            Return EntityKey
        End Get
    End Property

    Public Property BaseArchive As ItemEntityArchive
        Get
            Return _baseArchive
        End Get
        Friend Set(value As ItemEntityArchive)
            _baseArchive = value
        End Set
    End Property

    Private _ItemArchives As Dictionary(Of String, LiteralPropertyArchive)

    ''' <summary>
    ''' Created on first access, so callers never receive Nothing.
    ''' </summary>
    Public ReadOnly Property ItemArchives As Dictionary(Of String, LiteralPropertyArchive)
        Get
            If _ItemArchives Is Nothing Then _ItemArchives = New Dictionary(Of String, LiteralPropertyArchive)
            Return _ItemArchives
        End Get
    End Property

    Private _CollectionArchives As Dictionary(Of String, CollectionPropertyArchive)

    Public ReadOnly Property CollectionArchives As Dictionary(Of String, CollectionPropertyArchive)
        Get
            If _CollectionArchives Is Nothing Then _CollectionArchives = New Dictionary(Of String, CollectionPropertyArchive)
            Return _CollectionArchives
        End Get
    End Property

    ''' <summary>
    ''' Deferred query: each enumeration re-reads current property values and compares them with the
    ''' archived ones; ToUpdateDirtyOrNothing enumerates it twice, once for Any and once for ToList.
    ''' </summary>
    Private Function GetDirtyItemProperties(instance As Object) As IEnumerable(Of LiteralPropertyArchive)
        Return From el In ItemArchives.Select(Function(kv) kv.Value)
               Where el.IsDirty(instance)
    End Function

    ''' <summary>
    ''' Stops at the first dirty part found, checking the base level, then own literal columns, then
    ''' collections.
    ''' </summary>
    Public Function IsDirty(instance As Object) As Boolean
        If BaseArchive IsNot Nothing Then
            If BaseArchive.IsDirty(instance) Then Return True
        End If
        If GetDirtyItemProperties(instance).Any Then Return True
        If (CollectionArchives.Select(Function(kv) kv.Value).Where(Function(el) el.IsDirty(instance))).Any Then Return True
        Return False
    End Function

    ''' <summary>
    ''' For example, a derived level with one changed column and an unchanged base yields a single
    ''' UpdateDirtyObject followed by whatever records its collections produce.
    ''' </summary>
    Public Function ToDirtyObjects(instance As Object) As ICollection(Of DirtyObject) Implements IDirtyObjectConverter.ToDirtyObjects
        Dim result As New List(Of DirtyObject)
        If BaseArchive IsNot Nothing Then
            result.AddRange(BaseArchive.ToDirtyObjects(instance))
        End If
        Dim update = ToUpdateDirtyOrNothing(instance)
        If update IsNot Nothing Then
            result.Add(update)
        End If
        For Each c In (From kv In CollectionArchives Select kv.Value)
            result.AddRange(c.ToDirtyObjects(instance))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing instead of an empty update so that levels with no changed columns contribute
    ''' no record.
    ''' </summary>
    Private Function ToUpdateDirtyOrNothing(instance As Object) As UpdateDirtyObject
        Dim dirtyProps = GetDirtyItemProperties(instance)
        If Not dirtyProps.Any Then
            Return Nothing
        End If
        Return New UpdateDirtyObject(Me, instance, dirtyProps.ToList())
    End Function

    ''' <summary>
    ''' Unlike updates, an AddDirtyObject is emitted for every level regardless of dirty state, each
    ''' tagged with that level's ClassType, base levels first.
    ''' </summary>
    Friend Function ToAddDirtyObjects(instance As Object) As ICollection(Of DirtyObject)
        Dim result As New List(Of DirtyObject)
        If BaseArchive IsNot Nothing Then
            result.AddRange(BaseArchive.ToAddDirtyObjects(instance))
        End If
        result.Add(New AddDirtyObject(instance, ClassType))
        For Each c In (From kv In CollectionArchives Select kv.Value)
            result.AddRange(c.ToAddDirtyObjects(instance))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Explicit interface member forwarding to the Friend method, so interface callers and internal
    ''' callers share one path.
    ''' </summary>
    Private Function IDirtyObjectConverter_ToAddDirtyObjects(instance As Object) As ICollection(Of DirtyObject) Implements IDirtyObjectConverter.ToAddDirtyObjects
        Return ToAddDirtyObjects(instance)
    End Function

    ''' <summary>
    ''' Needs no instance: each DeleteDirtyObject receives this archive itself; ordering is base
    ''' level, this level, then collections.
    ''' </summary>
    Friend Function ToDeleteDirtyObjects() As ICollection(Of DirtyObject)
        Dim result As New List(Of DirtyObject)
        If BaseArchive IsNot Nothing Then
            result.AddRange(BaseArchive.ToDeleteDirtyObjects())
        End If
        result.Add(New DeleteDirtyObject(Me))
        For Each c In (From kv In CollectionArchives Select kv.Value)
            result.AddRange(c.ToDeleteDirtyObjects())
        Next
        Return result
    End Function

    Private Function IDirtyObjectConverter_ToDeleteDirtyObjects() As ICollection(Of DirtyObject) Implements IDirtyObjectConverter.ToDeleteDirtyObjects
        Return ToDeleteDirtyObjects()
    End Function

    ''' <summary>
    ''' A single item archive reports itself as its only archive, so it can be used wherever an
    ''' IEntityArchive is expected.
    ''' </summary>
    Public ReadOnly Property Archives As IEnumerable(Of ItemEntityArchive) Implements IEntityArchive.Archives
        Get
            Return New ItemEntityArchive() {Me}
        End Get
    End Property

End Class
