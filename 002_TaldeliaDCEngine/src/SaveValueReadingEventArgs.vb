''' <summary>
''' Raised while a system value is read for a save. A handler may write the value to Instance.
''' </summary>
Public Class SaveValueReadingEventArgs
    Inherits EventArgs

    Public Property Instance As Object

    Public Property LiteralProperty As LiteralProperty

    ''' <summary>
    ''' The archived value, Nothing on an insert.
    ''' </summary>
    Public Property OldValue As Object

End Class
