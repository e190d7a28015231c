' StringBuilder helpers used while building delimited text such as generated keys. Any tests
' whether the builder has content, and AppendDelimiter writes a separator only between entries.
Imports System.Runtime.CompilerServices
Imports System.Text

Module StringBuilderExtension

    ''' <summary>
    ''' Stringbuilderがバッファを持っているかを示す値を取得します。
    ''' </summary>
    ''' <returns>バッファを持っている場合はtrue</returns>
    ''' <remarks></remarks>
    <Extension>
    Function Any(ByVal source As StringBuilder) As Boolean
        ' Only Length is checked, so a builder holding nothing but whitespace still counts as
        ' having content.
        If source.Length = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' 区切り文字を追加します。
    ''' </summary>
    ''' <param name="source">追加先となるStringBuilder</param>
    ''' <param name="delimiter">区切り文字</param>
    ''' <returns>自分自身を返します。</returns>
    ''' <remarks>
    ''' StringBuilderが空の場合には追加を行いません。
    ''' ToString.Trim(区切り文字)と同じ結果になります。
    ''' </remarks>
    <Extension>
    Public Function AppendDelimiter(ByVal source As StringBuilder, ByVal delimiter As String) As StringBuilder
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If
        If delimiter Is Nothing Then
            Throw New ArgumentNullException("delimiter")
        End If

        ' Skipping the empty case avoids a leading separator. Appending a=1 to an empty builder
        ' gives a=1; adding the delimiter and then b=2 gives a=1,b=2.
        If source.Length = 0 Then
            Return source
        End If

        source.Append(delimiter)
        Return source
    End Function
End Module
