''' <summary>
''' Holds the database connection and parameter prefix, creates commands on it and starts queries
''' over entity types. Load builds a Query on a plain QueryProvider. That provider later calls
''' BuildSelectCommand with the query's table map to get the SQL and parameters it runs.
''' </summary>
Public Class Loader

    Public Sub New(ByVal cn As IDbConnection, ByVal prefix As String)
        Connection = cn
        ParameterPrefix = prefix
    End Sub
    Public Property Connection As IDbConnection
        Get
            Return _connection
        End Get
        Friend Set(ByVal value As IDbConnection)
            _connection = value
        End Set
    End Property
    Private _connection As IDbConnection
    Public Property ParameterPrefix As String
        Get
            Return _parameterPrefix
        End Get
        Private Set(ByVal value As String)
            _parameterPrefix = value
        End Set
    End Property
    Private _parameterPrefix As String

    Private Function ToQuery(Of T)() As Query(Of T)
        Return New Query(Of T)(New QueryProvider(Me))
    End Function
    Public Function Load(Of T)() As Query(Of T)
        Return ToQuery(Of T)()
    End Function
    Public Function Load(Of T)(ByVal instance As T) As Query(Of T)
        ' Wraps the single instance in a one-element array so it takes the same IdSearch path as
        ' the list overload. Unlike that overload, this query is returned without being executed.
        Return ToQuery(Of T)().IdSearch(New T() {instance})
    End Function
    Public Function Load(Of T)(ByVal instances As IEnumerable(Of T)) As IList(Of T)
        Return ToQuery(Of T)().IdSearch(instances).ToList()
    End Function

    Public Function CreateCommand() As IDbCommand
        Return CreateCommand(String.Empty)
    End Function
    Public Overridable Function CreateCommand(ByVal text As String) As IDbCommand
        Dim c As IDbCommand = Connection.CreateCommand()
        c.CommandText = text
        Return c
    End Function

    Friend Function BuildSelectCommand(ByVal tmap As RootTableMap) As IDbCommand
        Dim cmd As IDbCommand = CreateCommand()
        Dim conditionText As New Text.StringBuilder
        Dim i = 0
        For Each cond In tmap.Query.Conditions
            ' Each value a condition needs becomes a parameter named prefix + "W" + counter. The
            ' counter runs across all conditions, so with prefix "@" and two conditions of one
            ' value each, the names are @W0 and @W1.
            Dim insert = cond.BuildSql(Function(val)
                                           Dim key = ParameterPrefix & "W" & i
                                           cmd.AddParameter(key, val)
                                           i += 1
                                           Return key
                                       End Function)
            conditionText.AppendDelimiter(" OR ").Append(insert)
        Next
        ' With no conditions, the command is the bare select from the table map, with no WHERE
        ' line.
        If conditionText.Any Then _
            conditionText.Insert(0, "WHERE ")

        Dim q As New Text.StringBuilder
        q.Append(tmap.ToSelectQuery())
        If conditionText.Any Then
            q.AppendLine()
            q.Append(conditionText.ToString)
        End If
        cmd.CommandText = q.ToString()
        Return cmd
    End Function

End Class
