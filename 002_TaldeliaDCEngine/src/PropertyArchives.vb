' Defines the per-property snapshots kept inside ItemEntityArchive. PropertyArchive is the shared
' base holding the owning archive and the reflected property; LiteralPropertyArchive stores a
' column value at Regist time and reports dirty when the current value differs;
' CollectionPropertyArchive hands all work to an ArchiveContainer that tracks the items of a
' collection property. Regist has to run before IsDirty is meaningful, because the archived value
' starts as Nothing.
Imports System.Runtime.CompilerServices
Imports System.Reflection

Public Class CollectionPropertyArchive
    Inherits PropertyArchive
    Implements IDirtyObjectConverter
    ''' <summary>
    ''' The container reads the collection through ToCollectionOrNothing, so a property holding
    ''' Nothing is passed on as Nothing.
    ''' </summary>
    Private Property Container As New ArchiveContainer(AddressOf ToCollectionOrNothing)

    Private Function ToCollectionOrNothing(instance As Object) As ICollection
        Dim col = PropertyInfo.GetValue(instance, Nothing)

        If col Is Nothing Then Return Nothing

        ' DirectCast throws InvalidCastException if the value is not a non-generic ICollection.
        Return DirectCast(col, ICollection)
    End Function

    Public ReadOnly Property Archives As IEnumerable(Of ItemEntityArchive)
        Get
            Return Container.Archives.Select(Function(el) el.Value)
        End Get
    End Property

    Public Overrides Function IsDirty(instance As Object) As Boolean
        Return Container.IsDirty(instance)
    End Function

    Public Overrides Sub Regist(instance As Object)
        Container.Regist(instance)
    End Sub

    Public Function ToAddDirtyObjects(instance As Object) As ICollection(Of DirtyObject) Implements IDirtyObjectConverter.ToAddDirtyObjects
        Return Container.ToAddDirtyObjects(instance)
    End Function

    Public Function ToDeleteDirtyObjects() As ICollection(Of DirtyObject) Implements IDirtyObjectConverter.ToDeleteDirtyObjects
        Return Container.ToDeleteDirtyObjects()
    End Function

    Public Function ToDirtyObjects(instance As Object) As ICollection(Of DirtyObject) Implements IDirtyObjectConverter.ToDirtyObjects
        Return Container.ToDirtyObjects(instance)
    End Function

    ''' <summary>
    ''' Collections never carry a system value, so the special-value hooks of the base class are
    ''' switched off here.
    ''' </summary>
    Public Overrides ReadOnly Property HasSystemValue As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property SystemValueAttribute As SpecialValueAttribute
        Get
            Return Nothing
        End Get
    End Property

End Class

Public Class LiteralPropertyArchive
    Inherits PropertyArchive

    Private _archivedValue As Object

    Public Property ArchivedValue As Object
        Get
            Return _archivedValue
        End Get
        Private Set(value As Object)
            _archivedValue = value
        End Set
    End Property

    ''' <summary>
    ''' Keyed by the literal name rather than the CLR property name, because one CLR property can
    ''' yield several literal properties.
    ''' </summary>
    Public Overrides ReadOnly Property Key As String
        Get
            Return PropertyInfo.LiteralName
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property with a typed view; the getter throws InvalidCastException if the
    ''' base holds a plain PropertyInfo.
    ''' </summary>
    Public Overloads Property PropertyInfo As LiteralProperty
        Get
            Return DirectCast(MyBase.PropertyInfo, LiteralProperty)
        End Get
        Set(value As LiteralProperty)
            MyBase.PropertyInfo = value
        End Set
    End Property

    Public Overrides Sub Regist(instance As Object)
        Dim value = PropertyInfo.GetLiteralValue(instance)
        Me.ArchivedValue = value
    End Sub
    ''' <summary>
    ''' For a system-valued property the attribute's event is raised with the archived value before
    ''' reading, and the value read afterwards is returned.
    ''' </summary>
    Public Function GetLiteralValueForUpdate(instance As Object) As Object
        If HasSystemValue Then
            SystemValueAttribute.RaiseSaveValueReadingEvent(instance, PropertyInfo, ArchivedValue)
        End If
        Return PropertyInfo.GetLiteralValue(instance)
    End Function

    ''' <summary>
    ''' System-valued properties never count as dirty. Object.Equals copes with Nothing on either
    ''' side and compares boxed values, so an archived 5 and a current 5 are equal and not dirty.
    ''' </summary>
    Public Overrides Function IsDirty(instance As Object) As Boolean
        If HasSystemValue Then
            Return False
        End If
        Dim value = PropertyInfo.GetLiteralValue(instance)
        Return Not Object.Equals(Me.ArchivedValue, value)
    End Function
    Public Overrides ReadOnly Property HasSystemValue As Boolean
        Get
            Return PropertyInfo.HasSystemValue
        End Get
    End Property

    Public Overrides ReadOnly Property SystemValueAttribute As SpecialValueAttribute
        Get
            Return PropertyInfo.SystemValueAttribute
        End Get
    End Property

End Class
Public MustInherit Class PropertyArchive

    Private _owner As ItemEntityArchive
    Private _property As System.Reflection.PropertyInfo

    Public Property Owner As ItemEntityArchive
        Get
            Return _owner
        End Get
        Friend Set(value As ItemEntityArchive)
            _owner = value
        End Set
    End Property

    Public Property PropertyInfo As System.Reflection.PropertyInfo
        Get
            Return _property
        End Get
        Friend Set(value As System.Reflection.PropertyInfo)
            _property = value
        End Set
    End Property

    Public Overridable ReadOnly Property Key As String
        Get
            ' Throws instead of returning a null key when PropertyInfo was never set.
            If PropertyInfo Is Nothing Then Throw New InvalidOperationException()
            Return PropertyInfo.Name
        End Get
    End Property
    Public MustOverride Function IsDirty(instance As Object) As Boolean
    Public MustOverride Sub Regist(instance As Object)

    Public MustOverride ReadOnly Property HasSystemValue As Boolean
    Public MustOverride ReadOnly Property SystemValueAttribute As SpecialValueAttribute
End Class
