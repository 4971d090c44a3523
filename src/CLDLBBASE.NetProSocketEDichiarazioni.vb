' Queries company data about declarations of intent and, separately, sends a batch-import command
' over a socket session to a host configured per company. The socket method reads its host, user
' and password from the company's settings, then runs connect, logon, send, logoff and close in
' order, stopping early on any nonzero code. The query methods build SQL text, run it through
' oCldBase against the company database, and return either a yes/no answer or a DataSet filled
' through a ByRef parameter. LeggiDatiPlafondDich adds several named tables to one DataSet in
' sequence. Every method turns any exception into a SOLNONEXException built by GestError.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports System.Data.Common
Imports System.Runtime.InteropServices
Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject


    ''' <summary>
    ''' Every exit path returns True, whether the company has no host configured, the connection or
    ''' logon returns a nonzero code, or the send completes. Only exceptions reach the caller,
    ''' wrapped in SOLNONEXException.
    ''' </summary>
    Public Overridable Function NetProCallSocket(ByVal strDitta As String, ByVal strOperaz As String, ByVal strBatch As String) As Boolean
        'Funzione per attivare il metodo di importazione MesSocket
        Dim rc As Integer = 0
        Dim strMessHost As String
        Dim strMessUser As String
        Dim strMessPwd As String
        Dim strMessPort As String

        ' These starting values are replaced from settings inside the Try; the port stays "2157"
        ' unless the host setting carries its own port.
        strMessHost = ""
        strMessPort = "2157"

        strMessUser = "BUSINESS"
        strMessPwd = "<password>"

        Try

            'Esce se questo ente non è configurato per il MessSocket
            strMessHost = GetSettingBus("Opzioni", ".", ".", "MESSOCKET_" & strDitta, "", " ", "").Trim
            ' The host is trimmed before the test, so a setting of only spaces also exits without
            ' connecting.
            If strMessHost = "" Then Return True
            ' A "host:port" value is split on its colons: "srv:3000" gives host "srv" and port
            ' "3000". With more colons, only the first two pieces are used, so "a:b:c" gives host
            ' "a" and port "b".
            If strMessHost.Contains(":") Then
                strMessPort = strMessHost.Split(":")(1)
                strMessHost = strMessHost.Split(":")(0)
            End If

            strMessUser = GetSettingBus("Opzioni", ".", ".", "MESUSER_" & strDitta, "BUSINESS", " ", "BUSINESS").Trim
            strMessPwd = GetSettingBus("Opzioni", ".", ".", "MESPWD_" & strDitta, "<password>", " ", "<password>").Trim

            ' An empty user after trimming ends the call before any connection is opened.
            If strMessUser = "" Then Return True
            ' NPLogOff is reached only when both connect and logon return 0; a connection whose
            ' logon fails is closed.
            rc = NPConnect(strMessHost, NTSCInt(strMessPort))
            If rc <> 0 Then Return True
            rc = NPLogOn(strMessUser, strMessPwd)
            If rc <> 0 Then
                NPClose()
                Return True
            End If
            ' Only the exact value "ORD" selects IMPORD; any other operation code, including
            ' empty, sends IMPORT. The payload for batch "17" is "#BATCH=17".
            If strOperaz = "ORD" Then
                rc = NPSend("IMPORD", "#BATCH=" & strBatch)
            Else
                rc = NPSend("IMPORT", "#BATCH=" & strBatch)
            End If
            ' Logoff and close run whatever code NPSend returned.
            NPLogOff()
            NPClose()
            Return True

        Catch EX As Exception
            Throw New SOLNONEXException(GestError(EX, Me, "", oApp.InfoError, "", False))
        End Try

    End Function



    ''' <summary>
    ''' Returns True when the account's anagra row has a non-blank an_numdic or an_numdicp, and
    ''' False otherwise, including when no row exists.
    ''' </summary>
    Public Overridable Function IsSoggettoconDichiarazioni(ByVal strDittaCorrente As String, ByVal lConto As Integer) As Boolean

        Dim strSQL As String = ""
        Dim oDtRecAnagra As New DataTable

        Try

            'recupero info sulle dichiarazioni d'intento salvate nell'anagrafica
            strSQL = " SELECT an_numdic, an_numdicp " & _
                     " FROM anagra WHERE codditt = " & CStrSQL(strDittaCorrente) & _
                     " AND an_conto = " & lConto

            ' This three-argument overload returns a DataTable rather than a DataSet.
            oDtRecAnagra = oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, Nothing)

            If oDtRecAnagra.Rows.Count = 0 Then

                oDtRecAnagra.Clear()
                oDtRecAnagra.Dispose()
                Return False

            End If

            ' Only the first row is checked. Or and And evaluate both sides, which works here
            ' because DBNull.Value.ToString gives an empty string, so a null field passes both the
            ' DBNull test and the blank test. False requires both fields to be null or blank.
            If (oDtRecAnagra.Rows(0)("an_numdic").Equals(DBNull.Value) Or (oDtRecAnagra.Rows(0)("an_numdic").ToString.Trim = "")) And _
                (oDtRecAnagra.Rows(0)("an_numdicp").Equals(DBNull.Value) Or (oDtRecAnagra.Rows(0)("an_numdicp").ToString.Trim = "")) Then

                Return False

            End If

            Return True

        Catch EX As Exception
            Throw New SOLNONEXException(GestError(EX, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function


    ''' <summary>
    ''' Filters declarations for one account. strTipo "T" means any type, bChiuse False drops closed
    ''' ones, and bValide keeps only those whose validity range contains strDatVal. The rows, newest
    ''' year and number first, go into dsHldi as table DICHINT.
    ''' </summary>
    Public Overridable Function GetDichint(ByVal strDitta As String, ByVal lConto As Integer, _
                        ByVal strTipo As String, ByVal bChiuse As Boolean, ByVal bRevocate As Boolean, _
                        ByVal bValide As Boolean, ByVal strDatVal As String, _
                        ByRef dsHldi As DataSet) As Boolean

        Dim strSQL As String = ""
        Try

            strSQL = " SELECT dichint.*, anagra.an_descr1 as xx_descr1 " & _
                     " FROM dichint INNER JOIN anagra ON dichint.codditt = anagra.codditt AND dichint.di_conto = anagra.an_conto" & _
                     " WHERE dichint.codditt = " & CStrSQL(strDitta)

            strSQL += " AND di_conto = " & lConto.ToString


            ' Both bounds are inclusive, so a declaration that starts or expires on strDatVal is
            ' still included.
            If bValide Then
                strSQL += " AND di_datainval <= " & CDataSQL(strDatVal) & _
                         " AND di_datascad >= " & CDataSQL(strDatVal)
            End If

            If Not bChiuse Then
                strSQL += " AND di_chiusa = 'N'"
            End If

            If strTipo <> "T" Then
                strSQL += " AND di_tipodich = " & CStrSQL(strTipo)
            End If

            strSQL += " ORDER BY di_anno DESC, di_numero DESC"

            ' This overload returns a DataSet holding the rows under the given table name, which
            ' replaces whatever dsHldi held before.
            dsHldi = oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "DICHINT", Nothing, Nothing)

            Return True

        Catch EX As Exception
            Throw New SOLNONEXException(GestError(EX, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function


    ''' <summary>
    ''' Returns False when the company has no anaditac row or its ac_mgdi value is "N"; any other
    ''' value, including an empty one, gives True.
    ''' </summary>
    Public Overridable Function CollegaMGDI(ByVal strDitta As String) As Boolean

        Dim strSQL As String = ""

        Dim oDtRaca As New DataTable


        Try

            strSQL = " SELECT ac_mgdi FROM anaditac" & _
                     " WHERE codditt = " & CStrSQL(strDitta)

            oDtRaca = oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, Nothing)

            If oDtRaca.Rows.Count = 0 Then
                oDtRaca.Clear()
                oDtRaca.Dispose()
                Return False
            End If

            If NTSCStr(oDtRaca.Rows(0)("ac_mgdi")) = "N" Then
                Return False
            End If

            Return True

        Catch EX As Exception
            Throw New SOLNONEXException(GestError(EX, Me, "", oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Loads one declaration, identified by type, year and number, along with the ledger rows
    ''' charged against it and, when bCollega_MG_DI is True, the warehouse documents tied to it,
    ''' into a single DataSet.
    ''' </summary>
    Public Overridable Function LeggiDatiPlafondDich(ByVal strDitta As String, ByVal strTipo As String, _
        ByVal nAnno As Integer, ByVal nNumero As Integer, ByVal bCollega_MG_DI As Boolean, _
        ByRef bNoPlafondDic As Boolean, ByRef ds As DataSet) As Boolean

        '  SCOPO: recupera i dati relativi al plafond della dichiarazione d'intento 
        '         e i relativi movimenti di magazzino legati
        '         e li inserisce nei dataset

        Dim strSQL As String = ""

        Try

            'dichiarazione d'intento
            strSQL = " SELECT dichint.* FROM dichint WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND di_tipo = " & CStrSQL(strTipo) & _
                        " AND di_anno = " & nAnno & _
                        " AND di_numero = " & nNumero

            ' ds is replaced here by a fresh DataSet; the later calls pass ds back in, so PRINOT
            ' and TESTMAG are added beside DICHINT.
            ds = oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "DICHINT", Nothing, Nothing)

            ' bNoPlafondDic is True when the declaration is missing or its di_tipodich is "3".
            ' Both cases return right away, so ds then holds only DICHINT.
            If ds.Tables("DICHINT").Rows.Count = 0 Then
                'se la dichiarazione non esiste
                'non visualizza info sul plafond d'intento
                '               ungi000c
                bNoPlafondDic = True
                Return True


            ElseIf NTSCStr(ds.Tables("DICHINT").Rows(0)("di_tipodich")) = "3" Then
                '               ungi0010
                bNoPlafondDic = True
                Return True
            Else
                bNoPlafondDic = False
            End If


            'plafond dichiarazioni d'intento
            'legge tutte le righe 'fatt. differite'
            strSQL = " SELECT prinot.* FROM (((prinot" & _
                        " INNER JOIN anagra ON prinot.codditt = anagra.codditt" & _
                        " AND prinot.pn_contocf = anagra.an_conto)" & _
                        " INNER JOIN moviva ON prinot.codditt = moviva.codditt" & _
                        " And prinot.pn_datreg = moviva.mi_datreg" & _
                        " and prinot.pn_numreg = moviva.mi_numreg" & _
                        " And prinot.pn_riga = moviva.mi_riga) " & _
                        " INNER JOIN tabciva ON prinot.pn_codiva = tabciva.tb_codciva)" & _
                        " LEFT JOIN caucset ON prinot.pn_causale = caucset.cs_codcauc" & _
                        " AND prinot.pn_csriga = caucset.cs_riga" & _
                        " WHERE prinot.codditt = " & CStrSQL(strDitta) & _
                        " AND an_tipo = " & CStrSQL(strTipo) & _
                        " AND tb_tipiva = '3'" & _
                        " AND pn_dianno = " & nAnno & _
                        " AND pn_dinumero = " & nNumero

            ' Ledger rows are kept only when the account type matches strTipo, the VAT code has
            ' tb_tipiva '3', and the row points to this declaration's year and number; the LEFT
            ' JOIN to caucset removes no rows.
            ds = oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "PRINOT", ds, Nothing)


            'LEGGE TUTTA LA DOCUMENTAZIONE DI MAGAZZINO LEGATA AD UNA FATTURA DIFFERITA
            '----------------------------------------------------------------------------
            If bCollega_MG_DI Then

                'legge testmag ed evidenzia la rif a testimagc

                strSQL = " SELECT testmag.* FROM" & _
                            " testmag INNER JOIN anagra ON testmag.codditt = anagra.codditt" & _
                            " AND testmag.tm_conto = anagra.an_conto " & _
                            " INNER JOIN testmagc ON testmag.codditt = testmagc.codditt" & _
                            " AND testmag.tm_tipork = testmagc.tm_tipork" & _
                            " AND testmag.tm_anno = testmagc.tm_anno" & _
                            " AND   testmag.tm_serie = testmagc.tm_serie" & _
                            " AND testmag.tm_numdoc = testmagc.tm_numdoc " & _
                            " LEFT JOIN testmag AS testmag_1 ON testmag.codditt = testmag_1.codditt" & _
                            " AND testmag.tm_tiporkfat = testmag_1.tm_tipork" & _
                            " AND testmag.tm_annfat = testmag_1.tm_anno" & _
                            " AND   testmag.tm_alffat = testmag_1.tm_serie" & _
                            " And testmag.tm_numfat = testmag_1.tm_numdoc" & _
                            " WHERE testmagc.codditt = " & CStrSQL(strDitta) & _
                            " AND an_tipo = " & CStrSQL(strTipo) & _
                            " AND tm_dianno = " & nAnno & _
                            " AND tm_dinumero = " & nNumero & _
                            " AND testmag.tm_tipork <> 'U' AND testmag.tm_flfatt = 'N' " & _
                            " AND ( (testmag.tm_flcont = 'N' AND testmag_1.tm_flcont is null) OR " & _
                            "       (testmag_1.tm_flcont = 'N') )"

                ' Warehouse documents tied to the declaration are kept when they are not type 'U'
                ' and have tm_flfatt 'N'. They must also be unposted with no linked invoice
                ' document found, or have a linked invoice document that is unposted.
                ds = oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "TESTMAG", ds, Nothing)

            End If


            'restituisce true se non ci sono errori, 
            '(potrebbe non esserci plafond o movimenti collegati)
            Return True

        Catch EX As Exception
            ' strSQL holds whichever of the three queries was last built, so the error report
            ' shows the query that was running when the exception was thrown.
            Throw New SOLNONEXException(GestError(EX, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function


End Class
