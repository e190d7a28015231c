' Reflection helpers that classify entity properties: whether a property is part of an entity key,
' how its value is stored (literal, related object, collection or unknown), and which literal
' columns it expands to. Key rules combine KeyAttribute, the KeyConstraint naming patterns and
' junction-type naming. IsKey and ToLiteralProperties memoise their results per PropertyInfo in
' static dictionaries shared by all callers.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Public Module PropertyInfoExtension

    ''' <summary>
    ''' Key制約を満たしているかをチェックします。
    ''' </summary>
    ''' <param name="prop">制約をチェックするプロパティ</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' (1) KeyAttributeによる定義
    ''' (2) Literal型における制約
    ''' (3) N-N関係の場合における制約
    ''' </remarks>
    <Extension>
    Public Function IsKey(ByVal prop As PropertyInfo) As Boolean
        If prop Is Nothing Then
            Throw New ArgumentNullException("prop")
        End If

        ' Checks run in a fixed order and the first hit wins: KeyAttribute declared directly on
        ' the property (inherit False), then literal key naming, then junction key naming.
        Dim check = Function()
                        If prop.GetCustomAttributes(GetType(KeyAttribute), False).Any Then
                            Return True
                        ElseIf prop.IsLiteralKey Then
                            Return True
                        ElseIf prop.IsNRelationKey Then
                            Return True
                        Else
                            Return False
                        End If
                    End Function

        ' The result for each PropertyInfo is computed once and reused, so later changes to the
        ' KeyConstraint patterns do not affect properties already checked.
        Static results As New Dictionary(Of PropertyInfo, Boolean)

        If Not results.ContainsKey(prop) Then
            results.Add(prop, check())
        End If

        Return results(prop)
    End Function

    ''' <summary>
    ''' リテラル型のKeyであるか判定します。
    ''' </summary>
    ''' <param name="prop">判定対象となる<see cref="PropertyInfo"/></param>
    ''' <returns>リテラル型のKeyであればTrue</returns>
    ''' <remarks>
    ''' </remarks>
    <Extension>
    Public Function IsLiteralKey(ByVal prop As MemberInfo) As Boolean
        If prop Is Nothing Then
            Throw New ArgumentNullException("prop")
        End If

        ' The key naming pattern is matched case-insensitively against the member name, and its
        ' optional myclass group ties the key to one class.
        Dim matches As Match = Regex.Match(prop.Name, KeyConstraint.Instance.KeyPattern, RegexOptions.IgnoreCase)
        If Not matches.Success Then
            Return False
        End If

        Dim className As String = matches.Groups("myclass").Value
        ' When myclass is captured, it must equal the declaring type's name exactly (ordinal,
        ' case-sensitive). So a pattern hit naming Order is a key on class Order but not on class
        ' Customer.
        If Not String.IsNullOrEmpty(className) AndAlso Not className.Equals(prop.DeclaringType.Name) Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' N-N関係の結節テーブルのKeyであるか判定します。
    ''' </summary>
    ''' <param name="prop">判定対象となる<see cref="PropertyInfo"/></param>
    ''' <returns>N-N関係の関係テーブルのKeyであればTrue</returns>
    ''' <remarks></remarks>
    <Extension>
    Public Function IsNRelationKey(ByVal prop As PropertyInfo) As Boolean
        If prop Is Nothing Then
            Throw New ArgumentNullException("prop")
        End If

        Dim result As Match = Regex.Match(prop.DeclaringType.Name, KeyConstraint.Instance.NRelationClassPattern)
        If Not result.Success Then
            Return False
        End If

        Dim parents() As String =
        {
            result.Groups("parent1").Value,
            result.Groups("parent2").Value
        }

        ' The property must be one of the two parent names captured from the declaring type's
        ' name, and both named properties must exist on that type.
        If Not parents.Where(Function(el) el.Equals(prop.Name)).Any() Then
            Return False
        ElseIf parents.Where(Function(el) prop.DeclaringType.GetProperty(el) Is Nothing).Any Then
            Return False
        End If

        Return True
    End Function

    <Extension>
    Public Function IsLiteralValue(ByVal source As PropertyInfo) As Boolean
        Return (source.ToValueType() = ValueTypes.Literal)
    End Function

    <Extension>
    Public Function IsObjectValue(ByVal source As PropertyInfo) As Boolean
        Return (source.ToValueType() = ValueTypes.Object)
    End Function

    <Extension>
    Public Function IsCollectiontValue(ByVal source As PropertyInfo) As Boolean
        Return (source.ToValueType() = ValueTypes.Collection)
    End Function

    <Extension>
    Public Function ToValueType(ByVal prop As PropertyInfo) As ValueTypes
        If prop Is Nothing Then
            Throw New ArgumentNullException("prop")
        End If

        ' Examples: Nullable(Of Int32) is not IEnumerable and lives in System, so it is Literal. A
        ' user class is Object. List(Of Order) is Collection. List(Of Int32) and non-generic
        ' collections are Unknown.
        Dim propType As Type = prop.PropertyType

        ' String and Byte() implement IEnumerable, so they must be classified before the
        ' collection test below.
        If propType.Equals(GetType(String)) Then
            Return ValueTypes.Literal
        End If

        If propType.Equals(GetType(Byte())) Then
            Return ValueTypes.Literal
        End If

        If propType.IsEnum Then
            Return ValueTypes.Literal
        End If

        If propType.GetInterface(GetType(IEnumerable).FullName) Is Nothing Then
            If propType.FullName.StartsWith("System.") Then
                Return ValueTypes.Literal
            Else
                Return ValueTypes.Object
            End If
        ElseIf Not propType.IsGenericType OrElse
               (propType.GetGenericArguments().Count() <> 1) OrElse
               propType.GetGenericArguments().First().FullName.StartsWith("System.") Then
            Return ValueTypes.Unknown
        Else
            Return ValueTypes.Collection
        End If

    End Function

    <Extension>
    Public Function ToLiteralProperties(ByVal source As PropertyInfo) As IEnumerable(Of LiteralProperty)
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If

        ' Only Literal and Object results are cached. Collection and Unknown properties get a
        ' fresh empty sequence on each call.
        Static members As New Dictionary(Of PropertyInfo, IEnumerable(Of LiteralProperty))

        If members.ContainsKey(source) Then
            Return members(source)
        ElseIf source.IsLiteralValue() Then
            Dim props() As LiteralProperty =
                {
                   LiteralProperty.Create(source)
                }
            members.Add(source, props)
            Return props
        ElseIf source.IsObjectValue() Then
            Dim props As New List(Of RelatedProperty)
            ' The list is cached before it is filled. A re-entrant call for the same property
            ' while related keys are being expanded therefore returns this partial list instead of
            ' recursing again.
            members.Add(source, props)

            Dim pType As Type = source.PropertyType
            For Each item In pType.ToEntityDefinition.KeyProperties
                ' Each key of the related type is expanded recursively to its literal parts and
                ' wrapped with this property. For example, a Customer property whose type is keyed
                ' by Id yields one RelatedProperty for Customer and Id.
                For Each part In item.ToLiteralProperties
                    Dim aprop As RelatedProperty = RelatedProperty.Create(source, part)
                    props.Add(aprop)
                Next
            Next

            Return props
        Else
            Return Enumerable.Empty(Of LiteralProperty)()
        End If

    End Function

    ''' <summary>
    ''' 実際のプロパティタイプを取得します。
    ''' </summary>
    ''' <param name="prop">プロパティ</param>
    ''' <returns>実際のタイプ</returns>
    ''' <remarks>
    ''' <see cref="PropertyInfo"/>がIEnumerableを
    ''' 実装している場合、ジェネリックの実装を行っているはずである。
    ''' 想定される実装はコレクションを示すprop定義であるので、
    ''' その実体を返します。
    ''' </remarks>
    <Extension>
    Public Function GetActualPropertyType(ByVal prop As PropertyInfo) As Type
        If prop Is Nothing Then
            Throw New ArgumentNullException("prop")
        End If

        Dim result As Type = Nothing

        ' Any generic type yields its first type argument. For example, List(Of Order) gives
        ' Order, and Nullable(Of Int32) gives Int32.
        If prop.PropertyType.IsGenericType Then
            result = prop.PropertyType.GetGenericArguments()(0)
        Else
            result = prop.PropertyType
        End If

        Return result
    End Function

End Module
