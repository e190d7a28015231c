' Each call opens a new connection from the factory delegate, applies the stored connection string
' and passes a Loader or Saver bound to it to the caller's callback. The connection is disposed
' when the callback returns. Transact runs the callback inside one transaction: it commits only if
' the callback returns normally, and otherwise rolls back and rethrows. SqlServerDB supplies a
' SqlConnection factory and "@" as the parameter prefix.
Imports Taldelia.DCEngine

Public Class DB

    Public Sub New(ByVal cnActivator As Func(Of IDbConnection), ByVal connection As String, ByVal paramPrefix As String)
        Me.ConnectionActivator = cnActivator
        Me.ConnectionString = connection
        Me.ParameterPrefix = paramPrefix
    End Sub

    Private Property ConnectionActivator() As Func(Of IDbConnection)
    Friend Property ConnectionString() As String
    Private Property ParameterPrefix() As String

    Public Sub Connect(ByVal callback As Action(Of Loader))
        If callback Is Nothing Then
            Throw New ArgumentNullException("callback")
        End If
        ' The Using block disposes cn when the callback returns, so a Loader kept past the
        ' callback refers to a disposed connection.
        Using cn = ConnectionActivator.Invoke()
            cn.ConnectionString = ConnectionString
            cn.Open()

            Dim dataLoader = New Loader(cn, ParameterPrefix)
            callback.Invoke(dataLoader)
        End Using
    End Sub

    Public Sub Transact(ByVal callback As Action(Of Saver))
        If callback Is Nothing Then
            Throw New ArgumentNullException("callback")
        End If
        Using cn = ConnectionActivator.Invoke()
            cn.ConnectionString = ConnectionString
            cn.Open()

            Using tx = cn.BeginTransaction()
                Try
                    Dim dataSaver = Saver.Create(tx, ParameterPrefix)
                    callback.Invoke(dataSaver)
                    tx.Commit()
                Catch ex As Exception
                    tx.Rollback()
                    ' A bare Throw rethrows the original exception with its stack trace after the
                    ' rollback.
                    Throw
                End Try
            End Using
        End Using
    End Sub

End Class

Public Class SqlServerDB
    Inherits DB

    Public Sub New(ByVal connection As String)
        MyBase.New(Function() New Data.SqlClient.SqlConnection, connection, "@")
    End Sub

End Class
