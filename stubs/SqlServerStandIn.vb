' A stand-in for SQL Server, which cannot run here: an ADO.NET connection to SQLite
' (Microsoft.Data.Sqlite). Its commands rewrite only the T-SQL that SQLite lacks and that the
' project's own SQL or a SQL Server user's key command holds; SQLite does all the work.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class SqlServerStandIn
    Inherits SqliteConnection

    Public Overrides Function CreateCommand() As SqliteCommand
        ' The connection's own command carries its pending transaction over.
        Dim own As SqliteCommand = MyBase.CreateCommand()
        Return New StandInCommand With {.Connection = Me, .Transaction = own.Transaction, .CommandTimeout = own.CommandTimeout}
    End Function

    Private Class StandInCommand
        Inherits SqliteCommand

        Public Overrides Property CommandText As String
            Get
                Return MyBase.CommandText
            End Get
            Set(ByVal value As String)
                MyBase.CommandText = ToSqlite(value)
            End Set
        End Property

    End Class

    ''' <summary>
    ''' TableCreater's drop of an existing table, its IDENTITY column (an INTEGER column that
    ''' is the table's only key numbers itself in SQLite) and SCOPE_IDENTITY().
    ''' </summary>
    Private Shared Function ToSqlite(ByVal text As String) As String
        If text Is Nothing Then Return Nothing
        text = Regex.Replace(text, "IF EXISTS \(SELECT \* FROM sysobjects WHERE name='\w+' AND xtype='U'\) DROP TABLE (\w+);", "DROP TABLE IF EXISTS $1;", RegexOptions.IgnoreCase)
        text = Regex.Replace(text, "\bint NOT NULL IDENTITY\(1, 1\)", "INTEGER NOT NULL", RegexOptions.IgnoreCase)
        Return Regex.Replace(text, "\bSCOPE_IDENTITY\(\)", "last_insert_rowid()", RegexOptions.IgnoreCase)
    End Function

End Class
