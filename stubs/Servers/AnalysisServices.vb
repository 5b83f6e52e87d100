' Stand-in for Analysis Services: HTTP on 127.0.0.1:80 at /xmla/msxisapi.dll for any host name. It
' holds the mining model "Analyze Shipments" of catalog SavingsMart, a plain stand-in for Microsoft
' Decision Trees that predicts the averages of the purchase history per vendor, store and product
' type. The ADOMD.NET stand-in sends it prediction queries, the DSO stand-in PROCESS requests.

Module AnalysisServices
    Private Const sCatalog As String = "SavingsMart"
    Private Const sModel As String = "Analyze Shipments"
    Private sColumns() As String = {"Days Since Last Shipped", "Quantity"}
    ' Averages of the columns per "vendor|store|type"; the key "" holds those of all cases.
    ' Nothing until the model is processed.
    Private oModel As Dictionary(Of String, Double())

    ''' <summary>
    ''' Answers one request at a time: ?catalog=...&amp;statement=... runs the statement, and a
    ''' request without a statement only shows that the server answers.
    ''' </summary>
    Public Sub Listen()
        Dim oListener As New TcpListener(IPAddress.Loopback, 80)
        oListener.Start()
        Do
            Using oClient As TcpClient = oListener.AcceptTcpClient(), oStream As NetworkStream = oClient.GetStream()
                Dim oReader As New StreamReader(oStream)
                Dim oUri As New Uri("http://localhost" & oReader.ReadLine().Split(" "c)(1))
                While oReader.ReadLine() <> ""
                End While
                Dim sStatus As String = "200 OK"
                Dim sBody As String
                Try
                    If oUri.AbsolutePath <> "/xmla/msxisapi.dll" Then Throw New Exception("Not found: " & oUri.AbsolutePath)
                    sBody = Execute(HttpUtility.ParseQueryString(oUri.Query))
                Catch ex As Exception
                    sStatus = "500 Error"
                    sBody = ex.Message
                End Try
                Dim bBody() As Byte = Encoding.UTF8.GetBytes(sBody)
                Dim bHead() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & sStatus & vbCrLf & "Content-Length: " & bBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                oStream.Write(bHead, 0, bHead.Length)
                oStream.Write(bBody, 0, bBody.Length)
            End Using
        Loop
    End Sub

    ''' <summary>
    ''' Runs PROCESS [model] or a prediction query, and returns its rows, one a line, the values
    ''' separated by tabs. A model never processed is processed at its first query.
    ''' </summary>
    Private Function Execute(ByVal oQuery As NameValueCollection) As String
        Dim sStatement As String = oQuery("statement")
        If sStatement Is Nothing Then Return ""
        If oQuery("catalog") <> sCatalog Then Throw New Exception("The database '" & oQuery("catalog") & "' does not exist.")
        Dim oMatch As Match = Regex.Match(sStatement, "^\s*(PROCESS|SELECT\s+(.*?)\s+FROM)\s*\[([^\]]+)\]", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not oMatch.Success Then Throw New Exception("The statement could not be parsed: " & sStatement)
        If oMatch.Groups(3).Value <> sModel Then Throw New Exception("The mining model '" & oMatch.Groups(3).Value & "' does not exist.")
        If Not oMatch.Groups(2).Success Then
            ProcessModel()
            Return ""
        End If
        If oModel Is Nothing Then ProcessModel()

        Dim oInput As Match = Regex.Match(sStatement, "'((?:[^']|'')*)' as VendorName,\s*(\d+) as StoreID,\s*'((?:[^']|'')*)' as Type", RegexOptions.IgnoreCase)
        Dim dAverages() As Double = Nothing
        If Not oModel.TryGetValue(oInput.Groups(1).Value.Replace("''", "'") & "|" & oInput.Groups(2).Value & "|" & oInput.Groups(3).Value.Replace("''", "'"), dAverages) Then
            dAverages = oModel("")
        End If
        Dim sValues As New List(Of String)
        For Each oColumn As Match In Regex.Matches(oMatch.Groups(2).Value, "Predict\(\[?([^\])]+?)\]?\)", RegexOptions.IgnoreCase)
            Dim iColumn As Integer = Array.IndexOf(sColumns, oColumn.Groups(1).Value)
            If iColumn < 0 Then Throw New Exception("The column '" & oColumn.Groups(1).Value & "' does not exist in the mining model '" & sModel & "'.")
            sValues.Add(Math.Round(dAverages(iColumn)).ToString())
        Next
        Return String.Join(vbTab, sValues)
    End Function

    ''' <summary>
    ''' Trains the model anew from the purchase history cases that have a DaysSinceLastShipped.
    ''' </summary>
    Private Sub ProcessModel()
        oModel = Nothing
        Dim oCases As New Dictionary(Of String, Double())
        Dim dTotals(2) As Double
        Using oConn As New MySqlConnection(SqlServer.sConn)
            oConn.Open()
            Dim oCmd As New MySqlCommand("SELECT VendorName, StoreID, ProductType, SUM(DaysSinceLastShipped), SUM(Quantity), COUNT(*) FROM PurchaseHistory WHERE DaysSinceLastShipped IS NOT NULL GROUP BY VendorName, StoreID, ProductType", oConn)
            oCmd.CommandTimeout = 0
            Using dr As MySqlDataReader = oCmd.ExecuteReader()
                While dr.Read()
                    Dim dSums() As Double = {Convert.ToDouble(dr(3)), Convert.ToDouble(dr(4)), Convert.ToDouble(dr(5))}
                    oCases(dr.GetString(0) & "|" & dr.GetValue(1).ToString() & "|" & dr.GetString(2)) = {dSums(0) / dSums(2), dSums(1) / dSums(2)}
                    For i As Integer = 0 To 2
                        dTotals(i) += dSums(i)
                    Next
                End While
            End Using
        End Using
        If dTotals(2) = 0 Then Throw New Exception("Processing of the mining model '" & sModel & "' failed: it has no cases.")
        oCases("") = {dTotals(0) / dTotals(2), dTotals(1) / dTotals(2)}
        oModel = oCases
    End Sub
End Module
