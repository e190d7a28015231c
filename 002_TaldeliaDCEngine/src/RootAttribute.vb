''' <summary>
''' Match to the root element at the archive.
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=False)>
Public NotInheritable Class RootAttribute

    Inherits Attribute

End Class
