Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.CompilerServices

''' <summary>
''' PropertyInfoクラスの拡張メソッドを提供する機能を備えます。
''' </summary>
''' <remarks></remarks>
Module PropertyInfoExtension

    ''' <summary>
    ''' NULLを許容するかを取得します。
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function IsNullable(ByVal source As PropertyInfo) As Boolean
        ' The attribute marks a column as nullable even when its type is not Nullable(Of T),
        ' such as String.
        If source.GetCustomAttributes(GetType(NullableAttribute), False).Any Then Return True
        ' Without the attribute, reference types count as not nullable. Only Nullable(Of T) is
        ' detected by type.
        If source.PropertyType.IsGenericType Then
            If source.PropertyType.GetGenericTypeDefinition Is GetType(Nullable(Of )) Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' この列が主キーであるか否かを示す情報を取得します。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function ToCommandKey(ByVal prop As PropertyInfo) As CommandKeyAttribute
        ' The Static cache is shared by all callers, so it is locked. Nothing results are
        ' cached too, so attributes are read once per property.
        Static commandKeyCache As New Dictionary(Of System.Reflection.PropertyInfo, CommandKeyAttribute)
        SyncLock commandKeyCache
            If Not commandKeyCache.ContainsKey(prop) Then
                Dim result As CommandKeyAttribute = _
                    (From el As CommandKeyAttribute In prop.GetCustomAttributes(GetType(CommandKeyAttribute), False) _
                    Select el).FirstOrDefault()
                commandKeyCache.Add(prop, result)
            End If
            Return commandKeyCache(prop)
        End SyncLock
    End Function

End Module
