''' <summary>
''' Archive Collectiontype entity.
''' </summary>
''' <remarks></remarks>
Public Class CollectionEntityArchive

    Implements IEntityArchive

    ''' <summary>
    ''' Created on ToCollection, which turns the archived instance into its elements.
    ''' </summary>
    Friend Property Container As New ArchiveContainer(AddressOf ToCollection)

    Private Function ToCollection(ByVal instance As Object) As ICollection

        Return DirectCast(instance, ICollection)

    End Function

    Public ReadOnly Property Archives As IEnumerable(Of ItemEntityArchive) Implements IEntityArchive.Archives
        Get
            ' Deferred, so it reflects the container's archives at enumeration time, including
            ' after a later Regist.
            Return From el In Container.Archives Select el.Value
        End Get
    End Property

End Class
