' Creates one property snapshot per mapped property of an entity type: a LiteralPropertyArchive
' for each literal property and a CollectionPropertyArchive for each LowerProperties entry. Each
' snapshot is filled from the instance through Regist.
Imports System.Reflection

Friend NotInheritable Class PropertyArchiver

    Private Sub New()
    End Sub

    Public Shared Function Create(ByVal instance As Object, ByVal t As Type) As IEnumerable(Of PropertyArchive)
        Dim definition As EntityDefinition = t.ToEntityDefinition()
        Dim literalArchives = definition.LiteralProperties.Select(Function(l) CreateLiteralArchive(instance, l))
        Dim collectionArchives = definition.LowerProperties.Select(Function(p) PropertyArchiver.CreateCollectionArchive(instance, p))
        ' Union also drops duplicates by default equality, and it yields the literal archives
        ' first, followed by the collection archives.
        Return literalArchives.Union(collectionArchives)
    End Function

    Private Shared Function CreateLiteralArchive(ByVal instance As Object, ByVal prop As LiteralProperty) As PropertyArchive
        Dim result As New LiteralPropertyArchive() With {.PropertyInfo = prop}
        result.Regist(instance)
        Return result
    End Function

    Private Shared Function CreateCollectionArchive(ByVal instance As Object, ByVal prop As PropertyInfo) As PropertyArchive
        Dim result As New CollectionPropertyArchive() With {.PropertyInfo = prop}
        result.Regist(instance)
        Return result
    End Function

End Class
