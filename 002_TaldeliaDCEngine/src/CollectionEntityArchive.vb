''' <summary>
''' Archive Collectiontype entity.
''' </summary>
''' <remarks></remarks>
Public Class CollectionEntityArchive

    Implements IEntityArchive

    ''' <summary>
    ''' Must be set before Archives is read, or reading it throws NullReferenceException.
    ''' </summary>
    Friend Property Container As ArchiveContainer

    Private Function ToCollection(ByVal instance As Object) As ICollection

        Dim collection As ICollection = DirectCast(instance, ICollection)

        Return collection

    End Function

    Public ReadOnly Property Archives As IEnumerable(Of ItemEntityArchive) Implements IEntityArchive.Archives
        Get
            ' Deferred, so it reflects the container's archives at enumeration time, including
            ' after a later Regist.
            Return From el In Container.Archives Select el.Value
        End Get
    End Property

End Class
