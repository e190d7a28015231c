' The entities that the tests save and load, and a database made for each test on the SQL
' Server stand-in.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Customer
    Public Property CustomerID As Integer
    Public Property Name As String
End Class

Public Class PremiumCustomer
    Inherits Customer
    Public Property Discount As Integer
End Class

Public Class Shop
    <CommandKey(Name:="ShopID")>
    Public Property ShopID As Integer
    Public Property Name As String
    <HardCodeValue("'fixed'")>
    Public Property Code As String
    <SystemValue()>
    Public Property Stamp As String
End Class

Public Class Purchase
    <CommandKey(KeyType:=KeyTypes.AutoNumber, CommandText:="SELECT SCOPE_IDENTITY()")>
    Public Property PurchaseID As Integer
    Public Property Customer As Customer
    <Nullable()>
    Public Property Shop As Shop
    Public Property Note As String
    <VersionKey()>
    Public Property Version As Integer
    Public Property Lines As ICollection(Of PurchaseLine) = New List(Of PurchaseLine)
End Class

Public Class PurchaseLine
    <Key()>
    Public Property Purchase As Purchase
    Public Property PurchaseLineSeq As Integer
    Public Property Item As String
End Class

Public Class ShopNCustomer
    Public Property Shop As Shop
    Public Property Customer As Customer
End Class

Friend Module TestData

    ''' <summary>
    ''' Shop's key command has no text of its own, and its Stamp is a system value.
    ''' </summary>
    Sub New()
        AddHandler CommandKeyAttribute.OnCommandTextReading, Sub(sender, e) If e.Name = "ShopID" Then e.CommandText = "SELECT COALESCE(MAX(ShopID), 0) + 10 FROM Shop"
        AddHandler SystemValueAttribute.OnSaveValueReading, Sub(sender, e) e.LiteralProperty.SetLiteralValue(e.Instance, "stamped")
    End Sub

    Public ReadOnly Property Types As Type() = {GetType(Customer), GetType(PremiumCustomer), GetType(Shop), GetType(Purchase), GetType(PurchaseLine)}

    ''' <summary>
    ''' A new database file with the tables of Types; Alice and the premium Bob, Alice's
    ''' purchase 1 with lines 1 and 2 and Bob's purchase 2 with one line, at a shop.
    ''' </summary>
    Public Function Create(Optional ByVal seeded As Boolean = True) As DB
        ConnectionString = "Data Source=" & IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
        Using cn = Open()
            SqlServer.TableCreater.Execute(cn, Types)
        End Using
        Dim db As New DB(Function() New SqlServerStandIn(), ConnectionString, "@")
        If seeded Then
            Dim alice As New Customer With {.CustomerID = 1, .Name = "Alice"}
            Dim bob As New PremiumCustomer With {.CustomerID = 2, .Name = "Bob", .Discount = 10}
            Dim first As New Purchase With {.Customer = alice, .Note = "first"}
            first.Lines.Add(New PurchaseLine With {.Purchase = first, .PurchaseLineSeq = 1, .Item = "Tea"})
            first.Lines.Add(New PurchaseLine With {.Purchase = first, .PurchaseLineSeq = 2, .Item = "Cake"})
            Dim second As New Purchase With {.Customer = bob, .Note = "second", .Shop = New Shop With {.Name = "Corner"}}
            second.Lines.Add(New PurchaseLine With {.Purchase = second, .PurchaseLineSeq = 1, .Item = "Jam"})
            db.Transact(Sub(saver)
                            saver.SaveAsNew({alice, bob})
                            saver.SaveAsNew(second.Shop)
                            saver.SaveAsNew({first, second})
                        End Sub)
        End If
        Return db
    End Function

    Public Property ConnectionString As String

    Public Function Open() As SqlServerStandIn
        Dim cn As New SqlServerStandIn With {.ConnectionString = ConnectionString}
        cn.Open()
        Return cn
    End Function

    ''' <summary>
    ''' Runs the action and gives the text of each command that it sent.
    ''' </summary>
    Public Function Logged(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim handler As EventHandler(Of DBCommandBuiltEventArgs) = Sub(sender, e) texts.Add(e.Command.CommandText)
        AddHandler DBCommandExtension.OnDBCommandLogging, handler
        Try
            action()
        Finally
            RemoveHandler DBCommandExtension.OnDBCommandLogging, handler
        End Try
        Return texts
    End Function

End Module
