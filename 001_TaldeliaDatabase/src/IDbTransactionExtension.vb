Imports System
Imports System.Data
Imports System.Runtime.CompilerServices

''' <summary>
''' Saverクラスの拡張メソッドを提供する機能を備えます。
''' </summary>
''' <remarks></remarks>
Public Module IDbTransactionExtension

    ''' <summary>
    ''' Saverクラスを生成します。
    ''' </summary>
    ''' <param name="source">接続に用いるDbTransactionを指定します。</param>
    ''' <param name="prefix">パラメータ名に用いるプレフィックスを指定します。</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function ToSaver(ByVal source As IDbTransaction, ByVal prefix As String) As Saver
        ' The Saver is made through Saver.Create rather than a constructor. The prefix is
        ' passed through unchanged.
        Return Saver.Create(source, prefix)
    End Function

End Module
