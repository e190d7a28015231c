Imports System.Runtime.CompilerServices

''' <summary>
''' IDbCommandクラスの拡張メソッドを提供する機能を備えます。
''' </summary>
''' <remarks></remarks>
Public Module DBCommandExtension

    ''' <summary>
    ''' Shared by the whole module, so every handler sees every command passed to WriteLog, and
    ''' a handler stays attached until it is removed.
    ''' </summary>
    Public Event OnDBCommandLogging As EventHandler(Of DBCommandBuiltEventArgs)

    ''' <summary>
    ''' パラメータを追加します。
    ''' </summary>
    ''' <param name="source">パラメータの作成元となります。</param>
    ''' <param name="name">パラメータの名前を指定します。</param>
    ''' <param name="val">パラメータの値を指定します。</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function AddParameter(ByVal source As IDbCommand, ByVal name As String, ByVal val As Object) As IDbDataParameter
        If source Is Nothing Then Throw New ArgumentNullException("source")
        ' An empty name is also rejected, with the same exception type as Nothing.
        If name Is Nothing OrElse String.IsNullOrEmpty(name) Then Throw New ArgumentNullException("name")

        Dim prm As IDbDataParameter = source.CreateParameter()
        prm.ParameterName = name
        ' ADO.NET sends SQL NULL only for DBNull.Value, so Nothing is swapped for it here.
        prm.Value = If(val Is Nothing, DBNull.Value, val)

        source.Parameters.Add(prm)
        Return prm
    End Function


    ''' <summary>
    ''' ログの出力を行います。
    ''' </summary>
    ''' <param name="source">ログにより出力されるコマンドを指定します。</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function WriteLog(ByVal source As IDbCommand) As IDbCommand
        ' The sender is Nothing because a module has no instance. The source is not checked,
        ' so Command may be Nothing.
        RaiseEvent OnDBCommandLogging(Nothing, New DBCommandBuiltEventArgs() With {.Command = source})
        Return source
    End Function

    ''' <summary>
    ''' パラメータを含んでいます文字列をパラメータの値を含んだ状態の文字列に変換します。
    ''' </summary>
    ''' <param name="source">変換対象元となる文字列を指定します。</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function ToHardCode(ByVal source As IDbCommand) As String
        If source Is Nothing Then Throw New ArgumentNullException("source")
        Dim result As String = source.CommandText
        For Each prm As IDbDataParameter In source.Parameters.Cast(Of IDbDataParameter)().OrderByDescending(Function(p) p.ParameterName.Length)
            ' Each occurrence of the name becomes its value in single quotes, numbers
            ' included, so the result is for reading rather than running. Longer names go
            ' first, so @W1 does not rewrite the start of @W10.
            result = result.Replace(prm.ParameterName, String.Format("'{0}'", prm.Value))
        Next
        Return result
    End Function

End Module
