' GoPlusDogane: the maker's customs (Dogane) exchange library, not to be had; written here with
' only the members the service calls (GoPlusServiceDogane.DoganeSync).
Namespace Global.GoPlusDogane

    Public Class GoPlusDogane

        ''' <summary>Prova = the test environment ("P"), Produzione = the real one ("R").</summary>
        Public Enum eAmbiente
            Prova
            Produzione
        End Enum

        Private m_Azienda As String
        Private m_ConnectionString As String

        Public Property Ambiente As eAmbiente = eAmbiente.Prova

        ''' <summary>Azienda: company code of Plus.Aziende; ConnectionString: the server, without Database=.</summary>
        Public Sub New(ByVal Azienda As String, ByVal ConnectionString As String)
            m_Azienda = Azienda
            m_ConnectionString = ConnectionString
        End Sub

        ''' <summary>Sends the files waiting for this environment. True = failed, the text in Errore.</summary>
        Public Function InviaFilesWs(ByRef Errore As String) As Boolean
            Return Esegui("InviaFilesWs", Errore)
        End Function

        ''' <summary>Loads the outcomes the customs service holds for the files sent. True = failed.</summary>
        Public Function CaricaFilesWs(ByRef Errore As String) As Boolean
            Return Esegui("CaricaFilesWs", Errore)
        End Function

        ''' <summary>Loads the EMCS files the customs service holds for the company. True = failed.</summary>
        Public Function CaricaFilesEmcs(ByRef Errore As String) As Boolean
            Return Esegui("CaricaFilesEmcs", Errore)
        End Function

        ''' <summary>
        ''' One exchange with the customs web services of the current Ambiente. The exchange itself
        ''' (with the customs stand-in) is not written yet: nothing is sent or loaded.
        ''' </summary>
        Private Function Esegui(ByVal Operazione As String, ByRef Errore As String) As Boolean
            Errore = ""
            Return False
        End Function
    End Class

End Namespace
