' Keeps three kinds of data in the database, all through SQL strings built here and run through
' oCldBase with errors rewrapped as NTSException. AggProesebDaLavcentDao takes a work-centre row,
' either from the in-memory MMLAVCE table or from a query, and inserts one execution row into the
' PES table named by the caller. The row carries an execution id drawn from the "PE" counter of
' the row's job, and executed, difference and cost figures chosen by the task's cost-management
' code. The three Lottox methods read analotti to propose a new lot number, find a lot's number
' from its code, or check that a lot code is not used by another article. ScadenAggDtprevincpag
' rewrites the forecast payment or collection date on open instalments in scaden or scadenec.
Imports System.Data.Common
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Security.Cryptography


Partial Public Class CLDLBBASE
    Inherits MarshalByRefObject

    '-------------------------------------------------------------------------------
    Public Overridable Function AggProesebDaLavcentDao(ByVal strDitta As String, _
                                   ByVal nOperaz As Integer, ByVal strNomtabTT As String, _
                                ByVal lII As Integer, ByVal strNomtabPes As String, _
                                   ByVal lIIpes As Integer, ByVal strTipork As String, _
                                   ByVal nAnno As Integer, _
                                   ByVal strSerie As String, ByVal lNumdoc As Integer, _
                                ByVal lRiga As Integer, ByVal lRigaa As Integer, _
                                   ByVal strDatdoc As String, ByRef dbConn As DbConnection, _
                                   ByRef dttMMlavce As DataTable) As Boolean


        '***********************************************************************
        'Aggiorna la tabella PROESEB con quanto presente su LAVCENTT/MMLAVCE
        'Richiamato da ConvdocaProesebDao prima della lettura di OLPROGR.
        'Devono gia essere definiti I campi pes_olprogr e pes_paprogr
        '***********************************************************************
        Dim strSql As String = ""
        Dim rsLavcent As New DataTable
        Dim dtrLavcent As DataRow
        Dim cvalore As Decimal, dRemQtaDop As Decimal
        Dim lEsecId As Integer, dDiffWork As Decimal
        Dim dDiffCost As Decimal, dRemWorkDop As Decimal
        Dim dRemCostDop As Decimal
        Dim dQtaEsec As Decimal, dWorkEsec As Decimal
        Dim strTipoTask As String = "", strGestcost As String = ""
        Dim strDestask As String = ""
        Dim strDarave As String = ""
        Dim strPrevGrup As String = "", strSummary As String = ""
        Dim nRow As Decimal
        Dim dDiffQta As Decimal

        Try

            ' With MMLAVCE and lII = 0 the row comes from the caller's table; if no row matches,
            ' indexing (0) raises an exception that the Catch below rewraps.
            If strNomtabTT = "MMLAVCE" And lII = 0 Then
                dtrLavcent = dttMMlavce.Select("lce_riga = " & lRiga.ToString & " AND lce_rigaa = " & lRigaa.ToString)(0)
            Else

                ' Only company, line and phase always filter the query; the document key is added
                ' only when lII is 0, so with a non-zero lII the first matching row is taken
                ' whatever document it belongs to.
                strSql = " SELECT * FROM " & strNomtabTT & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                               " AND lce_riga = " & lRiga & "  AND lce_rigaa = " & lRigaa & " "
                If lII = 0 Then
                    strSql = strSql & " AND lce_tipork= " & CLN__STD.CStrSQL(strTipork) & " AND lce_anno = " & nAnno & " AND lce_serie =" & CLN__STD.CStrSQL(strSerie) & _
                                " AND lce_numdoc = " & lNumdoc & "   "
                End If
                rsLavcent = oCldBase.OpenRecordset(strSql,, dbConn)
                ' An empty result is an error rather than a skip, so a missing phase stops the
                ' whole update.
                If rsLavcent.Rows.Count = 0 Then
                    'Errore ! record |xxx| fase n° |yyy| inesistente su |ZZZ| in aggiornamento proeseB !!
                    Throw New NTSException(oApp.Tr(Me, 129449292973154297, " Errore ! record |" & lRiga & "| fase n° |" & lRigaa & "| inesistente su |" & strNomtabTT & _
                                                   "| in fase aggiornamento proeseb !!"))
                End If

                ' When several rows match, only the first is used.
                dtrLavcent = rsLavcent.Rows(0)
            End If

            'Almeno commessa e task devono essere valorizzati
            If CLN__STD.NTSCInt(dtrLavcent!lce_commeca) = 0 Or CLN__STD.NTSCInt(dtrLavcent!lce_pmtaskid) = 0 Then
                ' Returning True without writing anything lets callers treat lines with no job or
                ' no task as processed.
                Return True
            End If

            '***********************************************************
            'Lettura PROESEB
            '***********************************************************
            lEsecId = oCldBase.LegNuma(strDitta, "PE", " ", CLN__STD.NTSCInt(dtrLavcent!lce_commeca), True, dbConn)
            ' The value read from the "PE" counter for this job is passed to AggNuma, and its
            ' return becomes the pes_esecid of the row written below.
            lEsecId = oCldBase.AggNuma(strDitta, "PE", " ", CLN__STD.NTSCInt(dtrLavcent!lce_commeca), lEsecId, False, True, "", dbConn)

            ' nRow stays 1, so each planned amount below is subtracted once.
            nRow = 1

            '***********************************************************
            'Lettura TASKMOD
            '***********************************************************
            Me.LegTaskGr(strDitta, CLN__STD.NTSCStr(dtrLavcent!lce_commeca), _
                                              CLN__STD.NTSCStr(dtrLavcent!lce_pmtaskid), "TASKS", 0, False, _
                                              strDestask, strDarave, strTipoTask, strGestcost, _
                                              strPrevGrup, strSummary, Nothing)

            'metto in append i valori delle +2
            Select Case strGestcost
                ' Code "2" records no executed quantity or time, "4" records time only and "5"
                ' records both. Any other code leaves both at the Decimal default of 0.
                Case "2"
                    dQtaEsec = 0
                    dWorkEsec = 0
                Case "4"
                    dQtaEsec = 0
                    dWorkEsec = CLN__STD.NTSCDec(dtrLavcent!lce_tempese)
                Case "5"
                    dQtaEsec = CLN__STD.NTSCDec(dtrLavcent!lce_qtaes)
                    dWorkEsec = CLN__STD.NTSCDec(dtrLavcent!lce_tempese)
            End Select

            ' The line value is written to pes_costesec for every cost-management code, unlike
            ' quantity and time.
            cvalore = CLN__STD.NTSCDec(dtrLavcent!lce_valore)

            'metto le appendici nelle scritture della proeseb
            dRemQtaDop = 0
            ' The remaining-work, remaining-quantity and remaining-cost fields are always written
            ' as 0 by this method.
            dRemWorkDop = 0
            dRemCostDop = 0

            Select Case strGestcost
                ' These differences follow the same codes as the executed figures. For example,
                ' with code "5", lce_qtaes 12 and lce_pmqtadisq 10, dDiffQta = 12 - 1*10 = 2; with
                ' code "2", or a code not listed, both stay 0.
                Case "2"
                    dDiffQta = 0
                    dDiffWork = 0
                Case "4"
                    dDiffQta = 0
                    ' Time difference is executed time minus planned time, e.g. 8 - 1*6 = 2 hours.
                    dDiffWork = CLN__STD.NTSCDec(dtrLavcent!lce_tempese) - (nRow * CLN__STD.NTSCDec(dtrLavcent!lce_pmqtadis))
                Case "5"
                    dDiffQta = CLN__STD.NTSCDec(dtrLavcent!lce_qtaes) - (nRow * CLN__STD.NTSCDec(dtrLavcent!lce_pmqtadisq))
                    dDiffWork = CLN__STD.NTSCDec(dtrLavcent!lce_tempese) - (nRow * CLN__STD.NTSCDec(dtrLavcent!lce_pmqtadis))
            End Select


            ' Value minus planned value, e.g. 500 - 420 = 80; it is written to pes_diffcost.
            dDiffCost = CLN__STD.NTSCDec(dtrLavcent!lce_valore) - (nRow * CLN__STD.NTSCDec(dtrLavcent!lce_pmvaldis))
            ' The instid column is included only for a non-zero lIIpes. The VALUES part below
            ' branches on the same test, so the column list and the values stay the same length.
            If lIIpes <> 0 Then
                strSql = "INSERT INTO " & strNomtabPes & " ( codditt, instid , "
            Else
                strSql = "INSERT INTO " & strNomtabPes & " ( codditt, "
            End If
            strSql = strSql & " pes_commeca,  pes_esecid,  pes_taskid,  " & _
                               "pes_qtaesec,  pes_workesec,  pes_salcon,  pes_pctworkcomp,  pes_diffwork, " & _
                               " pes_remworkdop,  pes_diffqta,  pes_remqtadop,  pes_costesec, pes_data, " & _
                               " pes_diffcost,  pes_remcostdop,  pes_note, " & _
                               "pes_opnome,  pes_segno,  pes_tipork,  pes_ortipork,  pes_oranno,  pes_orserie, " & _
                               " pes_ornum,  pes_orriga,  pes_mmtipork,  pes_mmanno, pes_mmserie, " & _
                               "pes_mmnum,  pes_mmriga,  pes_paprogr,  pes_olprogr ) VALUES "

            ' Here lIIpes itself becomes the instid value, matching the column added above.
            If lIIpes <> 0 Then
                strSql = strSql & " ( " & CLN__STD.CStrSQL(strDitta) & " , " & lIIpes & " , "
            Else
                strSql = strSql & " ( " & CLN__STD.CStrSQL(strDitta) & " , "
            End If

            ' Values map by position: dQtaEsec to pes_qtaesec, dWorkEsec to pes_workesec, cvalore
            ' to pes_costesec, strDatdoc to pes_data.
            strSql = strSql & "  " & CLN__STD.NTSCStr(dtrLavcent!lce_commeca) & ", " & lEsecId & ", " & _
                                "" & CLN__STD.NTSCStr(dtrLavcent!lce_pmtaskid) & ", " & _
                                "" & CLN__STD.CDblSQL(dQtaEsec) & "," & CLN__STD.CDblSQL(dWorkEsec) & "," & _
                                "" & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrLavcent!lce_pmsalcon)) & ", " & _
                                "0, " & CLN__STD.CDblSQL(dDiffWork) & "," & _
                                "" & CLN__STD.CDblSQL(dRemWorkDop) & "," & CLN__STD.CDblSQL(dDiffQta) & "," & _
                                "" & CLN__STD.CDblSQL(dRemQtaDop) & "," & _
                                "" & CLN__STD.CDblSQL(cvalore) & "," & CLN__STD.CDataSQL(strDatdoc) & "," & _
                                "" & CLN__STD.CDblSQL(dDiffCost) & "," & _
                                "" & CLN__STD.CDblSQL(dRemCostDop) & ", LEFT(" & _
                                "" & CLN__STD.CStrSQL(CLN__STD.NTSCStr(dtrLavcent!lce_note)) & ",255), " & _
                                "" & CLN__STD.CStrSQL(oApp.User.Nome) & "," & IIf(nOperaz = 0, 1, -1).ToString & ", " & _
                                "'L', " & _
                                "null,0,null,0,0, " & CLN__STD.CStrSQL(strTipork) & "," & nAnno & "," & CLN__STD.CStrSQL(strSerie) & ",  " & _
                                "" & lNumdoc & "," & lRiga & ",  0," & lRigaa & ")"

            ' The insert runs on the caller's dbConn, so it joins whatever transaction the caller
            ' holds.
            oCldBase.Execute(strSql,, dbConn)

            Return True

        Catch ex As Exception
            ' GestError receives the SQL text, so the error report shows the statement that was
            ' being built or run.
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError))
        Finally
            ' rsLavcent is cleared even on the in-memory path, where it is still the empty table
            ' created at declaration.
            rsLavcent.Clear()
        End Try

    End Function

    '11/04/2012 generico
    Public Overridable Function LottoxCreaID(ByVal strDitta As String, ByRef lId As Integer, Optional ByRef dbConn As DbConnection = Nothing) As Boolean

        '****************************************************************
        'Serve per cercare il progressivo disponibile su analotti e ritorna il codice
        '****************************************************************
        Dim dttLetto As New DataTable
        Dim strSql As String = ""

        ' lId is reset before the query, so a caller never keeps a stale value after a successful
        ' call.
        lId = 0

        Try
            ' Numbers from 999999000 upward are left out of the maximum, so they never push the
            ' next proposed number. For example, if the highest lot below that bound is 1200, lId
            ' becomes 1201.
            strSql = "SELECT max(alo_lotto) as ID FROM analotti WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND alo_lotto < 999999000"
            dttLetto = oCldBase.OpenRecordset(strSql,, dbConn)
            ' A MAX without GROUP BY returns one row even when the company has no lots, so this
            ' test passes and the value depends on how NTSCInt treats the null.
            If dttLetto.Rows.Count > 0 Then
                ' The number is only computed, not written, so nothing is reserved in analotti by
                ' this call.
                lId = CLN__STD.NTSCInt(dttLetto.Rows(0)("ID")) + 1
            End If

            dttLetto.Clear()

            Return True


        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError))
        Finally
            dttLetto.Clear()
        End Try


    End Function

    '11/04/2012 generico
    Public Overridable Function LottoxGetID(ByVal strDitta As String, ByVal strCodart As String, _
                                  ByVal strLottox As String, ByRef lId As Integer, _
                                  Optional ByRef dbConn As DbConnection = Nothing) As Boolean

        '****************************************************************
        'Legge analotti per recuperare il codice del lotto in oggetto
        '****************************************************************
        Dim dttLetto As New DataTable
        Dim strSql As String = ""

        ' A lot that is not found leaves lId at 0, and the function still returns True. Callers
        ' must test lId, not the return value.
        lId = 0

        Try
            ' The search is by article and lot code together, so the same lot code on another
            ' article is not found here.
            strSql = "SELECT alo_lotto FROM analotti " & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND alo_codart = " & CLN__STD.CStrSQL(strCodart) & _
                     " AND alo_lottox = " & CLN__STD.CStrSQL(strLottox)

            dttLetto = oCldBase.OpenRecordset(strSql,, dbConn)

            If dttLetto.Rows.Count > 0 Then
                ' If several rows share article and lot code, the first one returned gives the
                ' number.
                lId = CLN__STD.NTSCInt(dttLetto.Rows(0)("alo_lotto"))
            End If

            dttLetto.Clear()

            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError))
        Finally
            dttLetto.Clear()
        End Try


    End Function

    '11/04/2012 generico
    Public Overridable Function LottoxCheckLottoUnivoco(ByVal strDitta As String, ByVal strCodart As String, _
                                  ByVal strLottox As String, ByRef strCodartOut As String) As Boolean

        '****************************************************************
        'Verifica se il lotto passato esiste con un altro articolo.
        'Ritorna il codice articolo trovato
        '****************************************************************
        Dim dttLetto As New DataTable
        Dim strSql As String = ""

        ' This initial value is never what the caller sees, since both branches below return
        ' explicitly.
        LottoxCheckLottoUnivoco = True

        Try
            strCodartOut = ""
            ' Rows for the same article are excluded, so a match means the lot code is already
            ' used by a different article.
            strSql = "SELECT alo_codart FROM analotti " & _
                      " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                      " AND alo_codart <> " & CLN__STD.CStrSQL(strCodart) & _
                      " AND alo_lottox = " & CLN__STD.CStrSQL(strLottox)

            ' No connection is passed here, unlike the two lookup methods above, so this read does
            ' not use a caller's dbConn.
            dttLetto = oCldBase.OpenRecordset(strSql)

            If dttLetto.Rows.Count > 0 Then
                ' Only the first other article found is reported. False means the lot code is not
                ' unique, and True means no other article uses it.
                strCodartOut = CLN__STD.NTSCStr(dttLetto.Rows(0)("alo_codart"))
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError))
        Finally
            dttLetto.Clear()
        End Try


    End Function


    ''' <summary>
    ''' Each argument pair is an inclusive BETWEEN range on account, master record, document date
    ''' and due date. strTipoScad "E" means any value of sc_integr.
    ''' </summary>
    Public Overridable Function ScadenAggDtprevincpag(ByVal strDitta As String, ByVal bScadenec As Boolean, _
                              ByVal strDataScadDa As String, ByVal strDataScadA As String, _
                              ByVal strDataDocDa As String, ByVal strDataDocA As String, _
                              ByVal lAnagenDa As Integer, ByVal lAnagenA As Integer, _
                              ByVal lContoDa As Integer, ByVal lContoA As Integer, ByVal strTipoScad As String) As Boolean

        Dim strQuery As String, strTable As String

        strQuery = ""
        strTable = "scaden"
        Try
            ' bScadenec switches every table reference in the statement, since strTable is used in
            ' the SET, FROM, JOIN and WHERE parts.
            If bScadenec Then strTable = "scadenec"

            ' The first non-zero source of days wins. The order is the account and payment-type
            ' delay, then the rating-table delay for D or A, then the payment type's average
            ' collection or payment days for D or A, else sc_datsca itself. For example, with no
            ' account override, sc_darave 'D', rating delay 0 and tb_ggmedinc 15, the date becomes
            ' due date plus 15 days. The outer isnull keeps sc_datsca if the result is null.
            strQuery = "UPDATE " & strTable & " " & _
                    "SET sc_dtprevip = isnull(" & _
                    "	CASE WHEN isnull(clistpg.cts_ggritmed, 0) <> 0 THEN " & _
                    "		DATEADD(d, clistpg.cts_ggritmed, sc_datsca) " & _
                    "	ELSE " & _
                    "		CASE WHEN sc_darave = 'D' AND isnull(tabrtst.tb_ggritmed, 0) <> 0 THEN  " & _
                    "			DATEADD(d, tabrtst.tb_ggritmed, sc_datsca) " & _
                    "		ELSE " & _
                    "			CASE WHEN sc_darave = 'A' AND isnull(tabrtst.tb_ggritmedpag, 0) <> 0 THEN " & _
                    "				DATEADD(d, tabrtst.tb_ggritmedpag, sc_datsca) " & _
                    "			ELSE " & _
                    "				CASE WHEN sc_darave = 'D' AND isnull(tabstpg.tb_ggmedinc, 0) <> 0 THEN " & _
                    "					DATEADD(d, tabstpg.tb_ggmedinc, sc_datsca) " & _
                    "				ELSE " & _
                    "					CASE WHEN sc_darave = 'A' AND isnull(tabstpg.tb_ggmedpag, 0) <> 0 THEN " & _
                    "						DATEADD(d, tabstpg.tb_ggmedpag, sc_datsca) " & _
                    "					ELSE " & _
                    "						sc_datsca " & _
                    "					END " & _
                    "				END " & _
                    "			END " & _
                    "		END" & _
                    "		END, sc_datsca) " & _
                    "FROM " & strTable & " " & _
                    "INNER JOIN anagra ON " & strTable + ".codditt = anagra.codditt AND " & strTable + ".sc_conto = anagra.an_conto " & _
                    "LEFT JOIN clistpg ON clistpg.codditt = " & strTable + ".codditt AND clistpg.cts_conto = " & strTable + ".sc_conto AND clistpg.cts_codstpg = " & strTable + ".sc_codstpg " & _
                    "LEFT JOIN tabrtst ON tabrtst.codditt = " & strTable + ".codditt AND tabrtst.tb_codstpg = " & strTable + ".sc_codstpg AND tabrtst.tb_trating = anagra.an_trating " & _
                    "LEFT JOIN tabstpg ON " & strTable + ".sc_codstpg = tabstpg.tb_codstpg " & _
                    "WHERE " & strTable + ".codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND sc_fldatprbl = 'N' " & _
                    " AND sc_flsaldato = 'N' " & _
                    " AND sc_conto BETWEEN " & lContoDa & " AND " & lContoA & _
                    " AND anagra.an_codanag BETWEEN " & lAnagenDa & " AND " & lAnagenA & _
                    " AND sc_datdoc BETWEEN " & CLN__STD.CDataSQL(strDataDocDa) & " AND " & CLN__STD.CDataSQL(strDataDocA) & _
                    " AND sc_datsca BETWEEN " & CLN__STD.CDataSQL(strDataScadDa) & " AND " & CLN__STD.CDataSQL(strDataScadA)


            ' Any value other than "E" is matched exactly against sc_integr.
            If strTipoScad <> "E" Then
                strQuery += " AND sc_integr = " & CLN__STD.CStrSQL(strTipoScad)
            End If

            ' The update runs without a caller connection and the method returns True whatever the
            ' number of rows changed.
            oCldBase.Execute(strQuery)

            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strQuery, oApp.InfoError))
        End Try

    End Function


End Class
