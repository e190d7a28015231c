''' <summary>
''' Attribute that stores a fixed string given to its constructor, returns it from HardCode, and
''' marks its target as hard-coded by having IsHardCode always return True.
''' </summary>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Property, AllowMultiple:=False)>
Public NotInheritable Class HardCodeValueAttribute

    Inherits SpecialValueAttribute

    Private _hardCode As String

    Public Sub New(ByVal hardCode As String)

        _hardCode = hardCode

    End Sub

    Public Overrides ReadOnly Property HardCode As String
        Get
            Return _hardCode
        End Get
    End Property

    Public Overrides ReadOnly Property IsHardCode As Boolean
        Get
            Return True
        End Get
    End Property

End Class
