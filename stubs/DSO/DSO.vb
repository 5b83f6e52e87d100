' Stand-in for DSO (Decision Support Objects), with the members that LoadSampleData calls. Processing
' a mining model sends PROCESS [model], through the ADOMD.NET stand-in, to the Analysis Services
' stand-in at http://<server>/xmla/msxisapi.dll, which trains it again from the current purchase
' history.
Namespace DSO

    Public Enum ProcessTypes
        processFull = 1
    End Enum

    Public Class Server
        Private sServer As String

        Public Sub Connect(ByVal sName As String)
            sServer = sName
        End Sub

        Public ReadOnly Property MDStores(ByVal sName As String) As MDStore
            Get
                Return New MDStore("Data Source=http://" & sServer & "/xmla/msxisapi.dll;Initial Catalog=" & sName)
            End Get
        End Property

        Public Sub CloseServer()
        End Sub
    End Class

    Public Class MDStore
        Private sConn As String

        Friend Sub New(ByVal sConnection As String)
            sConn = sConnection
        End Sub

        Public ReadOnly Property MiningModels(ByVal sName As String) As MiningModel
            Get
                Return New MiningModel(sConn, sName)
            End Get
        End Property
    End Class

    Public Class MiningModel
        Private sConn, sModel As String

        Friend Sub New(ByVal sConnection As String, ByVal sName As String)
            sConn = sConnection
            sModel = sName
        End Sub

        ''' <summary>
        ''' Has the server process the model. An unknown database or model is refused with the
        ''' server's message.
        ''' </summary>
        Public Sub Process(ByVal iType As ProcessTypes)
            Using adoconn As New AdomdConnection
                adoconn.ConnectionString = sConn
                adoconn.Open()
                Dim adocmd As New AdomdCommand
                adocmd.Connection = adoconn
                adocmd.CommandText = "PROCESS [" & sModel & "]"
                adocmd.Execute()
            End Using
        End Sub
    End Class
End Namespace
