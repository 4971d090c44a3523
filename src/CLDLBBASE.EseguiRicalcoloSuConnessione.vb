' Recomputes the cost, price, markup and revenue totals of one quote version from the ordered task
' tree of a job, then stores them on the quote row using a database connection supplied by the
' caller. The function reads every task of the job in positional order. For each matching row it
' keeps a small branch state that decides whether the row's planned amounts count. For
' percentage-based rows it runs a second query over the related tasks to rebuild the row's base
' amount before adding it in. Totals build up in the caller's ByRef variables, and one UPDATE
' writes them, with the computed markup, to the quote table chosen by the instance id.
Option Strict Off
Option Explicit On
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLS__LOG
Imports SytaVan.CLN__STR
Imports NTS.FTN__FTN
Imports SytaVan.DBI__DBINFO
Imports SytaVan.CLU__USR

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

    ''' <summary>
    ''' Recalculates one quote version (lPrev, nRev, nVar) from the task tree of job lComm and
    ''' writes the totals to the quote row. The accumulator arguments are ByRef, so each sum
    ''' starts from the value the caller passes and the caller gets the totals back; the UPDATE
    ''' stores them too. Returns True only after the UPDATE runs; on any exception the
    ''' function returns False, the default for an unset Boolean.
    ''' </summary>
    Public Overridable Function EseguiRicalcolo(ByVal lPrev As Integer, ByVal nRev As Integer, ByVal nVar As Integer, ByVal lInstidTTTasks0 As Integer, ByVal lComm As Integer, ByVal lInstidTTprevent As Integer, ByVal dPrezzoconcordato As Decimal, ByRef dCostototale As Decimal, ByRef dPrezzototale As Decimal, ByRef dCostoeffettivo As Decimal, ByRef dCostorimanente As Decimal, ByRef dCostoprogrammato As Decimal, ByRef dDifferenzecosto As Decimal, ByRef dTotalecostoeffettivo As Decimal, ByRef dTotalecostorimanente As Decimal, ByRef dTotalecostoprogrammato As Decimal, ByRef dTotaledifferenzecostoprogrammato As Decimal, ByRef dCostoindirettototale As Decimal, ByRef dCostoindirettoeffettivo As Decimal, ByRef dCostoindirettoprogrammato As Decimal, ByRef dRicavodefinitivoprevisto As Decimal, ByRef dRicavodefinitivoeffettivo As Decimal, ByRef dRicavodefinitivorimanente As Decimal, ByRef dRicavodefinitivodifferenze As Decimal, ByRef dRicavoaccontoprevisto As Decimal, ByRef dRicavoaccontoeffettivo As Decimal, ByRef dRicavoaccontorimanente As Decimal, ByRef dRicavoaccontodifferenze As Decimal, ByVal strDitta As String, ByRef dbConn As DbConnection) As Boolean

        ' Both table names switch to the TT-prefixed tables when the matching instance id is
        ' non-zero, and that id is then added as an instid filter to the queries on that table.
        Dim TABNAME As String = "tasks"
        Dim PREVTABNAME As String = "PREVENT"
        ' sSQL is reused for the main query, for every inner query and for the final UPDATE.
        Dim sSQL As String = ""
        Dim oDS As DataSet = Nothing
        Dim oDS1 As DataSet = Nothing
        ' bRamoAperto is set once a grouped row (tsk_prevgrup = "S") has been counted. While it
        ' stays set, bSottoRamo marks the rows that lie under that row, so their base, price,
        ' remaining and planned amounts stay out of the totals the grouped row already fed.
        Dim bRamoAperto As Boolean = False
        Dim bSottoRamo As Boolean = False
        ' sLivello holds the tsk_livello of the row that opened the branch and lSave_UID its
        ' tsk_taskid; later rows are matched to the branch by comparing their uid column at that
        ' level with lSave_UID.
        Dim sLivello As String = ""
        Dim lSave_UID As Integer = 0
        ' dSommaPrec is reset for each recalculated row and ends as the signed sum of tsk_basecost
        ' over the related rows that come before that row.
        Dim dSommaPrec As Decimal = 0
        Dim dRicarico As Decimal = 0
        ' nFattore is the sign, +1 or -1, applied to a row's amounts according to tsk_darave.
        Dim nFattore As Integer = 0
        Dim i As Integer = 0
        Dim J As Integer = 0

        ' Any exception, from a query or from the inner row walk, goes to the Catch block, so no
        ' UPDATE is sent and the function returns False.
        Try

            'TABELLA TASKS PER TESTATE
            If lInstidTTTasks0 <> 0 Then TABNAME = "tttasks"

            'TABELLA PER TESTATE
            If lInstidTTprevent <> 0 Then PREVTABNAME = "TTPREVENT"

            'LEGGO LE ATTIVITA
            sSQL = "SELECT * FROM " & TABNAME & " WHERE codditt = " & CStrSQL(strDitta)
            ' Company and job filter the task rows; lComm is an Integer appended as a number,
            ' while the company code goes through CStrSQL.
            sSQL = sSQL & " AND tsk_commeca = " & lComm
            ' IIf returns Object, so ToString turns the chosen fragment back into text; with a
            ' zero instance id nothing is appended and no instid filter applies.
            sSQL = sSQL & IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "").ToString
            ' The loop relies on this positional ordering: the rows under a branch follow it, and
            ' the running dCostototale and the preceding sums only hold rows that come earlier in
            ' this order.
            sSQL = sSQL & " ORDER BY tsk_posiz0, tsk_uid0, tsk_posiz1, tsk_uid1, tsk_posiz2, tsk_uid2, tsk_posiz3, tsk_uid3"
            ' The query takes every task of the job whatever its quote number, revision or
            ' variant; rows of other quote versions are skipped one by one in the loop below.
            oDS = oCldBase.OpenRecordset(sSQL, DBTIPO.DBAZI, "TASKS", Nothing, dbConn)

            ' With no rows the totals stay at the passed values, and the quote is still updated
            ' with them.
            If oDS.Tables("TASKS").Rows.Count <> 0 Then

                bRamoAperto = False
                bSottoRamo = False

                ' Rows are visited once each, in query order; the running sums, the branch state
                ' and the dCostototale used by the "T" and percentage cases all depend on that
                ' order.
                For i = 0 To oDS.Tables("TASKS").Rows.Count - 1

                    ' Only rows of the requested version count, and the branch flags change only
                    ' inside this test, so rows of other versions neither open nor close a branch.
                    If CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_prevnum")) = lPrev And _
                       CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_prevrev")) = nRev And _
                       CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_varid")) = nVar Then
                        'PER CONTROLLARE SU QUALE LIVELLO ASSOCIARE IL TERMINE LAVORAZIONI DI UN RAMO
                        If bRamoAperto = True Then
                            ' The saved level picks which uid column of the current row to
                            ' compare. For example, after a level 1 row with tsk_taskid 40 opens a
                            ' branch, a later row with tsk_uid1 = 40 is under it and keeps
                            ' bSottoRamo set, while the first row with another tsk_uid1 closes the
                            ' branch. A saved level other than "0", "1" or "2" matches no case and
                            ' leaves both flags as they are.
                            Select Case sLivello
                                Case "0"
                                    If CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_uid0")) = lSave_UID Then
                                        bSottoRamo = True
                                    Else
                                        bSottoRamo = False
                                        bRamoAperto = False
                                    End If
                                Case "1"
                                    If CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_uid1")) = lSave_UID Then
                                        bSottoRamo = True
                                    Else
                                        bSottoRamo = False
                                        bRamoAperto = False
                                    End If
                                Case "2"
                                    If CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_uid2")) = lSave_UID Then
                                        bSottoRamo = True
                                    Else
                                        bSottoRamo = False
                                        bRamoAperto = False
                                    End If
                            End Select
                        End If

                        ' Rows with tsk_summary "N" are summed by tsk_darave, after an optional
                        ' recalculation; every other value falls to the Else branch, which counts
                        ' the row only when tsk_prevgrup is "S".
                        If CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_summary")) = "N" Then
                            'PER I TOI AGGIORNARE IL RICAVO DEFINITIVO SULLE TESTATE AGGIORNARE ANCHE I FATTORI DI LAVORAZIONE
                            'PER ITEM LANCIARE UNA QUERY PER NON VEDERE GLI ITEM PER I FATTORI DI LAVORAZIONE
                            If CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_ricprev")) <> "N" And CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_ricprev")) <> "I" Then
                                'PRENDO TUTTE LE ATTIVITA  DI DETTAGLIO PER AGGIUNGERE I TERMINI DI LAVORAZIONE SE PUO ESISTERE
                                Select Case CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_livello"))
                                    ' A level 0 row is compared against the whole job, so its
                                    ' preceding sum covers every earlier row of the job. Levels 1
                                    ' to 3 narrow the set to rows whose uid column one level up
                                    ' equals this row's tsk_uidpadre, leaving out the row whose
                                    ' tsk_taskid is that parent value.
                                    Case "0"
                                        sSQL = "SELECT * FROM " & TABNAME & " WHERE codditt = " & CStrSQL(strDitta)
                                        sSQL = sSQL & " AND tsk_commeca = " & lComm
                                        sSQL = sSQL & IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "").ToString
                                        sSQL = sSQL & " ORDER BY tsk_posiz0, tsk_uid0, tsk_posiz1, tsk_uid1, tsk_posiz2, tsk_uid2, tsk_posiz3, tsk_uid3"
                                    ' None of these inner queries filters on quote number,
                                    ' revision or variant, so earlier rows of other versions in
                                    ' the same range also enter the preceding sum.
                                    Case "1"
                                        sSQL = "SELECT * FROM " & TABNAME & " WHERE codditt = " & CStrSQL(strDitta)
                                        sSQL = sSQL & " AND tsk_commeca = " & lComm
                                        sSQL = sSQL & " AND tsk_uid0 = " & CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_uidpadre"))
                                        sSQL = sSQL & " AND tsk_taskid <> " & CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_uidpadre"))
                                        sSQL = sSQL & IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "").ToString
                                        sSQL = sSQL & " ORDER BY tsk_posiz0, tsk_uid0, tsk_posiz1, tsk_uid1, tsk_posiz2, tsk_uid2, tsk_posiz3, tsk_uid3"
                                    Case "2"
                                        sSQL = "SELECT * FROM " & TABNAME & " WHERE codditt = " & CStrSQL(strDitta)
                                        sSQL = sSQL & " AND tsk_commeca = " & lComm
                                        sSQL = sSQL & " AND tsk_uid1 = " & CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_uidpadre"))
                                        sSQL = sSQL & " AND tsk_taskid <> " & CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_uidpadre"))
                                        sSQL = sSQL & IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "").ToString
                                        sSQL = sSQL & " ORDER BY tsk_posiz0, tsk_uid0, tsk_posiz1, tsk_uid1, tsk_posiz2, tsk_uid2, tsk_posiz3, tsk_uid3"
                                    Case "3"
                                        sSQL = "SELECT * FROM " & TABNAME & " WHERE codditt = " & CStrSQL(strDitta)
                                        sSQL = sSQL & " AND tsk_commeca = " & lComm
                                        sSQL = sSQL & " AND tsk_uid2 = " & CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_uidpadre"))
                                        sSQL = sSQL & " AND tsk_taskid <> " & CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_uidpadre"))
                                        sSQL = sSQL & IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "").ToString
                                        sSQL = sSQL & " ORDER BY tsk_posiz0, tsk_uid0, tsk_posiz1, tsk_uid1, tsk_posiz2, tsk_uid2, tsk_posiz3, tsk_uid3"
                                End Select
                                ' The result goes to a separate DataSet, so oDS and its index i
                                ' are untouched. A tsk_livello outside "0" to "3" matches no case
                                ' and reruns whatever sSQL last held.
                                oDS1 = oCldBase.OpenRecordset(sSQL, DBTIPO.DBAZI, "TASKS", Nothing, dbConn)
                                'ESEGUO IL CICLO PER CONTROLLARE SE ESISTONO I TERMINI DI LAVORAZIONE ASSOCIATI AL RAMO
                                dSommaPrec = 0
                                J = 0
                                ' J walks oDS1 from its first row and stops at the row whose
                                ' tsk_taskid equals the current task's, so only rows that precede
                                ' it in the ordering are summed; the loop ends only when that row
                                ' is reached.
                                Do While CLN__STD.NTSCInt(oDS1.Tables("TASKS").Rows(J).Item("tsk_taskid")) <> CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_taskid"))
                                    ' And binds tighter than Or in Visual Basic, so a row counts
                                    ' when tsk_summary is "N", or when it is "S" with tsk_prevgrup
                                    ' "S".
                                    If CLN__STD.NTSCStr(oDS1.Tables("TASKS").Rows(J).Item("tsk_summary")) = "N" Or CLN__STD.NTSCStr(oDS1.Tables("TASKS").Rows(J).Item("tsk_summary")) = "S" And CLN__STD.NTSCStr(oDS1.Tables("TASKS").Rows(J).Item("tsk_prevgrup")) = "S" Then
                                        Select Case CLN__STD.NTSCStr(oDS1.Tables("TASKS").Rows(J).Item("tsk_darave"))
                                            Case "D", "I"
                                                dSommaPrec = dSommaPrec + CLN__STD.NTSCDec(oDS1.Tables("TASKS").Rows(J).Item("tsk_basecost"))
                                            Case "A"
                                                dSommaPrec = dSommaPrec + (-1 * CLN__STD.NTSCDec(oDS1.Tables("TASKS").Rows(J).Item("tsk_basecost")))
                                        End Select
                                    End If
                                    J = J + 1
                                Loop

                                ' tsk_ricprev chooses the base: "T" takes the cost total built up
                                ' so far, "P" takes the preceding sum, and any other value applies
                                ' the percentage fields. These assignments change only the
                                ' in-memory rows of oDS, which the sums below read back.
                                Select Case CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_ricprev"))
                                    Case "T"
                                        ' dCostototale here is the running total of the rows
                                        ' already processed plus the caller's starting value, not
                                        ' the final total; a negative value is stored as 0. Only
                                        ' tsk_impbase changes, and tsk_basecost keeps its stored
                                        ' value.
                                        If dCostototale < 0 Then
                                            oDS.Tables("TASKS").Rows(i).Item("tsk_impbase") = 0
                                        Else
                                            oDS.Tables("TASKS").Rows(i).Item("tsk_impbase") = dCostototale
                                        End If
                                    Case "P"
                                        If dSommaPrec < 0 Then
                                            ' A negative preceding sum is clamped to zero before
                                            ' it becomes the base amount.
                                            dSommaPrec = 0
                                        End If
                                        ' For "P" only tsk_impbase takes the clamped preceding
                                        ' sum; tsk_basecost is left as stored.
                                        oDS.Tables("TASKS").Rows(i).Item("tsk_impbase") = dSommaPrec
                                    Case Else
                                        ' This block takes a percentage of the running cost total
                                        ' when tsk_percpz is 0 and tsk_percpr is not. For example,
                                        ' dCostototale 2000 and tsk_percpr 5 set tsk_impbase to
                                        ' 2000 and tsk_basecost to 100. If both percentages are
                                        ' non-zero, none of the three blocks applies and the row
                                        ' keeps its stored amounts.
                                        If CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_percpz")) = 0 And CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_percpr")) <> 0 Then
                                            If dCostototale < 0 Then
                                                oDS.Tables("TASKS").Rows(i).Item("tsk_impbase") = 0
                                            Else
                                                oDS.Tables("TASKS").Rows(i).Item("tsk_impbase") = dCostototale
                                            End If
                                            oDS.Tables("TASKS").Rows(i).Item("tsk_basecost") = (CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_impbase")) * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_percpr"))) / 100
                                            ' For ricprev "S" the row's cost columns are zeroed
                                            ' and the difference becomes minus the base cost. For
                                            ' "E" the base cost counts as fully actual, with
                                            ' nothing remaining and no difference. Other codes
                                            ' keep the stored cost columns.
                                            Select Case CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_ricprev"))
                                                Case "S"
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_actcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_remcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_cost") = 0
                                                    ' A base cost of 100 here gives tsk_diffcost and
                                                    ' tsk_totdiffcost of -100.
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_diffcost") = -1 * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_basecost"))
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totactcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totremcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totdiffcost") = -1 * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_basecost"))
                                                Case "E"
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_actcost") = CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_basecost"))
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_remcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_cost") = CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_actcost"))
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_diffcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totactcost") = CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_actcost"))
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totremcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totcost") = CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_actcost"))
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totdiffcost") = 0
                                            End Select
                                        End If
                                        ' This block takes a percentage of the preceding sum. With
                                        ' dSommaPrec 550 and tsk_percpz 10, tsk_impbase becomes
                                        ' 550 and tsk_basecost 55, and the S and E cases then fill
                                        ' the cost columns as above.
                                        If CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_percpz")) <> 0 And CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_percpr")) = 0 Then
                                            If dSommaPrec < 0 Then
                                                dSommaPrec = 0
                                            End If
                                            oDS.Tables("TASKS").Rows(i).Item("tsk_impbase") = dSommaPrec
                                            oDS.Tables("TASKS").Rows(i).Item("tsk_basecost") = (dSommaPrec * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_percpz"))) / 100
                                            Select Case CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_ricprev"))
                                                Case "S"
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_actcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_remcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_cost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_diffcost") = -1 * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_basecost"))
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totactcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totremcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totdiffcost") = -1 * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_basecost"))
                                                Case "E"
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_actcost") = CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_basecost"))
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_remcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_cost") = CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_actcost"))
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_diffcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totactcost") = CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_actcost"))
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totremcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totcost") = CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_actcost"))
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totdiffcost") = 0
                                            End Select
                                        End If
                                        'CONTROLLO SE NON HO PREVISTO NE PERCPR E NE PERCPZ
                                        If CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_percpz")) = 0 And CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_percpr")) = 0 Then
                                            If dSommaPrec < 0 Then
                                                dSommaPrec = 0
                                            End If
                                            ' With no percentage at all the base cost is 0. For S
                                            ' and E every cost column is also 0, so the row adds
                                            ' nothing to the cost sums below.
                                            oDS.Tables("TASKS").Rows(i).Item("tsk_impbase") = dSommaPrec
                                            oDS.Tables("TASKS").Rows(i).Item("tsk_basecost") = 0
                                            Select Case CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_ricprev"))
                                                Case "S"
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_actcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_remcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_cost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_diffcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totactcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totremcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totdiffcost") = 0
                                                Case "E"
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_actcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_remcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_cost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_diffcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totactcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totremcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totcost") = 0
                                                    oDS.Tables("TASKS").Rows(i).Item("tsk_totdiffcost") = 0
                                            End Select
                                        End If
                                End Select
                            End If
                            'LO FACCIO ANCHE SE E UNA SINGOLA TESTATA O ATTIVITA
                            Select Case CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_darave"))
                                Case "A", "D", "I"
                                    'SOLO PER FATTORI DI LAVORAZIONE
                                    If CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_darave")) = "A" Then
                                        nFattore = -1
                                    Else
                                        nFattore = 1
                                    End If
                                    'CONTROLLO SE ON STO SOTTO AD UN RAMO PER NON SOMMARE IN QUELLO COMMESSA
                                    If bSottoRamo = False Then
                                        dCostototale = dCostototale + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_basecost")))
                                        'FATTORE LAVORAZIONE INDIRETTO
                                        If CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_darave")) = "I" Then dCostoindirettototale = dCostoindirettototale + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_basecost")))
                                        dPrezzototale = dPrezzototale + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_baseprz")))
                                        dCostorimanente = dCostorimanente + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_remcost")))
                                        dCostoprogrammato = dCostoprogrammato + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_cost")))
                                        dTotalecostorimanente = dTotalecostorimanente + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_totremcost")))
                                        dTotalecostoprogrammato = dTotalecostoprogrammato + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_totcost")))
                                    End If
                                    ' Actual cost, difference and their total columns are summed
                                    ' whether or not the row is under a branch.
                                    dCostoeffettivo = dCostoeffettivo + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_actcost")))
                                    'FATTORE LAVORAZIONE INDIRETTO EFFETTIVO E PROGRAMMATO
                                    If CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_darave")) = "I" Then dCostoindirettoeffettivo = dCostoindirettoeffettivo + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_actcost")))
                                    ' Indirect planned cost reads tsk_cost and is summed even
                                    ' under a branch, unlike dCostoprogrammato.
                                    If CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_darave")) = "I" Then dCostoindirettoprogrammato = dCostoindirettoprogrammato + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_cost")))
                                    dDifferenzecosto = dDifferenzecosto + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_diffcost")))
                                    dTotalecostoeffettivo = dTotalecostoeffettivo + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_totactcost")))
                                    dTotaledifferenzecostoprogrammato = dTotaledifferenzecostoprogrammato + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_totdiffcost")))

                                ' S, R, T and U are revenue entries: R and T feed the
                                ' dRicavodefinitivo totals, S and U the dRicavoacconto ones, with
                                ' T and U counted negative. Any other tsk_darave adds nothing.
                                Case "S", "R", "T", "U"
                                    If CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_darave")) = "T" Or CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_darave")) = "U" Then
                                        nFattore = -1
                                    Else
                                        nFattore = 1
                                    End If
                                    'CONTROLLO SE SOTTO A UN RAMO
                                    If bSottoRamo = False Then
                                        ' Planned base and remaining revenue skip rows under an
                                        ' open branch; the effective revenue and differences below
                                        ' are summed for every matching row.
                                        If CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_darave")) = "R" Or CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_darave")) = "T" Then
                                            dRicavodefinitivoprevisto = dRicavodefinitivoprevisto + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_basecost")))
                                            dRicavodefinitivorimanente = dRicavodefinitivorimanente + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_remcost")))
                                        Else
                                            dRicavoaccontoprevisto = dRicavoaccontoprevisto + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_basecost")))
                                            dRicavoaccontorimanente = dRicavoaccontorimanente + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_remcost")))
                                        End If
                                    End If
                                    If CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_darave")) = "R" Or CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_darave")) = "T" Then
                                        dRicavodefinitivoeffettivo = dRicavodefinitivoeffettivo + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_actcost")))
                                        dRicavodefinitivodifferenze = dRicavodefinitivodifferenze + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_diffcost")))
                                    Else
                                        dRicavoaccontoeffettivo = dRicavoaccontoeffettivo + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_actcost")))
                                        dRicavoaccontodifferenze = dRicavoaccontodifferenze + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_diffcost")))
                                    End If
                            End Select
                        Else
                            'IN QUESTO CASO HO UN'ATTIVITA DI DETTAGLIO SE IL TERMINE LAVORAZIONE E PRESENTE PRENDO L'IMPORTO DIVERSO 
                            If CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_prevgrup")) = "S" Then
                                ' A grouped row adds its base cost and price with no sign,
                                ' whatever its tsk_darave. It does so even while an earlier branch
                                ' is open, since bSottoRamo is not checked here.
                                dCostototale = dCostototale + CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_basecost"))
                                dPrezzototale = dPrezzototale + CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_baseprz"))
                                ' Only D adds the remaining, planned and total columns to the cost
                                ' sums, and only R adds remaining revenue; other codes stop at
                                ' base cost and price.
                                Select Case CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_darave"))
                                    Case "D"
                                        nFattore = 1
                                        'SU DIRETTO
                                        dCostorimanente = dCostorimanente + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_remcost")))
                                        dCostoprogrammato = dCostoprogrammato + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_cost")))
                                        dTotalecostorimanente = dTotalecostorimanente + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_totremcost")))
                                        dTotalecostoprogrammato = dTotalecostoprogrammato + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_totcost")))
                                    Case "R"
                                        nFattore = 1
                                        'SU DIRETTO
                                        dRicavodefinitivorimanente = dRicavodefinitivorimanente + (nFattore * CLN__STD.NTSCDec(oDS.Tables("TASKS").Rows(i).Item("tsk_remcost")))
                                End Select
                                ' This row now opens a branch and replaces any branch opened
                                ' before it; the next matching rows are compared against its level
                                ' and task id.
                                bRamoAperto = True
                                sLivello = CLN__STD.NTSCStr(oDS.Tables("TASKS").Rows(i).Item("tsk_livello"))
                                lSave_UID = CLN__STD.NTSCInt(oDS.Tables("TASKS").Rows(i).Item("tsk_taskid"))
                            End If
                        End If
                    End If
                Next
            End If

            ' Markup is the agreed price over the total cost, in percent; a zero total gives 0,
            ' because Decimal division by zero would throw. For example, an agreed price of 1200
            ' and a total cost of 1000 give (200 / 1000) * 100 = 20. A negative total cost is
            ' divided as it is.
            If dCostototale = 0 Then
                dRicarico = 0
            Else
                dRicarico = ((dPrezzoconcordato - dCostototale) / dCostototale) * 100
            End If

            'AGGIORNO I DATI SULLA VOCE PREVENTIVO
            sSQL = "UPDATE " & PREVTABNAME & " SET pre_costotot = " & CDblSQL(dCostototale) & _
                   ", pre_prztot = " & CDblSQL(dPrezzototale) & _
                   ", pre_ricar = " & CDblSQL(dRicarico) & _
                   ", pre_actcost = " & CDblSQL(dCostoeffettivo) & _
                   ", pre_remcost = " & CDblSQL(dCostorimanente) & _
                   ", pre_cost = " & CDblSQL(dCostoprogrammato) & _
                   ", pre_diffcost = " & CDblSQL(dDifferenzecosto) & _
                   ", pre_totactcost = " & CDblSQL(dTotalecostoeffettivo) & _
                   ", pre_totremcost = " & CDblSQL(dTotalecostorimanente) & _
                   ", pre_totcost = " & CDblSQL(dTotalecostoprogrammato) & _
                   ", pre_totdiffcost = " & CDblSQL(dTotaledifferenzecostoprogrammato) & _
                   ", pre_basecostind = " & CDblSQL(dCostoindirettototale) & _
                   ", pre_actcostind = " & CDblSQL(dCostoindirettoeffettivo) & _
                   ", pre_costind = " & CDblSQL(dCostoindirettoprogrammato) & _
                   ", pre_basefattdef = " & CDblSQL(dRicavodefinitivoprevisto) & _
                   ", pre_actfattdef = " & CDblSQL(dRicavodefinitivoeffettivo) & _
                   ", pre_remfattdef = " & CDblSQL(dRicavodefinitivorimanente) & _
                   ", pre_difffattdef = " & CDblSQL(dRicavodefinitivodifferenze) & _
                   ", pre_basefattacc = " & CDblSQL(dRicavoaccontoprevisto) & _
                   ", pre_actfattacc = " & CDblSQL(dRicavoaccontoeffettivo) & _
                   ", pre_remfattacc = " & CDblSQL(dRicavoaccontorimanente) & _
                   ", pre_difffattacc = " & CDblSQL(dRicavoaccontodifferenze) & _
                   " WHERE codditt = " & CStrSQL(strDitta)
            ' The quote row is found by company, job, quote number, revision and variant, plus
            ' instid when lInstidTTprevent is non-zero. The SET values are the final accumulated
            ' totals, so they include whatever the caller passed in.
            sSQL = sSQL & " AND pre_commeca = " & lComm
            sSQL = sSQL & " AND pre_prevnum = " & lPrev
            sSQL = sSQL & " AND pre_prevrev = " & nRev
            sSQL = sSQL & " AND pre_varid = " & nVar
            sSQL = sSQL & IIf(lInstidTTprevent <> 0, " AND instid = " & lInstidTTprevent, "").ToString
            ' No affected-row count is checked, so the return value below does not depend on how
            ' many quote rows matched.
            oCldBase.Execute(sSQL, DBTIPO.DBAZI, dbConn)

            ' True is set only once the UPDATE call has returned without an exception.
            EseguiRicalcolo = True

        Catch ex As Exception
            ' GestError receives the exception together with the application's error info and log
            ' file; the function then ends with its default of False.
            GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
        End Try

    End Function

End Class
