''' <summary>
''' This proeprty is used at the time of archive comparison.(Create ItemEntityArchive)
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
Public NotInheritable Class KeyAttribute

    Inherits Attribute

End Class
