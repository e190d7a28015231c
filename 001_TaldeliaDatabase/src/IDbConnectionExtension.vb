Imports System

Imports System.Data

Imports System.Runtime.CompilerServices

''' <summary>
''' Loaderクラスの拡張メソッドを提供する機能を備えます。
''' </summary>
''' <remarks></remarks>
Public Module IDbConnectionExtension

    ''' <summary>
    ''' Loaderの生成を行います。
    ''' </summary>
    ''' <param name="source">接続に用いるDbConnectionを指定します。</param>
    ''' <param name="prefix">パラメータ名に用いるプレフィックスを指定します。</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function ToLoader(ByVal source As IDbConnection, ByVal prefix As String) As Loader
        ' A new Loader is made on every call. Nothing is cached, and the prefix is passed
        ' through unchanged.
        Return New Loader(source, prefix)
    End Function

End Module
