' Type-level helpers. They keep a process-wide memo of the EntityDefinition for each type, and
' they detect junction entity types: types whose name matches KeyConstraint's
' NRelationClassPattern and names two parent properties that the type actually has.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Public Module TypeExtension

    ''' <summary>
    ''' 型のエンティティ定義を取得します。
    ''' </summary>
    ''' <returns>型のエンティティ定義</returns>
    ''' <remarks>
    ''' 型情報からエンティティ定義の生成にはコストがかかるため、
    ''' 結果のインスタンスをキャッシングしている。
    ''' </remarks>
    <Extension>
    Public Function ToEntityDefinition(ByVal source As Type) As EntityDefinition
        Static definitions As New Dictionary(Of Type, EntityDefinition)

        Dim result As EntityDefinition
        ' A Nothing source makes ContainsKey throw ArgumentNullException.
        If definitions.ContainsKey(source) Then
            result = definitions(source)
        Else
            result = EntityDefinition.Create(source)
            ' The key is checked again after Create because an entry added for this type while
            ' Create ran would make Add throw. In that case the definition already stored is kept.
            If definitions.ContainsKey(source) Then
                result = definitions(source)
            Else
                definitions.Add(source, result)
            End If
        End If
        Return result
    End Function


    ''' <summary>
    ''' この型がN-N関係の結節テーブルであるかを取得します。
    ''' </summary>
    ''' <returns>結節エンティティの場合True</returns>
    ''' <remarks></remarks>
    <Extension>
    Public Function IsNRelation(ByVal source As Type) As Boolean
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If

        Dim result As Match = Regex.Match(source.Name, KeyConstraint.Instance.NRelationClassPattern)
        If Not result.Success Then
            Return False
        End If

        Dim parents() As String =
        {
            result.Groups("parent1").Value,
            result.Groups("parent2").Value
        }

        ' Unlike IsNRelationKey, this only requires both captured parent names to exist as
        ' properties on the type.
        If parents.Where(Function(el) source.GetProperty(el) Is Nothing).Any Then
            Return False
        End If

        Return True
    End Function

End Module
