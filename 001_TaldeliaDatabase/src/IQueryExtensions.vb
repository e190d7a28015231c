' Chainable extensions that configure a Query(Of T) and return the same instance, so calls can be
' strung together. Cascade, FullCascade, IncludeOuter and InnerOnly only set the CascadeLevel or
' CanLeftJoin flags. IdSearch, the obsolete Where overloads and Search build key or property
' conditions from T's EntityDefinition and append them to source.Conditions. None of them removes
' existing conditions, so repeated calls accumulate. Fetch runs the query by enumerating it.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Reflection

Imports Taldelia.DCEngine

''' <summary>
''' Queryクラスの拡張メソッドを提供する機能を備えます。
''' </summary>
''' <remarks></remarks>
Public Module IQueryExtensions

    ''' <summary>
    ''' 0(制限なし)までのカスケードを行うように設定します。
    ''' </summary>
    ''' <typeparam name="T">問い合わせ元となる型を指定します。</typeparam>
    ''' <param name="source">問い合わせの条件を設定する対象となります。</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function FullCascade(Of T)(ByVal source As Query(Of T)) As Query(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' Stores -1 rather than a depth. Cascade documents 0 as no cascade, so -1 is the value
        ' this method uses for the unlimited case.
        source.CascadeLevel = -1
        Return source
    End Function

    ''' <summary>
    ''' 指定した深さまでのカスケードを行うように設定します。
    ''' </summary>
    ''' <typeparam name="T">問い合わせ元となる型を指定します。</typeparam>
    ''' <param name="source">問い合わせの条件を設定する対象となります。</param>
    ''' <param name="level">参照の深さを指定します。0からn(n>0)を指定でき、0を指定した場合はカスケードを行いません。</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function Cascade(Of T)(ByVal source As Query(Of T), ByVal level As Integer) As Query(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' The level is not range-checked, so Cascade(-1) stores the same value as FullCascade.
        source.CascadeLevel = level
        Return source
    End Function

    ''' <summary>
    ''' 関連先が発見できない場合、LEFT JOINを行うように設定します。
    ''' </summary>
    ''' <typeparam name="T">問い合わせ元となる型を指定します。</typeparam>
    ''' <param name="source">問い合わせの条件を設定する対象となります。</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function IncludeOuter(Of T)(ByVal source As Query(Of T)) As Query(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' True lets relations be joined with LEFT JOIN so rows without a related record are kept.
        ' InnerOnly resets it to False.
        source.CanLeftJoin = True
        Return source
    End Function

    ''' <summary>
    ''' 関連先が発見できない場合、レコードを取得しないように設定します。
    ''' </summary>
    ''' <typeparam name="T">問い合わせ元となる型を指定します。</typeparam>
    ''' <param name="source">問い合わせの条件を設定する対象となります。</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function InnerOnly(Of T)(ByVal source As Query(Of T)) As Query(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        source.CanLeftJoin = False
        Return source
    End Function

    <Extension(), Obsolete("IdSearchに名称が変更になりました")>
    Public Function Where(Of T)(ByVal source As Query(Of T), ByVal instance As T) As Query(Of T)
        ' Wraps the single instance in a one-element array and delegates, so both overloads share
        ' the same validation and condition building.
        Return Where(Of T)(source, New T() {instance})
    End Function

    <Extension(), Obsolete("IdSearchに名称が変更になりました")>
    Public Function Where(Of T)(ByVal source As Query(Of T), ByVal instances As IEnumerable(Of T)) As Query(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If instances Is Nothing Then Throw New ArgumentNullException("instances")
        ' One InstanceCondition is added per instance, matching on T's key properties only. An
        ' empty sequence adds nothing and leaves the query unchanged.
        For Each instance As T In instances
            Dim def As EntityDefinition = GetType(T).ToEntityDefinition()
            Dim cond As Object = InstanceCondition.Create(instance, def.KeyProperties)
            source.Conditions.Add(CType(cond, ICondition))
        Next
        Return source
    End Function

    <Extension(), Obsolete("IdSearchに名称が変更になりました")>
    Public Function Where(Of T)(ByVal source As Query(Of T), ByVal id As Integer) As Query(Of T)
        Return Where(Of T)(source, New Integer() {id})
    End Function

    <Extension(), Obsolete("IdSearchに名称が変更になりました")>
    Public Function Where(Of T)(ByVal source As Query(Of T), ByVal ids As IEnumerable(Of Integer)) As Query(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If ids Is Nothing Then Throw New ArgumentNullException("ids")
        Dim def As EntityDefinition = GetType(T).ToEntityDefinition()
        ' A single id can fill only one key column, so a composite key such as (ShopId, ItemId) is
        ' rejected here rather than half-filled.
        If def.KeyProperties.Count <> 1 Then Throw New InvalidOperationException("主キーが1つでない場合、このメソッドは使用できません。")
        For Each id As Integer In ids
            ' Activator.CreateInstance(Of T) needs a public parameterless constructor and throws
            ' if T has none.
            Dim instance As T = Activator.CreateInstance(Of T)()
            ' Only the key property is set on the blank instance; the other properties keep their
            ' defaults. Because the condition is built from KeyProperties alone, those defaults do
            ' not filter the results.
            def.KeyProperties.First().SetLiteralValue(instance, id)
            Dim cond As Object = InstanceCondition.Create(instance, def.KeyProperties)
            source.Conditions.Add(CType(cond, ICondition))
        Next
        Return source
    End Function

    <Extension(), Obsolete("IdSearchに名称が変更になりました")>
    Public Function Where(Of T)(ByVal source As Query(Of T), ByVal id As String) As Query(Of T)
        Return Where(Of T)(source, New String() {id})
    End Function

    <Extension(), Obsolete("IdSearchに名称が変更になりました")>
    Public Function Where(Of T)(ByVal source As Query(Of T), ByVal ids As IEnumerable(Of String)) As Query(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If ids Is Nothing Then Throw New ArgumentNullException("ids")
        Dim def As EntityDefinition = GetType(T).ToEntityDefinition()
        If def.KeyProperties.Count <> 1 Then Throw New InvalidOperationException("主キーが1つでない場合、このメソッドは使用できません。")
        For Each id As String In ids
            Dim instance As T = Activator.CreateInstance(Of T)()
            def.KeyProperties.First().SetLiteralValue(instance, id)
            Dim cond As Object = InstanceCondition.Create(instance, def.KeyProperties)
            source.Conditions.Add(CType(cond, ICondition))
        Next
        Return source
    End Function

    <Extension()>
    Public Function IdSearch(Of T)(ByVal source As Query(Of T), ByVal instance As T) As Query(Of T)
        ' Same single-to-array forwarding as the obsolete Where, so the validation lives in one
        ' place.
        Return IdSearch(Of T)(source, New T() {instance})
    End Function

    <Extension()>
    Public Function IdSearch(Of T)(ByVal source As Query(Of T), ByVal instances As IEnumerable(Of T)) As Query(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If instances Is Nothing Then Throw New ArgumentNullException("instances")
        ' Each instance contributes its own key-matching condition, appended after any conditions
        ' already on the query.
        For Each instance As T In instances
            Dim def As EntityDefinition = GetType(T).ToEntityDefinition()
            Dim cond As Object = InstanceCondition.Create(instance, def.KeyProperties)
            source.Conditions.Add(CType(cond, ICondition))
        Next
        Return source
    End Function

    <Extension()>
    Public Function IdSearch(Of T)(ByVal source As Query(Of T), ByVal id As Integer) As Query(Of T)
        Return IdSearch(Of T)(source, New Integer() {id})
    End Function

    <Extension()>
    Public Function IdSearch(Of T)(ByVal source As Query(Of T), ByVal ids As IEnumerable(Of Integer)) As Query(Of T)
        ' Unlike the string overload, integer ids produce one InCondition on the key's LiteralName
        ' holding every id. For example, ids {3, 5, 8} add a single condition with three values
        ' instead of three conditions. This condition is added even when ids is empty.
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If ids Is Nothing Then Throw New ArgumentNullException("ids")
        Dim cond As Object
        Dim def As EntityDefinition = GetType(T).ToEntityDefinition()
        If def.KeyProperties.Count <> 1 Then Throw New InvalidOperationException("主キーが1つでない場合、このメソッドは使用できません。")
        cond = InCondition.Create(def.KeyProperties.First().LiteralName, ids)
        source.Conditions.Add(CType(cond, ICondition))
        Return source
    End Function

    <Extension()>
    Public Function IdSearch(Of T)(ByVal source As Query(Of T), ByVal id As String) As Query(Of T)
        Return IdSearch(Of T)(source, New String() {id})
    End Function

    <Extension()>
    Public Function IdSearch(Of T)(ByVal source As Query(Of T), ByVal ids As IEnumerable(Of String)) As Query(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If ids Is Nothing Then Throw New ArgumentNullException("ids")
        Dim def As EntityDefinition = GetType(T).ToEntityDefinition()
        If def.KeyProperties.Count <> 1 Then Throw New InvalidOperationException("主キーが1つでない場合、このメソッドは使用できません。")
        ' String ids take the per-instance route: each id is written into a fresh T, and the key
        ' condition is built from that instance.
        For Each id As String In ids
            Dim instance As T = Activator.CreateInstance(Of T)()
            def.KeyProperties.First().SetLiteralValue(instance, id)
            Dim cond As Object = InstanceCondition.Create(instance, def.KeyProperties)
            source.Conditions.Add(CType(cond, ICondition))
        Next
        Return source
    End Function

    <Extension()>
    Public Function Search(Of T)(ByVal source As Query(Of T), ByVal dynamicInstance As Object) As Query(Of T)
        If source Is Nothing Then Throw New ArgumentNullException("source")
        If dynamicInstance Is Nothing Then Throw New ArgumentNullException("dynamicInstance")
        Dim cond As Object
        Dim def As EntityDefinition
        Dim instance As T = Activator.CreateInstance(Of T)()
        Dim props As New List(Of LiteralProperty)
        def = GetType(T).ToEntityDefinition()
        For Each prop As PropertyInfo In dynamicInstance.GetType().GetProperties()
            ' Matching is by SystemName, not the column's literal name. An unknown property name
            ' throws ArgumentException before any condition is added.
            Dim literal As LiteralProperty = def.LiteralProperties.Where(Function(el) el.SystemName = prop.Name).FirstOrDefault()
            If literal Is Nothing Then Throw New ArgumentException(String.Format("システム名が見つかりません。（型：{0}、名前：{1}）", GetType(T).Name, prop.Name))
            Dim val As Object = prop.GetValue(dynamicInstance, Nothing)
            ' Copies the value onto the fresh T so that InstanceCondition can read it back from
            ' the instance.
            literal.SetValue(instance, val, Nothing)
            props.Add(literal)
        Next
        ' Only the matched properties go into the condition, so unset properties of the blank T do
        ' not become filters.
        cond = InstanceCondition.Create(instance, props)
        source.Conditions.Add(CType(cond, ICondition))
        Return source
    End Function

    ''' <summary>
    ''' データを出力します。
    ''' </summary>
    ''' <typeparam name="T">問い合わせ元となる型を指定します。</typeparam>
    ''' <param name="source">問い合わせの条件を設定する対象となります。</param>
    ''' <remarks></remarks>
    <Extension()>
    Public Sub Fetch(Of T)(ByVal source As IQuery(Of T))
        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' The list is discarded; ToList is called only to make the query execute and load its
        ' results.
        source.ToList()
    End Sub


End Module
