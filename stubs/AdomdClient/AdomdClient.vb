' Stand-in for ADOMD.NET, with the members that LoadSampleData calls. A command is sent with the
' connection's catalog to the Analysis Services stand-in named by the connection string's Data
' Source, which answers its rows, one a line, the values separated by tabs.

Namespace Microsoft.AnalysisServices.AdomdClient

    Public Class AdomdConnection
        Implements IDisposable

        Public Property ConnectionString As String
        Private sServer, sCatalog As String

        ''' <summary>
        ''' Reads the server and catalog from the connection string and fails when the server does
        ''' not answer.
        ''' </summary>
        Public Sub Open()
            Dim oBuilder As New DbConnectionStringBuilder()
            oBuilder.ConnectionString = ConnectionString
            sServer = Convert.ToString(oBuilder("Data Source")).Trim()
            sCatalog = Convert.ToString(oBuilder("Initial Catalog"))
            Send("")
        End Sub

        ''' <summary>
        ''' Sends the statement and returns the server's answer. What the server refuses becomes an
        ''' exception with the server's message.
        ''' </summary>
        Friend Function Send(ByVal sStatement As String) As String
            If sStatement <> "" Then sStatement = "?catalog=" & Uri.EscapeDataString(sCatalog) & "&statement=" & Uri.EscapeDataString(sStatement)
            Try
                Using oWeb As New WebClient()
                    Return oWeb.DownloadString(sServer & sStatement)
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                Throw New Exception(New StreamReader(ex.Response.GetResponseStream()).ReadToEnd())
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class AdomdCommand
        Public Property Connection As AdomdConnection
        Public Property CommandText As String

        Public Function Execute() As Object
            Return New AdomdDataReader(Connection.Send(CommandText))
        End Function
    End Class

    Public Class AdomdDataReader
        Private sRows() As String
        Private iRow As Integer = -1

        Friend Sub New(ByVal sText As String)
            sRows = sText.Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Sub

        Public Function Read() As Boolean
            iRow += 1
            Return iRow < sRows.Length
        End Function

        Default Public ReadOnly Property Item(ByVal iIndex As Integer) As Object
            Get
                Return sRows(iRow).Split(ControlChars.Tab)(iIndex)
            End Get
        End Property

        Public Sub Close()
        End Sub
    End Class
End Namespace
