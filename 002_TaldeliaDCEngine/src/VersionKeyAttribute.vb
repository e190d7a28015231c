''' <summary>
''' Special constant given to the Entity and Property.
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Property, AllowMultiple:=False)>
Public NotInheritable Class VersionKeyAttribute

    Inherits SpecialValueAttribute

    ''' <summary>
    ''' Value the increment at the time of update.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event OnSaveValueReading As EventHandler(Of SaveValueReadingEventArgs)

    Public Sub New()

        ' With MaxVersion at 0 the wrap check below never fires, so versions keep growing.
        MaxVersion = 0

    End Sub

    ''' <summary>
    ''' Marking property literal value is versionkey type.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IsVersionKey As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Upper bound for the version number; a value of 1 or less disables wrapping.
    ''' </summary>
    Public Property MaxVersion As Decimal

    ''' <summary>
    ''' Always True, and assignments are discarded, so a version key property always counts as an
    ''' update trigger.
    ''' </summary>
    Public Overrides Property IsUpdateTrigger As Boolean
        Get
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property

    Public Overrides Sub RaiseSaveValueReadingEvent(ByVal instance As Object, ByVal prop As LiteralProperty, ByVal oldValue As Object)

        If instance Is Nothing Then
            Throw New ArgumentNullException("instance")
        End If

        If prop Is Nothing Then
            Throw New ArgumentNullException("prop")
        End If

        ' With no previous value this starts at 0, so a first save stores 1; an oldValue whose
        ' text is not a number makes Decimal.Parse throw.
        Dim num As Decimal = 0

        If oldValue IsNot Nothing Then
            num = Decimal.Parse(oldValue.ToString())
        End If

        num = Decimal.Add(num, 1)

        ' Example: with MaxVersion 3 and old value 3, num becomes 4, which exceeds 3, so the
        ' version wraps to 1.
        If 1 < MaxVersion AndAlso MaxVersion < num Then
            num = 1
        End If

        ' The new version is written to the instance before the event fires, so handlers see the
        ' incremented value on the instance while args still hold the old one.
        prop.SetLiteralValue(instance, num)

        Dim args As SaveValueReadingEventArgs = New SaveValueReadingEventArgs With
        {
                .Instance = instance,
                .LiteralProperty = prop,
                .OldValue = oldValue
        }

        RaiseEvent OnSaveValueReading(Me, args)

    End Sub


End Class
