Imports System
Imports System.Data

''' <summary>
''' コマンドが構築された際に発生するイベントを定義します。
''' </summary>
''' <remarks></remarks>
Public Class DBCommandBuiltEventArgs
    Inherits System.EventArgs

    ''' <summary>
    ''' Backing field for Command; it stays Nothing until a value is assigned, since the class has
    ''' no constructor that sets it.
    ''' </summary>
    Private _Command As IDbCommand
    ''' <summary>
    ''' コマンドを示すオブジェクトを取得、設定します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Command As IDbCommand
        Get
            Return Me._Command
        End Get
        Set(ByVal value As IDbCommand)
            ' Any reference is stored unchecked, including Nothing.
            Me._Command = value
        End Set
    End Property

End Class
