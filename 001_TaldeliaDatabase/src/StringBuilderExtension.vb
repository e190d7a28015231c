Imports System.Text
Imports System.Runtime.CompilerServices

''' <summary>
''' StringBuilderクラスの拡張メソッドを提供する機能を備えます。
''' </summary>
''' <remarks></remarks>
Module StringBuilderExtension

    ''' <summary>
    ''' 文字列が格納されているかを取得します。
    ''' </summary>
    ''' <param name="source"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function Any(ByVal source As StringBuilder) As Boolean
        ' Length alone decides, so a builder that holds only spaces still counts as having
        ' content.
        If source.Length = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' 文字列が格納されている場合に区切り文字を追加します。
    ''' </summary>
    ''' <param name="source"></param>
    ''' <param name="delimiter">区切り文字を指定します。</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function AppendDelimiter(ByVal source As StringBuilder, ByVal delimiter As String) As StringBuilder
        ' No separator is added before the first item, so a loop gives "a", then "a, b".
        If source.Any() Then source.Append(delimiter)
        Return source
    End Function

End Module
