''' <summary>
''' Special constant given to the Entity and Property.
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Property, AllowMultiple:=False)>
Public NotInheritable Class SystemValueAttribute

    Inherits SpecialValueAttribute

    ''' <summary>
    ''' The event is Shared, so one handler receives reads from every SystemValueAttribute instance,
    ''' and the sender tells which attribute raised it.
    ''' </summary>
    Public Shared Event OnSaveValueReading As EventHandler(Of SaveValueReadingEventArgs)

    ''' <summary>
    ''' The property value is left unchanged here; the read is only reported to handlers.
    ''' </summary>
    Public Overrides Sub RaiseSaveValueReadingEvent(ByVal instance As Object, ByVal prop As LiteralProperty, ByVal oldValue As Object)

        Dim args As SaveValueReadingEventArgs = New SaveValueReadingEventArgs With
        {
                .Instance = instance,
                .LiteralProperty = prop,
                .OldValue = oldValue
        }

        RaiseEvent OnSaveValueReading(Me, args)

    End Sub

End Class
