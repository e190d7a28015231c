''' <summary>
''' Converts an object or collection into DirtyObject change records by snapshotting it through
''' EntityArchiver and asking each ItemEntityArchive for its records. Add input is normalised by
''' ToCollection so a single object and a collection share one path. Delete input is archived as a
''' whole and its child archives are walked.
''' </summary>
Friend NotInheritable Class DirtyObjectCreater

    Private Sub New()
    End Sub

    Public Shared Function ToAddDirtyObjects(ByVal instance As Object) As List(Of DirtyObject)
        Dim result As New List(Of DirtyObject)

        If instance Is Nothing Then
            Return result
        End If

        ' Each element must be a non-collection object: Create returns a CollectionEntityArchive
        ' for collections, and the DirectCast below would then throw.
        Dim collection As ICollection = ToCollection(instance)
        For Each reference In collection
            Dim archive As ItemEntityArchive = DirectCast(EntityArchiver.Create(reference), ItemEntityArchive)
            result.AddRange(archive.ToAddDirtyObjects(reference))
        Next

        Return result
    End Function

    Public Shared Function ToDeleteDirtyObjects(ByVal instance As Object) As List(Of DirtyObject)
        Dim result As New List(Of DirtyObject)

        If instance Is Nothing Then
            Return result
        End If

        Dim archiveRoot As IEntityArchive = EntityArchiver.Create(instance)

        For Each itemArchive As ItemEntityArchive In archiveRoot.Archives
            result.AddRange(itemArchive.ToDeleteDirtyObjects())
        Next

        Return result
    End Function

    Friend Shared Function ToCollection(ByVal obj As Object) As ICollection
        Static empty As ICollection = Enumerable.Empty(Of Object)()
        Dim collection As ICollection = TryCast(obj, ICollection)
        If collection IsNot Nothing Then
            Return collection
        ElseIf obj IsNot Nothing Then
            Return {obj}
        Else
            Return empty
        End If
    End Function

End Class
