''' <summary>
''' Builds archives from live objects. Nothing gives Nothing, any ICollection gives a collection
''' archive of its elements, and any other object gives an item archive chain. That chain follows
''' the base model types of ModelDefinition. The private constructor leaves only the shared members.
''' </summary>
Friend NotInheritable Class ModelArchiver
  Private Sub New()
  End Sub

  Public Shared Function Create(ByVal instance As Object) As IModelArchive
    If instance Is Nothing Then
      Return Nothing
    ElseIf TypeOf instance Is ICollection Then
      Return CreateCollectionArchive(instance)
    Else
      Return CreateItemArchive(instance, instance.GetType)
    End If
  End Function

  ''' <summary>
  ''' Each element is archived through Create and added under its archive's Key.
  ''' </summary>
  Private Shared Function CreateCollectionArchive(ByVal instance As Object) As CollectionModelArchive
    Dim result As New CollectionModelArchive
    Dim cl As ICollection = DirectCast(instance, ICollection)
    For Each el In cl
      Dim itemArchive As ItemModelArchive = Create(el)
      result.Container.Archives.Add(itemArchive.Key, itemArchive)
    Next
    Return result
  End Function

  ''' <summary>
  ''' Recurses on the same instance with def.BaseModelType; at a root type that is Nothing, and the
  ''' check above ends the chain.
  ''' </summary>
  Private Shared Function CreateItemArchive(ByVal instance As Object, ByVal t As Type) As ItemModelArchive
    If t Is Nothing Then
      Return Nothing
    End If
    Dim itemarchive As New ItemModelArchive
    ' Every level of the chain gets the key generated from the same instance.
    itemarchive.ModelKey = KeyGenerator.Generate(instance)
    itemarchive.ClassType = t

    ' Base Archive
    Dim def As ModelDefinition = TypeExtension.ToModelDefinition(t)
    itemarchive.BaseArchive = ModelArchiver.CreateItemArchive(instance, def.BaseModelType)

    ' Property Archive
    For Each propArchive As PropertyArchive In PropertyArchiver.Create(instance, t)
      propArchive.Owner = itemarchive

      ' Property archives that are not literal are cast to CollectionPropertyArchive; any other
      ' kind makes DirectCast throw InvalidCastException.
      Dim literalArchive As LiteralPropertyArchive = TryCast(propArchive, LiteralPropertyArchive)
      If literalArchive IsNot Nothing Then
        itemarchive.ItemArchives.Add(propArchive.Key, literalArchive)
      Else
        itemarchive.CollectionArchives.Add(propArchive.Key, DirectCast(propArchive, CollectionPropertyArchive))
      End If
    Next

    Return itemarchive
  End Function

End Class
