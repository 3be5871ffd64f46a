''' <summary>
''' One company of the ERP: its data, the database it lives in, the shared settings each part
''' passes in, and the last-run times the service keeps for its periodic jobs.
''' </summary>
Public Class GoAzienda
    Public Property Azienda As String
    Public Property RagSoc As String
    Public Property Iso As String
    Public Property PartitaIva As String
    Public Property CodFiscale As String
    Public Property NomeDb As String
    Public Property DirProgrammi As String
    Public Property ConnectionString As String
    Public Property CommandTimeout As Short
    Public Property Debug As Boolean
    ' Ultima esecuzione dei job periodici del servizio
    Public Property FatSdiTxTime As DateTime
    ''' <summary>
    ''' DateTime properties start at DateTime.MinValue, so a job that has never run reads as
    ''' MinValue until its time is first set.
    ''' </summary>
    Public Property FatSdiRxTime As DateTime
    Public Property FatSdiDbTime As DateTime
    Public Property ReWiDeTime As DateTime
    Public Property DoganeTime As DateTime
    Public Property ImpDaaTime As DateTime
    Public Property ImpScrignoTime As DateTime
    Public Property DocImpiantiTime As DateTime
    Public Property PManagerTime As DateTime
    Public Property TranciatiTime As DateTime
    Public Property StefTime As DateTime
    Public Property ProdGuTime As DateTime
    ' per macchina (JTab)
    Public Property MacchinaOpeDrv01Time As New Dictionary(Of String, DateTime)
    ''' <summary>
    ''' Each of these dictionaries is created empty with the instance, so callers can add or look up
    ''' keys without a null check, and every company keeps its own set.
    ''' </summary>
    Public Property MacchinaOpeDrv02Time As New Dictionary(Of String, DateTime)
    Public Property MacchinaOpeDrv04Time As New Dictionary(Of String, DateTime)
    Public Property MacchinaOpeDrv05Time As New Dictionary(Of String, DateTime)
    Public Property MacchinaOpeDrv06Time As New Dictionary(Of String, DateTime)
    Public Property ImpAllegatiTime As New Dictionary(Of String, DateTime)

    ''' <summary>
    ''' Only the ten identity and connection values are set here; all last-run times keep their
    ''' defaults.
    ''' </summary>
    Public Sub New(Azienda As String, RagSoc As String, Iso As String, PartitaIva As String, CodFiscale As String, NomeDb As String,
                   DirProgrammi As String, ConnectionString As String, CommandTimeout As Short, Debug As Boolean)
        Me.Azienda = Azienda
        Me.RagSoc = RagSoc
        Me.Iso = Iso
        Me.PartitaIva = PartitaIva
        Me.CodFiscale = CodFiscale
        Me.NomeDb = NomeDb
        Me.DirProgrammi = DirProgrammi
        Me.ConnectionString = ConnectionString
        Me.CommandTimeout = CommandTimeout
        Me.Debug = Debug
    End Sub

    ''' <summary>
    ''' Computed on each read, so later changes to ConnectionString or NomeDb show up at once.
    ''' "Database=" is appended as is, so ConnectionString should end with a semicolon: "Server=s;"
    ''' with NomeDb "X" gives "Server=s;Database=X;".
    ''' </summary>
    Public ReadOnly Property ConnectionStringAzienda As String
        Get
            Return ConnectionString & "Database=" & NomeDb & ";"
        End Get
    End Property
End Class
