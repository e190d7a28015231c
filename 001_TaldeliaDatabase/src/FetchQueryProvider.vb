''' <summary>
''' Query provider that puts results into a caller-supplied list, clearing that list on each
''' execution instead of creating a new one.
''' </summary>
Public Class FetchQueryProvider
    Inherits QueryProvider

    Public Sub New(ByVal owner As Loader, ByVal target As IList)
        MyBase.New(owner)
        Me.FetchTarget = target
    End Sub

    Private Property FetchTarget As IList
    Protected Overrides Function CreateListInstance(ByVal listType As Type) As IList
        FetchTarget.Clear()
        Return FetchTarget
    End Function

End Class
