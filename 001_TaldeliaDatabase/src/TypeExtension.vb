' Builds closed generic types, LoadableList(Of X), Query(Of X) and List(Of X), for an element type
' known only at run time. For example, Customer becomes List(Of Customer). Each kind keeps its own
' Static dictionary keyed by element type, so MakeGenericType runs once per type per kind and
' later calls return the cached Type.
Imports System
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Runtime.CompilerServices

''' <summary>
''' Typeクラスの拡張メソッドを提供する機能を備えます。
''' </summary>
''' <remarks></remarks>
Module TypeExtension

    ''' <summary>
    ''' LoadableListのジェネリクス型を返却します。
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function ToLoadableListGenericType(ByVal source As System.Type) As System.Type
        Static _LoadableGenericTypeDict As New Dictionary(Of System.Type, System.Type)
        ' A cache miss builds the type and stores it; every call then reads the result back from
        ' the dictionary.
        If Not _LoadableGenericTypeDict.ContainsKey(source) Then
            _LoadableGenericTypeDict.Add(source, ToGenericType(source, GetType(LoadableList(Of ))))
        End If
        Return _LoadableGenericTypeDict(source)
    End Function

    ''' <summary>
    ''' IQueryのジェネリクス型を返却します。
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function ToQueryGenericType(ByVal source As System.Type) As System.Type
        Static _QueryGenericTypeDict As New Dictionary(Of System.Type, System.Type)
        If Not _QueryGenericTypeDict.ContainsKey(source) Then
            _QueryGenericTypeDict.Add(source, ToGenericType(source, GetType(Query(Of ))))
        End If
        Return _QueryGenericTypeDict(source)
    End Function

    ''' <summary>
    ''' Listのジェネリクス型を返却します。
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function ToListGenericType(ByVal source As System.Type) As System.Type
        Static _TableTypeGenericTypeDict As New Dictionary(Of System.Type, System.Type)
        If Not _TableTypeGenericTypeDict.ContainsKey(source) Then
            _TableTypeGenericTypeDict.Add(source, ToGenericType(source, GetType(List(Of ))))
        End If
        Return _TableTypeGenericTypeDict(source)
    End Function


    ''' <summary>
    ''' ジェネリクス型への変換を行います。
    ''' </summary>
    ''' <param name="source">変換元の型を指定します。</param>
    ''' <param name="genType">ジェネリクス型を指定します。</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ToGenericType(ByVal source As Type, ByVal genType As Type) As Type
        ' MakeGenericType throws ArgumentException when source does not satisfy the constraints of
        ' genType.
        Return genType.MakeGenericType(source)
    End Function

End Module
