Public Class ModelNameBuildingEventAtgs
  Inherits EventArgs

  Public Property ModelType As Type
    Get
      Return _modelType
    End Get
    Friend Set(ByVal value As Type)
      _modelType = value
    End Set
  End Property
  Private _modelType As Type

  ''' <summary>
  ''' Handlers of OnModelNameBuiding may set this; its final value becomes ModelName.
  ''' </summary>
  Public Property ModelName As String
End Class
