''' <summary>
''' Carries a name and a command text as event data; Name can be set only inside this assembly,
''' while any handler may read or replace CommandText.
''' </summary>
Public Class CommandTextReadingEventArgs
    Inherits EventArgs

    Private _name As String
    Public Property Name As String
        Get
            Return Me._name
        End Get
        Friend Set(ByVal value As String)
            Me._name = value
        End Set
    End Property

    Private _CommandText As String
    Public Property CommandText As String
        Get
            Return Me._CommandText
        End Get
        Set(ByVal value As String)
            Me._CommandText = value
        End Set
    End Property

End Class
