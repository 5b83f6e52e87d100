' Generates simulated store purchases in a SQL Server database and keeps an Analysis Services
' mining model's shipment predictions in step with them. The buttons start three flows:
' GeneratePurchases() writes half a year of random purchases for five stores, the Apply button
' predicts and inserts a shipment schedule for every vendor and store pair, and
' SimulateDailyProcessing generates purchases one day at a time. Every 13th simulated day it
' reprocesses the model, updates the schedules from fresh predictions and turns the schedules into
' orders. All relational work goes through stored procedures via SqlHelper and sConn, while the
' model is processed through DSO and queried through ADOMD.NET using the other connection fields.
' Most routines catch exceptions and show them in a message box, so a failure ends that routine
' but not its caller's loop.
Imports DSO
Imports Microsoft.AnalysisServices.AdomdClient
Imports System.Data.SqlClient

Imports LoadSampleData.DAL
Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ' this is your SQL Server/MSDE Connection, set in App.config
    Private sConn As String = ConfigurationManager.ConnectionStrings("SavingsMart").ConnectionString
    ''' <summary>
    ''' Server name passed to DSO.Server.Connect in ProcessMiningModel.
    ''' </summary>
    Private sAS As String = "DBHOST.EXAMPLE"
    ''' <summary>
    ''' Database looked up by name in the server's MDStores collection.
    ''' </summary>
    Private sASDB As String = "SavingsMart"
    ''' <summary>
    ''' Mining model processed by ProcessMiningModel; the prediction query in
    ''' PopulateShipmentSchedulesTable writes the same model name literally in brackets, so renaming
    ''' one means renaming the other.
    ''' </summary>
    Private sModel As String = "Analyze Shipments"
    ''' <summary>
    ''' ADOMD.NET connection string for the prediction queries; it reaches the server over HTTP
    ''' through the XMLA endpoint rather than through sAS, and its catalog must hold the model named
    ''' by sModel.
    ''' </summary>
    Private sASConn As String = "Provider=MSOLAP;Data Source= http://localhost/xmla/msxisapi.dll;Initial Catalog=SavingsMart;"

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
    ''' <summary>
    ''' Turns shipment schedules into orders: for each store it reads the schedule rows, inserts one
    ''' order per row dated the first day of the year in cboYear, and gives that order one detail
    ''' line per product the row's vendor supplies. A schedule with quantity 12 for a vendor with 4
    ''' products yields one order with 4 lines of 12 units. An exception ends the whole run with a
    ''' message box, leaving rows already inserted in place.
    ''' </summary>
    Private Sub ApplyShipmentSchedules()
        Dim iOrderID, iOrderDetailID As Integer
        Dim sYear As String = Me.cboYear.Text
        Dim dtDate As DateTime
        Dim iQty As Short
        Dim iVendorProductID As Integer, iVendorID As Short
        Dim dr, dr1 As SqlDataReader
        Dim i As Short
        Try
            ' Store ids are fixed at 1 to 5 here, not read from the database.
            For i = 1 To 5
                ' Get list of all shipment schedules for this store
                Dim oParams1(0) As SqlParameter
                oParams1(0) = New SqlParameter("@ID", SqlDbType.Int)
                oParams1(0).Value = i
                dr = SqlHelper.ExecuteReader(Me.sConn, CommandType.StoredProcedure, "GetShipmentSchedules", oParams1)
                While dr.Read()
                    ' Insert new order
                    iVendorID = CType(dr.GetValue(1), Short)
                    ' Column 1 of the schedule row is read as the vendor id and column 4 as the
                    ' quantity; both are narrowed to Short, so values above 32767 throw an
                    ' overflow and end the run.
                    iQty = CType(dr.GetValue(4), Short)
                    ' The date depends only on cboYear; an empty or non-numeric year makes the
                    ' conversion throw and jumps to the Catch. Month and day are both 01, so the
                    ' culture's day and month order does not matter.
                    dtDate = Convert.ToDateTime("01/01/" & sYear)
                    Dim oParams(1) As SqlParameter
                    oParams(0) = New SqlParameter("@ID", SqlDbType.Int)
                    oParams(1) = New SqlParameter("@Date", SqlDbType.SmallDateTime)
                    oParams(0).Value = i
                    oParams(1).Value = dtDate
                    ' The scalar result is taken as the new order id; a value not above zero skips
                    ' the detail lines for this schedule row.
                    iOrderID = SqlHelper.ExecuteScalar(Me.sConn, CommandType.StoredProcedure, "InsertOrder", oParams)
                    If iOrderID > 0 Then
                        ' Get the products for the vendor
                        ' Insert Products and quantiites into the PurchaseReturnDetail table
                        Dim oParams3(0) As SqlParameter
                        oParams3(0) = New SqlParameter("@ID", SqlDbType.Int)
                        oParams3(0).Value = iVendorID
                        ' Opened once per schedule row inside the loop over dr, and closed before
                        ' the next schedule row is read.
                        dr1 = SqlHelper.ExecuteReader(Me.sConn, CommandType.StoredProcedure, "GetVendorProducts", oParams3)
                        While dr1.Read()
                            iVendorProductID = CType(dr1.GetValue(0), Integer)
                            Dim oParams2(2) As SqlParameter
                            oParams2(0) = New SqlParameter("@ID1", SqlDbType.Int)
                            oParams2(1) = New SqlParameter("@ID2", SqlDbType.Int)
                            oParams2(2) = New SqlParameter("@Qty", SqlDbType.Int)
                            oParams2(0).Value = iOrderID
                            oParams2(1).Value = iVendorProductID
                            oParams2(2).Value = iQty
                            ' Each product of the vendor gets the schedule's full quantity, not a
                            ' share of it.
                            iOrderDetailID = SqlHelper.ExecuteScalar(Me.sConn, CommandType.StoredProcedure, "InsertOrderDetail", oParams2)
                        End While
                        dr1.Close()
                    End If
                End While
                dr.Close()

            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            ' Both readers are checked for Nothing because an exception can come before either is
            ' assigned; closing a reader the loop already closed has no further effect.
            If Not dr Is Nothing Then dr.Close()
            If Not dr1 Is Nothing Then dr1.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Fills 181 days with random purchases: for each of stores 1 to 5 it loads candidate products
    ''' and vendors once, then steps day by day, recording shipments, checking schedules and
    ''' creating a random number of purchase batches, each with a random number of lines. Store 1,
    ''' for example, gets 1 to 80 batches a day, 1 to 8 lines per batch and 1 to 5 units per line.
    ''' ProgressBar1 advances per day and restarts for each store.
    ''' </summary>
    Private Sub GeneratePurchases()
        ' The year is fixed here, unlike ApplyShipmentSchedules, which takes it from cboYear.
        Dim sYear As String = "2002"
        Try
            For i As Int16 = 1 To 5

                Dim iStoreID As Short
                Dim iDeptQty, iProdQty, iUnitQty As Short
                Dim sProductTypes, sVendors As String
                iStoreID = i
                ' Per-store profile. iDeptQty caps purchase batches per day, iProdQty caps lines
                ' per batch and iUnitQty caps units per line. sProductTypes and sVendors are
                ' comma-separated lists sent to GetProductIDS, whose table 0 supplies product ids
                ' and table 1 supplies vendor ids.
                If i = 1 Then
                    iDeptQty = 80
                    iProdQty = 8
                    iUnitQty = 5
                    sProductTypes = "1,2"
                    sVendors = "20,24,27"
                ElseIf i = 2 Then
                    iDeptQty = 60
                    iProdQty = 10
                    iUnitQty = 3
                    sProductTypes = "2,6"
                    sVendors = "13,18"

                ElseIf i = 3 Then
                    iDeptQty = 70
                    iProdQty = 6
                    iUnitQty = 4
                    sProductTypes = "2"
                    sVendors = "34"
                ElseIf i = 4 Then
                    iDeptQty = 90
                    iProdQty = 5
                    iUnitQty = 2
                    ' Store 4 sends an empty product type list, the same value
                    ' GenerateInitialOrders sends for every store.
                    sProductTypes = ""
                    sVendors = "34,18"
                ElseIf i = 5 Then
                    iDeptQty = 50
                    iProdQty = 12
                    iUnitQty = 6
                    sProductTypes = "6"
                    sVendors = "24,27,34"

                End If
                ' Get list of vendors that go with this store... e.g. southwest, Calif, and Texas purchase pepsi, not coke

                Dim iDeptBatchID As Integer
                Dim iProductID As Integer
                Dim dtDate As DateTime
                Dim ds As DataSet
                Dim iVendorID As Integer

                Dim oParams(2) As SqlParameter
                oParams(0) = New SqlParameter("@ID", SqlDbType.Int)
                oParams(1) = New SqlParameter("@ProdTypeAdj", SqlDbType.VarChar, 50)
                oParams(2) = New SqlParameter("@VendorAdj", SqlDbType.VarChar, 50)
                oParams(0).Value = iStoreID
                oParams(1).Value = sProductTypes
                oParams(2).Value = sVendors
                ' Loaded once per store and reused for every day; table 0 is indexed for products
                ' and table 1 for vendors, so GetProductIDS must return both tables with the id in
                ' the first column.
                ds = SqlHelper.ExecuteDataset(Me.sConn, CommandType.StoredProcedure, "GetProductIDS", oParams)


                Dim iDayNumber As Short = 1
                ' Day 1 is the first day of sYear; the While stops when iDayNumber reaches 182, so
                ' exactly 181 days are generated.
                dtDate = Convert.ToDateTime("01/01/" & sYear)
                ' Randomize seeds Rnd from the system timer, so each run produces different data;
                ' it is reseeded once per store.
                Randomize()
                ' for every day of load date, clear all shipments and make a random # of shipments
                While iDayNumber <> 182

                    ' Reset shipments for the next arrivals
                    Dim oParams7(1) As SqlParameter
                    oParams7(0) = New SqlParameter("@StoreID", SqlDbType.Int)
                    oParams7(1) = New SqlParameter("@Date", SqlDbType.SmallDateTime)
                    oParams7(0).Value = iStoreID
                    ' The shipment date lags the current day by three days, and this call comes
                    ' before CheckShipmentSchedule and before the day's purchases.
                    oParams7(1).Value = dtDate.AddDays(-3)
                    SqlHelper.ExecuteNonQuery(Me.sConn, CommandType.StoredProcedure, "InsertShipment", oParams7)


                    ' Check shipment schedule to see what's arriving next
                    Dim oParams6(1) As SqlParameter
                    oParams6(0) = New SqlParameter("@StoreID", SqlDbType.Int)
                    oParams6(1) = New SqlParameter("@Date", SqlDbType.SmallDateTime)
                    oParams6(0).Value = iStoreID
                    oParams6(1).Value = dtDate
                    SqlHelper.ExecuteNonQuery(Me.sConn, CommandType.StoredProcedure, "CheckShipmentSchedule", oParams6)

                    'got list of products in the ds which is number of query rows 
                    Dim iDeptLoop, iProdLoop As Short
                    ' Rnd returns a value from 0 up to but not including 1, so Int(iDeptQty *
                    ' Rnd()) + 1 ranges from 1 to iDeptQty; with 80 and Rnd 0.5 that is 41
                    ' batches. The bound is evaluated once when the loop starts.
                    For iDeptLoop = 1 To CType((Int((iDeptQty * Rnd()) + 1)), Short)

                        ' Create a New Purchase Batch for a new Store Purchase
                        Dim oParams1(2) As SqlParameter
                        oParams1(0) = New SqlParameter("@ID1", SqlDbType.Int)
                        oParams1(1) = New SqlParameter("@Date", SqlDbType.SmallDateTime)
                        oParams1(2) = New SqlParameter("@ID2", SqlDbType.Int)


                        Dim iRowCount1 As Short
                        ' Int(count * Rnd()) gives a row index from 0 to count - 1; with 3 vendor
                        ' rows and Rnd 0.7 it is Int(2.1) = 2. If table 1 is empty, index 0 is out
                        ' of range and the exception ends all remaining stores.
                        iRowCount1 = CType(Int((ds.Tables(1).Rows.Count) * Rnd()), Short)
                        iVendorID = Convert.ToInt32(ds.Tables(1).Rows(iRowCount1).Item(0))
                        oParams1(0).Value = iStoreID
                        oParams1(1).Value = dtDate
                        oParams1(2).Value = iVendorID
                        ' The purchase id returned here ties every line of this batch together
                        ' through @PurchaseID.
                        iDeptBatchID = SqlHelper.ExecuteScalar(Me.sConn, CommandType.StoredProcedure, "InsertPurchase", oParams1)

                        ' Create random number of products Purchased by the store
                        For iProdLoop = 1 To CType((Int((iProdQty * Rnd()) + 1)), Short)
                            'get a product id for a random product for the specific 
                            'store type based on specifications
                            Dim iRowCount As Short
                            Dim iTotalProducts As Short
                            ' Quantity per line is 1 to iUnitQty, e.g. 1 to 5 for store 1.
                            ' iProdQty bounds the number of lines per batch.
                            iTotalProducts = CType(((Int((iUnitQty * Rnd()) + 1))), Int16)
                            ' Products are picked with replacement, so one batch can hold the same
                            ' product on several lines.
                            iRowCount = CType(Int((ds.Tables(0).Rows.Count) * Rnd()), Short) 'group by specific to each vendor based
                            iProductID = Convert.ToInt32(ds.Tables(0).Rows(iRowCount).Item(0))
                            Dim oParams2(4) As SqlParameter
                            oParams2(0) = New SqlParameter("@StoreID", SqlDbType.Int)
                            oParams2(1) = New SqlParameter("@ProductID", SqlDbType.Int)
                            oParams2(2) = New SqlParameter("@PurchaseID", SqlDbType.Int)
                            oParams2(3) = New SqlParameter("@Qty", SqlDbType.Int)
                            oParams2(4) = New SqlParameter("@Date", SqlDbType.SmallDateTime)
                            oParams2(0).Value = iStoreID
                            oParams2(1).Value = iProductID
                            oParams2(2).Value = iDeptBatchID
                            oParams2(3).Value = iTotalProducts
                            oParams2(4).Value = dtDate
                            ' Each line carries the store and date as well as the batch id.
                            SqlHelper.ExecuteScalar(Me.sConn, CommandType.StoredProcedure, "InsertPurchaseDetailNew", oParams2)
                        Next
                    Next
                    iDayNumber += 1
                    ' Value runs from 2 to 182 for each store, so ProgressBar1's Maximum must be
                    ' at least 182 or the setter throws.
                    Me.ProgressBar1.Value = iDayNumber
                    dtDate = dtDate.AddDays(1) ' move to next day
                End While

            Next
            ' Reached only when no exception occurred for any store.
            MessageBox.Show("Purchases for all 5 stores were generated sucessfully")
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Performs one day of the same random generation as GeneratePurchases(), with identical store
    ''' profiles, at the given date. It is the per-day step of SimulateDailyProcessing and leaves
    ''' the progress bar and success message alone. An exception shows a message and skips the
    ''' remaining stores for that day only, because the caller's loop continues.
    ''' </summary>
    Private Sub GeneratePurchases(ByVal dtDate As DateTime)
        Try
            For i As Int16 = 1 To 5

                Dim iStoreID As Short
                Dim iDeptQty, iProdQty, iUnitQty As Short
                Dim sProductTypes, sVendors As String
                iStoreID = i
                ' These profiles duplicate those in GeneratePurchases(); a change to one set must
                ' be copied to the other to keep both paths producing the same mix.
                If i = 1 Then
                    iDeptQty = 80
                    iProdQty = 8
                    iUnitQty = 5
                    sProductTypes = "1,2"
                    sVendors = "20,24,27"
                ElseIf i = 2 Then
                    iDeptQty = 60
                    iProdQty = 10
                    iUnitQty = 3
                    sProductTypes = "2,6"
                    sVendors = "13,18"

                ElseIf i = 3 Then
                    iDeptQty = 70
                    iProdQty = 6
                    iUnitQty = 4
                    sProductTypes = "2"
                    sVendors = "34"
                ElseIf i = 4 Then
                    iDeptQty = 90
                    iProdQty = 5
                    iUnitQty = 2
                    sProductTypes = ""
                    sVendors = "34,18"
                ElseIf i = 5 Then
                    iDeptQty = 50
                    iProdQty = 12
                    iUnitQty = 6
                    sProductTypes = "6"
                    sVendors = "24,27,34"

                End If
                ' Get list of vendors that go with this store... e.g. southwest, Calif, and Texas purchase pepsi, not coke

                Dim iDeptBatchID As Integer
                Dim iProductID As Integer
                Dim ds As DataSet
                Dim iVendorID As Integer

                Dim oParams(2) As SqlParameter
                oParams(0) = New SqlParameter("@ID", SqlDbType.Int)
                oParams(1) = New SqlParameter("@ProdTypeAdj", SqlDbType.VarChar, 50)
                oParams(2) = New SqlParameter("@VendorAdj", SqlDbType.VarChar, 50)
                oParams(0).Value = iStoreID
                oParams(1).Value = sProductTypes
                oParams(2).Value = sVendors
                ' Products and vendors are fetched again for every store on every call, so one
                ' simulated day costs five GetProductIDS calls.
                ds = SqlHelper.ExecuteDataset(Me.sConn, CommandType.StoredProcedure, "GetProductIDS", oParams)


                Randomize()
                ' Reset shipments for the next arrivals
                Dim oParams7(1) As SqlParameter
                oParams7(0) = New SqlParameter("@StoreID", SqlDbType.Int)
                oParams7(1) = New SqlParameter("@Date", SqlDbType.SmallDateTime)
                oParams7(0).Value = iStoreID
                ' As in the multi-day version, the shipment date lags the given day by three days.
                oParams7(1).Value = dtDate.AddDays(-3)
                SqlHelper.ExecuteNonQuery(Me.sConn, CommandType.StoredProcedure, "InsertShipment", oParams7)


                ' Check shipment schedule to see what's arriving next
                Dim oParams6(1) As SqlParameter
                oParams6(0) = New SqlParameter("@StoreID", SqlDbType.Int)
                oParams6(1) = New SqlParameter("@Date", SqlDbType.SmallDateTime)
                oParams6(0).Value = iStoreID
                oParams6(1).Value = dtDate
                SqlHelper.ExecuteNonQuery(Me.sConn, CommandType.StoredProcedure, "CheckShipmentSchedule", oParams6)

                'got list of products in the ds which is number of query rows 
                Dim iDeptLoop, iProdLoop As Short
                ' The batch count is 1 to iDeptQty, drawn once per store for this day.
                For iDeptLoop = 1 To CType((Int((iDeptQty * Rnd()) + 1)), Short)

                    ' Create a New Purchase Batch for a new Store Purchase
                    Dim oParams1(2) As SqlParameter
                    oParams1(0) = New SqlParameter("@ID1", SqlDbType.Int)
                    oParams1(1) = New SqlParameter("@Date", SqlDbType.SmallDateTime)
                    oParams1(2) = New SqlParameter("@ID2", SqlDbType.Int)


                    Dim iRowCount1 As Short
                    ' The same 0 to count - 1 index rule as the multi-day version applies; an
                    ' empty vendor table raises an exception that the Catch reports.
                    iRowCount1 = CType(Int((ds.Tables(1).Rows.Count) * Rnd()), Short)
                    iVendorID = Convert.ToInt32(ds.Tables(1).Rows(iRowCount1).Item(0))
                    oParams1(0).Value = iStoreID
                    oParams1(1).Value = dtDate
                    oParams1(2).Value = iVendorID
                    iDeptBatchID = SqlHelper.ExecuteScalar(Me.sConn, CommandType.StoredProcedure, "InsertPurchase", oParams1)

                    ' Create random number of products Purchased by the store
                    For iProdLoop = 1 To CType((Int((iProdQty * Rnd()) + 1)), Short)
                        'get a product id for a random product for the specific 
                        'store type based on specifications
                        Dim iRowCount As Short
                        Dim iTotalProducts As Short
                        ' Units per line range from 1 to iUnitQty; store 4, with iUnitQty 2, only
                        ' ever buys 1 or 2.
                        iTotalProducts = CType(((Int((iUnitQty * Rnd()) + 1))), Int16)
                        iRowCount = CType(Int((ds.Tables(0).Rows.Count) * Rnd()), Short) 'group by specific to each vendor based
                        iProductID = Convert.ToInt32(ds.Tables(0).Rows(iRowCount).Item(0))
                        Dim oParams2(4) As SqlParameter
                        oParams2(0) = New SqlParameter("@StoreID", SqlDbType.Int)
                        oParams2(1) = New SqlParameter("@ProductID", SqlDbType.Int)
                        oParams2(2) = New SqlParameter("@PurchaseID", SqlDbType.Int)
                        oParams2(3) = New SqlParameter("@Qty", SqlDbType.Int)
                        oParams2(4) = New SqlParameter("@Date", SqlDbType.SmallDateTime)
                        oParams2(0).Value = iStoreID
                        oParams2(1).Value = iProductID
                        oParams2(2).Value = iDeptBatchID
                        oParams2(3).Value = iTotalProducts
                        oParams2(4).Value = dtDate
                        SqlHelper.ExecuteScalar(Me.sConn, CommandType.StoredProcedure, "InsertPurchaseDetailNew", oParams2)
                    Next
                Next

            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Drives the simulation: it generates purchases for 183 consecutive days, and after every 13th
    ''' day reprocesses the mining model, updates schedules from new predictions and creates orders
    ''' from them. 183 days give 14 such cycles, the last after day 182. The cycle steps run in that
    ''' order so that predictions read the freshly processed model and orders read the updated
    ''' schedules.
    ''' </summary>
    Private Sub SimulateDailyProcessing()

        ' Create daily orders and update cube
        Dim dtUpdateDate As DateTime = "01/01/2002"
        ' Counts days since the last model cycle and is reset to 0 when it reaches 13.
        Dim iDayCounter As Int16 = 0
        Dim iDayNumber As Int16
        ' 0 To 182 is 183 iterations, two days more than GeneratePurchases() covers.
        For iDayNumber = 0 To 182
            GeneratePurchases(dtUpdateDate)
            dtUpdateDate = dtUpdateDate.AddDays(1)
            iDayCounter += 1
            If iDayCounter = 13 Then
                ' Run data mining
                iDayCounter = 0
                ' The date has already been advanced, so on the first cycle the value passed is
                ' the day after the 13 days just generated; the conversion to String follows the
                ' current culture.
                ProcessMiningModel(CType(dtUpdateDate, String))
                ' True selects the UpdateShipmentSchedule branch rather than inserting new
                ' schedules.
                PopulateShipmentSchedulesTable(True)
                ' These orders are dated the first day of the year in cboYear, not the simulated
                ' day.
                ApplyShipmentSchedules()


            End If
        Next


    End Sub
    ''' <summary>
    ''' Processes the mining model again through DSO from the current purchase history, so that the
    ''' predictions that follow use it. sDate is the date of the run.
    ''' </summary>
    Private Sub ProcessMiningModel(ByVal sDate As String)
        Dim dsoServer As New DSO.Server
        Dim dsoDB As DSO.MDStore
        Dim dsoDMM As DSO.MiningModel
        Try
            dsoServer.Connect(sAS)
            dsoDB = dsoServer.MDStores(sASDB)
            dsoDMM = dsoDB.MiningModels(sModel)
            dsoDMM.Process(ProcessTypes.processFull)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            ' CloseServer runs on every path, including a failed Connect.
            dsoServer.CloseServer()
        End Try
    End Sub
    ''' <summary>
    ''' Runs one prediction query per vendor row and store row pair and stores the predicted days
    ''' between shipments and quantity as a shipment schedule, inserting when IsUpdate is False and
    ''' updating when True. With 3 vendor rows and 5 store rows that is 15 queries and 15 stored
    ''' procedure calls. One ADOMD.NET connection serves the whole run, and any error stops the
    ''' remaining pairs.
    ''' </summary>
    Private Sub PopulateShipmentSchedulesTable(ByVal IsUpdate As Boolean)

        ' Read current purchase history to initialize shipment schedules
        Dim adocmd As AdomdCommand
        Dim adoconn As New AdomdConnection
        Dim adords As AdomdDataReader
        Dim sMDX As String
        Dim sVendors As String
        Dim sItemTypes As String
        Dim dsStores As DataSet
        Dim drStoreVendors, drStore As DataRow
        Dim iVendorID As Short
        Dim iStoreID As Short

        Try

            ' GetStoresAndVendors must return two tables: table 0 with vendor id, vendor name and
            ' item types in columns 0 to 2, and table 1 with store ids in column 0.
            dsStores = SqlHelper.ExecuteDataset(Me.sConn, CommandType.StoredProcedure, "GetStoresAndVendors")
            adoconn.ConnectionString = sASConn
            adoconn.Open()

            For Each drStoreVendors In dsStores.Tables(0).Rows
                iVendorID = CType(drStoreVendors(0), Short)
                ' Single quotes are doubled so the value stays inside the quoted literal of the
                ' query text; a name a'b becomes a''b.
                sVendors = Convert.ToString(drStoreVendors(1)).Replace("'", "''")
                sItemTypes = Convert.ToString(drStoreVendors(2)).Replace("'", "''")
                ' for every store based on string concatenation
                For Each drStore In dsStores.Tables(1).Rows
                    iStoreID = CType(drStore(0), Short)
                    ' A fresh command is built for each pair, but all share the one open
                    ' connection, which is why each reader is closed before the next Execute.
                    adocmd = New AdomdCommand
                    adocmd.Connection = adoconn
                    ' The query is a prediction join: the inner SELECT supplies one case with
                    ' vendor name, store id and product type, the ON clause maps those to the
                    ' model's columns, and Predict returns the model's estimate for each target
                    ' column.
                    sMDX = "SELECT Predict([Days Since Last Shipped]),Predict(Quantity)"
                    sMDX &= " FROM [Analyze Shipments] PREDICTION JOIN "
                    sMDX &= "(SELECT '" & sVendors & "' as VendorName, "
                    sMDX &= Convert.ToString(iStoreID) & " as StoreID, "
                    sMDX &= "'" & sItemTypes & "' as Type) as t "
                    sMDX &= "ON [Analyze Shipments].[Vendor Name] = t.VendorName "
                    sMDX &= "AND [Analyze Shipments].[Store ID] = t.StoreID "
                    sMDX &= "AND [Analyze Shipments].[Product Type] = t.Type "

                    ' Will make af eq pred for each store/vendor combination
                    adocmd.CommandText = sMDX
                    adords = CType(adocmd.Execute, AdomdDataReader)
                    ' Only the first row of the prediction result is used.
                    adords.Read()

                    ' Insert Shipment Schedule for each store/vendor 
                    If Not IsUpdate Then
                        Dim oParams2(3) As SqlParameter
                        oParams2(0) = New SqlParameter("@StoreID", SqlDbType.Int)
                        oParams2(1) = New SqlParameter("@VendorID", SqlDbType.Int)
                        oParams2(2) = New SqlParameter("@Days", SqlDbType.Int)
                        oParams2(3) = New SqlParameter("@Qty", SqlDbType.Int)

                        oParams2(0).Value = iStoreID
                        oParams2(1).Value = iVendorID
                        ' Both predictions are passed as strings into Int parameters and converted
                        ' when the command runs.
                        oParams2(2).Value = Convert.ToString(adords.Item(0))
                        oParams2(3).Value = Convert.ToString(adords.Item(1))
                        Dim iScheduleID As Integer
                        iScheduleID = CType(SqlHelper.ExecuteScalar(Me.sConn, CommandType.StoredProcedure, "InsertShipmentSchedule", oParams2), Integer)
                    Else
                        Dim oParams2(3) As SqlParameter
                        oParams2(0) = New SqlParameter("@StoreID", SqlDbType.Int)
                        oParams2(1) = New SqlParameter("@VendorID", SqlDbType.Int)
                        oParams2(2) = New SqlParameter("@Days", SqlDbType.Int)
                        oParams2(3) = New SqlParameter("@Qty", SqlDbType.Int)

                        oParams2(0).Value = iStoreID
                        oParams2(1).Value = iVendorID
                        oParams2(2).Value = Convert.ToString(adords.Item(0))
                        oParams2(3).Value = Convert.ToString(adords.Item(1))
                        Dim iScheduleID As Integer
                        ' Same parameters as the insert branch; only the stored procedure differs.
                        iScheduleID = CType(SqlHelper.ExecuteScalar(Me.sConn, CommandType.StoredProcedure, "UpdateShipmentSchedule", oParams2), Integer)

                    End If
                    adords.Close()

                Next
            Next
        Catch ex As Exception
            MessageBox.Show("Error encountered:" & ex.Message)
        Finally
            ' Dispose closes the connection even when an error stopped the loop midway.
            adoconn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' For each of stores 1 to 5, creates one order dated three days before dtDate and gives it a
    ''' detail line for every product GetProductIDS returns with empty type and vendor lists. It has
    ''' no error handling of its own, so an exception propagates to its caller.
    ''' </summary>
    Private Sub GenerateInitialOrders(ByVal dtDate As DateTime)

        Dim iProductID As Integer, iStoreID As Short, iOrderID, iOrderDetailID As Integer
        Dim drProducts As SqlDataReader
        For iStoreID = 1 To 5
            Dim oParams1(2) As SqlParameter
            oParams1(0) = New SqlParameter("@ID", SqlDbType.Int)
            oParams1(1) = New SqlParameter("@ProdTypeAdj", SqlDbType.VarChar, 50)
            oParams1(2) = New SqlParameter("@VendorAdj", SqlDbType.VarChar, 50)
            oParams1(0).Value = iStoreID
            oParams1(1).Value = ""
            oParams1(2).Value = ""
            ' The reader is opened before the order is inserted and closed at the end of the
            ' store's pass, whether or not an order was created.
            drProducts = SqlHelper.ExecuteReader(Me.sConn, CommandType.StoredProcedure, "GetProductIDS", oParams1)

            Dim oParams(1) As SqlParameter
            oParams(0) = New SqlParameter("@ID", SqlDbType.Int)
            oParams(1) = New SqlParameter("@Date", SqlDbType.SmallDateTime)
            oParams(0).Value = iStoreID
            oParams(1).Value = dtDate.AddDays(-3)
            iOrderID = CType(SqlHelper.ExecuteScalar(Me.sConn, CommandType.StoredProcedure, "InsertOrder", oParams), Integer)

            If iOrderID > 0 Then
                While drProducts.Read()
                    iProductID = CType(drProducts.GetValue(0), Integer)
                    Dim oParams2(2) As SqlParameter
                    oParams2(0) = New SqlParameter("@ID1", SqlDbType.Int)
                    oParams2(1) = New SqlParameter("@ID2", SqlDbType.Int)
                    oParams2(2) = New SqlParameter("@Qty", SqlDbType.Int)
                    oParams2(0).Value = iOrderID
                    oParams2(1).Value = iProductID
                    ' Every product gets the same fixed quantity of 200.
                    oParams2(2).Value = 200
                    iOrderDetailID = CType(SqlHelper.ExecuteScalar(Me.sConn, CommandType.StoredProcedure, "InsertOrderDetail", oParams2), Integer)
                End While
            End If
            drProducts.Close()
        Next
    End Sub

    ''' <summary>
    ''' Runs synchronously on the UI thread, so the form stays busy until all five stores are done.
    ''' </summary>
    Private Sub cmdGenerate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGenerate.Click
        GeneratePurchases()
    End Sub

    ''' <summary>
    ''' Also synchronous; each 13-day cycle adds model processing and one prediction query per
    ''' vendor and store pair.
    ''' </summary>
    Private Sub cmdSimulate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSimulate.Click
        SimulateDailyProcessing()
    End Sub

    ''' <summary>
    ''' Takes the insert branch, the only shown call that does; the message appears even if
    ''' PopulateShipmentSchedulesTable caught an error and showed it first.
    ''' </summary>
    Private Sub cmdApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdApply.Click
        PopulateShipmentSchedulesTable(False)
        MessageBox.Show("Application of Shipment Schedules is complete")
    End Sub
End Class
