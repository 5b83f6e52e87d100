Imports System.Reflection
Imports MySqlConnector

''' <summary>
''' Runs the jobs of Form1 by clicking its buttons, against the stand-ins, and checks what they leave
''' in the SavingsMart database.
''' </summary>
Public Class FormTests
    Private sConn As String = "Server=localhost;User ID=sa;Database=SavingsMart;"

    ''' <summary>
    ''' Each test starts on a database with the reference data only.
    ''' </summary>
    Public Sub New()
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

    <Fact>
    Public Sub GeneratePurchasesRecords181DaysForEachStore()
        Assert.Equal({"Purchases for all 5 stores were generated sucessfully"}, Click("cmdGenerate"))
        Assert.Equal(5L * 181, Scalar("SELECT COUNT(DISTINCT StoreID, DATE(PurchaseDate)) FROM Purchase"))
        Assert.Equal(#6/30/2002#, Scalar("SELECT MAX(PurchaseDate) FROM Purchase"))
        Assert.Equal(#1/1/2002#, Scalar("SELECT MIN(PurchaseDate) FROM Purchase"))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM Purchase p WHERE NOT EXISTS (SELECT 1 FROM PurchaseDetail d WHERE d.PurchaseID = p.PurchaseID)"))
    End Sub
End Class
