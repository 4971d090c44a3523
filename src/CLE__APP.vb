''' <summary>
''' The application context handed to Init: company, user, the two database descriptors, the
''' shared caches and the application's options.
''' </summary>
Public Class CLE__APP

    ''' <summary>The two databases: DBAZI, the company database, and DBPRC, the process database (arcproc).</summary>
    Public Enum DBTIPO
        DBAZI = 0
        DBPRC = 1
    End Enum

    Public Class CLE__USER
        Public Nome As String = ""
    End Class

    Public Class CLE__GVAR
        ''' <summary>"M" rounds VAT in euro to the nearest cent; anything else rounds up.</summary>
        Public strTipoArrotondamentoIvaEuro As String = "M"
    End Class

    ''' <summary>
    ''' The activation key: the extra modules bought, one bit each. No key is installed here, so no
    ''' module is active; nothing sets it.
    ''' </summary>
    Public Class CLE__ACTKEY
        Public ReadOnly Property ModuliExtAcquistati As Integer
            Get
                Return 0
            End Get
        End Property
    End Class

    Public Ditta As String = ""
    Public User As New CLE__USER
    Public Db As CLA__DBAS
    Public DbAp As CLA__DBAS
    Public InfoError As String = ""
    Public ErrorLogFile As String = ""
    Public DSShared As New DataSet
    Public bDSShared As Boolean = False
    Public DTTNvarchar As New DataTable("NVARCHAR")
    Public NDecImporti As Integer = 2
    Public NDecPrzUn As Integer = 5
    Public NDecPrzUnVal As Integer = 5
    Public NdecDaTabvalu As Boolean = False
    Public oGvar As New CLE__GVAR
    Public WebIDMsg As String = ""
    Public ScriviActlogD As Boolean = False
    Public ScriviActlogE As Boolean = False
    Public ReadOnly ActKey As New CLE__ACTKEY

    Public Sub New()
        DTTNvarchar.Columns.Add("tabella", GetType(String))
        DTTNvarchar.Columns.Add("colonna", GetType(String))
    End Sub

    ''' <summary>
    ''' Translates a message. There is no catalogue here: the text comes back as written, with the
    ''' | marks around its variable parts taken out.
    ''' </summary>
    Public Function Tr(oSender As Object, lId As Long, strTesto As String) As String
        Return strTesto.Replace("|", "")
    End Function

End Class
