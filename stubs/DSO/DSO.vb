' Stand-in for DSO (Decision Support Objects), with the members that LoadSampleData calls. Processing
' a mining model asks the Analysis Services stand-in at http://<server>/xmla/msxisapi.dll to train
' it again from the current purchase history.
Namespace DSO

    Public Enum ProcessTypes
        processFull = 1
    End Enum

    Public Class Server
        Friend sUrl As String

        Public Sub Connect(ByVal sServer As String)
            sUrl = "http://" & sServer & "/xmla/msxisapi.dll"
        End Sub

        Public ReadOnly Property MDStores(ByVal sName As String) As MDStore
            Get
                Return New MDStore(sUrl, sName)
            End Get
        End Property

        Public Sub CloseServer()
        End Sub
    End Class

    Public Class MDStore
        Private sUrl, sDatabase As String

        Friend Sub New(ByVal sServerUrl As String, ByVal sName As String)
            sUrl = sServerUrl
            sDatabase = sName
        End Sub

        Public ReadOnly Property MiningModels(ByVal sName As String) As MiningModel
            Get
                Return New MiningModel(sUrl & "?catalog=" & Uri.EscapeDataString(sDatabase) & "&statement=" & Uri.EscapeDataString("PROCESS [" & sName & "]"))
            End Get
        End Property
    End Class

    Public Class MiningModel
        Private sProcessUrl As String

        Friend Sub New(ByVal sUrl As String)
            sProcessUrl = sUrl
        End Sub

        ''' <summary>
        ''' Has the server process the model. An unknown database or model is refused with the
        ''' server's message.
        ''' </summary>
        Public Sub Process(ByVal iType As ProcessTypes)
            Try
                Using oWeb As New WebClient()
                    oWeb.DownloadString(sProcessUrl)
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                Throw New Exception(New StreamReader(ex.Response.GetResponseStream()).ReadToEnd())
            End Try
        End Sub
    End Class
End Namespace
