''' <summary>
''' A list that is given a query now and filled later by Fetch.
''' </summary>
Public Interface ILoadableList
    Inherits IList

    Sub SetQuery(ByVal query As IQuery)

    Sub Fetch()

    ReadOnly Property IsFetched As Boolean
End Interface
