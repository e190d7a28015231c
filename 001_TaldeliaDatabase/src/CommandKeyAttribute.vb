''' <summary>
''' Marks a property with a command name, command text and key type, at most one such attribute per
''' property. When no text has been set, reading CommandText asks handlers of the shared
''' OnCommandTextReading event to supply it.
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
Public NotInheritable Class CommandKeyAttribute
    Inherits Attribute

#Region "Events"
    Public Shared Event OnCommandTextReading As EventHandler(Of CommandTextReadingEventArgs)
#End Region

#Region "Accessors"
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property
    Private _Name As String
    Public Property CommandText As String
        Get
            ' The event's result is not cached, so every read with no stored text raises the event
            ' again. With no handler, the read returns an empty string.
            If _commandText Is Nothing OrElse String.IsNullOrEmpty(_commandText) Then
                Dim e As New CommandTextReadingEventArgs With {.Name = Name, .CommandText = String.Empty}
                RaiseEvent OnCommandTextReading(Me, e)
                Return e.CommandText
            End If
            Return _commandText
        End Get
        Set(ByVal value As String)
            _commandText = value
        End Set
    End Property
    Private _commandText As String
    Public Property KeyType As KeyTypes = KeyTypes.Custom
#End Region

End Class
