Imports System.Data.Common
Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject


#Region " Gestione Esecuzioni "

    ''' <summary>
    ''' Funzione che cerca per key se esiste un id di esecuzione di task da un movimento di un documento
    ''' </summary>
    ''' <param name="strDitta">Codice della ditta su cui fare la verifica</param>
    ''' <param name="strNometabProesec">Tabella delle esecuzioni su cui fare la verifica</param>
    ''' <param name="lIITtproesec">Data di installazione della tabella delle esecuzioni su cui fare la verifica(se viene passata valorizzata)</param>
    ''' <param name="lCommeca">Commessa 3 su cui fare la verifica (se viene passata valorizzata)</param>
    ''' <param name="strTipork">Classe del documento su cui fare la verifica</param>
    ''' <param name="nAnno">Anno del documento su cui fare la verifica</param>
    ''' <param name="strSerie">Serie del documento su cui fare la verifica</param>
    ''' <param name="lNumdoc">Numero del documento su cui fare la verifica</param>
    ''' <param name="lMmriga">Numero della riga su cui fare verifica</param>
    ''' <returns>Integer come valore dell'id di chiamata o come 0 se il record non è trovato</returns>
    Public Overridable Function TrovaEsecIdDaMovord(ByVal strDitta As String, ByVal strNometabProesec As String, ByVal lIITtproesec As Integer, ByVal lCommeca As Integer, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lMmriga As Integer) As Integer

        ' Returns the highest pes_esecid among executions of type 'O' tied to the given order
        ' line, or 0 when none match. The commessa and instid filters are added only when their
        ' argument is nonzero, so passing 0 widens the search to every commessa or installation.
        Dim strSQL As String = ""
        Dim dttScrit As New DataTable()
        TrovaEsecIdDaMovord = 0
        Try
            strSQL = "SELECT pes_esecid from " & strNometabProesec & " where codditt = " & CLN__STD.CStrSQL(strDitta) & " And pes_tipork='O' and pes_ortipork = " & CLN__STD.CStrSQL(strTipork) & " and  pes_oranno = " & nAnno & " and pes_orserie =" & CLN__STD.CStrSQL(strSerie) & " and pes_ornum = " & lNumdoc & "  and pes_orriga = " & lMmriga & " "
            If lCommeca <> 0 Then
                strSQL = strSQL & " and pes_commeca = " & lCommeca
            End If
            If lIITtproesec <> 0 Then
                strSQL = strSQL & " and instid = " & lIITtproesec
            End If
            ' Descending order makes Rows(0) the most recent execution id when several executions
            ' point to the same line.
            strSQL = strSQL & " order by pes_esecid DESC"
            dttScrit = oCldBase.OpenRecordset(strSQL)
            If dttScrit.Rows.Count > 0 Then
                TrovaEsecIdDaMovord = CLN__STD.NTSCInt(dttScrit.Rows(0).Item("pes_esecid"))
            Else
                TrovaEsecIdDaMovord = 0
            End If

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            ' This only empties the table; any exception above has already been rewrapped together
            ' with the SQL text.
            dttScrit.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Funzione che cerca per key se esiste un id di esecuzione di task da un movimento di un documento
    ''' </summary>
    ''' <param name="strDitta">Codice della ditta su cui fare la verifica</param>
    ''' <param name="strNometabProesec">Tabella delle esecuzioni su cui fare la verifica</param>
    ''' <param name="lIITtproesec">Data di installazione della tabella delle esecuzioni su cui fare la verifica(se viene passata valorizzata)</param>
    ''' <param name="lCommeca">Commessa 3 su cui fare la verifica (se viene passata valorizzata)</param>
    ''' <param name="strTipork">Classe del documento su cui fare la verifica</param>
    ''' <param name="nAnno">Anno del documento su cui fare la verifica</param>
    ''' <param name="strSerie">Serie del documento su cui fare la verifica</param>
    ''' <param name="lNumdoc">Numero del documento su cui fare la verifica</param>
    ''' <param name="lMmriga">Numero della riga su cui fare verifica</param>
    ''' <param name="lMmrigaa">Progressivo sulla riga su cui fare verifica</param>
    ''' <returns>Integer come valore dell'id di chiamata o come 0 se il record non è trovato</returns>
    Public Overridable Function TrovaEsecIdDaLavcent(ByVal strDitta As String, ByVal strNometabProesec As String, ByVal lIITtproesec As Integer, ByVal lCommeca As Integer, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lMmriga As Integer, ByVal lMmrigaa As Integer) As Integer

        ' Same lookup as the order version, but for executions of type 'L', keyed on the movement
        ' line plus its progressive pes_olprogr. It returns 0 when nothing matches.
        Dim strSQL As String = ""
        Dim dttScrit As New DataTable()
        TrovaEsecIdDaLavcent = 0
        Try
            strSQL = "SELECT pes_esecid from " & strNometabProesec & " where codditt = " & CLN__STD.CStrSQL(strDitta) & " And pes_tipork='L' and pes_mmtipork = " & CLN__STD.CStrSQL(strTipork) & " and  pes_mmanno = " & nAnno & " and pes_mmserie =" & CLN__STD.CStrSQL(strSerie) & " and pes_mmnum = " & lNumdoc & " and pes_mmriga = " & lMmriga & " and pes_olprogr = " & lMmrigaa
            If lCommeca <> 0 Then
                strSQL = strSQL & " and pes_commeca = " & lCommeca
            End If
            If lIITtproesec <> 0 Then
                strSQL = strSQL & " and instid = " & lIITtproesec
            End If
            strSQL = strSQL & " order by pes_esecid DESC"
            dttScrit = oCldBase.OpenRecordset(strSQL)
            If dttScrit.Rows.Count > 0 Then
                TrovaEsecIdDaLavcent = CLN__STD.NTSCInt(dttScrit.Rows(0).Item("pes_esecid"))
            Else
                TrovaEsecIdDaLavcent = 0
            End If

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            dttScrit.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Funzione che aggiorna la tabella proeseb a partire da dati da movmag (lavcent)
    ''' </summary>
    ''' <param name="strDitta">Codice della ditta su cui fare la verifica</param>
    ''' <param name="nOperaz">Per discriminare se l'operazione è un aggiornamento (0) o una cancellazione</param>
    ''' <param name="strNomtabTT">Tabella dei totali leggi numbers</param>
    ''' <param name="lII">Data di installazione della tabella su cui fare la verifica (se viene passata valorizzata)</param>
    ''' <param name="strNomtabPes">Tabella delle esecuzioni su cui scrivere</param>
    ''' <param name="lIIpes">Data di installazione della tabella delle esecuzioni su cui scrivere(se viene passata valorizzata)</param>
    ''' <param name="strTipork">Classe del documento da cui aggiornare</param>
    ''' <param name="nAnno">Anno del documento da cui aggiornare</param>
    ''' <param name="strSerie">Serie del documento da cui aggiornare</param>
    ''' <param name="lNumdoc">Numero del documento da cui aggiornare</param>
    ''' <param name="lRiga">Numero della riga da cui aggiornare</param>
    ''' <param name="strDatdoc">Data del documento da cui aggiornare</param>
    ''' <param name="dbConn">db connection da utilizzare nella tx</param>
    ''' <returns>Integer come valore dell'id di chiamata. 0 se non è trovato il record</returns>
    ''' <revisionHistory><revision date="10/01/2013">Prima stesura</revision></revisionHistory>
    Public Overridable Function AggProesebDaMovmagDao(ByVal strDitta As String, ByVal nOperaz As Integer, ByVal strNomtabTT As String, ByVal lII As Integer, ByVal strNomtabPes As String, ByVal lIIpes As Integer, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, ByVal strDatdoc As String, ByRef dbConn As DbConnection, ByRef dttMMtrans As DataTable) As Boolean
        ' Inserts one execution row for a warehouse movement line, with pes_tipork 'M'. The
        ' pes_mm* key is filled and the pes_or* key is null or 0. Returns True both after the
        ' insert and when the line is not tied to a task.
        Dim dblValoreMM As Decimal
        Dim dblValMMDis As Decimal
        Dim dblQta As Decimal
        Dim dblQtaDis As Decimal
        Dim drMovmag As DataRow
        Dim dttScrit As New DataTable()
        Dim dttTabc As New DataTable()

        Dim nSegno As Decimal
        Dim lEsecId As Integer
        Dim strDestask As String = ""

        Dim strSQL As String = ""
        Dim strPrevGrup As String = "", strDarave As String = ""
        Dim strTipoTask As String = ""
        Dim strSummary As String = ""
        Dim strGestcost As String = ""
        Dim tbtestci As String
        Dim strMovPrefix = "mm_"

        Try
            'se faccio aggiornamento da movimenti di lavorazione, comando problutts e ho come passaparamentro solo la riga (non l''aggiornamento) devo prendere riferimento dal movimento di lavcent riferito alla riga
            'perchè se il task autom da comando é stato impostato "usa impegni in generaz ordini" 
            'devo calcolar solo la quantita movimentata ricavando in automatico i lavori svolti dalla quantita che viene considerata lavorata sulla riga
            If strNomtabTT = "MMTRANS" And lII = 0 Then
                ' Rows of the in-memory transit table use the ec_ prefix, so every later column
                ' read swaps the prefix. That table must carry the suffixes used below: commeca,
                ' pmtaskid, causale, quant, valore, pmqtadis, pmvaldis, pmsalcon and note. If no
                ' row has this ec_riga, indexing the empty result throws and the error is
                ' rewrapped.
                drMovmag = dttMMtrans.Select("ec_riga = " & lRiga.ToString())(0)
                strMovPrefix = "ec_"
            Else
                'recupero dal transitorio per vedere se il campo oflavgen è stato aggiornato in fase di compilazione riga di impegno
                strSQL = " SELECT * FROM " & strNomtabTT & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND mm_riga = " & lRiga & " "
                If lII = 0 Then
                    ' The document key is added only when lII is 0; otherwise the row is matched
                    ' by company and line number alone.
                    strSQL = strSQL & " AND mm_tipork= " & CLN__STD.CStrSQL(strTipork) & " AND mm_anno = " & nAnno & " AND mm_serie =" & CLN__STD.CStrSQL(strSerie) & " AND mm_numdoc = " & lNumdoc & "   "
                End If

                dttScrit = oCldBase.OpenRecordset(strSQL, , dbConn)
                If dttScrit.Rows.Count = 0 Then
                    Throw New NTSException(oApp.Tr(Me, 129442300044472656, " Errore ! record |" & lRiga & "| inesistente su |" & strNomtabTT & "| in fase aggiornamento proeseb !!"))
                End If
                drMovmag = dttScrit.Rows(0)
            End If

            'vedo di legge il task solo se il movimento è legato a un task, taskid e pmtaskid <> 0
            If CLN__STD.NTSCInt(drMovmag(strMovPrefix & "commeca")) = 0 Or CLN__STD.NTSCInt(drMovmag(strMovPrefix & "pmtaskid")) = 0 Then
                ' Both columns are always read, because VB Or does not short-circuit. Returning
                ' here happens before the counter is touched, so untied lines consume no execution
                ' id.
                Return True
            End If

            ' The "PE" counter for the commessa is read and then advanced on the same connection
            ' as the insert, so it stays inside the caller's transaction. The value AggNuma
            ' returns becomes pes_esecid.
            lEsecId = oCldBase.LegNuma(strDitta, "PE", " ", CLN__STD.NTSCInt(drMovmag(strMovPrefix & "commeca")), True, dbConn)
            lEsecId = oCldBase.AggNuma(strDitta, "PE", " ", CLN__STD.NTSCInt(drMovmag(strMovPrefix & "commeca")), lEsecId, False, True, , dbConn)


            'calcolo il segno
            If lII <> 0 Then
                ' With lII nonzero the sign comes from the movement itself: "A" gives -1 and
                ' anything else gives +1.
                If CLN__STD.NTSCStr(drMovmag(strMovPrefix & "darave")) = "A" Then
                    nSegno = -1
                Else
                    nSegno = 1
                End If
            End If

            If lII = 0 Then
                strSQL = "SELECT tb_testci FROM tabcaum WHERE tb_codcaum = " & CLN__STD.NTSCInt(drMovmag(strMovPrefix & "causale"))
                dttTabc = oCldBase.OpenRecordset(strSQL, , dbConn)
                If dttTabc.Rows.Count > 0 Then
                    tbtestci = CLN__STD.NTSCStr(dttTabc.Rows(0).Item("tb_testci"))
                    ' Causal codes A or B give -1 and D or E give +1. Any other value leaves
                    ' nSegno at its Decimal default of 0, so the remaining amounts below equal the
                    ' raw quantity and value.
                    If tbtestci = "A" OrElse tbtestci = "B" Then
                        nSegno = -1
                    ElseIf tbtestci = "D" OrElse tbtestci = "E" Then
                        nSegno = 1
                    End If
                Else
                    ' This is raised after the PE counter has already been advanced on dbConn.
                    Throw New NTSException(oApp.Tr(Me, 129442304273955078, "Errore in fase aggiornamento proeseb !!! Causale |" & drMovmag(strMovPrefix & "causale").ToString & "| indicata su |" & strNomtabTT & "| inesistente."))
                End If
                dttTabc.Clear()
            End If

            'leggo task e lo inserisco se è collegato a pmtaskid<>0
            Call LegTaskGr(strDitta,
                              CLN__STD.NTSCStr(drMovmag(strMovPrefix & "commeca")),
                              CLN__STD.NTSCStr(drMovmag(strMovPrefix & "pmtaskid")),
                              "TASKS", 0, False,
                              strDestask,
                              strDarave, strTipoTask, strGestcost, strPrevGrup, strSummary, dbConn)

            'devo considerare la visibilità del task perchè se é interna 2 non va riportato
            If strGestcost = "2" Then
                ' Visibility "2" zeroes both the executed and the remaining quantity, but the
                ' value and its remainder are still written.
                dblQta = 0
            Else
                dblQta = CLN__STD.NTSCDec(drMovmag(strMovPrefix & "quant"))
            End If

            dblQtaDis = 0

            dblValoreMM = CLN__STD.NTSCDec(drMovmag(strMovPrefix & "valore"))


            dblValMMDis = 0

            'se il task impatta su quantita o tempi forzo a zero sulle righe di lavoro le quantita e valutazioni dischiuse
            'perchè tanto non verranno ereditate ne gia calcolate
            If strGestcost = "2" Then
                dblQtaDis = 0
            Else
                ' The remaining quantity is the moved quantity minus the signed disclosed
                ' quantity. With quant 10 and pmqtadis 4, sign +1 gives 6 and sign -1 gives 14.
                dblQtaDis = dblQta - (nSegno * (CLN__STD.NTSCDec(drMovmag(strMovPrefix & "pmqtadis"))))
            End If

            dblValMMDis = 0
            'l'importo residuo
            dblValMMDis = dblValoreMM - (nSegno * (CLN__STD.NTSCDec(drMovmag(strMovPrefix & "pmvaldis"))))


            ' instid is listed only when lIIpes is nonzero. The VALUES list below branches on the
            ' same test, and the two lists must stay aligned column by column.
            If lIIpes <> 0 Then
                strSQL = "INSERT INTO " & strNomtabPes & " ( codditt, instid , "
            Else
                strSQL = "INSERT INTO " & strNomtabPes & " ( codditt, "
            End If

            strSQL = strSQL & " pes_commeca, " & " pes_esecid, " & " pes_taskid,  pes_qtaesec, " & " pes_workesec, " & " pes_salcon, " & " pes_pctworkcomp, " & " pes_diffwork, " & " pes_remworkdop, " & " pes_diffqta, " & " pes_remqtadop, " & " pes_costesec, pes_data, " & " pes_diffcost, " & " pes_remcostdop, " & " pes_note, pes_opnome, " & " pes_segno, " & " pes_tipork, " & " pes_ortipork, " & " pes_oranno, " & " pes_orserie, " & " pes_ornum, " & " pes_orriga, " & " pes_mmtipork, " & " pes_mmanno, pes_mmserie, pes_mmnum, " & " pes_mmriga, " & " pes_paprogr, " & " pes_olprogr ) VALUES "
            If lIIpes <> 0 Then
                strSQL = strSQL & " ( " & CLN__STD.CStrSQL(strDitta) & " , " & lIIpes & " , "
            Else
                strSQL = strSQL & " ( " & CLN__STD.CStrSQL(strDitta) & " , "
            End If

            ' pes_segno records the operation: 1 when nOperaz is 0, -1 otherwise. It is
            ' independent of nSegno, which only affects the remaining amounts. Work fields, the
            ' percentage and the other remainders are written as 0, and the note is cut to 255
            ' characters by the database's LEFT.
            strSQL = strSQL & "  " & CLN__STD.NTSCStr(drMovmag(strMovPrefix & "commeca")) & ", " & lEsecId & ", " & CLN__STD.NTSCStr(drMovmag(strMovPrefix & "pmtaskid")) & ", " & CLN__STD.CDblSQL(dblQta) & "," & CLN__STD.CDblSQL(0) & ",'" & CLN__STD.NTSCStr(drMovmag(strMovPrefix & "pmsalcon")) & "', 0, " & CLN__STD.CDblSQL(0) & "," & CLN__STD.CDblSQL(0) & "," & CLN__STD.CDblSQL(dblQtaDis) & "," & CLN__STD.CDblSQL(0) & "," & CLN__STD.CDblSQL(dblValoreMM) & "," & CLN__STD.CDataSQL(strDatdoc) & "," & CLN__STD.CDblSQL(dblValMMDis) & "," & CLN__STD.CDblSQL(0) & ", LEFT(" & CLN__STD.CStrSQL(CLN__STD.NTSCStr(drMovmag(strMovPrefix & "note"))) & ",255), " & CLN__STD.CStrSQL(oApp.User.Nome) & "," & IIf(nOperaz = 0, 1, -1).ToString & ", " & "'M', " & "null,0,null,0,0, " & CLN__STD.CStrSQL(strTipork) & "," & nAnno & "," & CLN__STD.CStrSQL(strSerie) & ",  " & lNumdoc & "," & lRiga & ", 0, 0 ) "
            oCldBase.Execute(strSQL, , dbConn)
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            dttScrit.Clear()
            dttTabc.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Funzione che aggiorna la tabella proeseb a partire da dati da movmag (lavcent)
    ''' </summary>
    ''' <param name="strDitta">Codice della ditta su cui fare la verifica</param>
    ''' <param name="nOperaz">Per discriminare se l'operazione è un aggiornamento (0) o una cancellazione</param>
    ''' <param name="strNomtabTT">Tabella dei totali leggi numbers</param>
    ''' <param name="lII">Data di installazione della tabella su cui fare la verifica (se viene passata valorizzata)</param>
    ''' <param name="strNomtabPes">Tabella delle esecuzioni su cui scrivere</param>
    ''' <param name="lIIpes">Data di installazione della tabella delle esecuzioni su cui scrivere(se viene passata valorizzata)</param>
    ''' <param name="strTipork">Classe del documento da cui aggiornare</param>
    ''' <param name="nAnno">Anno del documento da cui aggiornare</param>
    ''' <param name="strSerie">Serie del documento da cui aggiornare</param>
    ''' <param name="lNumdoc">Numero del documento da cui aggiornare</param>
    ''' <param name="lRiga">Numero della riga da cui aggiornare</param>
    ''' <param name="strDatdoc">Data del documento da cui aggiornare</param>
    ''' <param name="dbConn">db connection da utilizzare nella tx</param>
    ''' <returns>Integer come valore dell'id di chiamata. 0 se non è trovato il record</returns>
    ''' <remarks>Funzione che chiama la funzione di caricamento dati a partire da un movimento di impegno sull' ordine di produzione leggi numbers</remarks>
    ''' <revisionHistory><revision date="10/01/2013">Prima stesura</revision></revisionHistory>
    Public Overridable Function AggProesebDaMovordDao(ByVal strDitta As String, ByVal nOperaz As Integer, ByVal strNomtabTT As String, ByVal lII As Integer, ByVal strNomtabPes As String, ByVal lIIpes As Integer, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, ByVal strDatdoc As String, ByRef dbConn As DbConnection, ByRef dttMOtrans As DataTable) As Boolean

        ' Order-line counterpart of AggProesebDaMovmagDao. It writes pes_tipork 'O' with the
        ' pes_or* key filled and the pes_mm* key null or 0, and reads the value from valoremm
        ' instead of valore.
        Dim dblValoreMM As Decimal
        Dim dblValMMDis As Decimal
        Dim dblQta As Decimal
        Dim dblQtaDis As Decimal
        Dim drMovord As DataRow
        Dim dttScrit As New DataTable()
        Dim nSegno As Decimal
        Dim lEsecId As Integer
        Dim strDestask As String = ""

        Dim strSQL As String = ""
        Dim strPrevGrup As String = "", strDarave As String = ""
        Dim strTipoTask As String = ""
        Dim strSummary As String = ""
        Dim strGestcost As String = ""
        Dim strMoPrefix As String = "mo_"

        Try
            'se faccio aggiornamento da movimenti di lavorazione, comando problutts e ho come passaparamentro solo la riga (non l''aggiornamento) devo prendere riferimento dal movimento di lavcent riferito alla riga
            'perchè se il task impatta su quantià automatico da comando problutts é stato impostato "usa impegni in generaz ordini" è possibile che il campo quant nel mvmag di lavorazione non sia valorizzato in automatico
            'devo calcolar solo la quantita movimentata ricavando in automatico i lavori svolti dalla quantita che viene considerata lavorata sulla riga mentre con task manuali
            'la quant è sempre valorizzata
            If strNomtabTT = "MOTRANS" And lII = 0 Then
                ' Same prefix swap as for MMTRANS: the in-memory row needs the suffixes read
                ' below, and a missing ec_riga throws.
                drMovord = dttMOtrans.Select("ec_riga = " & lRiga.ToString())(0)
                strMoPrefix = "ec_"
            Else
                strSQL = " SELECT * FROM " & strNomtabTT & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND mo_riga = " & lRiga & " "
                If lII = 0 Then
                    ' Order rows are keyed by mo_numord rather than mo_numdoc, and the key applies
                    ' only when lII is 0.
                    strSQL = strSQL & " AND mo_tipork= " & CLN__STD.CStrSQL(strTipork) & " AND mo_anno = " & nAnno & " AND mo_serie =" & CLN__STD.CStrSQL(strSerie) & " AND mo_numord = " & lNumdoc & "   "
                End If
                dttScrit = oCldBase.OpenRecordset(strSQL, , dbConn)
                If dttScrit.Rows.Count = 0 Then
                    Throw New NTSException(oApp.Tr(Me, 129446576838876953, " Errore ! record |" & lRiga & "| inesistente su |" & strNomtabTT & "| in fase aggiornamento proeseb !!"))
                End If
                drMovord = dttScrit.Rows(0)
            End If

            'vedo di legge il task solo se il movimento è legato a un task, taskid e pmtaskid <> 0
            If CLN__STD.NTSCInt(drMovord(strMoPrefix & "commeca")) = 0 Or CLN__STD.NTSCInt(drMovord(strMoPrefix & "pmtaskid")) = 0 Then
                ' Returning before the counter is read means untied order lines consume no
                ' execution id.
                Return True
            End If

            lEsecId = oCldBase.LegNuma(strDitta, "PE", " ", CLN__STD.NTSCInt(drMovord(strMoPrefix & "commeca")), True, dbConn)
            lEsecId = oCldBase.AggNuma(strDitta, "PE", " ", CLN__STD.NTSCInt(drMovord(strMoPrefix & "commeca")), lEsecId, False, True, , dbConn)


            'calcolo il segno 
            'se é una registrazione sulle righe ordine di produzione, leggo la tabella movord e non metto il segno negativo
            'inserendo la quantià positiva e sottraendo i " lavoro svolto", aggiorno ordldist concluso ecc....
            If lII <> 0 Then
                If CLN__STD.NTSCStr(drMovord(strMoPrefix & "darave")) = "A" Then
                    nSegno = -1
                Else
                    nSegno = 1
                End If
            End If

            If lII = 0 Then
                ' Without lII the sign comes from the order class: "R" gives -1 and every other
                ' class gives +1, so no causal lookup is needed here.
                If drMovord(strMoPrefix & "tipork").ToString = "R" Then
                    nSegno = -1
                Else
                    nSegno = 1
                End If
            End If

            'vedo che task associare alla riga di impegno da cui è stato aggiornato il lavoro svolto e segnalo l'id di chiamata
            Call LegTaskGr(strDitta, CLN__STD.NTSCStr(drMovord(strMoPrefix & "commeca")), CLN__STD.NTSCStr(drMovord(strMoPrefix & "pmtaskid")), "TASKS", 0, False, strDestask,
                              strDarave, strTipoTask, strGestcost, strPrevGrup, strSummary, dbConn)


            'devo considerare la visibilità del task perchè se é interna 2 non va riportato
            If strGestcost = "2" Then
                dblQta = 0
            Else
                dblQta = CLN__STD.NTSCDec(drMovord(strMoPrefix & "quant"))
            End If

            dblQtaDis = 0

            dblValoreMM = CLN__STD.NTSCDec(drMovord(strMoPrefix & "valoremm"))
            dblValMMDis = 0




            'se il task impatta su quantita o tempi forzo a zero sulle righe di lavoro le quantita e valutazioni dischiuse
            'perchè tanto non verranno ereditate ne gia calcolate
            If strGestcost = "2" Then
                dblQtaDis = 0
            Else
                ' With quant 10 and pmqtadis 4, sign +1 gives 6 and sign -1 gives 14. With
                ' visibility "2" the result is 0 regardless.
                dblQtaDis = dblQta - (nSegno * (CLN__STD.NTSCDec(drMovord(strMoPrefix & "pmqtadis"))))
            End If

            dblValMMDis = 0
            'l'importo residuo
            dblValMMDis = dblValoreMM - (nSegno * (CLN__STD.NTSCDec(drMovord(strMoPrefix & "pmvaldis"))))

            If lIIpes <> 0 Then
                strSQL = "INSERT INTO " & strNomtabPes & " ( codditt, instid , "
            Else
                strSQL = "INSERT INTO " & strNomtabPes & " ( codditt, "
            End If

            strSQL = strSQL & " pes_commeca, " &
                    " pes_esecid, " &
                    " pes_taskid, " &
                    " pes_qtaesec, " &
                    " pes_workesec, " &
                    " pes_salcon, " &
                    " pes_pctworkcomp, " &
                    " pes_diffwork, " &
                    " pes_remworkdop, " &
                    " pes_diffqta, " &
                    " pes_remqtadop, " &
                    " pes_costesec, pes_data, " &
                    " pes_diffcost, " &
                    " pes_remcostdop, " &
                    " pes_note, pes_opnome, " &
                    " pes_segno, " &
                    " pes_tipork, " &
                    " pes_ortipork, " &
                    " pes_oranno, " &
                    " pes_orserie, " &
                    " pes_ornum, " &
                    " pes_orriga, " &
                    " pes_mmtipork, " &
                    " pes_mmanno, pes_mmserie, pes_mmnum, " &
                    " pes_mmriga, " &
                    " pes_paprogr, " &
                    " pes_olprogr " &
                    ") VALUES "
            If lIIpes <> 0 Then
                strSQL = strSQL & " ( " & CLN__STD.CStrSQL(strDitta) & " , " & lIIpes & " , "
            Else
                strSQL = strSQL & " ( " & CLN__STD.CStrSQL(strDitta) & " , "
            End If

            ' Values must follow the column list above. After 'O' the document key fills the
            ' pes_or* columns, and the pes_mm*, pes_paprogr and pes_olprogr columns get null or 0,
            ' the reverse of the movmag insert.
            strSQL = strSQL & "  " & CLN__STD.NTSCStr(drMovord(strMoPrefix & "commeca")) & ", " & lEsecId & ", " & CLN__STD.NTSCStr(drMovord(strMoPrefix & "pmtaskid")) & ", " & CLN__STD.CDblSQL(dblQta) & "," & CLN__STD.CDblSQL(0) & ",'" & CLN__STD.NTSCStr(drMovord(strMoPrefix & "pmsalcon")) & "', 0, " & CLN__STD.CDblSQL(0) & "," & CLN__STD.CDblSQL(0) & "," & CLN__STD.CDblSQL(dblQtaDis) & "," & CLN__STD.CDblSQL(0) & "," & CLN__STD.CDblSQL(dblValoreMM) & "," & CLN__STD.CDataSQL(strDatdoc) & "," & CLN__STD.CDblSQL(dblValMMDis) & "," & CLN__STD.CDblSQL(0) & ", LEFT(" & CLN__STD.CStrSQL(CLN__STD.NTSCStr(drMovord(strMoPrefix & "note"))) & ",255), " & CLN__STD.CStrSQL(oApp.User.Nome) & "," & IIf(nOperaz = 0, 1, -1).ToString & ", " & "'O', " & CLN__STD.CStrSQL(strTipork) & "," & nAnno & "," & CLN__STD.CStrSQL(strSerie) & ",  " & lNumdoc & "," & lRiga & "," & "null,0,null,0,0,  0, 0 ) "
            oCldBase.Execute(strSQL, , dbConn)
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            dttScrit.Clear()
        End Try

    End Function


#End Region

End Class
