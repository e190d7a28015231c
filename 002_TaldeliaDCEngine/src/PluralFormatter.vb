' Pluralises English type names with a small set of regex rewrite rules and falls back to
' appending s. Junction types recognised by IsNRelation keep their name unchanged.
Imports System.Text.RegularExpressions

Public NotInheritable Class PluralFormatter

    Private Sub New()
    End Sub

    ''' <summary>
    ''' 曖昧の単語名に展開するためのヒント辞書を取得します。
    ''' </summary>
    Public Shared ReadOnly Property ReplaceDictionary() As Dictionary(Of String, String)
        Get
            If _replaceDictionary Is Nothing Then
                _replaceDictionary = New Dictionary(Of String, String)
                _replaceDictionary.Add("(?<char>[^aiueo])y$", "${char}ies")
                _replaceDictionary.Add("(?<last>(s$|ss$|sh$|ch$|o$|x$))", "${last}es")
                _replaceDictionary.Add("fe$|f$", "ves")
            End If
            Return _replaceDictionary
        End Get
    End Property
    Private Shared _replaceDictionary As Dictionary(Of String, String)

    Public Shared Function ToPlural(ByVal modelType As Type) As String
        If modelType Is Nothing Then
            Throw New ArgumentNullException("modelType")
        End If

        If modelType.IsNRelation Then
            Return modelType.Name
        Else
            Return ToPlural(modelType.Name)
        End If
    End Function

    Public Shared Function ToPlural(ByVal name As String) As String
        ' Patterns are tried in reverse enumeration order and only the first match is applied. For
        ' example, Category becomes Categories, Box becomes Boxes and Leaf becomes Leaves.
        ' Matching is case-sensitive.
        For Each arg In ReplaceDictionary.Reverse().Select(Function(el) el.Key)
            If Regex.IsMatch(name, arg) Then
                name = Regex.Replace(name, arg, ReplaceDictionary(arg))
                Return name
            End If
        Next

        ' Reached when no rule matched. For example, Key has a vowel before its y, so it becomes
        ' Keys.
        Return name & "s"
    End Function

End Class
