''' <summary>
''' One pending write of one inheritance level of an entity. InstanceType is that level's type.
''' </summary>
Public MustInherit Class DirtyObject

    Protected Sub New(ByVal dirtyType As DirtyTypes, ByVal instanceType As Type)
        Me.DirtyType = dirtyType
        Me.InstanceType = instanceType
    End Sub

    Public ReadOnly Property DirtyType As DirtyTypes

    Public ReadOnly Property InstanceType As Type

    ''' <summary>
    ''' The archive's key archives by literal name. Their archived values find the row.
    ''' </summary>
    Protected Shared Function ToKeyDictionary(ByVal archive As ItemEntityArchive) As Dictionary(Of String, LiteralPropertyArchive)
        Return archive.ItemArchives.Where(Function(el) el.Value.PropertyInfo.IsKey()).ToDictionary(Function(el) el.Key, Function(el) el.Value)
    End Function

End Class

''' <summary>
''' Inserts one level of a new entity.
''' </summary>
Public Class AddDirtyObject
    Inherits DirtyObject

    Public Sub New(ByVal instance As Object, ByVal classType As Type)
        MyBase.New(DirtyTypes.Add, classType)
        Me.Instance = instance
        Dim def As EntityDefinition = classType.ToEntityDefinition()
        KeyProperties = def.KeyProperties
        DirtyProperties = def.LiteralProperties
    End Sub

    Public ReadOnly Property Instance As Object

    Public ReadOnly Property KeyProperties As ICollection(Of LiteralProperty)

    Public ReadOnly Property DirtyProperties As ICollection(Of LiteralProperty)

End Class

''' <summary>
''' Updates the changed columns of one level, and the system values that are update triggers.
''' </summary>
Public Class UpdateDirtyObject
    Inherits DirtyObject

    Public Sub New(ByVal archive As ItemEntityArchive, ByVal instance As Object, ByVal changed As IEnumerable(Of LiteralPropertyArchive))
        MyBase.New(DirtyTypes.Update, archive.ClassType)
        Me.Instance = instance
        KeyDictionay = ToKeyDictionary(archive)
        Dim triggers = archive.ItemArchives.Values.Where(Function(el) el.HasSystemValue AndAlso el.SystemValueAttribute.IsUpdateTrigger)
        DirtyPropertyArchives = changed.Union(triggers).ToList()
    End Sub

    Public ReadOnly Property Instance As Object

    Public ReadOnly Property KeyDictionay As Dictionary(Of String, LiteralPropertyArchive)

    Public ReadOnly Property DirtyPropertyArchives As IList(Of LiteralPropertyArchive)

End Class

''' <summary>
''' Deletes one archived level.
''' </summary>
Public Class DeleteDirtyObject
    Inherits DirtyObject

    Public Sub New(ByVal archive As ItemEntityArchive)
        MyBase.New(DirtyTypes.Delete, archive.ClassType)
        KeyDictionay = ToKeyDictionary(archive)
    End Sub

    Public ReadOnly Property KeyDictionay As Dictionary(Of String, LiteralPropertyArchive)

End Class
