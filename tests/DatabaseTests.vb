Public Class DatabaseTests

    Private Shared Function Ids(ByVal customers As IEnumerable(Of Customer)) As Integer()
        Return customers.Select(Function(c) c.CustomerID).OrderBy(Function(i) i).ToArray()
    End Function

    <Fact>
    Public Sub ConnectOpensAndTransactCommitsOrRollsBack()
        Dim db = TestData.Create(seeded:=False)
        db.Connect(Sub(loader) Assert.Equal(ConnectionState.Open, loader.Connection.State))
        db.Transact(Sub(saver) saver.SaveAsNew(New Customer With {.CustomerID = 1, .Name = "Alice"}))
        Assert.Throws(Of TimeoutException)(Sub() db.Transact(Sub(saver)
                                                                   saver.SaveAsNew(New Customer With {.CustomerID = 2, .Name = "Bob"})
                                                                   Throw New TimeoutException()
                                                               End Sub))
        Using cn = TestData.Open()
            Assert.Equal({1}, Ids(cn.ToLoader("@").Load(Of Customer)()))
            Using tx = cn.BeginTransaction()
                Assert.Equal("prefix", Assert.Throws(Of ArgumentNullException)(Function() tx.ToSaver(Nothing)).ParamName)
            End Using
        End Using
        Assert.Throws(Of ArgumentNullException)(Sub() db.Connect(Nothing))
    End Sub

    <Fact>
    Public Sub LoadEnumeratesListsAndPicksOneItem()
        Dim db = TestData.Create()
        db.Connect(Sub(loader)
                       Assert.Equal({1, 2}, Ids(loader.Load(Of Customer)()))
                       Assert.Equal(2, loader.Load(Of Customer)().ToList().Count)
                       Assert.Null(loader.Load(Of Customer)().ToItem())
                       Assert.Null(loader.Load(Of Customer)().IdSearch(9).ToItem())
                       Assert.Equal("Alice", loader.Load(New Customer With {.CustomerID = 1}).ToItem().Name)
                       Assert.Equal({1, 2}, Ids(loader.Load(Of Customer)({New Customer With {.CustomerID = 1}, New Customer With {.CustomerID = 2}})))
                   End Sub)
    End Sub

#Disable Warning BC40000
    <Fact>
    Public Sub ConditionsSelectTheRows()
        Dim db = TestData.Create()
        db.Connect(Sub(loader)
                       Dim sql = TestData.Logged(Sub() Assert.Equal({1, 2}, Ids(loader.Load(Of Customer)().IdSearch({1, 2}))))
                       Assert.EndsWith("WHERE T0.CustomerID IN (@W0, @W1)", sql.Single())
                       Assert.Equal({2}, Ids(loader.Load(Of Customer)().IdSearch("2")))
                       Assert.Equal({1, 2}, Ids(loader.Load(Of Customer)().IdSearch({"1", "2"})))
                       Assert.Equal({1, 2}, Ids(loader.Load(Of Customer)().Where(New Customer With {.CustomerID = 1}).Where(2)))
                       Assert.Equal({1, 2}, Ids(loader.Load(Of Customer)().Where({1, 2})))
                       Assert.Equal({1}, Ids(loader.Load(Of Customer)().Where("1")))
                       Assert.Equal({2}, Ids(loader.Load(Of Customer)().Search(New With {.Name = "Bob"})))
                       ' Several conditions are joined with OR.
                       Assert.Equal({1, 2}, Ids(loader.Load(Of Customer)().IdSearch(1).Search(New With {.Name = "Bob"})))
                   End Sub)
        Dim loaderless As New Loader(Nothing, "@")
        Assert.Throws(Of ArgumentException)(Function() loaderless.Load(Of Customer)().Search(New With {.Unknown = 1}))
        Assert.Throws(Of InvalidOperationException)(Function() loaderless.Load(Of PurchaseLine)().IdSearch(1))
        Assert.Throws(Of InvalidOperationException)(Function() loaderless.Load(Of PurchaseLine)().Where("1"))
    End Sub
#Enable Warning BC40000

    <Fact>
    Public Sub JoinsFillOwnersAndBaseLevels()
        Dim db = TestData.Create()
        db.Connect(Sub(loader)
                       Dim line = loader.Load(Of PurchaseLine)().IdSearch(New PurchaseLine With {.Purchase = New Purchase With {.PurchaseID = 1}, .PurchaseLineSeq = 2})
                       Assert.Null(line.ToItem().Purchase.Note)
                       Dim cascaded = line.Cascade(1).ToItem()
                       Assert.Equal("Cake", cascaded.Item)
                       Assert.Equal("first", cascaded.Purchase.Note)
                       Assert.Null(cascaded.Purchase.Customer.Name)
                       Assert.Equal("Alice", line.FullCascade().ToItem().Purchase.Customer.Name)

                       Dim bob = loader.Load(Of PremiumCustomer)().ToItem()
                       Assert.Equal({"Bob", "10"}, {bob.Name, bob.Discount.ToString()})

                       Dim outer As List(Of Purchase) = Nothing
                       Dim sql = TestData.Logged(Sub() outer = loader.Load(Of Purchase)().Cascade(1).IncludeOuter().ToList())
                       Assert.Contains("LEFT JOIN Shop", sql.Single())
                       Assert.Equal({Nothing, "Corner"}, outer.OrderBy(Function(p) p.PurchaseID).Select(Function(p) p.Shop?.Name))
                       sql = TestData.Logged(Sub() outer = loader.Load(Of Purchase)().Cascade(1).InnerOnly().ToList())
                       Assert.DoesNotContain("JOIN Shop", sql.Single())
                       Assert.Equal(2, outer.Count)
                   End Sub)
    End Sub

    <Fact>
    Public Sub ChildListsAreFetchedOnDemand()
        Dim db = TestData.Create()
        Dim second As Purchase = Nothing
        db.Connect(Sub(loader)
                       Dim purchases = loader.Load(Of Purchase)().ToList()
                       Assert.All(purchases, Sub(p) Assert.IsAssignableFrom(Of ILoadableList)(p.Lines))
                       Dim first = purchases.Single(Function(p) p.PurchaseID = 1)
                       DirectCast(first.Lines, ILoadableList).Fetch()
                       Assert.Equal({"Tea", "Cake"}, first.Lines.Select(Function(l) l.Item))
                       Assert.All(first.Lines, Sub(l) Assert.Same(first, l.Purchase))
                       second = purchases.Single(Function(p) p.PurchaseID = 2)
                   End Sub)
        Assert.Throws(Of InvalidOperationException)(Sub() DirectCast(second.Lines, ILoadableList).Fetch())
        db.Connect(Sub(loader) second.Lines.ToQuery(loader).Fetch())
        Assert.Equal("Jam", second.Lines.Single().Item)
    End Sub

    <Fact>
    Public Sub SavingWritesKeysSystemValuesAndVersions()
        Dim db = TestData.Create()
        Dim stale As Purchase = Nothing, current As Purchase = Nothing
        db.Connect(Sub(loader)
                       Dim shop = loader.Load(Of Shop)().ToItem()
                       Assert.Equal({"10", "fixed", "stamped"}, {shop.ShopID.ToString(), shop.Code, shop.Stamp})
                       Assert.Equal({1, 2}, loader.Load(Of Purchase)().ToList().Select(Function(p) p.PurchaseID))
                       stale = loader.Load(Of Purchase)().IdSearch(1).ToItem()
                       current = loader.Load(Of Purchase)().IdSearch(1).ToItem()
                       DirectCast(current.Lines, ILoadableList).Fetch()
                   End Sub)
        Assert.Equal(1, current.Version)

        Dim storage As New Storage(current)
        current.Note = "changed"
        Dim sql = TestData.Logged(Sub() db.Transact(Sub(saver) saver.Save(storage, current)))
        Assert.Equal("UPDATE Purchase SET Note = @V0, Version = @V1 WHERE PurchaseID = @W0 AND Version = @W1", sql.Single())
        db.Connect(Sub(loader)
                       Dim saved = loader.Load(Of Purchase)().IdSearch(1).ToItem()
                       Assert.Equal({"changed", "2", "1"}, {saved.Note, saved.Version.ToString(), saved.Customer.CustomerID.ToString()})
                   End Sub)

        Dim staleStorage As New Storage(stale)
        stale.Note = "late"
        Assert.Throws(Of InvalidOperationException)(Sub() db.Transact(Sub(saver) saver.Save(staleStorage, stale)))

        db.Transact(Sub(saver) saver.SaveAsDelete(current))
        db.Connect(Sub(loader)
                       Assert.Equal({2}, loader.Load(Of Purchase)().ToList().Select(Function(p) p.PurchaseID))
                       Assert.Equal({"Jam"}, loader.Load(Of PurchaseLine)().ToList().Select(Function(l) l.Item))
                   End Sub)
    End Sub

    <Fact>
    Public Sub TableCreaterCreatesTheTablesAgain()
        Dim db = TestData.Create()
        Using cn = TestData.Open()
            SqlServer.TableCreater.Execute(cn, GetType(Customer))
        End Using
        db.Connect(Sub(loader)
                       Assert.Empty(loader.Load(Of Customer)().ToList())
                       Assert.Equal(2, loader.Load(Of Purchase)().ToList().Count)
                   End Sub)
    End Sub

    <Fact>
    Public Sub CommandsTakeParametersAndAreLogged()
        Using cmd = New SqlServerStandIn().CreateCommand()
            cmd.CommandText = "SELECT @a, @b"
            Assert.Equal(DBNull.Value, cmd.AddParameter("@a", Nothing).Value)
            cmd.AddParameter("@b", 5)
            Assert.Throws(Of ArgumentNullException)(Function() cmd.AddParameter("", 1))
            Assert.Equal("SELECT '', '5'", cmd.ToHardCode())
            Assert.Equal({"SELECT @a, @b"}, TestData.Logged(Sub() Assert.Same(cmd, cmd.WriteLog())))
        End Using
    End Sub

    <Fact>
    Public Sub ParentBinderSetsTheParentOfAddedItems()
        Dim owner As New Purchase
        Dim binder As New ParentBinder With {.ParentProp = GetType(PurchaseLine).GetProperty("Purchase"), .ParentInstance = owner}
        Dim items As New ObservableCollection(Of PurchaseLine)
        AddHandler items.CollectionChanged, AddressOf binder.OnCollectionChanged
        items.Add(New PurchaseLine)
        Assert.Same(owner, items.Single().Purchase)
    End Sub

End Class
