''' <summary>
''' Classifies a value as literal, object or collection; Unknown, as value zero, is the default.
''' </summary>
Public Enum ValueTypes
    Unknown
    Literal
    [Object]
    Collection
End Enum
