''' <summary>
''' Shape shared by archives: the item archives they contain, as a sequence.
''' </summary>
Public Interface IModelArchive
  ReadOnly Property Archives As IEnumerable(Of ItemModelArchive)
End Interface
