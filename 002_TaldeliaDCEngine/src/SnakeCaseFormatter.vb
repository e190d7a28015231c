' Converts camel-case identifiers to upper-case snake case, inserting an underscore only before an
' upper-case letter that directly follows a lower-case one.
Imports System.Text

Public NotInheritable Class SnakeCaseFormatter

    Private Const DELIMITER As String = "_"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' キャメル表記の単語をスネークケースに変換します。
    ''' </summary>
    ''' <param name="name">キャメル表記の単語</param>
    ''' <returns>スネークケース</returns>
    ''' <remarks></remarks>
    Public Shared Function ToSnakeCase(ByVal name As String) As String
        If name Is Nothing Then
            Return String.Empty
        End If

        Dim result As New StringBuilder()
        Dim isFirst As Boolean = True
        ' isFirst is cleared only by lower-case letters. So OrderItem becomes ORDER_ITEM, ID stays
        ' ID, and Item2Name becomes ITEM2NAME. A Nothing name gives an empty string.
        For Each el In name
            If Char.IsUpper(el) Then
                If Not isFirst Then
                    result.Append(DELIMITER)
                End If
                result.Append(el)
                isFirst = True
            ElseIf Char.IsLower(el) Then
                result.Append(Char.ToUpper(el))
                isFirst = False
            Else
                result.Append(el)
                isFirst = True
            End If
        Next

        Return result.ToString()
    End Function

End Class
