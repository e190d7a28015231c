Public Class EntityNameBuildingEventAtgs
  Inherits EventArgs

  Public Property EntityType As Type
    Get
      Return _entityType
    End Get
    Friend Set(ByVal value As Type)
      _entityType = value
    End Set
  End Property
  Private _entityType As Type

  ''' <summary>
  ''' Handlers of OnEntityNameBuiding may set this; its final value becomes EntityName.
  ''' </summary>
  Public Property EntityName As String
End Class
