' Writes order lines from a document DataSet into tables of the database named by strNetProDB,
' then registers them as one batch and signals it through NetProCallSocket. SalvaOrdineAggNetPro
' decides which document types are sent. It takes line, component, phase and resource tables
' either straight from ds or from SalvaOrdineAggNetPro_CaricaOrDaMovmag, and for each line inserts
' an fxorders row followed by fxdemands or fxjobs rows. All rows written in one call share one
' fbatch value, and the fxbatches row is inserted only after every detail row. Line and component
' rows that lack ec_netpid are given the built order id in the DataSet as they are sent.
Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports SytaVan.CLE__APP

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

    Public Overridable Function SalvaOrdineAggNetPro(ByRef ds As System.Data.DataSet, ByVal strState As String, ByVal strNetProDB As String, ByRef strErr As String, ByRef dbConn As System.Data.Common.DbConnection) As Boolean
        ' Declared outside the Try so the Catch can pass the statement being built when a failure
        ' occurs to GestError.
        Dim strSQL As String = ""
        ' Computed once per call, so every fxorders, fxdemands, fxjobs and fxbatches row from this
        ' call carries the same fbatch and can be grouped by it.
        Dim strTimestamp As String = DateTime.Now.ToFileTimeUtc.ToString
        Dim strIdOrdine As String = ""
        Dim intCodCentro As Integer = 0
        Dim strStato As String = ""
        Dim strAzione As String = "INS"
        ' True only for types R, O and H. It decides where the four tables come from, and whether
        ' phases without at_netpid are sent.
        Dim bOriginale As Boolean = False
        Dim dtDati As New DataTable
        Dim dtDatiImp As New DataTable
        Dim dtFasi As New DataTable
        Dim dtAssris As New DataTable

        ' Any exception is rethrown as NTSException, so callers see False only when the loader
        ' fails.
        Try
            ' Se non è impostato il database NETPRO non faccio nulla
            If strNetProDB = "" Then
                Return True
            End If

            ' Tipi documento non inviati a NETPRO
            Select Case ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString()
                Case "X", "Q", "#"
                    Return True
                Case "V", "$"
                    Return True
            End Select

            ' ordini clienti <R> -> 'SELL' <O> -> 'BUY' <H> -> 'MAKE' <Y> -> 'MAKE'
            Select Case ds.Tables("TESTA").Rows(0).Item("et_tipork").ToString()
                Case "R", "O", "H"
                    bOriginale = True
            End Select

            ' For R, O and H the tables already in ds are used as they are. For any other type the
            ' four tables are filled by SalvaOrdineAggNetPro_CaricaOrDaMovmag.
            If bOriginale Then
                dtDati = ds.Tables("CORPO")
                dtDatiImp = ds.Tables("CORPOIMP")
                dtFasi = ds.Tables("ATTIVIT")
                dtAssris = ds.Tables("ASSRIS")
            Else
                ' A False from the loader is passed straight back. No rows are loaded and nothing
                ' is written.
                If Not SalvaOrdineAggNetPro_CaricaOrDaMovmag(ds, dbConn, dtDati, dtDatiImp, dtFasi, dtAssris) Then
                    Return False
                End If
                ' If no line rows come back, nothing is written and no batch or signal is sent.
                If dtDati.Rows.Count = 0 Then
                    Return True
                End If
            End If

            For Each rsDoc As DataRow In dtDati.Rows
                ' Joins type, the year without its first two characters, series, document number
                ' padded to 9 digits and row padded to 4. For example R, 4567, A, 15, 3 gives
                ' R67A0000000150003.
                strIdOrdine = rsDoc.Item("ec_tipork").ToString & rsDoc.Item("ec_anno").ToString.Substring(2) & rsDoc.Item("ec_serie").ToString & NTSCInt(rsDoc.Item("ec_numdoc")).ToString("000000000") & NTSCInt(rsDoc.Item("ec_riga")).ToString("0000")

                strSQL = "INSERT INTO " & strNetProDB & ".DBO.fxorders (fbatch, forder, faction, fdescr, fpnumb, fextorder, " & _
                    " fstorage, fcusord, fcntpart, fstatus, ftype, frqqty, fdoneqty, fcredate, frqduedate, fplduedate, finsdate, " & _
                    " fupddate, fupduser, fplstdate, frqstdate) VALUES (" & CStrSQL(strTimestamp) & ", "

                ' A row that already has ec_netpid is sent as an update with its existing id. A
                ' new row gets strIdOrdine and status REL, and that assignment is committed in the
                ' DataSet.
                If NTSCStr(rsDoc.Item("ec_netpid")) <> "" Then
                    ' Ordine già presente su NETPRO
                    strSQL &= CStrSQL(rsDoc.Item("ec_netpid")) & ", "
                    strAzione = "'UPD'"
                Else
                    ' Ordine non presente su NETPRO
                    rsDoc.Item("ec_netpid") = strIdOrdine
                    rsDoc.Item("ec_netpstatus") = "REL"
                    ' Marks the assignment as accepted so the row's RowState does not show it as a
                    ' pending modification.
                    rsDoc.AcceptChanges()
                    strSQL &= CStrSQL(rsDoc.Item("ec_netpid")) & ", "
                    strAzione = "'INS'"
                End If

                ' A fully processed row (ec_flevas S) is sent with status COM and action DEL,
                ' overriding the INS or UPD chosen above.
                If NTSCStr(rsDoc.Item("ec_flevas")) = "S" Then
                    ' Ordine completo
                    strStato = "'COM'"
                    strAzione = "'DEL'"
                Else
                    ' Ordine parziale
                    strStato = "'REL'"
                End If

                strSQL &= strAzione & ", "

                ' Descrizione
                strSQL &= CStrSQL(NTSCStr(rsDoc.Item("ec_descr")) & IIf(NTSCInt(rsDoc.Item("ec_fase")) = 0, "", "/" & NTSCStr(rsDoc.Item("xxo_fase"))).ToString) & ", "

                ' Codice prodotto
                strSQL &= CStrSQL(NTSCStr(rsDoc.Item("ec_codart")) & _
                    IIf(NTSCInt(rsDoc.Item("ec_fase")) = 0, "", "." & NTSCInt(rsDoc.Item("ec_fase")).ToString).ToString) & ", "

                ' Ordine esterno
                strSQL &= CStrSQL(strIdOrdine) & ", "

                ' Deposito di scarico
                strSQL &= rsDoc.Item("ec_magaz").ToString & ", "

                ' Commessa
                strSQL &= rsDoc.Item("ec_commeca").ToString & ", "

                ' Cliente
                strSQL &= ds.Tables("TESTA").Rows(0).Item("et_conto").ToString & ", "

                ' Stato
                strSQL &= strStato & ", "

                ' Tipo
                Select Case rsDoc.Item("ec_tipork").ToString
                    ' Only R, H, Y and O add a type value here.
                    Case "R" : strSQL &= "'SELL',"
                    Case "H", "Y" : strSQL &= "'MAKE',"
                    Case "O" : strSQL &= "'BUY',"
                End Select

                ' Quantita' richiesta
                strSQL &= CDblSQL(NTSCDec(rsDoc.Item("ec_quant"))) & ", "

                ' Quantita' evasa
                strSQL &= CDblSQL(NTSCDec(rsDoc.Item("ec_quaeva"))) & ", "

                ' Data creazione
                strSQL &= CDataSQL(NTSCDate(rsDoc.Item("ec_dtrichini"))) & ", "

                ' Data richiesta
                strSQL &= CDataSQL(NTSCDate(rsDoc.Item("ec_datcons"))) & ", "

                ' Data pianificata
                strSQL &= CDataSQL(NTSCDate(rsDoc.Item("ec_datcons"))) & ", "

                ' Data inserimento ordine
                strSQL &= CDataSQL(NTSCDate(ds.Tables("TESTA").Rows(0).Item("et_ultagg"))) & ", "

                ' Data aggiornamento ordine
                strSQL &= CDataSQL(NTSCDate(ds.Tables("TESTA").Rows(0).Item("et_ultagg"))) & ", "

                ' Utente aggiornamento ordine
                strSQL &= CStrSQL(oApp.User.Nome) & ", "

                ' Data prevista di inizio
                strSQL &= CDataOraSQL(NTSCDate(rsDoc.Item("ec_dtpianini"))) & ", "

                ' Data richiesta di inizio
                strSQL &= CDataOraSQL(NTSCDate(rsDoc.Item("ec_dtrichini"))) & ")"

                ' The fxorders row is always written before any demand or job row for the same
                ' line.
                oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

                ' Every type except H sends the line itself as one demand, with foperatn 0 and
                ' fsequence taken from ec_riga. H lines instead send one job per phase and one
                ' demand per component.
                If rsDoc.Item("ec_tipork").ToString <> "H" Then
                    ' Ordini clienti/Lavorazioni esterne/Ordini fornitori
                    strSQL = "INSERT INTO " & strNetProDB & ".DBO.fxdemands (fbatch, forder, faction, foperatn, fpnumb, " & _
                        " fstorage, fsequence, frqqty, fusedqty) VALUES (" & CStrSQL(strTimestamp) & ", "

                    ' Reuses strAzione from the fxorders insert, so the demand carries the same
                    ' INS, UPD or DEL action as its order.
                    strSQL &= CStrSQL(rsDoc.Item("ec_netpid")) & ", " & strAzione & ", "
                    strSQL &= "0, " & CStrSQL(NTSCStr(rsDoc.Item("ec_codart")) & _
                              IIf(NTSCInt(rsDoc.Item("ec_fase")) = 0, "", "." & NTSCInt(rsDoc.Item("ec_fase")).ToString).ToString) & ", " & _
                              NTSCInt(rsDoc.Item("ec_magaz")).ToString & ", " & NTSCInt(rsDoc.Item("ec_riga")).ToString & ", " & _
                              CDblSQL(NTSCDec(rsDoc.Item("ec_quant"))) & ", " & CDblSQL(NTSCDec(rsDoc.Item("ec_quaeva"))) & ")"

                    oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
                Else
                    ' Filters the phases that belong to this line through the order key type,
                    ' year, series, number and row.
                    For Each rsServiziDoc As DataRow In dtFasi.Select(" at_tipork = " & CStrSQL(rsDoc.Item("ec_tipork")) & _
                        " AND at_anno = " & rsDoc.Item("ec_anno").ToString & " AND at_serie = " & CStrSQL(rsDoc.Item("ec_serie")) & _
                        " AND at_numord = " & rsDoc.Item("ec_numdoc").ToString & _
                        " AND at_riga = " & rsDoc.Item("ec_riga").ToString)

                        ' Operazione
                        strSQL = "INSERT INTO " & strNetProDB & ".DBO.fxjobs (fbatch, forder, faction, foperatn, fdescr, " & _
                            " fasswrkcnt, frqqty, fdoneqty, fmacsettime, fmacwrktime, fplstdate, fplduedate) VALUES (" & CStrSQL(strTimestamp) & ", "

                        If NTSCStr(rsServiziDoc.Item("at_netpid")) <> "" Then
                            strSQL &= CStrSQL(rsServiziDoc.Item("at_netpid")) & ", " & strAzione & ", "
                        Else
                            ' Loaded, non-original rows only resend phases that already have
                            ' at_netpid. New phases are sent only for original documents.
                            If Not bOriginale Then
                                ' Utilizzando il salvataggio basato su movmag
                                ' con dati salvati inseriamo solo i documenti originali
                                Continue For
                            End If

                            ' Ordine non presente su NETPRO
                            rsServiziDoc.Item("at_netpid") = strIdOrdine
                            rsServiziDoc.AcceptChanges()
                            strSQL &= CStrSQL(rsServiziDoc.Item("at_netpid")) & ", " & strAzione & ", "
                        End If

                        intCodCentro = 0
                        ' Finds the resource assignment for this phase. Only the first match's
                        ' as_codcent is used, and 0 is sent when none exists.
                        Dim rsAssris() As DataRow = dtAssris.Select(" as_tipork = " & CStrSQL(rsDoc.Item("ec_tipork")) & _
                            " AND as_anno = " & rsDoc.Item("ec_anno").ToString & " AND as_serie = " & CStrSQL(rsDoc.Item("ec_serie")) & _
                            " AND as_numord = " & rsDoc.Item("ec_numdoc").ToString & _
                            " AND as_riga = " & rsServiziDoc.Item("at_riga").ToString & _
                            " AND as_fase = " & rsServiziDoc.Item("at_fase").ToString)
                        If rsAssris.Length > 0 Then
                            intCodCentro = NTSCInt(rsAssris(0).Item("as_codcent"))
                        End If

                        ' Sends the phase number as foperatn, xx_codlavo as its description, and
                        ' planned versus done quantities, setup and work times, and planned start
                        ' and end.
                        strSQL &= rsServiziDoc.Item("at_fase").ToString & ", " & CStrSQL(rsServiziDoc.Item("xx_codlavo")) & ", " & _
                                 intCodCentro.ToString & ", " & _
                                CDblSQL(NTSCDec(rsServiziDoc.Item("at_qtapr"))) & ", " & CDblSQL(NTSCDec(rsServiziDoc.Item("at_qtaes"))) & ", " & _
                                CDblSQL(NTSCDec(rsServiziDoc.Item("at_tempattpr"))) & ", " & CDblSQL(NTSCDec(rsServiziDoc.Item("at_tempesepr"))) & ", " & _
                                CDataOraSQL(NTSCDate(rsServiziDoc.Item("at_dtpianini"))) & ", " & _
                                CDataOraSQL(NTSCDate(rsServiziDoc.Item("at_dtpianfin"))) & ")"

                        oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
                    Next rsServiziDoc

                    ' Component rows are linked to the parent line through the ec_*or fields
                    ' rather than their own key.
                    For Each rsImpDoc As DataRow In dtDatiImp.Select("ec_tiporkor = " & CStrSQL(rsDoc.Item("ec_tipork")) & _
                            " AND ec_annoor = " & rsDoc.Item("ec_anno").ToString & " AND ec_serieor = " & CStrSQL(rsDoc.Item("ec_serie")) & _
                            " AND ec_numordor = " & rsDoc.Item("ec_numdoc").ToString & _
                            " AND ec_rigaor = " & rsDoc.Item("ec_riga").ToString)

                        ' Fabbisogno componente
                        strSQL = "INSERT INTO " & strNetProDB & ".DBO.fxdemands (fbatch, forder, faction, foperatn, fpnumb, " & _
                            " fstorage, fsequence, frqqty, fusedqty, fplduedate) VALUES (" & CStrSQL(strTimestamp) & ", "

                        If NTSCStr(rsImpDoc.Item("ec_netpid")) <> "" Then
                            ' Ordine già presente su NETPRO
                            strSQL &= CStrSQL(rsImpDoc.Item("ec_netpid")) & ", " & strAzione & ", "
                        Else
                            ' Ordine non presente su NETPRO
                            rsImpDoc.Item("ec_netpid") = strIdOrdine
                            rsImpDoc.AcceptChanges()
                            strSQL &= CStrSQL(rsImpDoc.Item("ec_netpid")) & ", " & strAzione & ", "
                        End If

                        ' The component code gets "." and the phase appended when ec_fase is
                        ' non-zero, the same as the parent's fpnumb.
                        strSQL &= "0, " & CStrSQL(NTSCStr(rsImpDoc.Item("ec_codart")) & _
                                  IIf(NTSCInt(rsImpDoc.Item("ec_fase")) = 0, "", "." & NTSCInt(rsImpDoc.Item("ec_fase")).ToString).ToString) & ", " & _
                                  NTSCInt(rsImpDoc.Item("ec_magaz")).ToString & ", " & NTSCInt(rsImpDoc.Item("ec_riga")).ToString & ", " & _
                                  CDblSQL(NTSCDec(rsImpDoc.Item("ec_quant"))) & ", " & CDblSQL(NTSCDec(rsImpDoc.Item("ec_quaeva"))) & ", " & _
                                  CDataOraSQL(NTSCDate(rsImpDoc.Item("ec_dtpianfin"))) & ")"

                        oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
                    Next rsImpDoc
                End If
            Next rsDoc

            ' Inserisce il batch
            strSQL = "INSERT INTO " & strNetProDB & ".DBO.fxbatches (fbatch, faction, ftype, fstatus) VALUES (" & _
                    CStrSQL(strTimestamp) & ", 'ALGN', 'ORD', 'REL')"

            oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            ' chiamo la socket per inviare il testo per allinerare l'ordine
            NetProCallSocket(NTSCStr(ds.Tables("TESTA").Rows(0).Item("codditt")), "ORD", strTimestamp)

            Return True

        Catch ex As Exception
            ' Wraps the error together with the last SQL text built, which may be only partly
            ' assembled.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function
End Class
