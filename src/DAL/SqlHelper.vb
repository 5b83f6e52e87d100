Namespace DAL
    ''' <summary>
    ''' Data access for the SavingsMart database. Each call opens its own connection and runs one
    ''' command with the parameters given.
    ''' </summary>
    Public Class SqlHelper

        Private Shared Function CreateCommand(ByVal oConn As SqlConnection, ByVal oType As CommandType, ByVal sText As String, ByVal oParams() As SqlParameter) As SqlCommand
            Dim oCmd As New SqlCommand(sText, oConn)
            oCmd.CommandType = oType
            oCmd.Parameters.AddRange(oParams)
            oConn.Open()
            Return oCmd
        End Function

        ''' <summary>
        ''' Runs the command and returns its reader. Closing the reader closes the connection.
        ''' </summary>
        Public Shared Function ExecuteReader(ByVal sConn As String, ByVal oType As CommandType, ByVal sText As String, ByVal ParamArray oParams() As SqlParameter) As SqlDataReader
            Return CreateCommand(New SqlConnection(sConn), oType, sText, oParams).ExecuteReader(CommandBehavior.CloseConnection)
        End Function

        Public Shared Function ExecuteScalar(ByVal sConn As String, ByVal oType As CommandType, ByVal sText As String, ByVal ParamArray oParams() As SqlParameter) As Object
            Using oConn As New SqlConnection(sConn)
                Return CreateCommand(oConn, oType, sText, oParams).ExecuteScalar()
            End Using
        End Function

        Public Shared Function ExecuteNonQuery(ByVal sConn As String, ByVal oType As CommandType, ByVal sText As String, ByVal ParamArray oParams() As SqlParameter) As Integer
            Using oConn As New SqlConnection(sConn)
                Return CreateCommand(oConn, oType, sText, oParams).ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Runs the command and returns every result set as a table of the DataSet.
        ''' </summary>
        Public Shared Function ExecuteDataset(ByVal sConn As String, ByVal oType As CommandType, ByVal sText As String, ByVal ParamArray oParams() As SqlParameter) As DataSet
            Using oConn As New SqlConnection(sConn)
                Dim ds As New DataSet
                Dim oAdapter As New SqlDataAdapter(CreateCommand(oConn, oType, sText, oParams))
                oAdapter.Fill(ds)
                Return ds
            End Using
        End Function
    End Class
End Namespace
