' Turns a collection into its query by assigning it to a LoadableList(Of T) variable and returning
' that list's Query. The second overload first stores the given Loader on the list, so the
' returned query uses that loader.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices

''' <summary>
''' ICollectionクラスの拡張メソッドを提供する機能を備えます。
''' </summary>
''' <remarks></remarks>
Public Module ICollectionExtension

    <Extension>
    Public Function ToQuery(Of T)(ByVal source As ICollection(Of T)) As Query(Of T)
        Dim loadable As LoadableList(Of T) = source
        Return loadable.Query
    End Function

    <Extension>
    Public Function ToQuery(Of T)(ByVal source As ICollection(Of T), ByVal loader As Loader) As Query(Of T)
        Dim loadable As LoadableList(Of T) = source
        loadable.Loader = loader
        Return loadable.Query
    End Function


End Module
