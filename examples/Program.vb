' The library's example: creates tables on the SQL Server stand-in, saves, loads, updates and
' deletes a few entities, and prints what it read back and the SQL it sent.
Public Class Customer
    Public Property CustomerID As Integer
    Public Property Name As String
End Class

Public Class PremiumCustomer
    Inherits Customer
    Public Property Discount As Integer
End Class

Public Class Purchase
    <CommandKey(KeyType:=KeyTypes.AutoNumber, CommandText:="SELECT SCOPE_IDENTITY()")>
    Public Property PurchaseID As Integer
    Public Property Customer As Customer
    Public Property Note As String
    Public Property Lines As ICollection(Of PurchaseLine) = New List(Of PurchaseLine)
End Class

Public Class PurchaseLine
    <Key()>
    Public Property Purchase As Purchase
    Public Property PurchaseLineSeq As Integer
    Public Property Item As String
    Public Property Quantity As Integer
End Class

Module Program

    Sub Main()
        AddHandler DBCommandExtension.OnDBCommandLogging, Sub(sender, e) Console.WriteLine("  SQL: " & Text.RegularExpressions.Regex.Replace(e.Command.ToHardCode(), "\s+", " "))
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "taldelia-example.db")
        Dim db As New DB(Function() New SqlServerStandIn(), "Data Source=" & file, "@")

        Console.WriteLine("Create the tables")
        Using cn As New SqlServerStandIn() With {.ConnectionString = "Data Source=" & file}
            cn.Open()
            SqlServer.TableCreater.Execute(cn, {GetType(Customer), GetType(PremiumCustomer), GetType(Purchase), GetType(PurchaseLine)})
        End Using

        Console.WriteLine("Save a customer, a premium customer and a purchase with two lines")
        Dim alice As New Customer With {.CustomerID = 1, .Name = "Alice"}
        Dim bob As New PremiumCustomer With {.CustomerID = 2, .Name = "Bob", .Discount = 10}
        Dim purchase As New Purchase With {.Customer = alice, .Note = "first"}
        purchase.Lines.Add(New PurchaseLine With {.Purchase = purchase, .PurchaseLineSeq = 1, .Item = "Tea", .Quantity = 2})
        purchase.Lines.Add(New PurchaseLine With {.Purchase = purchase, .PurchaseLineSeq = 2, .Item = "Cake", .Quantity = 1})
        db.Transact(Sub(saver)
                        saver.SaveAsNew(alice)
                        saver.SaveAsNew(bob)
                        saver.SaveAsNew(purchase)
                    End Sub)

        Console.WriteLine("Load them back")
        Dim loaded As Purchase = Nothing
        db.Connect(Sub(loader)
                       For Each c In loader.Load(Of PremiumCustomer)()
                           Console.WriteLine("  premium customer {0}: {1}, {2}% off", c.CustomerID, c.Name, c.Discount)
                       Next
                       loaded = loader.Load(Of Purchase)().IdSearch(purchase.PurchaseID).Cascade(1).ToItem()
                       Console.WriteLine("  purchase {0} of {1}: {2}", loaded.PurchaseID, loaded.Customer.Name, loaded.Note)
                       CType(loaded.Lines, ILoadableList).Fetch()
                       For Each l In loaded.Lines
                           Console.WriteLine("    line {0}: {1} x {2}", l.PurchaseLineSeq, l.Item, l.Quantity)
                       Next
                   End Sub)

        Console.WriteLine("Change the note and a quantity, drop a line")
        Dim storage As New Storage(loaded)
        loaded.Note = "changed"
        loaded.Lines.First().Quantity = 5
        loaded.Lines.Remove(loaded.Lines.Last())
        db.Transact(Sub(saver) saver.Save(storage, loaded))

        Console.WriteLine("Delete the purchase and its lines")
        db.Transact(Sub(saver) saver.SaveAsDelete(loaded))
        db.Connect(Sub(loader)
                       Console.WriteLine("  purchases left: {0}, lines left: {1}", loader.Load(Of Purchase)().ToList().Count, loader.Load(Of PurchaseLine)().ToList().Count)
                   End Sub)
    End Sub

End Module
