Public Class DCEngineTests

    Private Shared Function Names(ByVal props As IEnumerable(Of LiteralProperty)) As String()
        Return props.Select(Function(p) p.LiteralName).ToArray()
    End Function

    <Fact>
    Public Sub DefinitionFindsKeysOwnersChildrenAndBase()
        Dim purchase = GetType(Purchase).ToEntityDefinition()
        Assert.Equal({"PurchaseID"}, Names(purchase.KeyProperties))
        Assert.Equal({"PurchaseID", "CustomerID", "ShopID", "Note", "Version"}, Names(purchase.LiteralProperties))
        Assert.Equal({"Customer", "Shop"}, purchase.UpperProperties.Select(Function(p) p.Name))
        Assert.Equal({"Lines"}, purchase.LowerProperties.Select(Function(p) p.Name))
        ' A <Key> owner and a ...Seq name; an N-N class keys both of its owners.
        Assert.Equal({"PurchaseID", "PurchaseLineSeq"}, Names(GetType(PurchaseLine).ToEntityDefinition().KeyProperties))
        Assert.Equal({"ShopID", "CustomerID"}, Names(GetType(ShopNCustomer).ToEntityDefinition().KeyProperties))
        Dim premium = GetType(PremiumCustomer).ToEntityDefinition()
        Assert.False(premium.IsRoot)
        Assert.Equal(GetType(Customer), premium.BaseEntityType)
        Assert.Equal({"CustomerID", "Discount"}, Names(premium.LiteralProperties))
        Assert.Null(GetType(Customer).ToEntityDefinition().BaseEntityType)
    End Sub

    <Fact>
    Public Sub EntityNameIsRenamedThroughTheEventWithTheFormatters()
        Dim handler As EventHandler(Of EntityNameBuildingEventAtgs) = Sub(sender, e) e.EntityName = SnakeCaseFormatter.ToSnakeCase(PluralFormatter.ToPlural(e.EntityType))
        AddHandler EntityDefinition.OnEntityNameBuiding, handler
        Try
            Assert.Equal("PURCHASE_LINES", EntityDefinition.Create(GetType(PurchaseLine)).EntityName)
            Assert.Equal("SHOP_NCUSTOMER", EntityDefinition.Create(GetType(ShopNCustomer)).EntityName)
        Finally
            RemoveHandler EntityDefinition.OnEntityNameBuiding, handler
        End Try
        Assert.Equal("PurchaseLine", EntityDefinition.Create(GetType(PurchaseLine)).EntityName)
    End Sub

    <Fact>
    Public Sub ModelDefinitionNamesThroughTheEventAndFindsKeysOwnersChildrenAndBase()
        Dim handler As EventHandler(Of EntityNameBuildingEventAtgs) = Sub(sender, e) e.EntityName = "T_" & e.EntityType.Name
        AddHandler ModelDefinition.OnModelNameBuiding, handler
        Try
            Assert.Equal("T_Purchase", ModelDefinition.Create(GetType(Purchase)).ModelName)
        Finally
            RemoveHandler ModelDefinition.OnModelNameBuiding, handler
        End Try
        Dim purchase = ModelDefinition.Create(GetType(Purchase))
        Assert.Equal("Purchase", purchase.ModelName)
        Assert.Equal({"PurchaseID"}, Names(purchase.KeyProperties))
        Assert.Equal({"Customer", "Shop"}, purchase.UpperProperties.Select(Function(p) p.Name))
        Assert.Equal({"Lines"}, purchase.LowerProperties.Select(Function(p) p.Name))
        Dim premium = ModelDefinition.Create(GetType(PremiumCustomer))
        Assert.Equal(GetType(Customer), premium.BaseModelType)
        Assert.Equal({"CustomerID", "Discount"}, Names(premium.LiteralProperties))
    End Sub

    <Fact>
    Public Sub FormattersFollowTheirRules()
        Assert.Equal({"Categories", "Days", "Boxes", "Knives", "Shops"}, {"Category", "Day", "Box", "Knife", "Shop"}.Select(AddressOf PluralFormatter.ToPlural))
        Assert.Equal({"ORDER_ITEM", "HTMLPAGE", "ORDER2ITEM", ""}, {"OrderItem", "HTMLPage", "Order2Item", Nothing}.Select(AddressOf SnakeCaseFormatter.ToSnakeCase))
    End Sub

    <Fact>
    Public Sub KeyGeneratorJoinsTheKeysOrGivesNothing()
        Dim owner As New Purchase With {.PurchaseID = 3}
        Assert.Equal("TaldeliaTests.PurchaseLine(PurchaseID=3,PurchaseLineSeq=2)", KeyGenerator.Generate(New PurchaseLine With {.Purchase = owner, .PurchaseLineSeq = 2}))
        Assert.Null(KeyGenerator.Generate(New PurchaseLine With {.PurchaseLineSeq = 2}))
        Assert.Equal(String.Empty, KeyGenerator.Generate(Nothing))
    End Sub

    <Fact>
    Public Sub StorageGivesAddsUpdatesAndDeletes()
        Dim purchase As New Purchase With {.PurchaseID = 1, .Note = "first", .Version = 1}
        For seq = 1 To 2
            purchase.Lines.Add(New PurchaseLine With {.Purchase = purchase, .PurchaseLineSeq = seq, .Item = "Tea"})
        Next
        Dim storage As New Storage(purchase)
        Assert.Empty(storage.ToDirtyObjects(purchase))

        purchase.Note = "changed"
        purchase.Lines.First().Item = "Cake"
        purchase.Lines.Remove(purchase.Lines.Last())
        purchase.Lines.Add(New PurchaseLine With {.Purchase = purchase, .PurchaseLineSeq = 3})
        Dim dirties = storage.ToDirtyObjects(purchase)

        Assert.Equal({DirtyTypes.Update, DirtyTypes.Add, DirtyTypes.Delete, DirtyTypes.Update}, dirties.Select(Function(d) d.DirtyType))
        Dim update = DirectCast(dirties(0), UpdateDirtyObject)
        Assert.Equal(GetType(Purchase), update.InstanceType)
        Assert.Equal({"Note", "Version"}, update.DirtyPropertyArchives.Select(Function(a) a.Key))
        Assert.Equal({"PurchaseID"}, update.KeyDictionay.Keys)
        Assert.Equal(3, DirectCast(dirties(1), AddDirtyObject).Instance.PurchaseLineSeq)
        Assert.Equal(2, DirectCast(dirties(2), DeleteDirtyObject).KeyDictionay("PurchaseLineSeq").ArchivedValue)
        Assert.Equal({"Item"}, DirectCast(dirties(3), UpdateDirtyObject).DirtyPropertyArchives.Select(Function(a) a.Key))

        ' A whole new entity is added level by level with its children; a deleted one likewise.
        Dim premium As New PremiumCustomer With {.CustomerID = 2}
        Assert.Equal({GetType(Customer), GetType(PremiumCustomer)}, Storage.ToAddDirtyObjects(premium).Select(Function(d) d.InstanceType))
        Assert.Equal({GetType(Purchase), GetType(PurchaseLine), GetType(PurchaseLine)}, Storage.ToDeleteDirtyObjects(purchase).Select(Function(d) d.InstanceType))
        Assert.Equal({GetType(Customer), GetType(Customer), GetType(PremiumCustomer)}, Storage.ToDeleteDirtyObjects({New Customer With {.CustomerID = 1}, premium}).Select(Function(d) d.InstanceType))
        Assert.Equal(DirtyTypes.Delete, New Storage(premium).ToDirtyObjects(Nothing).First().DirtyType)
    End Sub

    <Fact>
    Public Sub TwoElementsWithOneKeyAreRefused()
        Dim twins = {New Customer With {.CustomerID = 1}, New Customer With {.CustomerID = 1}}
        Dim ex = Assert.Throws(Of ArgumentException)(Function() New Storage(twins))
        Assert.Equal("キーアーカイブにすでにキーが登録されています。キーは一意である必要があります。キー：TaldeliaTests.Customer(CustomerID=1)", ex.Message)
    End Sub

    <Fact>
    Public Sub KeyConstraintWritesItsFileAndReadsItBack()
        Dim constraint = KeyConstraint.Instance()
        Dim file = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "KeyConstraint.xml")
        Assert.True(IO.File.Exists(file))
        Assert.Equal(constraint.KeyPattern, Serializer.Deserialize(Of KeyConstraint)(file).KeyPattern)

        Dim other = IO.Path.GetTempFileName()
        Call New KeyConstraint With {.IdPropertyPattern = "^Id$", .SeqPropertyPattern = ""}.Serialize(other)
        Dim read = Serializer.Deserialize(Of KeyConstraint)(other)
        Assert.Equal("^Id$", read.KeyPattern)
        Assert.Equal("^(?<parent1>.+)(Combination|Inner|N)(?<parent2>.+)$", read.NRelationClassPattern)
    End Sub

End Class
