''' <summary>
''' Special constant given to the Entity and Property.
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Property, AllowMultiple:=False)>
Public MustInherit Class SpecialValueAttribute

    Inherits Attribute

    ''' <summary>
    ''' Literal value of is hard code value.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property HardCode As String
        Get
            ' Nothing means no hard-coded literal. In the code here, only
            ' HardCodeValueAttribute overrides it.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Marking property literal value is hard code type.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property IsHardCode As Boolean
        Get
            ' Default for ordinary special values; HardCodeValueAttribute returns True.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Marking property literal value is versionkey type.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property IsVersionKey As Boolean
        Get
            ' VersionKeyAttribute returns True, forces IsUpdateTrigger to True and increments
            ' the value on save. The base RaiseSaveValueReadingEvent does nothing, and plain
            ' IsUpdateTrigger defaults to False.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Marking property literal value is Update type.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Property IsUpdateTrigger As Boolean

    ''' <summary>
    ''' Raise SpecialValue saving event.
    ''' </summary>
    ''' <param name="instance"></param>
    ''' <param name="prop"></param>
    ''' <param name="oldValue"></param>
    ''' <remarks></remarks>
    Public Overridable Sub RaiseSaveValueReadingEvent(ByVal instance As Object, ByVal prop As LiteralProperty, ByVal oldValue As Object)

    End Sub

End Class
