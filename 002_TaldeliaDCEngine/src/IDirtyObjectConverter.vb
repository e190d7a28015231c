''' <summary>
''' Declares conversion of an instance into DirtyObject collections; the delete conversion takes no
''' instance.
''' </summary>
Public Interface IDirtyObjectConverter
    Function ToDirtyObjects(instance As Object) As ICollection(Of DirtyObject)
    Function ToAddDirtyObjects(instance As Object) As ICollection(Of DirtyObject)
    Function ToDeleteDirtyObjects() As ICollection(Of DirtyObject)
End Interface
