''' <summary>
''' Builds an IEntityArchive snapshot of an object graph. A collection becomes a
''' CollectionEntityArchive holding one ItemEntityArchive per element. A single object becomes an
''' ItemEntityArchive with its key, type and property archives, plus a chained archive for each base
''' entity type. Property snapshots come from PropertyArchiver and type metadata from
''' ToEntityDefinition.
''' </summary>
Friend NotInheritable Class EntityArchiver

    Private Sub New()
    End Sub

    ''' <summary>
    ''' インスタンスに関連するエンティティツリーをスナップショットします。
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function Create(ByVal instance As Object) As IEntityArchive
        If instance Is Nothing Then
            Return Nothing
        ElseIf TypeOf instance Is ICollection Then
            Return CreateCollectionArchive(instance)
        Else
            Return CreateItemArchive(instance, instance.GetType())
        End If
    End Function

    Private Shared Function CreateCollectionArchive(ByVal instance As Object) As CollectionEntityArchive
        Dim result As New CollectionEntityArchive()
        Dim collection As ICollection = DirectCast(instance, ICollection)
        For Each item In collection
            ' Each element is archived through Create, so elements must not themselves be
            ' collections, or the cast to ItemEntityArchive fails.
            Dim itemSnapshot As ItemEntityArchive = DirectCast(Create(item), ItemEntityArchive)
            result.Container.Archives.Add(itemSnapshot.Key, itemSnapshot)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Recurses up the entity inheritance chain until BaseEntityType is Nothing. The key is
    ''' generated from the instance's runtime type, so every level in the chain carries the same
    ''' EntityKey.
    ''' </summary>
    Private Shared Function CreateItemArchive(ByVal instance As Object, ByVal t As Type) As ItemEntityArchive
        If t Is Nothing Then
            Return Nothing
        End If

        Dim result As New ItemEntityArchive()
        result.EntityKey = KeyGenerator.Generate(instance)
        result.ClassType = t
        Dim def As EntityDefinition = t.ToEntityDefinition()
        result.BaseArchive = CreateItemArchive(instance, def.BaseEntityType)
        For Each propArchive In PropertyArchiver.Create(instance, t)
            propArchive.Owner = result
            Dim literalArchive As LiteralPropertyArchive = TryCast(propArchive, LiteralPropertyArchive)
            If literalArchive IsNot Nothing Then
                result.ItemArchives.Add(propArchive.Key, literalArchive)
            Else
                result.CollectionArchives.Add(propArchive.Key, DirectCast(propArchive, CollectionPropertyArchive))
            End If
        Next

        Return result
    End Function

End Class
