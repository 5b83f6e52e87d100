' Stand-in for SQL Server. It speaks as much TDS 7.4 as SqlClient needs to call stored procedures,
' on 127.0.0.1:1433, and runs each call as CALL on the MariaDB database SavingsMart. It also starts
' the Analysis Services stand-in (AnalysisServices.vb).

Module SqlServer
    ' The MariaDB database that both stand-ins read and write
    Public sConn As String = "Server=localhost;User ID=sa;Database=SavingsMart;"
    Private Const iPacketSize As Integer = 4096

    Sub Main()
        Dim oThread As New Thread(AddressOf AnalysisServices.Listen)
        oThread.Start()
        Dim oListener As New TcpListener(IPAddress.Loopback, 1433)
        oListener.Start()
        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            oThread = New Thread(Sub() Serve(oClient))
            oThread.IsBackground = True
            oThread.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Answers one client connection: the login, then a stored procedure call per request, until
    ''' the client closes the connection.
    ''' </summary>
    Private Sub Serve(ByVal oClient As TcpClient)
        Using oStream As NetworkStream = oClient.GetStream()
            Dim iType As Byte
            Try
                Dim bRequest() As Byte = ReadMessage(oStream, iType)
                While bRequest IsNot Nothing
                    Dim oOut As New BinaryWriter(New MemoryStream)
                    Select Case iType
                        Case &H12
                            ' PRELOGIN: version 10.50, encryption not supported
                            oOut.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 10, 50, 0, 0, 0, 0, 2})
                        Case &H10
                            ' LOGIN7: any login is accepted
                            WriteEnvChange(oOut, 1, BVarChar("SavingsMart"), BVarChar("master"))
                            WriteEnvChange(oOut, 7, New Byte() {5, 9, 4, &HD0, 0, &H34}, New Byte() {0})
                            WriteEnvChange(oOut, 4, BVarChar(iPacketSize.ToString()), BVarChar(iPacketSize.ToString()))
                            Dim bName() As Byte = BVarChar("SavingsMart")
                            oOut.Write(CByte(&HAD))
                            oOut.Write(CShort(9 + bName.Length))
                            oOut.Write(New Byte() {1, &H74, 0, 0, 4})
                            oOut.Write(bName)
                            oOut.Write(New Byte() {10, 50, 0, 0})
                            WriteDone(oOut, &HFD, 0, 0, 0)
                        Case &H3
                            RunProcedure(bRequest, oOut)
                        Case Else
                            ' Attention: the client cancels, and nothing is running
                            WriteDone(oOut, &HFD, &H20, 0, 0)
                    End Select
                    WriteMessage(oStream, CType(oOut.BaseStream, MemoryStream).ToArray())
                    bRequest = ReadMessage(oStream, iType)
                End While
            Catch ex As IOException
                ' the client has gone
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads one request, which may span several packets. Returns Nothing when the client has
    ''' closed the connection.
    ''' </summary>
    Private Function ReadMessage(ByVal oStream As Stream, ByRef iType As Byte) As Byte()
        Dim oMessage As New MemoryStream
        Dim bHeader(7) As Byte
        Do
            If Not ReadFull(oStream, bHeader) Then Return Nothing
            iType = bHeader(0)
            Dim bData(CInt(bHeader(2)) * 256 + bHeader(3) - 9) As Byte
            If Not ReadFull(oStream, bData) Then Return Nothing
            oMessage.Write(bData, 0, bData.Length)
        Loop Until (bHeader(1) And 1) = 1
        Return oMessage.ToArray()
    End Function

    Private Function ReadFull(ByVal oStream As Stream, ByVal bData() As Byte) As Boolean
        Dim iRead As Integer = 0
        While iRead < bData.Length
            Dim iCount As Integer = oStream.Read(bData, iRead, bData.Length - iRead)
            If iCount = 0 Then Return False
            iRead += iCount
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a response as tabular result packets of at most the packet size.
    ''' </summary>
    Private Sub WriteMessage(ByVal oStream As Stream, ByVal bData() As Byte)
        Dim iOffset As Integer = 0
        Do
            Dim iLength As Integer = Math.Min(iPacketSize - 8, bData.Length - iOffset)
            Dim bPacket(iLength + 7) As Byte
            bPacket(0) = 4
            bPacket(1) = CByte(If(iOffset + iLength = bData.Length, 1, 0))
            bPacket(2) = CByte((iLength + 8) \ 256)
            bPacket(3) = CByte((iLength + 8) Mod 256)
            bPacket(6) = 1
            Array.Copy(bData, iOffset, bPacket, 8, iLength)
            oStream.Write(bPacket, 0, bPacket.Length)
            iOffset += iLength
        Loop While iOffset < bData.Length
    End Sub

    ''' <summary>
    ''' Runs the RPC request's stored procedure on MariaDB with its parameter values, in order, and
    ''' writes each result set, the return status and the end of the call. An error is sent as an
    ''' ERROR token with its message.
    ''' </summary>
    Private Sub RunProcedure(ByVal bRequest() As Byte, ByVal oOut As BinaryWriter)
        Dim oIn As New BinaryReader(New MemoryStream(bRequest))
        oIn.ReadBytes(oIn.ReadInt32() - 4)
        Dim sName As String = Encoding.Unicode.GetString(oIn.ReadBytes(oIn.ReadUInt16() * 2))
        oIn.ReadUInt16()
        Dim oCmd As New MySqlCommand()
        While oIn.BaseStream.Position < bRequest.Length
            ' parameter name and status flags
            oIn.ReadBytes(oIn.ReadByte() * 2 + 1)
            oCmd.Parameters.Add(New MySqlParameter() With {.Value = ReadValue(oIn)})
        End While
        oCmd.CommandText = "CALL `" & sName.Replace("`", "``") & "`(" & String.Join(",", Enumerable.Repeat("?", oCmd.Parameters.Count)) & ")"
        Try
            Using oConn As New MySqlConnection(sConn)
                oConn.Open()
                oCmd.Connection = oConn
                Using dr As MySqlDataReader = oCmd.ExecuteReader()
                    Do
                        If dr.FieldCount > 0 Then WriteResultSet(dr, oOut)
                    Loop While dr.NextResult()
                End Using
            End Using
            oOut.Write(CByte(&H79))
            oOut.Write(0)
            WriteDone(oOut, &HFE, 0, 0, 0)
        Catch ex As Exception
            oOut.Write(CByte(&HAA))
            oOut.Write(CShort(14 + ex.Message.Length * 2))
            oOut.Write(50000)
            oOut.Write(New Byte() {1, 16})
            oOut.Write(CShort(ex.Message.Length))
            oOut.Write(Encoding.Unicode.GetBytes(ex.Message))
            ' no server or procedure name, line 0
            oOut.Write(New Byte() {0, 0, 0, 0, 0, 0})
            WriteDone(oOut, &HFE, 2, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a parameter's type and value as SqlClient sends them: varchar and nvarchar, and the
    ''' nullable int, float and datetime types. Null values become DBNull.
    ''' </summary>
    Private Function ReadValue(ByVal oIn As BinaryReader) As Object
        Dim iType As Byte = oIn.ReadByte()
        If iType = &HA7 Or iType = &HE7 Then
            ' maximum length and collation
            oIn.ReadBytes(7)
            Dim iLength As Integer = oIn.ReadUInt16()
            If iLength = &HFFFF Then Return DBNull.Value
            Dim bText() As Byte = oIn.ReadBytes(iLength)
            Return If(iType = &HE7, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(bText)
        End If
        oIn.ReadByte()
        Select Case oIn.ReadByte()
            Case 0
                Return DBNull.Value
            Case 1
                Return oIn.ReadByte()
            Case 2
                Return oIn.ReadInt16()
            Case 4
                If iType = &H6D Then Return oIn.ReadSingle()
                If iType = &H6F Then Return #1/1/1900#.AddDays(oIn.ReadUInt16()).AddMinutes(oIn.ReadUInt16())
                Return oIn.ReadInt32()
            Case Else
                If iType = &H6D Then Return oIn.ReadDouble()
                If iType = &H6F Then Return #1/1/1900#.AddDays(oIn.ReadInt32()).AddSeconds(oIn.ReadInt32() / 300)
                Return oIn.ReadInt64()
        End Select
    End Function

    ''' <summary>
    ''' Writes the reader's columns and rows: strings as nvarchar, dates as datetime, fractional
    ''' numbers as float and all others as bigint.
    ''' </summary>
    Private Sub WriteResultSet(ByVal dr As MySqlDataReader, ByVal oOut As BinaryWriter)
        Dim oTypes(dr.FieldCount - 1) As TypeCode
        oOut.Write(CByte(&H81))
        oOut.Write(CShort(dr.FieldCount))
        For i As Integer = 0 To dr.FieldCount - 1
            oTypes(i) = Type.GetTypeCode(dr.GetFieldType(i))
            ' user type, nullable
            oOut.Write(0)
            oOut.Write(CShort(1))
            Select Case oTypes(i)
                Case TypeCode.String
                    oOut.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
                Case TypeCode.DateTime
                    oOut.Write(New Byte() {&H6F, 8})
                Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal
                    oOut.Write(New Byte() {&H6D, 8})
                Case Else
                    oOut.Write(New Byte() {&H26, 8})
            End Select
            oOut.Write(BVarChar(dr.GetName(i)))
        Next
        Dim iRows As Long = 0
        While dr.Read()
            iRows += 1
            oOut.Write(CByte(&HD1))
            For i As Integer = 0 To dr.FieldCount - 1
                If dr.IsDBNull(i) Then
                    oOut.Write(If(oTypes(i) = TypeCode.String, New Byte() {&HFF, &HFF}, New Byte() {0}))
                ElseIf oTypes(i) = TypeCode.String Then
                    Dim bText() As Byte = Encoding.Unicode.GetBytes(dr.GetString(i))
                    oOut.Write(CShort(bText.Length))
                    oOut.Write(bText)
                ElseIf oTypes(i) = TypeCode.DateTime Then
                    Dim oSince As TimeSpan = dr.GetDateTime(i) - #1/1/1900#
                    oOut.Write(CByte(8))
                    oOut.Write(oSince.Days)
                    oOut.Write(CInt((oSince.Ticks Mod TimeSpan.TicksPerDay) * 300 \ TimeSpan.TicksPerSecond))
                ElseIf oTypes(i) = TypeCode.Double Or oTypes(i) = TypeCode.Single Or oTypes(i) = TypeCode.Decimal Then
                    oOut.Write(CByte(8))
                    oOut.Write(Convert.ToDouble(dr.GetValue(i)))
                Else
                    oOut.Write(CByte(8))
                    oOut.Write(Convert.ToInt64(dr.GetValue(i)))
                End If
            Next
        End While
        WriteDone(oOut, &HFF, &H11, &HC1, iRows)
    End Sub

    Private Sub WriteEnvChange(ByVal oOut As BinaryWriter, ByVal iType As Byte, ByVal bNew() As Byte, ByVal bOld() As Byte)
        oOut.Write(CByte(&HE3))
        oOut.Write(CShort(1 + bNew.Length + bOld.Length))
        oOut.Write(iType)
        oOut.Write(bNew)
        oOut.Write(bOld)
    End Sub

    Private Sub WriteDone(ByVal oOut As BinaryWriter, ByVal iToken As Byte, ByVal iStatus As Short, ByVal iCommand As Short, ByVal iRows As Long)
        oOut.Write(iToken)
        oOut.Write(iStatus)
        oOut.Write(iCommand)
        oOut.Write(iRows)
    End Sub

    ''' <summary>
    ''' A string with its length in characters as one byte before it.
    ''' </summary>
    Private Function BVarChar(ByVal sText As String) As Byte()
        Dim bText() As Byte = Encoding.Unicode.GetBytes(sText)
        Dim bValue(bText.Length) As Byte
        bValue(0) = CByte(sText.Length)
        bText.CopyTo(bValue, 1)
        Return bValue
    End Function
End Module
