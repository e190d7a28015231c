''' <summary>
''' It can to exclude from the archive.
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Property, AllowMultiple:=False)>
Public NotInheritable Class IgnoreArchiveAttribute

    Inherits Attribute

End Class
