''' <summary>
''' Exposes a read-only sequence of ItemEntityArchive entries, which implementers supply.
''' </summary>
Public Interface IEntityArchive
    ReadOnly Property Archives As IEnumerable(Of ItemEntityArchive)
End Interface
