''' <summary>
''' Holds one item archive for each element of a collection, stored under each item's Key; Archives
''' returns those item archives without their keys.
''' </summary>
Public Class CollectionModelArchive
  Implements IModelArchive
  Friend Property Container As New ArchiveContainer(AddressOf ToCollection)
  Private Function ToCollection(ByVal instance As Object) As ICollection
    Dim cl As ICollection = DirectCast(instance, ICollection)
    Return cl
  End Function

  Public ReadOnly Property Archives As IEnumerable(Of ItemModelArchive) Implements IModelArchive.Archives
    Get
      Return Container.Archives.Select(Function(el) el.Value)
    End Get
  End Property
End Class
