''' <summary>
''' Keeps a snapshot of an entity or a collection of entities. ToDirtyObjects gives what was
''' added, deleted and updated since then, child collections and base levels included.
''' </summary>
Public Class Storage

    Private _container As New ArchiveContainer(AddressOf DirtyObjectCreater.ToCollection)

    Public Sub New(ByVal instance As Object)
        _container.Regist(instance)
    End Sub

    Public Function ToDirtyObjects(ByVal instance As Object) As ICollection(Of DirtyObject)
        Return _container.ToDirtyObjects(instance)
    End Function

    Public Shared Function ToAddDirtyObjects(ByVal instance As Object) As ICollection(Of DirtyObject)
        Return DirtyObjectCreater.ToAddDirtyObjects(instance)
    End Function

    Public Shared Function ToDeleteDirtyObjects(ByVal instance As Object) As ICollection(Of DirtyObject)
        Return DirtyObjectCreater.ToDeleteDirtyObjects(instance)
    End Function

End Class
