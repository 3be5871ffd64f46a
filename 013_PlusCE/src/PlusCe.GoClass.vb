Imports System.Data.SqlClient

Partial Public Class GoPlusCe

    ''' <summary>
    ''' One item lookup via sp_WinCe_RicercaArticolo. Set the context and key properties, call
    ''' Ricerca, then read the results. Inputs keep their values between calls, so reusing the
    ''' object for a new scan carries over any key not set again. Each Ricerca overwrites every
    ''' result field.
    ''' </summary>
    Public Class GoArticoloCE
        ''' <summary>
        ''' Shared session object. Ricerca takes its Connection and ExecuteNonQuery from it, and the
        ''' two message functions use its MsgBoxErr and DScadenzaLottoToText. It must refer to a
        ''' live GoPlusCe before any of those members run, or the first access to it throws
        ''' NullReferenceException.
        ''' </summary>
        Private m_PlusCE As GoPlusCe
        Private m_HostId As String = ""
        Private m_AppId As Integer = 0
        ''' <summary>
        ''' Barcode search is on by default here, while GoLottoCE starts with it off.
        ''' </summary>
        Private m_RicercaBarCode As Boolean = True
        Private m_DocId As Integer
        Private m_DocRifId As Integer = 0
        ''' <summary>
        ''' Sent as VarChar(4), so the parameter size cuts a longer value. For example, a
        ''' five-character causal code ABCDE reaches the procedure as ABCD.
        ''' </summary>
        Private m_JCauMaga As String = ""
        ''' <summary>
        ''' Depot used as a search key and sent as VarChar(4). It is distinct from m_JDep, which
        ''' holds the depot the procedure returns.
        ''' </summary>
        Private m_JDepKey As String = ""
        Private m_DEsi As Integer = 0
        ''' <summary>
        ''' Sent as VarChar(3). A longer currency code loses every character after the third.
        ''' </summary>
        Private m_JValuta As String = ""
        ''' <summary>
        ''' Sent as Char(1). An empty string reaches the server as one space, and only the first
        ''' character of a longer value is kept.
        ''' </summary>
        Private m_TpConto As String = ""
        Private m_JConto As Integer = 0
        ''' <summary>
        ''' Declared as String but initialized with the number 0, so it starts as the text "0"
        ''' rather than "". It is sent as Char(1).
        ''' </summary>
        Private m_TpContoDest As String = 0
        Private m_JContoDest As Integer = 0
        ''' <summary>
        ''' Sent as VarChar(4), with the same truncation rule as JCauMaga.
        ''' </summary>
        Private m_JListino As String = ""
        Private m_DPrezzo As Integer = 0
        ''' <summary>
        ''' Sent as VarChar(4), while the matching output m_IdBarCode comes back in the same width.
        ''' </summary>
        Private m_IdBarCodeKey As String = ""
        ''' <summary>
        ''' The integer keys CaIdKey, VarIdKey and UmIdKey are sent side by side with the text key
        ''' CaKey. Each keeps its last value, so an unused key must be set back to 0 by the caller.
        ''' </summary>
        Private m_CaIdKey As Integer = 0
        Private m_VarIdKey As Integer = 0
        Private m_UmIdKey As Integer = 0
        ''' <summary>
        ''' Must not be Nothing. Ricerca calls Replace on it, so if CaKey is set to Nothing, the
        ''' next Ricerca throws before the procedure is called.
        ''' </summary>
        Private m_CaKey As String = ""
        ''' <summary>
        ''' Sent with the width of m_MaxCacheItems. A value longer than that width is cut by the
        ''' parameter size.
        ''' </summary>
        Private m_YLottoKey As String = ""
        Private m_DScadenzaKey As Integer = 0
        ''' <summary>
        ''' From here on, every field is filled only by Ricerca. Until the first call, each one
        ''' holds its default, so CaId reads 0 and MsgBoxArticolo reports that the item was not
        ''' found.
        ''' </summary>
        Private m_CompleteRead As Boolean = False
        Private m_BarCodeType As Short = 0
        Private m_IdBarCode As String = ""
        Private m_CaBarCode As String = ""
        Private m_UmBarCode As String = ""
        Private m_YLottoBarCode As String = ""
        ''' <summary>
        ''' Expiry taken from the scanned code. MsgBoxLotto formats it with lot type E and, when the
        ''' operator answers Yes, copies it into m_DScadenza.
        ''' </summary>
        Private m_DScadenzaBarCode As Integer = 0
        Private m_QtCartoneBarCode As Integer = 0
        Private m_PesoNettoBarCode As Decimal = 0
        Private m_RigaRifId As Integer = 0
        Private m_DScadenzaRif As Integer = 0
        Private m_JDep As String = ""
        ''' <summary>
        ''' Zero here is the only not-found signal, and MsgBoxArticolo tests it.
        ''' </summary>
        Private m_CaId As Integer = 0
        Private m_VarId As Integer = 0
        Private m_UmId As Integer = 0
        Private m_Ca As String = ""
        Private m_DesArt As String = ""
        Private m_JUbiArt As String = ""
        Private m_WmsUdc As String = ""
        Private m_WmsPos As String = ""
        Private m_ScortaMin As Decimal = 0
        Private m_ScortaMax As Decimal = 0
        Private m_ScortaSic As Decimal = 0
        ''' <summary>
        ''' Lot check result that MsgBoxLotto reads. Values 1 and 2 open a dialog and any other
        ''' value passes silently. Nothing in this class resets it between the dialog and the next
        ''' Ricerca.
        ''' </summary>
        Private m_ErrLotto As Short = 0
        ''' <summary>
        ''' Comes back as Char(1). MsgBoxLotto uses it both to pick the dialog label and as the
        ''' format code for the system expiry date.
        ''' </summary>
        Private m_TpLotto As String = ""
        Private m_YLotto As String = ""
        ''' <summary>
        ''' Apart from the two prices, this is the only result that changes outside Ricerca, because
        ''' MsgBoxLotto can replace it with m_DScadenzaBarCode.
        ''' </summary>
        Private m_DScadenza As Integer = 0
        Private m_Um As String = ""
        Private m_Qt As Decimal = 0
        Private m_QtRif As Decimal = 0
        Private m_QtEsi As Decimal = 0
        Private m_QtRil As Decimal = 0
        Private m_QtCartone As Decimal = 0
        Private m_QtCartoneAcq As Decimal = 0
        Private m_QtCartoneVen As Decimal = 0
        Private m_DCheckEsi As Integer = 0
        Private m_TpPrezzo As String = ""
        ''' <summary>
        ''' One of the two results that callers can also write. See PzNetto.
        ''' </summary>
        Private m_PzNetto As Decimal = 0
        Private m_PzOfferta As Decimal = 0
        Private m_JImballoPck As String = ""
        Private m_PesoLordo As Decimal = 0
        Private m_PesoNetto As Decimal = 0
        Private m_QtMul As Decimal = 0
        Private m_GgPreScadenza As Short = 0
        Private m_GgPreScadenzaCar As Short = 0

        ''' <summary>
        ''' Every query runs through this session's shared connection and retry logic.
        ''' </summary>
        Sub New(ByRef PlusCE As GoPlusCe)
            ' Only the reference is stored. No connection is opened or checked here. ByRef would
            ' let this code reassign the caller's variable, but it only copies the reference.
            m_PlusCE = PlusCE
        End Sub

        ''' <summary>
        ''' Replaces the session used by later Ricerca and message calls. Because there is no
        ''' getter, the session in use cannot be read back from this object.
        ''' </summary>
        WriteOnly Property PlusCE() As GoPlusCe
            Set(ByVal Value As GoPlusCe)
                m_PlusCE = Value
            End Set
        End Property

        ''' <summary>
        ''' Ricerca never clears it, so one assignment serves every later lookup made with this
        ''' object.
        ''' </summary>
        WriteOnly Property HostId() As String
            Set(ByVal Value As String)
                m_HostId = Value
            End Set
        End Property

        ''' <summary>
        ''' Ricerca never clears it, like HostId.
        ''' </summary>
        WriteOnly Property AppId() As Integer
            Set(ByVal Value As Integer)
                m_AppId = Value
            End Set
        End Property

        ''' <summary>
        ''' Because the default is True in this class, a caller that wants a lookup by item keys
        ''' without barcode search must set False explicitly. That False then stays for every later
        ''' Ricerca.
        ''' </summary>
        WriteOnly Property RicercaBarCode() As Boolean
            Set(ByVal Value As Boolean)
                m_RicercaBarCode = Value
            End Set
        End Property

        ''' <summary>
        ''' Ricerca never clears it, so a reference document set for one scan is still sent on the
        ''' next scan unless the caller sets it to 0.
        ''' </summary>
        WriteOnly Property DocRifId() As Integer
            Set(ByVal Value As Integer)
                m_DocRifId = Value
            End Set
        End Property

        ''' <summary>
        ''' The stored value keeps its full length here. Truncation to 4 characters happens only in
        ''' the parameter.
        ''' </summary>
        WriteOnly Property JCauMaga() As String
            Set(ByVal Value As String)
                m_JCauMaga = Value
            End Set
        End Property

        ''' <summary>
        ''' Ricerca never clears it, like the other keys.
        ''' </summary>
        WriteOnly Property IdBarCodeKey() As String
            Set(ByVal Value As String)
                m_IdBarCodeKey = Value
            End Set
        End Property

        WriteOnly Property JDepKey() As String
            Set(ByVal Value As String)
                m_JDepKey = Value
            End Set
        End Property

        WriteOnly Property DEsi() As Integer
            Set(ByVal Value As Integer)
                m_DEsi = Value
            End Set
        End Property

        WriteOnly Property JValuta() As String
            Set(ByVal Value As String)
                m_JValuta = Value
            End Set
        End Property

        WriteOnly Property TpConto() As String
            Set(ByVal Value As String)
                m_TpConto = Value
            End Set
        End Property

        WriteOnly Property JConto() As Integer
            Set(ByVal Value As Integer)
                m_JConto = Value
            End Set
        End Property

        ''' <summary>
        ''' Setting it replaces the initial "0". Only its first character reaches the procedure.
        ''' </summary>
        WriteOnly Property TpContoDest() As String
            Set(ByVal Value As String)
                m_TpContoDest = Value
            End Set
        End Property

        WriteOnly Property JContoDest() As Integer
            Set(ByVal Value As Integer)
                m_JContoDest = Value
            End Set
        End Property

        WriteOnly Property JListino() As String
            Set(ByVal Value As String)
                m_JListino = Value
            End Set
        End Property

        WriteOnly Property DPrezzo() As Integer
            Set(ByVal Value As Integer)
                m_DPrezzo = Value
            End Set
        End Property

        ''' <summary>
        ''' Example of a carried-over key: after a lookup with CaIdKey 15, a new lookup that sets
        ''' only CaKey still sends CaIdKey 15, unless the caller first sets CaIdKey back to 0.
        ''' </summary>
        WriteOnly Property CaIdKey() As Integer
            Set(ByVal Value As Integer)
                m_CaIdKey = Value
            End Set
        End Property

        WriteOnly Property VarIdKey() As Integer
            Set(ByVal Value As Integer)
                m_VarIdKey = Value
            End Set
        End Property

        WriteOnly Property UmIdKey() As Integer
            Set(ByVal Value As Integer)
                m_UmIdKey = Value
            End Set
        End Property

        ''' <summary>
        ''' The stored value keeps its spaces. They are turned into "~" only in the parameter value
        ''' built by Ricerca.
        ''' </summary>
        WriteOnly Property CaKey() As String
            Set(ByVal Value As String)
                m_CaKey = Value
            End Set
        End Property

        WriteOnly Property YLottoKey() As String
            Set(ByVal Value As String)
                m_YLottoKey = Value
            End Set
        End Property

        WriteOnly Property DScadenzaKey() As Integer
            Set(ByVal Value As Integer)
                m_DScadenzaKey = Value
            End Set
        End Property

        ReadOnly Property CompleteRead() As Boolean
            Get
                Return m_CompleteRead
            End Get
        End Property

        ReadOnly Property BarCodeType() As Short
            Get
                Return m_BarCodeType
            End Get
        End Property

        ReadOnly Property IdBarCode() As String
            Get
                Return m_IdBarCode
            End Get
        End Property

        ReadOnly Property CaBarCode() As String
            Get
                Return m_CaBarCode
            End Get
        End Property

        ReadOnly Property UmBarCode() As String
            Get
                Return m_UmBarCode
            End Get
        End Property

        ReadOnly Property YLottoBarCode() As String
            Get
                Return m_YLottoBarCode
            End Get
        End Property

        ''' <summary>
        ''' The date that MsgBoxLotto shows as the detected date, formatted with lot type E.
        ''' </summary>
        ReadOnly Property DScadenzaBarCode() As Integer
            Get
                Return m_DScadenzaBarCode
            End Get
        End Property

        ReadOnly Property QtCartoneBarCode() As Integer
            Get
                Return m_QtCartoneBarCode
            End Get
        End Property

        ReadOnly Property PesoNettoBarCode() As Decimal
            Get
                Return m_PesoNettoBarCode
            End Get
        End Property

        ReadOnly Property RigaRifId() As Integer
            Get
                Return m_RigaRifId
            End Get
        End Property

        ReadOnly Property DScadenzaRif() As Integer
            Get
                Return m_DScadenzaRif
            End Get
        End Property

        ReadOnly Property JDep() As String
            Get
                Return m_JDep
            End Get
        End Property

        ''' <summary>
        ''' Zero after a Ricerca means no item was found. It has the same name and Int type as the
        ''' CaId input of GoListinoCE and GoLottoCE.
        ''' </summary>
        ReadOnly Property CaId() As Integer
            Get
                Return m_CaId
            End Get
        End Property

        ReadOnly Property VarId() As Integer
            Get
                Return m_VarId
            End Get
        End Property

        ReadOnly Property UmId() As Integer
            Get
                Return m_UmId
            End Get
        End Property

        ReadOnly Property Ca() As String
            Get
                Return m_Ca
            End Get
        End Property

        ReadOnly Property DesArt() As String
            Get
                Return m_DesArt
            End Get
        End Property

        ReadOnly Property JUbiArt() As String
            Get
                Return m_JUbiArt
            End Get
        End Property

        ReadOnly Property WmsUdc() As String
            Get
                Return m_WmsUdc
            End Get
        End Property

        ReadOnly Property WmsPos() As String
            Get
                Return m_WmsPos
            End Get
        End Property

        ReadOnly Property ScortaMin() As Decimal
            Get
                Return m_ScortaMin
            End Get
        End Property

        ReadOnly Property ScortaMax() As Decimal
            Get
                Return m_ScortaMax
            End Get
        End Property

        ReadOnly Property ScortaSic() As Decimal
            Get
                Return m_ScortaSic
            End Get
        End Property

        ''' <summary>
        ''' Read after Ricerca. It keeps its value across MsgBoxLotto, which only reads it.
        ''' </summary>
        ReadOnly Property ErrLotto() As Short
            Get
                Return m_ErrLotto
            End Get
        End Property

        ''' <summary>
        ''' Comes from a Char(1) output, so an empty server value would read as one space and match
        ''' no label in MsgBoxLotto.
        ''' </summary>
        ReadOnly Property TpLotto() As String
            Get
                Return m_TpLotto
            End Get
        End Property

        ReadOnly Property YLotto() As String
            Get
                Return m_YLotto
            End Get
        End Property

        ''' <summary>
        ''' Holds the server expiry after Ricerca, unless MsgBoxLotto has since accepted the scanned
        ''' expiry in its place.
        ''' </summary>
        ReadOnly Property DScadenza() As Integer
            Get
                Return m_DScadenza
            End Get
        End Property

        ReadOnly Property Um() As String
            Get
                Return m_Um
            End Get
        End Property

        ReadOnly Property Qt() As Decimal
            Get
                Return m_Qt
            End Get
        End Property

        ReadOnly Property QtRif() As Decimal
            Get
                Return m_QtRif
            End Get
        End Property

        ReadOnly Property QtEsi() As Decimal
            Get
                Return m_QtEsi
            End Get
        End Property

        ReadOnly Property QtRil() As Decimal
            Get
                Return m_QtRil
            End Get
        End Property

        ReadOnly Property QtCartone() As Decimal
            Get
                Return m_QtCartone
            End Get
        End Property

        ReadOnly Property QtCartoneAcq() As Decimal
            Get
                Return m_QtCartoneAcq
            End Get
        End Property

        ReadOnly Property QtCartoneVen() As Decimal
            Get
                Return m_QtCartoneVen
            End Get
        End Property

        ReadOnly Property DCheckEsi() As Integer
            Get
                Return m_DCheckEsi
            End Get
        End Property

        ReadOnly Property TpPrezzo() As String
            Get
                Return m_TpPrezzo
            End Get
        End Property

        ''' <summary>
        ''' Writable so the caller can change the prices after a lookup. The next Ricerca overwrites
        ''' them with the server values.
        ''' </summary>
        Property PzNetto() As Decimal
            Get
                Return m_PzNetto
            End Get
            Set(ByVal Value As Decimal)
                ' The setter does no range check, so zero or negative prices are kept as given
                ' until the next Ricerca.
                m_PzNetto = Value
            End Set
        End Property

        Property PzOfferta() As Decimal
            Get
                Return m_PzOfferta
            End Get
            Set(ByVal Value As Decimal)
                m_PzOfferta = Value
            End Set
        End Property

        ReadOnly Property JImballoPck() As String
            Get
                Return m_JImballoPck
            End Get
        End Property

        ReadOnly Property PesoLordo() As Decimal
            Get
                Return m_PesoLordo
            End Get
        End Property

        ReadOnly Property PesoNetto() As Decimal
            Get
                Return m_PesoNetto
            End Get
        End Property

        ReadOnly Property QtMul() As Decimal
            Get
                Return m_QtMul
            End Get
        End Property

        ReadOnly Property GgPreScadenza() As Short
            Get
                Return m_GgPreScadenza
            End Get
        End Property

        ReadOnly Property GgPreScadenzaCar() As Short
            Get
                Return m_GgPreScadenzaCar
            End Get
        End Property

        ''' <summary>
        ''' Sends all inputs and copies all outputs back. Outputs have no DBNull check, so the
        ''' procedure must set every one of them. A failed call shows a message through
        ''' ExecuteNonQuery and does not raise here.
        ''' </summary>
        Sub Ricerca()

            ' The command is built on the current shared connection. ExecuteNonQuery may move it
            ' to a new connection before running it.
            Using SqlCeCommand As New Data.SqlClient.SqlCommand("sp_WinCe_RicercaArticolo", m_PlusCE.Connection)
                ' Every parameter below is added and then reached through the collection indexer
                ' by its name. The name strings must match exactly, or the indexer throws for a
                ' name it cannot find.
                With SqlCeCommand
                    ' Marks the text as a procedure name. Without this, the name would run as a
                    ' plain batch and the parameters would not be passed to the procedure.
                    .CommandType = Data.CommandType.StoredProcedure
                    ' HostId is Char(12), matching the 12-character id from GetHostId.
                    .Parameters.Add("@HostId", Data.SqlDbType.Char, 12)
                    .Parameters("@HostId").Direction = Data.ParameterDirection.Input
                    .Parameters("@HostId").Value = m_HostId
                    .Parameters.Add("@AppId", Data.SqlDbType.Int)
                    .Parameters("@AppId").Direction = Data.ParameterDirection.Input
                    .Parameters("@AppId").Value = m_AppId
                    ' The Boolean field maps to a Bit, so True goes out as 1 and False as 0.
                    .Parameters.Add("@RicercaBarCode", Data.SqlDbType.Bit)
                    .Parameters("@RicercaBarCode").Direction = Data.ParameterDirection.Input
                    .Parameters("@RicercaBarCode").Value = m_RicercaBarCode
                    .Parameters.Add("@DocRifId", Data.SqlDbType.Int)
                    .Parameters("@DocRifId").Direction = Data.ParameterDirection.Input
                    .Parameters("@DocRifId").Value = m_DocRifId
                    ' With VarChar(4), a value longer than 4 characters is cut before sending.
                    .Parameters.Add("@JCauMaga", Data.SqlDbType.VarChar, 4)
                    .Parameters("@JCauMaga").Direction = Data.ParameterDirection.Input
                    .Parameters("@JCauMaga").Value = m_JCauMaga
                    .Parameters.Add("@DEsi", Data.SqlDbType.Int)
                    .Parameters("@DEsi").Direction = Data.ParameterDirection.Input
                    .Parameters("@DEsi").Value = m_DEsi
                    .Parameters.Add("@JValuta", Data.SqlDbType.VarChar, 3)
                    .Parameters("@JValuta").Direction = Data.ParameterDirection.Input
                    .Parameters("@JValuta").Value = m_JValuta
                    ' A Char(1) input is padded by the server, so an empty TpConto arrives as a
                    ' single space.
                    .Parameters.Add("@TpConto", Data.SqlDbType.Char, 1)
                    .Parameters("@TpConto").Direction = Data.ParameterDirection.Input
                    .Parameters("@TpConto").Value = m_TpConto
                    .Parameters.Add("@JConto", Data.SqlDbType.Int)
                    .Parameters("@JConto").Direction = Data.ParameterDirection.Input
                    .Parameters("@JConto").Value = m_JConto
                    ' With the default field value, this sends the character "0".
                    .Parameters.Add("@TpContoDest", Data.SqlDbType.Char, 1)
                    .Parameters("@TpContoDest").Direction = Data.ParameterDirection.Input
                    .Parameters("@TpContoDest").Value = m_TpContoDest
                    .Parameters.Add("@JContoDest", Data.SqlDbType.Int)
                    .Parameters("@JContoDest").Direction = Data.ParameterDirection.Input
                    .Parameters("@JContoDest").Value = m_JContoDest
                    .Parameters.Add("@JListino", Data.SqlDbType.VarChar, 4)
                    .Parameters("@JListino").Direction = Data.ParameterDirection.Input
                    .Parameters("@JListino").Value = m_JListino
                    .Parameters.Add("@DPrezzo", Data.SqlDbType.Int)
                    .Parameters("@DPrezzo").Direction = Data.ParameterDirection.Input
                    .Parameters("@DPrezzo").Value = m_DPrezzo
                    ' The barcode type key travels in 4 characters, the same width as the
                    ' @IdBarCode output.
                    .Parameters.Add("@IdBarCodeKey", Data.SqlDbType.VarChar, 4)
                    .Parameters("@IdBarCodeKey").Direction = Data.ParameterDirection.Input
                    .Parameters("@IdBarCodeKey").Value = m_IdBarCodeKey
                    .Parameters.Add("@JDepKey", Data.SqlDbType.VarChar, 4)
                    .Parameters("@JDepKey").Direction = Data.ParameterDirection.Input
                    .Parameters("@JDepKey").Value = m_JDepKey
                    .Parameters.Add("@CaIdKey", Data.SqlDbType.Int)
                    .Parameters("@CaIdKey").Direction = Data.ParameterDirection.Input
                    .Parameters("@CaIdKey").Value = m_CaIdKey
                    .Parameters.Add("@VarIdKey", Data.SqlDbType.Int)
                    .Parameters("@VarIdKey").Direction = Data.ParameterDirection.Input
                    .Parameters("@VarIdKey").Value = m_VarIdKey
                    .Parameters.Add("@UmIdKey", Data.SqlDbType.Int)
                    .Parameters("@UmIdKey").Direction = Data.ParameterDirection.Input
                    .Parameters("@UmIdKey").Value = m_UmIdKey
                    ' A key of 90 characters fits. A longer key is cut to 90 after the spaces are
                    ' replaced.
                    .Parameters.Add("@CaKey", Data.SqlDbType.VarChar, 90)
                    .Parameters("@CaKey").Direction = Data.ParameterDirection.Input
                    ' Spaces in the item code are sent as "~". The procedure receives the code in
                    ' that form, in up to 90 characters.
                    .Parameters("@CaKey").Value = m_CaKey.Replace(" "c, "~"c)
                    ' The lot key and the barcode lot and code outputs are
                    ' VarChar(m_MaxCacheItems), that is 30 characters.
                    .Parameters.Add("@YLottoKey", Data.SqlDbType.VarChar, m_MaxCacheItems)
                    .Parameters("@YLottoKey").Direction = Data.ParameterDirection.Input
                    .Parameters("@YLottoKey").Value = m_YLottoKey
                    .Parameters.Add("@DScadenzaKey", Data.SqlDbType.Int)
                    .Parameters("@DScadenzaKey").Direction = Data.ParameterDirection.Input
                    .Parameters("@DScadenzaKey").Value = m_DScadenzaKey

                    ' Output parameters start here. Because the call is made as a stored procedure
                    ' with named parameters, SqlClient matches them by name and not by their
                    ' position in this list.
                    .Parameters.Add("@CompleteRead", Data.SqlDbType.Bit)
                    .Parameters("@CompleteRead").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@BarCodeType", Data.SqlDbType.SmallInt)
                    .Parameters("@BarCodeType").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@IdBarCode", Data.SqlDbType.VarChar, 4)
                    .Parameters("@IdBarCode").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@CaBarCode", Data.SqlDbType.VarChar, m_MaxCacheItems)
                    .Parameters("@CaBarCode").Direction = Data.ParameterDirection.Output
                    ' The unit from the barcode is a single character, while the item unit @Um
                    ' further down is VarChar(3).
                    .Parameters.Add("@UmBarCode", Data.SqlDbType.Char, 1)
                    .Parameters("@UmBarCode").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@YLottoBarCode", Data.SqlDbType.VarChar, m_MaxCacheItems)
                    .Parameters("@YLottoBarCode").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@DScadenzaBarCode", Data.SqlDbType.Int)
                    .Parameters("@DScadenzaBarCode").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@QtCartoneBarCode", Data.SqlDbType.Int)
                    .Parameters("@QtCartoneBarCode").Direction = Data.ParameterDirection.Output
                    ' Decimal(18,5) leaves 13 digits before the decimal point and 5 after it. The
                    ' other decimal outputs below use the same shape.
                    .Parameters.Add("@PesoNettoBarCode", Data.SqlDbType.Decimal)
                    .Parameters("@PesoNettoBarCode").Direction = Data.ParameterDirection.Output
                    .Parameters("@PesoNettoBarCode").Precision = 18
                    .Parameters("@PesoNettoBarCode").Scale = 5
                    .Parameters.Add("@RigaRifId", Data.SqlDbType.Int)
                    .Parameters("@RigaRifId").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@DScadenzaRif", Data.SqlDbType.Int)
                    .Parameters("@DScadenzaRif").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@JDep", Data.SqlDbType.VarChar, 4)
                    .Parameters("@JDep").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@CaId", Data.SqlDbType.Int)
                    .Parameters("@CaId").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@VarId", Data.SqlDbType.Int)
                    .Parameters("@VarId").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@UmId", Data.SqlDbType.Int)
                    .Parameters("@UmId").Direction = Data.ParameterDirection.Output
                    ' The item code comes back in at most 24 characters, even though the key sent
                    ' in may be up to 90 characters.
                    .Parameters.Add("@Ca", Data.SqlDbType.VarChar, 24)
                    .Parameters("@Ca").Direction = Data.ParameterDirection.Output
                    ' The description is the widest output, at 300 characters.
                    .Parameters.Add("@DesArt", Data.SqlDbType.VarChar, 300)
                    .Parameters("@DesArt").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@JUbiArt", Data.SqlDbType.VarChar, 9)
                    .Parameters("@JUbiArt").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@WmsUdc", Data.SqlDbType.VarChar, 15)
                    .Parameters("@WmsUdc").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@WmsPos", Data.SqlDbType.VarChar, 10)
                    .Parameters("@WmsPos").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@ScortaMin", Data.SqlDbType.Decimal)
                    .Parameters("@ScortaMin").Direction = Data.ParameterDirection.Output
                    .Parameters("@ScortaMin").Precision = 18
                    .Parameters("@ScortaMin").Scale = 5
                    .Parameters.Add("@ScortaMax", Data.SqlDbType.Decimal)
                    .Parameters("@ScortaMax").Direction = Data.ParameterDirection.Output
                    .Parameters("@ScortaMax").Precision = 18
                    .Parameters("@ScortaMax").Scale = 5
                    .Parameters.Add("@ScortaSic", Data.SqlDbType.Decimal)
                    .Parameters("@ScortaSic").Direction = Data.ParameterDirection.Output
                    .Parameters("@ScortaSic").Precision = 18
                    .Parameters("@ScortaSic").Scale = 5
                    ' SmallInt maps to the Short field m_ErrLotto, which MsgBoxLotto compares with
                    ' 1 and 2.
                    .Parameters.Add("@ErrLotto", Data.SqlDbType.SmallInt)
                    .Parameters("@ErrLotto").Direction = Data.ParameterDirection.Output
                    ' Char(1) output, so a value the procedure leaves empty comes back as a space.
                    ' GoLottoCE declares the same output as VarChar(1).
                    .Parameters.Add("@TpLotto", Data.SqlDbType.Char, 1)
                    .Parameters("@TpLotto").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@YLotto", Data.SqlDbType.VarChar, m_MaxCacheItems)
                    .Parameters("@YLotto").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@DScadenza", Data.SqlDbType.Int)
                    .Parameters("@DScadenza").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@Um", Data.SqlDbType.VarChar, 3)
                    .Parameters("@Um").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@Qt", Data.SqlDbType.Decimal)
                    .Parameters("@Qt").Direction = Data.ParameterDirection.Output
                    .Parameters("@Qt").Precision = 18
                    .Parameters("@Qt").Scale = 5
                    .Parameters.Add("@QtRif", Data.SqlDbType.Decimal)
                    .Parameters("@QtRif").Direction = Data.ParameterDirection.Output
                    .Parameters("@QtRif").Precision = 18
                    .Parameters("@QtRif").Scale = 5
                    .Parameters.Add("@QtEsi", Data.SqlDbType.Decimal)
                    .Parameters("@QtEsi").Direction = Data.ParameterDirection.Output
                    .Parameters("@QtEsi").Precision = 18
                    .Parameters("@QtEsi").Scale = 5
                    .Parameters.Add("@QtRil", Data.SqlDbType.Decimal)
                    .Parameters("@QtRil").Direction = Data.ParameterDirection.Output
                    .Parameters("@QtRil").Precision = 18
                    .Parameters("@QtRil").Scale = 5
                    .Parameters.Add("@QtCartone", Data.SqlDbType.Decimal)
                    .Parameters("@QtCartone").Direction = Data.ParameterDirection.Output
                    .Parameters("@QtCartone").Precision = 18
                    .Parameters("@QtCartone").Scale = 5
                    .Parameters.Add("@QtCartoneAcq", Data.SqlDbType.Decimal)
                    .Parameters("@QtCartoneAcq").Direction = Data.ParameterDirection.Output
                    .Parameters("@QtCartoneAcq").Precision = 18
                    .Parameters("@QtCartoneAcq").Scale = 5
                    .Parameters.Add("@QtCartoneVen", Data.SqlDbType.Decimal)
                    .Parameters("@QtCartoneVen").Direction = Data.ParameterDirection.Output
                    .Parameters("@QtCartoneVen").Precision = 18
                    .Parameters("@QtCartoneVen").Scale = 5
                    .Parameters.Add("@DCheckEsi", Data.SqlDbType.Int)
                    .Parameters("@DCheckEsi").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@TpPrezzo", Data.SqlDbType.Char, 1)
                    .Parameters("@TpPrezzo").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@PzNetto", Data.SqlDbType.Decimal)
                    .Parameters("@PzNetto").Direction = Data.ParameterDirection.Output
                    .Parameters("@PzNetto").Precision = 18
                    .Parameters("@PzNetto").Scale = 5
                    .Parameters.Add("@PzOfferta", Data.SqlDbType.Decimal)
                    .Parameters("@PzOfferta").Direction = Data.ParameterDirection.Output
                    .Parameters("@PzOfferta").Precision = 18
                    .Parameters("@PzOfferta").Scale = 5
                    .Parameters.Add("@JImballoPck", Data.SqlDbType.VarChar, 3)
                    .Parameters("@JImballoPck").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@PesoLordo", Data.SqlDbType.Decimal)
                    .Parameters("@PesoLordo").Direction = Data.ParameterDirection.Output
                    .Parameters("@PesoLordo").Precision = 18
                    .Parameters("@PesoLordo").Scale = 5
                    .Parameters.Add("@PesoNetto", Data.SqlDbType.Decimal)
                    .Parameters("@PesoNetto").Direction = Data.ParameterDirection.Output
                    .Parameters("@PesoNetto").Precision = 18
                    .Parameters("@PesoNetto").Scale = 5
                    .Parameters.Add("@QtMul", Data.SqlDbType.Decimal)
                    .Parameters("@QtMul").Direction = Data.ParameterDirection.Output
                    .Parameters("@QtMul").Precision = 18
                    .Parameters("@QtMul").Scale = 5
                    .Parameters.Add("@GgPreScadenza", Data.SqlDbType.SmallInt)
                    .Parameters("@GgPreScadenza").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@GgPreScadenzaCar", Data.SqlDbType.SmallInt)
                    .Parameters("@GgPreScadenzaCar").Direction = Data.ParameterDirection.Output
                    ' The outputs hold values only after this returns. Every read below depends on
                    ' the call having filled them.
                    m_PlusCE.ExecuteNonQuery(SqlCeCommand)
                    ' Each assignment converts the Object in Value implicitly to the field type.
                    ' For example, a Bit arrives as Boolean and a SmallInt as Short. These
                    ' implicit conversions compile only with Option Strict Off.
                    m_CompleteRead = .Parameters("@CompleteRead").Value
                    m_BarCodeType = .Parameters("@BarCodeType").Value
                    ' Text outputs are stored as returned, without the Trim applied to the
                    ' settings in GoPlusCe.
                    m_IdBarCode = .Parameters("@IdBarCode").Value
                    m_CaBarCode = .Parameters("@CaBarCode").Value
                    m_UmBarCode = .Parameters("@UmBarCode").Value
                    m_YLottoBarCode = .Parameters("@YLottoBarCode").Value
                    m_DScadenzaBarCode = .Parameters("@DScadenzaBarCode").Value
                    m_QtCartoneBarCode = .Parameters("@QtCartoneBarCode").Value
                    ' The barcode net weight fits the Decimal field directly because the parameter
                    ' is declared Decimal(18,5).
                    m_PesoNettoBarCode = .Parameters("@PesoNettoBarCode").Value
                    m_RigaRifId = .Parameters("@RigaRifId").Value
                    m_DScadenzaRif = .Parameters("@DScadenzaRif").Value
                    m_JDep = .Parameters("@JDep").Value
                    ' If the procedure did not fill this output, its Value is still Nothing, which
                    ' converts to 0. MsgBoxArticolo then treats the lookup as not found.
                    m_CaId = .Parameters("@CaId").Value
                    m_VarId = .Parameters("@VarId").Value
                    m_UmId = .Parameters("@UmId").Value
                    m_Ca = .Parameters("@Ca").Value
                    m_DesArt = .Parameters("@DesArt").Value
                    m_JUbiArt = .Parameters("@JUbiArt").Value
                    m_WmsUdc = .Parameters("@WmsUdc").Value
                    m_WmsPos = .Parameters("@WmsPos").Value
                    m_ScortaMin = .Parameters("@ScortaMin").Value
                    m_ScortaMax = .Parameters("@ScortaMax").Value
                    m_ScortaSic = .Parameters("@ScortaSic").Value
                    ' ErrLotto is read here and then drives MsgBoxLotto. Its value stays until the
                    ' next Ricerca.
                    m_ErrLotto = .Parameters("@ErrLotto").Value
                    m_TpLotto = .Parameters("@TpLotto").Value
                    m_YLotto = .Parameters("@YLotto").Value
                    ' This server expiry can later be replaced by MsgBoxLotto, which is why it is
                    ' read last among the lot fields that dialog uses.
                    m_DScadenza = .Parameters("@DScadenza").Value
                    m_Um = .Parameters("@Um").Value
                    m_Qt = .Parameters("@Qt").Value
                    m_QtRif = .Parameters("@QtRif").Value
                    m_QtEsi = .Parameters("@QtEsi").Value
                    m_QtRil = .Parameters("@QtRil").Value
                    m_QtCartone = .Parameters("@QtCartone").Value
                    m_QtCartoneAcq = .Parameters("@QtCartoneAcq").Value
                    m_QtCartoneVen = .Parameters("@QtCartoneVen").Value
                    m_DCheckEsi = .Parameters("@DCheckEsi").Value
                    m_TpPrezzo = .Parameters("@TpPrezzo").Value
                    ' Any price the caller set through PzNetto or PzOfferta is replaced here by
                    ' the server values.
                    m_PzNetto = .Parameters("@PzNetto").Value
                    m_PzOfferta = .Parameters("@PzOfferta").Value
                    m_JImballoPck = .Parameters("@JImballoPck").Value
                    m_PesoLordo = .Parameters("@PesoLordo").Value
                    m_PesoNetto = .Parameters("@PesoNetto").Value
                    m_QtMul = .Parameters("@QtMul").Value
                    m_GgPreScadenza = .Parameters("@GgPreScadenza").Value
                    m_GgPreScadenzaCar = .Parameters("@GgPreScadenzaCar").Value
                End With
            End Using

        End Sub

        ''' <summary>
        ''' Returns True, after an error message, when no item was found (CaId 0); True tells the
        ''' caller to stop. Style 0 shows an OK button only.
        ''' </summary>
        Function MsgBoxArticolo() As Boolean

            ' Only CaId is tested. The other outputs, such as DesArt, play no part in the found or
            ' not-found decision.
            If (m_CaId = 0) Then
                ' The result of MsgBoxErr is not used, because the only button is OK.
                m_PlusCE.MsgBoxErr("Articolo non presente", "Item not found", 0)
                Return True
            End If

            ' Item found: no dialog is shown and the caller goes on.
            Return False

        End Function

        ''' <summary>
        ''' ErrLotto 1 means the lot was not found, and ErrLotto 2 means the expiry date does not
        ''' match. Each case asks whether to go on. True means the operator refused; any other
        ''' ErrLotto value returns False. DefaultButton2 makes No the default answer.
        ''' </summary>
        Function MsgBoxLotto(ByRef GoMaskObj As GoMaskCE.GoMaskCE) As Boolean

            ' ErrLotto is only read here and never cleared, so a second call after a Yes shows the
            ' same dialog again.
            Select Case m_ErrLotto
                ' Lot not found. The message shows m_YLotto, the lot returned by the server,
                ' unlike GoLottoCE, which shows the lot that was entered.
                Case 1
                    If m_PlusCE.MsgBoxErr( _
                           "LOTTO " & m_YLotto & " NON PRESENTE" & ControlChars.NewLine & _
                           "PROCEDO ?", _
                           "LOT " & m_YLotto & " NOT FOUND" & ControlChars.NewLine & _
                           "I PROCEED ?", _
                           MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2 _
                       ) = MsgBoxResult.No Then
                        ' No means stop. A Yes leaves the Select and reaches the final Return
                        ' False.
                        Return True
                    End If
                ' The expiry differs between the server and the scanned code.
                Case 2
                    ' Label for the dialog only. An unlisted lot type leaves it empty.
                    Dim DesTipoLotto As String = ""
                    ' Only these five codes get a label. Any other value of m_TpLotto, including a
                    ' space, leaves DesTipoLotto as an empty string.
                    Select Case m_TpLotto
                        Case "T"
                            DesTipoLotto = "Lotto"
                        Case "L"
                            DesTipoLotto = "Lotto + Data breve"
                        Case "E"
                            DesTipoLotto = "Lotto + Data estesa"
                        Case "D"
                            DesTipoLotto = "Data"
                        Case "M"
                            DesTipoLotto = "Matricola"
                    End Select
                    ' The system date is formatted by the item's lot type. The date read from the
                    ' barcode is always formatted as a full date ("E").
                    If m_PlusCE.MsgBoxErr( _
                           "DATA SCADENZA ERRATA" & ControlChars.NewLine & _
                           "Tipo lotto" & ControlChars.Tab & DesTipoLotto & ControlChars.NewLine & _
                           "Data sistema" & ControlChars.Tab & m_PlusCE.DScadenzaLottoToText(GoMaskObj, m_TpLotto, m_DScadenza) & ControlChars.NewLine & _
                           "Data rilevata" & ControlChars.Tab & m_PlusCE.DScadenzaLottoToText(GoMaskObj, "E", m_DScadenzaBarCode) & ControlChars.NewLine & _
                           "PROCEDO ?", _
                           "EXPIRY DATE ERROR" & ControlChars.NewLine & _
                           "Lot type" & ControlChars.Tab & DesTipoLotto & ControlChars.NewLine & _
                           "System date" & ControlChars.Tab & m_PlusCE.DScadenzaLottoToText(GoMaskObj, m_TpLotto, m_DScadenza) & ControlChars.NewLine & _
                           "Detected date" & ControlChars.Tab & m_PlusCE.DScadenzaLottoToText(GoMaskObj, "E", m_DScadenzaBarCode) & ControlChars.NewLine & _
                           "I PROCEED ?", _
                           MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2 _
                       ) = MsgBoxResult.No Then
                        ' No keeps m_DScadenza at the server value and tells the caller to stop.
                        Return True
                    Else
                        ' On Yes, the barcode expiry replaces the system one, and the DScadenza
                        ' property returns it from then on.
                        m_DScadenza = m_DScadenzaBarCode
                    End If
            End Select

            ' Reached on Yes in either case, and also when ErrLotto is 0 or any value other than 1
            ' or 2.
            Return False

        End Function

    End Class

    ''' <summary>
    ''' Base price lookup via sp_Listini_CalcolaPrezzoBase. Inputs keep their values between calls,
    ''' and Pz, PzRif and DValidita are overwritten by each Ricerca.
    ''' </summary>
    Public Class GoListinoCE
        ''' <summary>
        ''' Same shared session as in GoArticoloCE. Its Connection and ExecuteNonQuery carry the
        ''' price query.
        ''' </summary>
        Private m_PlusCE As GoPlusCe
        Private m_JValuta As String = ""
        Private m_JListino As String = ""
        ''' <summary>
        ''' Together with m_VarId, this identifies the item to price. It has the same name and type
        ''' as the CaId and VarId results of GoArticoloCE.
        ''' </summary>
        Private m_CaId As Integer = 0
        Private m_VarId As Integer = 0
        Private m_DPrezzo As Integer = 0
        ''' <summary>
        ''' Quantity sent as Decimal(18,5), which allows up to 13 digits before the decimal point
        ''' and 5 after it.
        ''' </summary>
        Private m_Qt As Decimal = 0
        ''' <summary>
        ''' The three results, Pz, PzRif and DValidita, keep their values only until the next
        ''' Ricerca.
        ''' </summary>
        Private m_Pz As Decimal = 0
        Private m_PzRif As Decimal = 0
        Private m_DValidita As Integer = 0

        ''' <summary>
        ''' Stores the session reference only. Nothing is queried until Ricerca.
        ''' </summary>
        Sub New(ByRef PlusCE As GoPlusCe)
            m_PlusCE = PlusCE
        End Sub

        ''' <summary>
        ''' Sent as VarChar(3), so a longer code is cut to 3 characters.
        ''' </summary>
        WriteOnly Property JValuta() As String
            Set(ByVal Value As String)
                m_JValuta = Value
            End Set
        End Property

        ''' <summary>
        ''' Sent as VarChar(4), so a longer code is cut to 4 characters.
        ''' </summary>
        WriteOnly Property JListino() As String
            Set(ByVal Value As String)
                m_JListino = Value
            End Set
        End Property

        WriteOnly Property CaId() As Integer
            Set(ByVal Value As Integer)
                m_CaId = Value
            End Set
        End Property

        WriteOnly Property VarId() As Integer
            Set(ByVal Value As Integer)
                m_VarId = Value
            End Set
        End Property

        WriteOnly Property DPrezzo() As Integer
            Set(ByVal Value As Integer)
                m_DPrezzo = Value
            End Set
        End Property

        ''' <summary>
        ''' Ricerca never clears it, so a quantity from a previous call is sent again unless the
        ''' caller changes it.
        ''' </summary>
        WriteOnly Property Qt() As Decimal
            Set(ByVal Value As Decimal)
                m_Qt = Value
            End Set
        End Property

        ReadOnly Property Pz() As Decimal
            Get
                Return m_Pz
            End Get
        End Property

        ReadOnly Property PzRif() As Decimal
            Get
                Return m_PzRif
            End Get
        End Property

        ReadOnly Property DValidita() As Integer
            Get
                Return m_DValidita
            End Get
        End Property

        ''' <summary>
        ''' CommandType is set after the parameters, which is fine as long as it is set before the
        ''' call. The three outputs have no DBNull check.
        ''' </summary>
        Sub Ricerca()

            ' The Using block disposes the command when it ends, even if an exception occurs.
            ' Disposing a SqlCommand does not close the shared connection that GoPlusCe holds.
            Using SqlCeCommand As New Data.SqlClient.SqlCommand("sp_Listini_CalcolaPrezzoBase", m_PlusCE.Connection)
                With SqlCeCommand
                    .Parameters.Add("@JValuta", Data.SqlDbType.VarChar, 3)
                    .Parameters("@JValuta").Direction = Data.ParameterDirection.Input
                    .Parameters("@JValuta").Value = m_JValuta
                    .Parameters.Add("@JListino", Data.SqlDbType.VarChar, 4)
                    .Parameters("@JListino").Direction = Data.ParameterDirection.Input
                    .Parameters("@JListino").Value = m_JListino
                    .Parameters.Add("@CaId", Data.SqlDbType.Int)
                    .Parameters("@CaId").Direction = Data.ParameterDirection.Input
                    .Parameters("@CaId").Value = m_CaId
                    .Parameters.Add("@VarId", Data.SqlDbType.Int)
                    .Parameters("@VarId").Direction = Data.ParameterDirection.Input
                    .Parameters("@VarId").Value = m_VarId
                    .Parameters.Add("@DPrezzo", Data.SqlDbType.Int)
                    .Parameters("@DPrezzo").Direction = Data.ParameterDirection.Input
                    .Parameters("@DPrezzo").Value = m_DPrezzo
                    ' The Precision and Scale on this input match the Decimal(18,5) shape used for
                    ' every quantity and price in this file.
                    .Parameters.Add("@Qt", Data.SqlDbType.Decimal)
                    .Parameters("@Qt").Direction = Data.ParameterDirection.Input
                    .Parameters("@Qt").Precision = 18
                    .Parameters("@Qt").Scale = 5
                    .Parameters("@Qt").Value = m_Qt
                    ' The two prices come back as Decimal(18,5) and are read only after
                    ' ExecuteNonQuery returns.
                    .Parameters.Add("@Pz", Data.SqlDbType.Decimal)
                    .Parameters("@Pz").Direction = Data.ParameterDirection.Output
                    .Parameters("@Pz").Precision = 18
                    .Parameters("@Pz").Scale = 5
                    .Parameters.Add("@PzRif", Data.SqlDbType.Decimal)
                    .Parameters("@PzRif").Direction = Data.ParameterDirection.Output
                    .Parameters("@PzRif").Precision = 18
                    .Parameters("@PzRif").Scale = 5
                    .Parameters.Add("@DValidita", Data.SqlDbType.Int)
                    .Parameters("@DValidita").Direction = Data.ParameterDirection.Output
                    ' Set just before execution, so the procedure name is run as a stored
                    ' procedure call with the parameters above.
                    .CommandType = Data.CommandType.StoredProcedure
                    m_PlusCE.ExecuteNonQuery(SqlCeCommand)
                    ' Each output is converted implicitly from Object, so a Value left as Nothing
                    ' becomes 0 instead of raising.
                    m_Pz = .Parameters("@Pz").Value
                    m_PzRif = .Parameters("@PzRif").Value
                    m_DValidita = .Parameters("@DValidita").Value
                End With
            End Using

        End Sub

    End Class

    ''' <summary>
    ''' Lot lookup for an item already identified by CaId, VarId and UmId. Barcode search is off by
    ''' default here. Inputs keep their values between calls.
    ''' </summary>
    Public Class GoLottoCE
        ''' <summary>
        ''' Shared session, used for the lot query and the two dialogs.
        ''' </summary>
        Private m_PlusCE As GoPlusCe
        ' ErrLotto: 0 found, 1 not found, 2 expiry date differs.
        Public Enum eLottoLettoStato As Short
            ''' <summary>
            ''' Only the found state has a name. MsgBoxLotto and MsgBoxScadenza compare ErrLotto
            ''' with the literals 1 and 2.
            ''' </summary>
            Trovato = 0
        End Enum
        Private m_HostId As String = ""
        Private m_AppId As Integer = 0
        Private m_DocRifId As Integer = 0
        ''' <summary>
        ''' Off by default here, so a caller must set True when it wants barcode search for the lot.
        ''' </summary>
        Private m_RicercaBarCode As Boolean = False
        Private m_DEsi As Integer = 0
        Private m_JCauMaga As String = ""
        ''' <summary>
        ''' Here the depot is an input sent as VarChar(4). In GoArticoloCE, JDep is a result, so
        ''' that value can be passed in through this property.
        ''' </summary>
        Private m_JDep As String = ""
        Private m_CaId As Integer = 0
        Private m_VarId As Integer = 0
        Private m_UmId As Integer = 0
        ''' <summary>
        ''' The lot that was entered. MsgBoxLotto shows this value, not the server lot.
        ''' </summary>
        Private m_YLottoKey As String = ""
        ''' <summary>
        ''' The expiry that was entered. MsgBoxScadenza shows it as the detected date and, on Yes,
        ''' copies it into m_DScadenza.
        ''' </summary>
        Private m_DScadenzaKey As Integer = 0
        ''' <summary>
        ''' Filled by Ricerca and read by MsgBoxLotto when it is 1 and by MsgBoxScadenza when it is
        ''' 2.
        ''' </summary>
        Private m_ErrLotto As Short = 0
        Private m_TpLotto As String = ""
        Private m_YLotto As String = ""
        Private m_DScadenza As Integer = 0
        Private m_RigaRifId As Integer = 0
        Private m_QtEsi As Decimal = 0
        Private m_QtRil As Decimal = 0

        ''' <summary>
        ''' Keeps the session reference and does no other work.
        ''' </summary>
        Sub New(ByRef PlusCE As GoPlusCe)
            m_PlusCE = PlusCE
        End Sub

        WriteOnly Property HostId() As String
            Set(ByVal Value As String)
                m_HostId = Value
            End Set
        End Property

        WriteOnly Property AppId() As Integer
            Set(ByVal Value As Integer)
                m_AppId = Value
            End Set
        End Property

        WriteOnly Property DocRifId() As Integer
            Set(ByVal Value As Integer)
                m_DocRifId = Value
            End Set
        End Property

        ''' <summary>
        ''' Sent as a Bit, so True goes out as 1. It keeps its last value for later calls.
        ''' </summary>
        WriteOnly Property RicercaBarCode() As Boolean
            Set(ByVal Value As Boolean)
                m_RicercaBarCode = Value
            End Set
        End Property

        WriteOnly Property DEsi() As Integer
            Set(ByVal Value As Integer)
                m_DEsi = Value
            End Set
        End Property

        WriteOnly Property JCauMaga() As String
            Set(ByVal Value As String)
                m_JCauMaga = Value
            End Set
        End Property

        WriteOnly Property JDep() As String
            Set(ByVal Value As String)
                m_JDep = Value
            End Set
        End Property

        ''' <summary>
        ''' CaId, VarId and UmId together identify the item whose lots are searched. All three keep
        ''' their values between calls.
        ''' </summary>
        WriteOnly Property CaId() As Integer
            Set(ByVal Value As Integer)
                m_CaId = Value
            End Set
        End Property

        WriteOnly Property VarId() As Integer
            Set(ByVal Value As Integer)
                m_VarId = Value
            End Set
        End Property

        WriteOnly Property UmId() As Integer
            Set(ByVal Value As Integer)
                m_UmId = Value
            End Set
        End Property

        ''' <summary>
        ''' Sent with the width of m_MaxCacheItems. MsgBoxLotto also uses the stored value, in full,
        ''' in its message.
        ''' </summary>
        WriteOnly Property YLottoKey() As String
            Set(ByVal Value As String)
                m_YLottoKey = Value
            End Set
        End Property

        ''' <summary>
        ''' If it is never set, this stays 0. A Yes in MsgBoxScadenza would then set DScadenza to 0.
        ''' </summary>
        WriteOnly Property DScadenzaKey() As Integer
            Set(ByVal Value As Integer)
                m_DScadenzaKey = Value
            End Set
        End Property

        ''' <summary>
        ''' 0 matches eLottoLettoStato.Trovato. The dialogs act only on 1 and 2.
        ''' </summary>
        ReadOnly Property ErrLotto() As Short
            Get
                Return m_ErrLotto
            End Get
        End Property

        ReadOnly Property TpLotto() As String
            Get
                Return m_TpLotto
            End Get
        End Property

        ReadOnly Property YLotto() As String
            Get
                Return m_YLotto
            End Get
        End Property

        ''' <summary>
        ''' Server expiry after Ricerca, or m_DScadenzaKey once MsgBoxScadenza has received a Yes.
        ''' </summary>
        ReadOnly Property DScadenza() As Integer
            Get
                Return m_DScadenza
            End Get
        End Property

        ReadOnly Property RigaRifId() As Integer
            Get
                Return m_RigaRifId
            End Get
        End Property

        ReadOnly Property QtEsi() As Decimal
            Get
                Return m_QtEsi
            End Get
        End Property

        ReadOnly Property QtRil() As Decimal
            Get
                Return m_QtRil
            End Get
        End Property

        ''' <summary>
        ''' Same pattern as GoArticoloCE.Ricerca: HostId is Char(12), the lot key is 30 characters,
        ''' and every output must be set by the procedure because there is no DBNull check.
        ''' </summary>
        Sub Ricerca()

            ' The Using block frees the command at the end. The connection remains owned by
            ' GoPlusCe.
            Using SqlCeCommand As New Data.SqlClient.SqlCommand("sp_WinCe_RicercaLotto", m_PlusCE.Connection)
                With SqlCeCommand
                    ' Without the StoredProcedure type, the parameters would not be passed to
                    ' sp_WinCe_RicercaLotto.
                    .CommandType = Data.CommandType.StoredProcedure
                    ' Char(12) pads a shorter host id with spaces and cuts a longer one to 12
                    ' characters.
                    .Parameters.Add("@HostId", Data.SqlDbType.Char, 12)
                    .Parameters("@HostId").Direction = Data.ParameterDirection.Input
                    .Parameters("@HostId").Value = m_HostId
                    .Parameters.Add("@AppId", Data.SqlDbType.Int)
                    .Parameters("@AppId").Direction = Data.ParameterDirection.Input
                    .Parameters("@AppId").Value = m_AppId
                    .Parameters.Add("@DocRifId", Data.SqlDbType.Int)
                    .Parameters("@DocRifId").Direction = Data.ParameterDirection.Input
                    .Parameters("@DocRifId").Value = m_DocRifId
                    .Parameters.Add("@RicercaBarCode", Data.SqlDbType.Bit)
                    .Parameters("@RicercaBarCode").Direction = Data.ParameterDirection.Input
                    .Parameters("@RicercaBarCode").Value = m_RicercaBarCode
                    .Parameters.Add("@DEsi", Data.SqlDbType.Int)
                    .Parameters("@DEsi").Direction = Data.ParameterDirection.Input
                    .Parameters("@DEsi").Value = m_DEsi
                    .Parameters.Add("@JCauMaga", Data.SqlDbType.VarChar, 4)
                    .Parameters("@JCauMaga").Direction = Data.ParameterDirection.Input
                    .Parameters("@JCauMaga").Value = m_JCauMaga
                    .Parameters.Add("@JDep", Data.SqlDbType.VarChar, 4)
                    .Parameters("@JDep").Direction = Data.ParameterDirection.Input
                    .Parameters("@JDep").Value = m_JDep
                    .Parameters.Add("@CaId", Data.SqlDbType.Int)
                    .Parameters("@CaId").Direction = Data.ParameterDirection.Input
                    .Parameters("@CaId").Value = m_CaId
                    .Parameters.Add("@VarId", Data.SqlDbType.Int)
                    .Parameters("@VarId").Direction = Data.ParameterDirection.Input
                    .Parameters("@VarId").Value = m_VarId
                    .Parameters.Add("@UmId", Data.SqlDbType.Int)
                    .Parameters("@UmId").Direction = Data.ParameterDirection.Input
                    .Parameters("@UmId").Value = m_UmId
                    ' The lot key and the @YLotto output use the same m_MaxCacheItems width.
                    .Parameters.Add("@YLottoKey", Data.SqlDbType.VarChar, m_MaxCacheItems)
                    .Parameters("@YLottoKey").Direction = Data.ParameterDirection.Input
                    .Parameters("@YLottoKey").Value = m_YLottoKey
                    .Parameters.Add("@DScadenzaKey", Data.SqlDbType.Int)
                    .Parameters("@DScadenzaKey").Direction = Data.ParameterDirection.Input
                    .Parameters("@DScadenzaKey").Value = m_DScadenzaKey
                    .Parameters.Add("@ErrLotto", Data.SqlDbType.SmallInt)
                    .Parameters("@ErrLotto").Direction = Data.ParameterDirection.Output
                    ' Declared VarChar(1) here, unlike the Char(1) used by GoArticoloCE. An empty
                    ' server value therefore comes back as an empty string rather than a space.
                    .Parameters.Add("@TpLotto", Data.SqlDbType.VarChar, 1)
                    .Parameters("@TpLotto").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@YLotto", Data.SqlDbType.VarChar, m_MaxCacheItems)
                    .Parameters("@YLotto").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@DScadenza", Data.SqlDbType.Int)
                    .Parameters("@DScadenza").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@RigaRifId", Data.SqlDbType.Int)
                    .Parameters("@RigaRifId").Direction = Data.ParameterDirection.Output
                    .Parameters.Add("@QtEsi", Data.SqlDbType.Decimal)
                    .Parameters("@QtEsi").Direction = Data.ParameterDirection.Output
                    .Parameters("@QtEsi").Precision = 18
                    .Parameters("@QtEsi").Scale = 5
                    .Parameters.Add("@QtRil", Data.SqlDbType.Decimal)
                    .Parameters("@QtRil").Direction = Data.ParameterDirection.Output
                    .Parameters("@QtRil").Precision = 18
                    .Parameters("@QtRil").Scale = 5
                    ' All seven outputs are read only after this call returns.
                    m_PlusCE.ExecuteNonQuery(SqlCeCommand)
                    ' Implicit conversion from Object: a Value left as Nothing becomes 0 for the
                    ' numbers and Nothing for the strings.
                    m_ErrLotto = .Parameters("@ErrLotto").Value
                    m_TpLotto = .Parameters("@TpLotto").Value
                    m_YLotto = .Parameters("@YLotto").Value
                    m_DScadenza = .Parameters("@DScadenza").Value
                    m_RigaRifId = .Parameters("@RigaRifId").Value
                    m_QtEsi = .Parameters("@QtEsi").Value
                    m_QtRil = .Parameters("@QtRil").Value
                End With
            End Using

        End Sub


        ''' <summary>
        ''' The message shows m_YLottoKey, the lot that was entered, not the server's m_YLotto. It
        ''' returns True when the operator answers No; any other ErrLotto value gives False.
        ''' </summary>
        Function MsgBoxLotto() As Boolean

            ' Only case 1 is handled here. An ErrLotto of 2 is left to MsgBoxScadenza, so a caller
            ' that needs both checks must call both functions.
            If m_ErrLotto = 1 Then
                If m_PlusCE.MsgBoxErr( _
                        "LOTTO " & m_YLottoKey & " NON PRESENTE" & ControlChars.NewLine & _
                        "PROCEDO ?", _
                        "LOT " & m_YLottoKey & " NOT FOUND" & ControlChars.NewLine & _
                        "I PROCEED ?", _
                        MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2 _
                    ) = MsgBoxResult.No Then
                    ' No means stop. A Yes falls through to the Return False below.
                    Return True
                End If
            End If

            ' ErrLotto stays unchanged, so calling again repeats the same dialog.
            Return False

        End Function

        ''' <summary>
        ''' Handles only ErrLotto 2. Both dates are formatted with the lot's own type. On Yes, the
        ''' entered m_DScadenzaKey becomes DScadenza; on No, it returns True.
        ''' </summary>
        Function MsgBoxScadenza(ByRef GoMaskObj As GoMaskCE.GoMaskCE) As Boolean

            ' Both dates are passed through DScadenzaLottoToText with the server lot type
            ' m_TpLotto. The entered date is formatted the same way, not with type E as
            ' GoArticoloCE does.
            If m_ErrLotto = 2 Then
                If m_PlusCE.MsgBoxErr( _
                          "DATA SCADENZA ERRATA" & ControlChars.NewLine & _
                          "Data sistema" & ControlChars.Tab & m_PlusCE.DScadenzaLottoToText(GoMaskObj, m_TpLotto, m_DScadenza) & ControlChars.NewLine & _
                          "Data rilevata" & ControlChars.Tab & m_PlusCE.DScadenzaLottoToText(GoMaskObj, m_TpLotto, m_DScadenzaKey) & ControlChars.NewLine & _
                          "PROCEDO ?", _
                          "EXPIRY DATE ERROR" & ControlChars.NewLine & _
                          "System date" & ControlChars.Tab & m_PlusCE.DScadenzaLottoToText(GoMaskObj, m_TpLotto, m_DScadenza) & ControlChars.NewLine & _
                          "Detected date" & ControlChars.Tab & m_PlusCE.DScadenzaLottoToText(GoMaskObj, m_TpLotto, m_DScadenzaKey) & ControlChars.NewLine & _
                          "I PROCEED ?", _
                          MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2 _
                      ) = MsgBoxResult.No Then
                    ' No leaves m_DScadenza at the server value and tells the caller to stop.
                    Return True
                Else
                    ' Example: if the server holds one expiry and the operator entered another,
                    ' then after Yes the DScadenza property returns the entered value until the
                    ' next Ricerca.
                    m_DScadenza = m_DScadenzaKey
                End If
            End If

            ' Reached after a Yes, or when ErrLotto is not 2.
            Return False

        End Function

    End Class

End Class
