''' <summary>
''' Keeps a snapshot of a collection's elements as ItemEntityArchive objects keyed by strings, and
''' compares a later state of that collection against it. Regist clears the Archives dictionary and
''' rebuilds it from the collection that ToCollectionLogic extracts. IsDirty and ToDirtyObjects
''' instead key the current elements with KeyGenerator.Generate and split them three ways: new keys
''' become inserts, archived keys now missing become deletes, and keys in both are handed to their
''' archive for its own comparison. Regist must run first; otherwise the snapshot is empty and every
''' current element counts as added.
''' </summary>
Friend Class ArchiveContainer

    Implements IDirtyObjectConverter

    ''' <summary>
    ''' Gets or sets the function object logic.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property ToCollectionLogic As Func(Of Object, ICollection)

    ''' <summary>
    ''' Every method that reads an instance goes through this converter, and a Nothing result is
    ''' treated as "no collection" throughout.
    ''' </summary>
    Public Sub New(ByVal logic As Func(Of Object, ICollection))

        ToCollectionLogic = logic

    End Sub

    ''' <summary>
    ''' Shared state: only Regist fills it, and every comparison method reads it.
    ''' </summary>
    Private _Archives As Dictionary(Of String, ItemEntityArchive)

    ''' <summary>
    ''' Gets the saved archives.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Archives As Dictionary(Of String, ItemEntityArchive)
        Get

            ' Lazy creation means Archives never returns Nothing, so callers can enumerate it
            ' without a check.
            If _Archives Is Nothing Then
                _Archives = New Dictionary(Of String, ItemEntityArchive)
            End If

            Return _Archives

        End Get
    End Property

    Public Function IsDirty(ByVal instance As Object) As Boolean

        Dim actuals As Dictionary(Of String, Object) = ToDictionaryOrNothing(instance)

        ' With no current collection, the instance is dirty exactly when something was archived,
        ' because all of it would have to be deleted.
        If actuals Is Nothing Then
            Return Archives.Any

        ElseIf ToAddInstances(actuals).Any Then
            Return True

        ElseIf ToDeleteArchives(actuals).Any Then
            Return True

        ElseIf ToUpdateArchives(actuals).Any Then
            Return True

        Else
            Return False

        End If

    End Function

    Private Function ToAddInstances(ByVal actuals As Dictionary(Of String, Object)) As IEnumerable(Of Object)

        ' Example: with archived keys {A, B} and current keys {B, C}, this yields C,
        ' ToDeleteArchives yields A's archive and ToExistArchives yields B's.
        Return From el In actuals Where Not Archives.ContainsKey(el.Key)
               Select el.Value

    End Function

    Private Function ToDeleteArchives(ByVal actuals As Dictionary(Of String, Object)) As IEnumerable(Of ItemEntityArchive)

        Return From el In Archives Where Not actuals.Keys.Contains(el.Key)
               Select el.Value

    End Function

    Private Function ToExistArchives(ByVal actuals As Dictionary(Of String, Object)) As IEnumerable(Of ItemEntityArchive)

        Return From el In Archives Where actuals.ContainsKey(el.Key)
               Select el.Value


    End Function

    Private Function ToUpdateArchives(ByVal actuals As Dictionary(Of String, Object)) As IEnumerable(Of ItemEntityArchive)

        ' The lookup by arch.Key cannot miss, because only archives from ToExistArchives, whose
        ' keys are all in actuals, reach this predicate.
        Dim dirtyCheck As Predicate(Of ItemEntityArchive) = Function(arch) arch.IsDirty(actuals(arch.Key))

        Return From el In ToExistArchives(actuals)
               Where dirtyCheck(el)

    End Function

    Public Sub Regist(ByVal instance As Object)

        ' Clearing first makes a second Regist replace the snapshot rather than merge into it; a
        ' Nothing collection leaves it empty.
        Archives.Clear()

        Dim elements As ICollection = ToCollectionOrNothing(instance)

        If elements Is Nothing Then
            Exit Sub
        End If

        For Each el In elements

            Dim archive As ItemEntityArchive = DirectCast(EntityArchiver.Create(el), ItemEntityArchive)

            ' A duplicate key stops registration partway, leaving the elements before it archived.
            If Archives.ContainsKey(archive.Key) Then

                Dim message As String = String.Format(My.Resources.KEY_VIOLATION_EXCEPTION, archive.Key)
                Throw New ArgumentException(message)

            End If

            Archives.Add(archive.Key, archive)

        Next

    End Sub

    ''' <summary>
    ''' Extracts elements want to Insert.
    ''' </summary>
    ''' <param name="instance"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToAddDirtyObjects(ByVal instance As Object) As ICollection(Of DirtyObject) Implements IDirtyObjectConverter.ToAddDirtyObjects

        ' The archive is ignored here, so every element of the instance is reported as an insert.
        Dim result As List(Of DirtyObject) = New List(Of DirtyObject)

        Dim elements As ICollection = ToCollectionOrNothing(instance)

        If elements Is Nothing Then
            Return result
        End If

        For Each el In elements

            result.AddRange(DirtyObjectCreater.ToAddDirtyObjects(el))

        Next

        Return result

    End Function

    ''' <summary>
    ''' Extracts elements want to Delete.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToDeleteDirtyObjects() As ICollection(Of DirtyObject) Implements IDirtyObjectConverter.ToDeleteDirtyObjects

        ' Every archived item is reported as deleted, whatever the current state of the
        ' collection.
        Dim result As List(Of DirtyObject) = New List(Of DirtyObject)

        For Each Archive In (From el In Archives Select el.Value)

            result.AddRange(Archive.ToDeleteDirtyObjects)

        Next

        Return result

    End Function

    ''' <summary>
    ''' Extract elements of clean or dirty.
    ''' </summary>
    ''' <param name="instance"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToDirtyObjects(ByVal instance As Object) As ICollection(Of DirtyObject) Implements IDirtyObjectConverter.ToDirtyObjects

        Dim actuals As Dictionary(Of String, Object) = ToDictionaryOrNothing(instance)

        ' This mirrors IsDirty, where a missing collection means everything archived is removed.
        If actuals Is Nothing Then
            Return ToDeleteDirtyObjects()
        End If

        Dim result As New List(Of DirtyObject)

        ' The result lists inserts first, then deletes, then each remaining item's own changes.
        For Each actual In ToAddInstances(actuals)

            result.AddRange(DirtyObjectCreater.ToAddDirtyObjects(actual))

        Next

        For Each Archive In ToDeleteArchives(actuals)

            result.AddRange(Archive.ToDeleteDirtyObjects())

        Next

        For Each Archive In ToExistArchives(actuals)

            Dim actual As Object = actuals(Archive.Key)
            result.AddRange(Archive.ToDirtyObjects(actual))

        Next

        Return result

    End Function

    Private Function ToCollectionOrNothing(ByVal instance As Object) As ICollection

        Return ToCollectionLogic.Invoke(instance)

    End Function

    Private Function ToDictionaryOrNothing(ByVal instance As Object) As Dictionary(Of String, Object)

        Dim elements As ICollection = ToCollectionOrNothing(instance)

        If elements Is Nothing Then
            Return Nothing
        End If

        Dim result As New Dictionary(Of String, Object)

        For Each el In elements

            ' Two current elements with the same generated key make Dictionary.Add throw
            ' ArgumentException.
            result.Add(KeyGenerator.Generate(el), el)

        Next

        Return result

    End Function

End Class
