Imports System.Reflection

''' <summary>
''' One key column of an owner object, held in the owning row. It wraps the owner property, so
''' GetValue gives the owner object; its column is the owner's key column, UpperProperty.
''' </summary>
Public Class RelatedProperty
    Inherits LiteralProperty

    Private _upperProperty As LiteralProperty

    Private Sub New(ByVal prop As PropertyInfo, ByVal upperProperty As LiteralProperty)
        MyBase.New(prop)
        _upperProperty = upperProperty
    End Sub

    Public Overloads Shared Function Create(ByVal prop As PropertyInfo, ByVal upperProperty As LiteralProperty) As RelatedProperty
        Return New RelatedProperty(prop, upperProperty)
    End Function

    Public ReadOnly Property UpperProperty As LiteralProperty
        Get
            Return _upperProperty
        End Get
    End Property

    Public Overrides ReadOnly Property LiteralName As String
        Get
            Return UpperProperty.LiteralName
        End Get
    End Property

    Public Overrides ReadOnly Property LiteralPropertyType As Type
        Get
            Return UpperProperty.LiteralPropertyType
        End Get
    End Property

    ''' <summary>
    ''' The upper value read from the owner, Nothing when there is no owner.
    ''' </summary>
    Public Overrides Function GetLiteralValue(ByVal instance As Object) As Object
        Dim owner As Object = GetValue(instance, Nothing)
        If owner Is Nothing Then
            Return Nothing
        End If
        Return UpperProperty.GetLiteralValue(owner)
    End Function

    ''' <summary>
    ''' Makes the owner when there is none and writes the value into it. A null value leaves a
    ''' missing owner missing.
    ''' </summary>
    Public Overrides Sub SetLiteralValue(ByVal instance As Object, ByVal value As Object)
        Dim owner As Object = GetValue(instance, Nothing)
        If owner Is Nothing Then
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                Exit Sub
            End If
            owner = Activator.CreateInstance(PropertyType)
            SetValue(instance, owner, Nothing)
        End If
        UpperProperty.SetLiteralValue(owner, value)
    End Sub

End Class
