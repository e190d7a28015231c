''' <summary>
''' Produces SQL text, turning each value into a string through setParameter.
''' </summary>
Public Interface ICondition

    Function BuildSql(ByVal setParameter As Func(Of Object, String)) As String

End Interface
