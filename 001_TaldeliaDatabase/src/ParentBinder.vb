Imports System.Collections.Specialized
Imports System.Reflection

''' <summary>
''' ParentInstance is read at each Add, so changing it affects only later items.
''' </summary>
Public Class ParentBinder
    Public Property ParentProp() As PropertyInfo
        Get
            Return _ParentProp
        End Get
        Set(ByVal value As PropertyInfo)
            _ParentProp = value
        End Set
    End Property
    Private _ParentProp As PropertyInfo

    Public Property ParentInstance() As Object
        Get
            Return _ParentInstance
        End Get
        Set(ByVal value As Object)
            _ParentInstance = value
        End Set
    End Property
    Private _ParentInstance As Object

    ''' <summary>
    ''' Handles CollectionChanged notifications and sets the parent property
    ''' on new members of the collection
    ''' </summary>
    ''' <param name="sender">The instance which fired the notifications.</param>
    ''' <param name="e">Arguments for the notifications.</param>
    ''' <exception cref="ArgumentNullException">
    ''' Thrown when <paramref name="e"/> is null.
    ''' </exception>
    Public Sub OnCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If e Is Nothing Then Throw New ArgumentNullException("e")
        ' No handling for other actions
        If e.Action <> NotifyCollectionChangedAction.Add Then Return
        ' No property
        If ParentProp Is Nothing Then Return
        Dim item As Object
        ' Items removed or replaced keep their old parent value.
        For Each item In e.NewItems
            ' Nothing is passed as the index, so ParentProp must be non-indexed. An item that is
            ' Nothing or of another type makes SetValue throw and stops the loop.
            ParentProp.SetValue(item, ParentInstance, Nothing)
        Next item
    End Sub
End Class
