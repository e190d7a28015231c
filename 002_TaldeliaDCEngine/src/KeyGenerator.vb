''' <summary>
''' Builds a string identity for an entity from its key properties: the type's full name followed by
''' name=value pairs in parentheses, for example MyApp.Order(Id=5). It returns Nothing when any key
''' value is unset or the type has no key, and String.Empty for a Nothing instance.
''' </summary>
Public NotInheritable Class KeyGenerator

    Private Sub New()
    End Sub

    ''' <summary>
    ''' インスタンスのKey制約からKeyのハッシュ値を生成します。
    ''' </summary>
    ''' <param name="instance">生成に利用するインスタンス</param>
    ''' <returns>生成されたKeyのハッシュ値</returns>
    ''' <remarks>
    ''' インスタンスから生成するKeyは次に示すものが対象となります。
    ''' (1) KeyAttributeが定義されたプロパティ
    ''' (2) Literal型のもっとも下層のKeyが定義されたプロパティ
    ''' </remarks>
    Public Shared Function Generate(ByVal instance As Object) As String
        If instance Is Nothing Then
            Return String.Empty
        End If

        Dim instanceType As Type = instance.GetType()
        Dim definition As EntityDefinition = instanceType.ToEntityDefinition()
        Dim keys As New Dictionary(Of String, Object)
        ' Only literal properties that pass IsKey contribute, and each one's LiteralName becomes
        ' the pair name.
        For Each prop In definition.LiteralProperties.Where(Function(el) el.IsKey())
            keys.Add(prop.LiteralName, prop.GetLiteralValue(instance))
        Next

        Return Generate(instanceType, keys)
    End Function

    ''' <summary>
    ''' Literal値からなるディクショナリを元にKeyを生成します。
    ''' </summary>
    ''' <returns>生成されたハッシュ値。Keyを満たさない場合には空文字を返す</returns>
    ''' <remarks></remarks>
    Public Shared Function Generate(ByVal instanceType As Type, ByVal keys As Dictionary(Of String, Object)) As String
        If instanceType Is Nothing Then
            Throw New ArgumentNullException("instanceType")
        End If
        If keys Is Nothing Then
            Throw New ArgumentNullException("keys")
        End If

        Dim hash As New Text.StringBuilder()
        For Each item In keys
            Dim value As Object = item.Value
            ' A Nothing or empty-text value aborts the whole key. For example, an Id that is still
            ' Nothing returns Nothing rather than a partial key.
            If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString()) Then
                ''' 未設定のプロパティが存在する場合、
                ''' ユーザー指定のKeyを持つインスタンスであると判断できる。
                Return Nothing
            Else
                hash.AppendDelimiter(",").AppendFormat("{0}={1}", item.Key, value.ToString())
            End If
        Next

        ' A type with no key properties leaves the builder empty and also returns Nothing.
        If Not hash.Any Then
            ''' キーの評価式が空の場合
            Return Nothing
        End If

        Return String.Format("{0}({1})", instanceType.FullName, hash.ToString())
    End Function

End Class
