''' <summary>
''' Runs the jobs of Form1 by clicking its buttons, against the stand-ins, and checks what they leave
''' in the SavingsMart database.
''' </summary>
Public Class FormTests
    Private sConn As String = "Server=localhost;User ID=sa;Database=SavingsMart;"

    ''' <summary>
    ''' Each test starts on a database with the reference data only, and with no pooled connection
    ''' to the SQL Server.
    ''' </summary>
    Public Sub New()
        SqlConnection.ClearAllPools()
        For Each sTable As String In {"Purchase", "PurchaseDetail", "Orders", "OrderDetail", "Shipment", "ShipmentSchedule"}
            Scalar("TRUNCATE TABLE " & sTable)
        Next
    End Sub

    ''' <summary>
    ''' Runs the SQL with the values as its ? parameters, in order, and returns the first value.
    ''' </summary>
    Private Function Scalar(ByVal sSql As String, ByVal ParamArray oValues() As Object) As Object
        Using oConn As New MySqlConnection(sConn)
            oConn.Open()
            Dim oCmd As New MySqlCommand(sSql, oConn)
            oCmd.CommandTimeout = 0
            For Each oValue As Object In oValues
                oCmd.Parameters.Add(New MySqlParameter() With {.Value = oValue})
            Next
            Return oCmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Connections open to the SQL Server on port 1433. The pool keeps those that the calls needed
    ''' at one time, and no more when each call gives its connection back, but for one that it may
    ''' open each time its cleanup timer (every two to four minutes) holds the free ones.
    ''' </summary>
    Private Function SqlServerConnections() As Integer
        Return IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(Function(oConn) oConn.RemoteEndPoint.Port = 1433 AndAlso oConn.State = TcpState.Established)
    End Function

    ''' <summary>
    ''' Clicks the button on a new Form1 and returns the messages that the job showed, each
    ''' answered with OK.
    ''' </summary>
    Private Function Click(ByVal sButton As String) As List(Of String)
        Dim sMessages As New List(Of String)
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In Application.OpenForms
                                        If oForm.GetType().Name = "MessageBoxForm" Then
                                            sMessages.Add(CStr(oForm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oForm)))
                                            oForm.Close()
                                            Exit For
                                        End If
                                    Next
                                End Sub
        Using form As New Form1
            form.Show()
            oTimer.Start()
            CType(form.Controls(sButton), Button).PerformClick()
            oTimer.Dispose()
        End Using
        Return sMessages
    End Function

    ''' <summary>
    ''' Records a purchase batch of one line through the procedures that Form1 calls.
    ''' </summary>
    Private Sub Purchase(ByVal iStoreID As Integer, ByVal iVendorID As Integer, ByVal iProductID As Integer, ByVal iQty As Integer, ByVal dtDate As DateTime)
        Dim iPurchaseID As Object = Scalar("CALL InsertPurchase(?, ?, ?)", iStoreID, dtDate, iVendorID)
        Scalar("CALL InsertPurchaseDetailNew(?, ?, ?, ?, ?)", iStoreID, iProductID, iPurchaseID, iQty, dtDate)
    End Sub

    ''' <summary>
    ''' A purchase history with cases for vendor 1 at store 1 (days 4 and 2, quantities 4 and 6) and
    ''' vendor 2 at store 2 (10 days, 10 units). Products 1 to 3 are vendor 1's, of product type 1,
    ''' and 4 to 6 vendor 2's, of type 2.
    ''' </summary>
    Private Sub PurchaseHistory()
        Purchase(1, 1, 1, 2, #1/1/2002#)
        Purchase(1, 1, 1, 4, #1/5/2002#)
        Purchase(1, 1, 2, 6, #1/7/2002#)
        Purchase(2, 2, 4, 10, #1/1/2002#)
        Purchase(2, 2, 5, 10, #1/11/2002#)
    End Sub

    ''' <summary>
    ''' Processes the mining model through the DSO stand-in, as Analysis Manager would once there
    ''' are purchases.
    ''' </summary>
    Private Sub ProcessModel()
        Dim dsoServer As New DSO.Server
        dsoServer.Connect("DBHOST.EXAMPLE")
        dsoServer.MDStores("SavingsMart").MiningModels("Analyze Shipments").Process(DSO.ProcessTypes.processFull)
    End Sub

    ''' <summary>
    ''' Days between shipments and quantity of the store's schedule for the vendor.
    ''' </summary>
    Private Function Schedule(ByVal iStoreID As Integer, ByVal iVendorID As Integer) As Object
        Return Scalar("SELECT CONCAT(DaysBetweenShipments, ' ', Quantity) FROM ShipmentSchedule WHERE StoreID = ? AND VendorID = ?", iStoreID, iVendorID)
    End Function

    <Fact>
    Public Sub FormOpensWithProcessingYear2002AndItsThreeButtons()
        Using form As New Form1
            form.Show()
            Assert.Equal("Load Sample Data - Chapter 6", form.Text)
            Assert.Equal("2002", form.Controls("cboYear").Text)
            Assert.Equal({"Generate Purchases", "Apply Shipment Schedules", "Simulate Closed Loop Process"}, {"cmdGenerate", "cmdApply", "cmdSimulate"}.Select(Function(sButton) form.Controls(sButton).Text))
        End Using
    End Sub

    <Fact>
    Public Sub GeneratePurchasesRecords181DaysForEachStore()
        Assert.Equal({"Purchases for all 5 stores were generated sucessfully"}, Click("cmdGenerate"))
        Assert.InRange(SqlServerConnections(), 1, 3)
        Assert.Equal(5L * 181, Scalar("SELECT COUNT(DISTINCT StoreID, DATE(PurchaseDate)) FROM Purchase"))
        Assert.Equal(#6/30/2002#, Scalar("SELECT MAX(PurchaseDate) FROM Purchase"))
        Assert.Equal(#1/1/2002#, Scalar("SELECT MIN(PurchaseDate) FROM Purchase"))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM Purchase p WHERE NOT EXISTS (SELECT 1 FROM PurchaseDetail d WHERE d.PurchaseID = p.PurchaseID)"))
    End Sub

    <Fact>
    Public Sub CheckShipmentScheduleOrdersOnlyTheVendorsThatAreDue()
        Scalar("CALL InsertShipmentSchedule(?, ?, ?, ?)", 1, 1, 7, 5)
        Scalar("CALL InsertShipmentSchedule(?, ?, ?, ?)", 1, 2, 7, 6)
        Dim iOrderID As Object = Scalar("CALL InsertOrder(?, ?)", 1, #1/5/2002#)
        Scalar("CALL InsertOrderDetail(?, ?, ?)", iOrderID, 4, 6)
        Dim sOrdered As String = "SELECT GROUP_CONCAT(d.ProductID, ':', d.Quantity ORDER BY d.ProductID) FROM Orders o JOIN OrderDetail d ON d.OrderID = o.OrderID WHERE o.StoreID = ? AND o.OrderDate = ?"
        ' vendor 2 was ordered from within its 7 days, vendor 1 never
        Scalar("CALL CheckShipmentSchedule(?, ?)", 1, #1/10/2002#)
        Assert.Equal("1:5,2:5,3:5", Scalar(sOrdered, 1, #1/10/2002#))
        ' 7 days after its order vendor 2 is due, and vendor 1 is not
        Scalar("CALL CheckShipmentSchedule(?, ?)", 1, #1/12/2002#)
        Assert.Equal("4:6,5:6,6:6", Scalar(sOrdered, 1, #1/12/2002#))
    End Sub

    <Fact>
    Public Sub InsertShipmentShipsEachDueOrderOnce()
        Dim iOrderID As Object = Scalar("CALL InsertOrder(?, ?)", 2, #1/5/2002#)
        Scalar("CALL InsertOrderDetail(?, ?, ?)", iOrderID, 4, 10)
        Scalar("CALL InsertOrderDetail(?, ?, ?)", iOrderID, 5, 10)
        Scalar("CALL InsertShipment(?, ?)", 2, #1/4/2002#)
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM Shipment"))
        Scalar("CALL InsertShipment(?, ?)", 2, #1/6/2002#)
        Scalar("CALL InsertShipment(?, ?)", 2, #1/7/2002#)
        Assert.Equal("2 20 2002-01-06", Scalar("SELECT GROUP_CONCAT(VendorID, ' ', Quantity, ' ', DATE(ShipmentDate)) FROM Shipment WHERE StoreID = ?", 2))
    End Sub

    <Fact>
    Public Sub PurchaseHistoryCountsTheDaysSinceTheSameVendorAndTypeWerePurchased()
        Purchase(1, 1, 1, 2, #1/1/2002#)
        Purchase(1, 1, 2, 3, #1/4/2002#)
        Purchase(1, 1, 1, 4, #1/4/2002#)
        Purchase(1, 2, 1, 5, #1/6/2002#)
        Purchase(1, 1, 4, 1, #1/8/2002#)
        Purchase(1, 1, 3, 6, #1/10/2002#)
        Assert.Equal("-:2,3:7,6:6", Scalar("SELECT GROUP_CONCAT(IFNULL(DaysSinceLastShipped, '-'), ':', Quantity ORDER BY DaysSinceLastShipped) FROM PurchaseHistory WHERE VendorName = ? AND StoreID = ? AND ProductType = ?", "Vendor 1", 1, "Product Type 1"))
        Assert.Equal(5L, Scalar("SELECT COUNT(*) FROM PurchaseHistory"))
    End Sub

    <Fact>
    Public Sub ApplyShipmentSchedulesSavesThePredictionForEachStoreAndVendor()
        PurchaseHistory()
        ProcessModel()
        Assert.Equal({"Application of Shipment Schedules is complete"}, Click("cmdApply"))
        Assert.Equal(200L, Scalar("SELECT COUNT(DISTINCT StoreID, VendorID) FROM ShipmentSchedule"))
        Assert.Equal(200L, Scalar("SELECT COUNT(*) FROM ShipmentSchedule"))
        Assert.Equal("3 5", Schedule(1, 1))
        Assert.Equal("10 10", Schedule(2, 2))
        ' a store and vendor without cases gets the averages of all cases
        Assert.Equal("5 7", Schedule(3, 3))
    End Sub

    <Fact>
    Public Sub ApplyShipmentSchedulesWithoutPurchasesShowsTheErrorAndSavesNoSchedule()
        Assert.ThrowsAny(Of Exception)(Sub() ProcessModel())
        Assert.StartsWith("Error encountered:", Click("cmdApply")(0))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM ShipmentSchedule"))
    End Sub

    <Fact>
    Public Sub SimulateClosedLoopProcessPurchasesReschedulesOrdersAndShips()
        PurchaseHistory()
        ProcessModel()
        Click("cmdApply")
        Assert.Empty(Click("cmdSimulate"))
        Assert.InRange(SqlServerConnections(), 1, 5)
        Assert.Equal(5L * 183, Scalar("SELECT COUNT(DISTINCT StoreID, DATE(PurchaseDate)) FROM Purchase"))
        Assert.Equal(#7/2/2002#, Scalar("SELECT MAX(PurchaseDate) FROM Purchase"))
        ' January 1 has an order from every schedule as it falls due, and one from each of the 14
        ' runs; the last run orders at the last scheduled quantities, and all of them are shipped
        Assert.Equal(15L * 200, Scalar("SELECT COUNT(*) FROM Orders WHERE OrderDate = ?", #1/1/2002#))
        Assert.Equal(600L, Scalar("SELECT COUNT(*) FROM (SELECT OrderID, StoreID FROM Orders WHERE OrderDate = ? ORDER BY OrderID DESC LIMIT 200) o JOIN OrderDetail d ON d.OrderID = o.OrderID JOIN Product p ON p.ProductID = d.ProductID JOIN ShipmentSchedule s ON s.StoreID = o.StoreID AND s.VendorID = p.VendorID AND s.Quantity = d.Quantity", #1/1/2002#))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM Orders o WHERE OrderDate = ? AND NOT EXISTS (SELECT 1 FROM Shipment s WHERE s.OrderID = o.OrderID)", #1/1/2002#))
        ' the last run read the purchases up to July 1
        Scalar("DELETE p, d FROM Purchase p JOIN PurchaseDetail d ON d.PurchaseID = p.PurchaseID WHERE p.PurchaseDate = ?", #7/2/2002#)
        Dim sSums() As String = Scalar("SELECT CONCAT(SUM(DaysSinceLastShipped), ' ', SUM(Quantity), ' ', COUNT(*)) FROM PurchaseHistory WHERE VendorName = ? AND StoreID = ? AND ProductType = ? AND DaysSinceLastShipped IS NOT NULL", "Vendor 1", 1, "Product Type 1").ToString().Split(" "c)
        Assert.Equal(Math.Round(CDbl(sSums(0)) / CDbl(sSums(2))) & " " & Math.Round(CDbl(sSums(1)) / CDbl(sSums(2))), Schedule(1, 1))
        Assert.Equal(200L, Scalar("SELECT COUNT(*) FROM ShipmentSchedule"))
    End Sub
End Class
