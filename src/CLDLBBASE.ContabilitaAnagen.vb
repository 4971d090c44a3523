' Keeps accounting and registry data consistent for a company. It issues progressive registration
' numbers per company and date from TABREGB, and next instance ids from ORDERTBL. It reads a
' registry record from ANAGEN or, at a given date, from ANASTO. It flags tablipe periods for
' reprocessing, checks accounts against the budget, classifies an account, tests whether a date
' falls in an accounting year, and sends registry changes to the related tables. Every method
' routes failures through GestError and rethrows them as NTSException, so callers see only that
' exception type.
Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports System.Data.OleDb
Imports System.Math
Imports System.Windows.Forms
Imports System.Reflection

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject 

    ''' <summary>
    ''' Returns the next registration number for a company and date. It reads the TABREGB row for
    ''' that pair, adds one to tb_regbnum and writes the result back on the same dbConn. For
    ''' example, a stored 4 becomes 5, which is saved and returned. With no row, it inserts one with
    ''' number 1 and returns 1.
    ''' </summary>
    Public Overridable Function LegAggRegcDitt(ByVal strCodditt As String, ByVal strData As String, ByRef dbConn As DbConnection) As Integer
        Dim sSQL As String = ""
        Dim dt As DataSet = Nothing
        Dim nNumreg As Integer = 0
        Try
            Dim vArgCust As ArrayList
            Dim oRet As Object = Nothing
            vArgCust = New ArrayList(New Object() {strCodditt, strData, dbConn})
            ' When CheckInvokeCustomFunction returns True, the method returns oRet as Integer and
            ' skips its own logic. It also takes the connection back from the argument list,
            ' because it may have been replaced there.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod(), vArgCust, oRet) Then
                dbConn = CType(vArgCust(2), DbConnection)
                Return CLN__STD.NTSCInt(oRet)
            End If


            ' The setting defaults to "0", so numbering stays per exact date unless
            ' NumerazioneSuAnno is enabled.
            Dim bAnnoCorrAttivo = CBool(GetSettingBus("OPZIONI", ".", ".", "NumerazioneSuAnno", "0", " ", "0"))

            'cambio la data in modo da avere sequenze su base annuale
            If bAnnoCorrAttivo = True Then
                ' Any date is moved to the first of January of its year, so every registration in
                ' that year shares one TABREGB row and one counter. The string is rebuilt in the
                ' current culture's short date format before CDataSQL uses it.
                Dim dtAnno = NTSCDate(strData)
                Dim dtInizioAnno As New Date(dtAnno.Year, 1, 1)
                strData = dtInizioAnno.ToShortDateString
            End If

            sSQL = "SELECT * FROM TABREGB " & _
                   "Where tb_regbdata = " & CDataSQL(strData) & _
                                  " and codditt = " & CStrSQL(strCodditt)

            dt = oCldBase.OpenRecordset(sSQL, , "TABREGB", , dbConn)

            ' No row yet for this company and date means this is the first registration, so the
            ' key row is created rather than updated.
            If dt.Tables("TABREGB").Rows.Count = 0 Then
                'Inserimento della chiave
                nNumreg = 1
                sSQL = "INSERT INTO TABREGB ( codditt, tb_regbdata, tb_regbnum ) values (" & CStrSQL(strCodditt) & "," & CDataSQL(strData) & ", " & nNumreg & ")"

            Else
                'Registrazioni successive inserimento chiave
                nNumreg = NTSCInt(dt.Tables("TABREGB").Rows(0)("tb_regbnum").ToString) + 1
                ' The new number is written back using the same date and company filter as the
                ' read, so the next call continues from it.
                sSQL = "UPDATE TABREGB SET " & _
                                    " tb_regbnum = " & nNumreg & " " & _
                                "Where tb_regbdata = " & CDataSQL(strData) & _
                                    " and codditt = " & CStrSQL(strCodditt)
            End If
            ' The read result is discarded before the write, because only nNumreg is still needed.
            dt.Tables.Clear()
            oCldBase.Execute(sSQL, , dbConn)
            Return nNumreg
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))

        End Try
    End Function

    ''' <summary>
    ''' Loads a registry record into dttOut. Passing Date.MinValue reads the general ANAGEN record.
    ''' Any other date reads the ANASTO history row whose as_datini..as_datfin range contains that
    ''' date. The method returns False when nothing is found; dttOut then holds the empty result of
    ''' the last query.
    ''' </summary>
    Public Overridable Function LegAngeDataRkAll(ByVal nValuein As Integer, ByVal dtDataval As Date, ByRef dttOut As DataTable) As Boolean
        Dim sSQL As String = ""
        Dim bGenerica As Boolean
        Try
            ' Date.MinValue is the sentinel that means no date, so no history lookup is done.
            bGenerica = (dtDataval = Date.MinValue)
            If bGenerica Then
                sSQL = " SELECT * FROM ANAGEN WHERE ag_codanag = " & nValuein.ToString
            Else
                sSQL = " SELECT * FROM ANASTO WHERE as_codanag = " _
                        & nValuein.ToString _
                        & " AND as_datini <= " & CDataSQL(dtDataval) _
                        & " AND as_datfin >= " & CDataSQL(dtDataval)
            End If
            dttOut = oCldBase.OpenRecordset(sSQL)

            If dttOut.Rows.Count = 0 Then
                ' For a dated lookup with no covering interval, the code falls back to the row
                ' with the earliest as_datini for the same code, even when the requested date lies
                ' outside every interval.
                If Not bGenerica Then
                    'cerco il primo disponibile 
                    sSQL = " SELECT TOP 1 * FROM ANASTO WHERE as_codanag = " _
                            & nValuein.ToString & " ORDER BY as_datini ASC"
                    dttOut = oCldBase.OpenRecordset(sSQL)
                    If dttOut.Rows.Count = 0 Then
                        Return (False)
                    End If
                Else
                    ' Ritorno false
                    Return (False)
                End If
            End If

            ' The table is renamed after its source, so callers can tell a general record from a
            ' history row; the column prefixes differ (ag_ and as_).
            If bGenerica Then
                dttOut.TableName = "ANAGEN"
            Else
                dttOut.TableName = "ANASTO"
            End If

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))

        End Try
    End Function


    '*
    '* Ottiene dalla ORDERTBL il numero del prossimo id per le tabelle che lo gestiscono 
    '*

    '* Argomenti:
    '*
    '* + STRNOMTAB  : nome fisico della tabella di cui ottenere il prossimo id
    '* + BARCPROC  : true se la tabella e' una tabelle di archivi proc (database'd'archivio proc)
    Public Overridable Function GetTblInstId(ByVal strNomtab As String, ByVal bArcproc As Boolean) As Integer
        Try
            ' Same as the three-argument overload, but with no explicit connection.
            Return (GetTblInstId(strNomtab, bArcproc, Nothing))
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))

        End Try
    End Function

    ''' <summary>
    ''' Allocates the next instance id for strNomtab. It reads ot_instid from ORDERTBL and adds one,
    ''' wrapping past 1000000 back to 1. It saves the new value, then deletes any rows of strNomtab
    ''' already carrying that id, so the caller starts with an empty slot. For example, 999999 gives
    ''' 1000000, and 1000000 gives 1.
    ''' </summary>
    Public Overridable Function GetTblInstId(ByVal strNomtab As String, ByVal bArcproc As Boolean, ByVal dbConn As DbConnection) As Integer
        Dim sSQL As String = ""
        Dim dt As New System.Data.DataSet
        Dim nTblInstId As Integer = 0


        Try

            Dim vArgCust As ArrayList
            Dim oRet As Object = Nothing

            vArgCust = New ArrayList(New Object() {strNomtab, bArcproc, dbConn})
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod(), vArgCust, oRet) Then
                dbConn = CType(vArgCust(2), DbConnection)
                Return CLN__STD.NTSCInt(oRet)
            End If

            ' Single quotes in the table name are doubled, because the name is embedded as a
            ' string literal in the filter.
            sSQL = "SELECT ot_instid FROM ordertbl WHERE ot_nometab = '" & strNomtab.Replace("'", "''") & "' "
            ' bArcproc chooses the process database (DBPRC) over the company database (DBAZI); the
            ' counter read, the update and the delete all go to the same one.
            dt = oCldBase.OpenRecordset(sSQL, IIf(bArcproc, DBTIPO.DBPRC, DBTIPO.DBAZI), "ORDERTBL", , dbConn)
            ' Every table that uses instance ids must have a row in ORDERTBL; otherwise the method
            ' throws rather than creating one.
            If dt.Tables("ORDERTBL").Rows.Count = 0 Then
                dt.Tables.Clear()
                Throw New NTSException(oApp.Tr(Me, 127939842516406250, "GetTblInstID: non è stata trovata la tabella '|" & strNomtab & "|' nella ORDERTBL"))
            Else

                nTblInstId = NTSCInt(dt.Tables("ORDERTBL").Rows(0)("ot_instid").ToString) + 1

                ' The counter cycles within 1..1000000. After a wrap, old ids are reused, which is
                ' why the delete below is needed.
                If nTblInstId > 1000000 Then nTblInstId = 1

                dt.Tables.Clear()

                sSQL = "UPDATE ordertbl SET ot_instid = " & nTblInstId _
                   & " WHERE ot_nometab = '" & strNomtab.Replace("'", "''") & "' "

                oCldBase.Execute(sSQL, IIf(bArcproc, DBTIPO.DBPRC, DBTIPO.DBAZI), dbConn)

                ' Here strNomtab is used as the table name itself, not as a quoted value. The
                ' target table therefore needs an instid column.
                sSQL = "DELETE  FROM " & strNomtab & " " _
                       & "WHERE instid = " & nTblInstId

                oCldBase.Execute(sSQL, IIf(bArcproc, DBTIPO.DBPRC, DBTIPO.DBAZI), dbConn)


                Return nTblInstId

            End If


        Catch ex As Exception
            ' The failing statement in sSQL is passed to GestError, so the error report shows
            ' which of the three queries failed.
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError))

        End Try

    End Function

    ''' <summary>
    ''' Deletes every row of strNomtab with the given instance id, freeing a slot allocated by
    ''' GetTblInstId. No connection is passed here, so it does not join a caller's dbConn. It
    ''' returns True or throws.
    ''' </summary>
    Public Overridable Function ResetTblInstId(ByVal strNomtab As String, ByVal bArcproc As Boolean, ByVal instid As Integer) As Boolean
        Dim sSQL As String = ""


        Try
            sSQL = "DELETE FROM " & strNomtab & " WHERE instid = " & instid

            oCldBase.Execute(sSQL, IIf(bArcproc, DBTIPO.DBPRC, DBTIPO.DBAZI))

            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError))

        End Try

    End Function

    ''' <summary>
    ''' Sets tb_darielab to 'S' on the company's tablipe rows from the month of strDatreg onward.
    ''' These are rows with tb_lipecodatti &lt;= 0, tb_prodef 'P' and tb_lipemese other than 13. For
    ''' a date in month 3 of year N, the filter matches months 3 to 12 of N and every month of later
    ''' years.
    ''' </summary>
    Public Overridable Function InvalidaLiqIVA(ByVal strDitta As String, ByVal strDatreg As String, Optional ByVal dbConn As DbConnection = Nothing) As Boolean
        Dim sSQL As String = ""
        Dim nAnno As Integer = 0
        Dim nMese As Integer = 0
        Try
            nAnno = NTSCDate(strDatreg).Year
            nMese = NTSCDate(strDatreg).Month
            sSQL = "UPDATE tablipe " _
                   & "SET tb_darielab = 'S'  " _
                   & "WHERE codditt = " & CStrSQL(strDitta) _
                   & " AND tb_lipecodatti <= 0 " _
                   & " AND tb_prodef = 'P' " _
                   & " AND tb_lipemese <> 13 " _
                   & " AND (tb_lipeanno > " & nAnno.ToString _
                   & " OR (tb_lipeanno = " & nAnno.ToString _
                   & " AND tb_lipemese >= " & nMese.ToString & "))"

            oCldBase.Execute(sSQL, , dbConn)
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError))

        End Try


    End Function

    'Scopo della funzione e'controllare se un conto di tipork costo o ricavo fa parte del budget commessa di statistica centro di ricavo gen analitica per considerarlo quando si fanno le ripartizioni 
    Public Overridable Function EsisteBudget(ByVal strCodditt As String, ByVal strTipork As String, ByVal lConto As Integer, ByVal nCodcena As Integer, ByVal strCodcfam As String, ByVal lCommeca As Integer, ByVal strSubcommeca As String, ByVal nEscomp As Integer, ByVal bTestBudget As Boolean) As Boolean
        ' For the "L" and "E" types, the result is True only when a budget row exists for the
        ' account with the matching key fields. The other key fields must hold their empty values:
        ' 0 or a single space.
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim bTestSottocommeca As Boolean = False
        Try

            'Se non devo controllare allora ritorno True
            If bTestBudget = False Then Return True

            'Se si è richiesto di non controllare la sottocommessa e sono sulla commessa allora non faccio più un controllo a livello di budget
            If bTestBudget = True And strTipork = "C" Then Return True

            'Genero la query per ottenere il raggruppamento commessa statistica ed il relativo raggruppamento per comporre il budget in base al tipork
            Select Case strTipork
                Case "C"
                    bTestSottocommeca = CBool(GetSettingBus("OPZIONI", ".", ".", "TestBudgetSottocommesse", "-1", " ", "-1"))
                    sSQL = "select bu_conto from budget where  bu_tipork = '" & strTipork _
                            & "' and bu_escomp = 0 and  bu_commeca = " & lCommeca.ToString _
                            & " and bu_subcommeca = '" & IIf(bTestSottocommeca = False, " ", strSubcommeca).ToString _
                            & "' and  bu_codcena = 0 and bu_codcfam = ' ' and bu_conto = " & lConto.ToString

                ' For "L", the match is on the year and family code, with the job fields empty and
                ' cost centre 0.
                Case "L"
                    sSQL = "select bu_conto from budget where  bu_tipork = '" & strTipork _
                            & "' and bu_escomp = " & nEscomp.ToString _
                            & " and  bu_commeca = 0 and bu_subcommeca = ' ' and  bu_codcena = 0 and bu_codcfam = '" & strCodcfam.Replace("'", "''") _
                            & "' and bu_conto = " & lConto.ToString

                ' For "E", the match is on the year and cost centre, with the job fields and
                ' family code empty.
                Case "E"
                    sSQL = "select bu_conto from budget where  bu_tipork = '" & strTipork _
                            & "' and bu_escomp = " & nEscomp.ToString _
                            & " and  bu_commeca = 0 and bu_subcommeca = ' ' and  bu_codcena = " & nCodcena.ToString _
                            & " and bu_codcfam = ' ' and bu_conto = " & lConto.ToString
            End Select

            'Eseguo la Query
            dt = oCldBase.OpenRecordset(sSQL)

            'Se non ho trovato il conto all'interno del budget commessa allora lo salto
            If dt.Rows.Count = 0 Then
                ' The table is cleared on both paths; the answer depends only on whether any row
                ' matched.
                dt.Clear()
                Return False
            Else
                dt.Clear()
                Return True
            End If


        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError))

        End Try

    End Function

    ''' <summary>
    ''' Classifies an account by joining its anagra row through TABMAST, TABCLAS, TABGRUC and
    ''' TABPCON, plus TABANAZ, and uses only the first row. tb_tipomast "C" or "F" is returned as
    ''' is. Otherwise the balance section decides. Section "1" gives "A" or "Q", section "2" gives
    ''' "K" or "R", "3" gives "O" and "4" gives "Z".
    ''' </summary>
    Public Overridable Function RitornaTipoConto(ByVal lConto As Integer, ByVal strDitta As String) As String
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim strDarave As String = ""

        Try
            sSQL = "SELECT tb_struttura, tb_sezbil, tb_darave, tb_tipomast, tb_sezbilm, an_cksegno " _
                   & "FROM ((((TABPCON INNER JOIN TABGRUC " _
                   & "ON tabpcon.tb_codpcon = tabgruc.tb_codpcon) INNER JOIN TABCLAS " _
                   & "ON tabpcon.tb_codpcon = tabclas.tb_codpcon AND tabgruc.tb_codgruc = tabclas.tb_gruclas " _
                   & "AND tabgruc.tb_codpcon = tabclas.tb_codpcon) INNER JOIN TABMAST " _
                   & "ON tabpcon.tb_codpcon = tabmast.tb_codpcon AND tabclas.tb_codclas = tabmast.tb_clasmast " _
                   & "AND tabclas.tb_codpcon = tabmast.tb_codpcon) INNER JOIN ANAGRA " _
                   & "ON tabmast.tb_codmast = anagra.an_codmast AND tabmast.tb_codpcon = anagra.an_codpcon) INNER JOIN TABANAZ " _
                   & "ON anagra.an_codpcon = tabanaz.tb_azcodpcon " _
                   & "WHERE anagra.codditt = " & CStrSQL(strDitta) & " AND an_conto = " & lConto.ToString


            dt = oCldBase.OpenRecordset(sSQL)

            ' An empty join means the chart-of-accounts setup is incomplete, so the query text is
            ' put in the message to help find the missing link.
            If dt.Rows.Count = 0 Then
                Throw New NTSException(oApp.Tr(Me, 128462517571264000, "Non è stato possibile ottenere il tipo di appartenenza per il conto |" & lConto & "|. " & vbCrLf & "La seguente query non ha restituito nessun dato (probabile non corretta impostazione del database)" & vbCrLf & "|" & sSQL & "|"))
            End If

            ' The mastro type wins over the balance section, so "C" and "F" accounts never reach
            ' the section logic.
            If dt.Rows(0)("tb_tipomast").ToString = "C" Then
                dt.Clear()
                Return "C"
            ElseIf dt.Rows(0)("tb_tipomast").ToString = "F" Then
                dt.Clear()
                Return "F"
            End If

            'cambia il nome della colonna relativa alla sezione di bilancio in base alla presenza nella tabanaz del flag opzione dipartimenti selezionato
            If dt.Rows(0)("tb_struttura").ToString = "B" And dt.Rows(0)("tb_sezbilm").ToString <> "0" Then
                strDarave = dt.Rows(0)("tb_sezbilm").ToString
            Else
                strDarave = dt.Rows(0)("tb_sezbil").ToString
            End If

            Select Case strDarave
                Case "1"
                    ' The account's own an_cksegno ("1" or "2") overrides the default from
                    ' tb_darave. For example, section "1" with an_cksegno "2" gives "Q" even when
                    ' tb_darave is "D".
                    If dt.Rows(0)("an_cksegno").ToString = "1" Then
                        dt.Clear()
                        Return "A"
                    ElseIf dt.Rows(0)("an_cksegno").ToString = "2" Then
                        dt.Clear()
                        Return "Q"
                    ElseIf dt.Rows(0)("tb_darave").ToString = "D" Then
                        dt.Clear()
                        Return "A"
                    Else
                        dt.Clear()
                        Return "Q"
                    End If
                Case "2"
                    If dt.Rows(0)("an_cksegno").ToString = "1" Then
                        dt.Clear()
                        Return "K"
                    ElseIf dt.Rows(0)("an_cksegno").ToString = "2" Then
                        dt.Clear()
                        Return "R"
                    ElseIf dt.Rows(0)("tb_darave").ToString = "D" Then
                        dt.Clear()
                        Return "K"
                    Else
                        dt.Clear()
                        Return "R"
                    End If
                Case "3"
                    dt.Clear()
                    Return "O"
                Case "4"
                    dt.Clear()
                    Return "Z"
                Case Else
                    ' Any section value other than "1" to "4" is treated as a setup error.
                    Throw New NTSException(oApp.Tr(Me, 127985658879531250, "Non è stato possibile ottenere il tipo di appartenenza per il conto |" & lConto & "|"))
            End Select

        Catch ex As Exception
            ' This Catch also receives the NTSExceptions thrown above, so they too pass through
            ' GestError before being rethrown.
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError))

        End Try


    End Function

    ''' <summary>
    ''' Tests whether dtData lies within the accounting year nAnno, bounds included. With the
    ''' default of -1, the current year is first read from tb_escomp in tabanaz. The year's start
    ''' and end dates come from tabesco, and a missing year throws.
    ''' </summary>
    Public Overridable Function DataInEsercizio(ByVal strDitta As String, ByVal dtData As Date, Optional ByVal nAnno As Integer = -1) As Boolean
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Try
            If nAnno = -1 Then
                sSQL = "SELECT tb_escomp FROM tabanaz WHERE codditt = " & CStrSQL(strDitta)
                dt = oCldBase.OpenRecordset(sSQL)
                nAnno = NTSCInt(dt.Rows(0)("tb_escomp"))
                dt.Clear()
            End If

            sSQL = "SELECT tb_dtineser, tb_dtfieser " _
                    & "FROM tabesco " _
                    & "WHERE codditt = " & CStrSQL(strDitta) _
                    & " AND tb_codesco = " & nAnno.ToString
            dt = oCldBase.OpenRecordset(sSQL)
            If dt.Rows.Count = 0 Then
                Throw New NTSException(oApp.Tr(Me, 128244772619245574, "Attenzione! In anagrafica ditta non è stato trovato l'esercizio contabile numero |" & nAnno.ToString & "| per la ditta |" & strDitta & "|"))
            End If
            ' Both bounds are inclusive, so the first and last day of the year return True.
            If dtData >= NTSCDate(dt.Rows(0)("tb_dtineser")) And dtData <= NTSCDate(dt.Rows(0)("tb_dtfieser")) Then
                dt.Clear()
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Sends registry data from ANAGEN to anagra and tabanaz, and to leads when that table has
    ''' data, all on the caller's dbConn. strOrigine says which table the data was read from.
    ''' strDitta and lConto are passed only to the update matching that origin. The method stops
    ''' with False at the first update that returns False.
    ''' </summary>
    Public Overridable Function AggiornaAnagen(ByVal strDitta As String, ByVal strOrigine As String, ByVal lCodanag As Integer, ByVal lConto As Integer, Optional ByRef dbConn As DbConnection = Nothing) As Boolean
        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim bGestLead As Boolean = False

        Try
            'Verifico se il mio ambiente gestisce i lead e quindi devo aggiornare la tabella anche sulla LEADS
            sSQL = "SELECT TOP 1 le_conto FROM leads"

            dt = oCldBase.OpenRecordset(sSQL, , dbConn)

            ' Lead handling is inferred from leads having at least one row, so an empty leads
            ' table is not updated.
            If dt.Rows.Count > 0 Then
                bGestLead = True
            End If

            dt.Clear()

            'ho letto da anagrafica di gestione
            Select Case strOrigine

                Case "ANAGEN"

                    ' For the ANAGEN origin, both updates get a blank company, and the anagra
                    ' update gets account 0.
                    If Not AggiornaAnagraDaAnagen(strOrigine, lCodanag, "", 0, dbConn) Then Return False

                    If Not AggiornaTabanazDaAnagen(strOrigine, lCodanag, "", dbConn) Then Return False

                    If bGestLead = True Then
                        If Not AggiornaLeadsDaAnagen(lCodanag, dbConn) Then Return False
                    End If
                    'ho letto da anagra
                Case "ANAGRA"

                    ' For the ANAGRA origin, the company and account go to the anagra update only.
                    If Not AggiornaAnagraDaAnagen(strOrigine, lCodanag, strDitta, lConto, dbConn) Then Return False

                    If Not AggiornaTabanazDaAnagen(strOrigine, lCodanag, "", dbConn) Then Return False
                    If bGestLead = True Then
                        If Not AggiornaLeadsDaAnagen(lCodanag, dbConn) Then Return False
                    End If
                Case "TABANAZ"

                    If Not AggiornaAnagraDaAnagen(strOrigine, lCodanag, "", 0, dbConn) Then Return False

                    ' For the TABANAZ origin, the company goes to the tabanaz update only.
                    If Not AggiornaTabanazDaAnagen(strOrigine, lCodanag, strDitta, dbConn) Then Return False

                    If bGestLead = True Then
                        If Not AggiornaLeadsDaAnagen(lCodanag, dbConn) Then Return False
                    End If

            End Select

            ' An origin other than the three handled falls through and returns True without
            ' updating anything.
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError))


        End Try


    End Function

End Class
