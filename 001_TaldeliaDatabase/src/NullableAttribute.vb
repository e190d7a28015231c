''' <summary>
''' Marker attribute for a property, carrying no data of its own.
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
Public NotInheritable Class NullableAttribute
    Inherits Attribute

End Class
