' Recomputes the cost and revenue totals of one estimate of a job. It reads all task rows of the
' job in tree order, recalculates the base amount of rows whose recalculation code asks for it,
' and adds each matching row into running sums held in the ByRef arguments. A recalculated row
' takes its base either from the cost total reached so far or from the signed sum of the earlier
' rows in its branch, which a second query fetches for each such row. Grouped summary rows open a
' branch whose rows are then counted only in part, so their amounts are not added twice. After the
' loop a markup percentage is derived from the agreed price, and all totals are written to the
' estimate record in one UPDATE.
Imports SytaVan.CLN__STD

Partial Public Class CLDLBBASE
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Recomputes one estimate (lPrev, nRev, nVar) of job lComm from its task rows and writes the
    ''' totals to the estimate record. The decimal arguments after dPrezzoconcordato are the starting
    ''' values of the sums. They are passed ByRef, so the caller gets the totals back as well as the
    ''' UPDATE. Returns True after the UPDATE runs; on any exception the error goes to GestError and
    ''' the function returns the Boolean default, False.
    ''' </summary>
    Public Overridable Function EseguiRicalcolo(ByVal lPrev As Integer, ByVal nRev As Integer, ByVal nVar As Integer, ByVal lInstidTTTasks0 As Integer, ByVal lComm As Integer, ByVal lInstidTTprevent As Integer, ByVal dPrezzoconcordato As Decimal, ByRef dCostototale As Decimal, ByRef dPrezzototale As Decimal, ByRef dCostoeffettivo As Decimal, ByRef dCostorimanente As Decimal, ByRef dCostoprogrammato As Decimal, ByRef dDifferenzecosto As Decimal, ByRef dTotalecostoeffettivo As Decimal,
                                                                ByRef dTotalecostorimanente As Decimal, ByRef dTotalecostoprogrammato As Decimal, ByRef dTotaledifferenzecostoprogrammato As Decimal, ByRef dCostoindirettototale As Decimal, ByRef dCostoindirettoeffettivo As Decimal, ByRef dCostoindirettoprogrammato As Decimal, ByRef dRicavodefinitivoprevisto As Decimal, ByRef dRicavodefinitivoeffettivo As Decimal, ByRef dRicavodefinitivorimanente As Decimal, ByRef dRicavodefinitivodifferenze As Decimal, ByRef dRicavoaccontoprevisto As Decimal, ByRef dRicavoaccontoeffettivo As Decimal, ByRef dRicavoaccontorimanente As Decimal, ByRef dRicavoaccontodifferenze As Decimal, _
                            ByVal strDitta As String) As Boolean

        ' Holds the job's task rows in tree order; the loop both reads these rows and rewrites
        ' their fields in memory.
        Dim dsTasks As DataSet = Nothing
        ' Reopened for each recalculated row to hold the rows of that row's branch, used only for
        ' the prefix sum.
        Dim dsTasks1 As DataSet = Nothing
        ' sLivello, lUid and bRamoAperto describe the grouped summary row met most recently: its
        ' level, its task id and whether its branch is still open. They are set together at the
        ' end of the grouped-summary branch and cleared when a row outside that branch appears.
        Dim sLivello As String = ""
        Dim lUid As Integer
        Dim bRamoAperto As Boolean
        ' True while the current row lies inside the open group; it decides which sums the row may
        ' add.
        Dim bSottoRamo As Boolean
        Dim dSommaPrec As Decimal
        Dim sTskRicPrev As String
        ' Markup percentage of the agreed price over the total cost, computed once after the loop.
        Dim dRicarico As Decimal
        Dim sQuery As String = ""
        Dim tabella_preventivi As String
        Dim tabella_tasks As String
        ' j walks dsTasks1 for the prefix sum; k is the sign, +1 or -1, that a row's tsk_darave
        ' code puts on its amounts.
        Dim j As Integer
        Dim k As Integer

        Try
            ' A nonzero instance id selects the TT tables and also adds an instid filter to every
            ' task query below, while zero uses the plain tables with no filter. The two ids are
            ' independent, so tasks and estimates can come from different table pairs.
            If lInstidTTTasks0 <> 0 Then
                tabella_tasks = "tttasks"
            Else
                tabella_tasks = "tasks"
            End If
            If lInstidTTprevent <> 0 Then
                tabella_preventivi = "TTPREVENT"
            Else
                tabella_preventivi = "PREVENT"
            End If
            ' Loads every task of the job for the firm, not only those of this estimate; the loop
            ' applies the estimate filter row by row, so rows of other estimates are read but
            ' skipped.
            sQuery = " SELECT * FROM " & tabella_tasks & _
                    " WHERE codditt = " & CStrSQL(strDitta) & " And tsk_commeca = " & lComm & " "
            If lInstidTTTasks0 <> 0 Then
                sQuery = sQuery & " and instid = " & lInstidTTTasks0 & " "
            End If
            ' This ordering keeps the rows of one branch next to each other, which the open-group
            ' flags and the prefix walk both rely on. Each branch query repeats the same ORDER BY,
            ' so "before the current row" means the same thing there as here.
            sQuery = sQuery & " ORDER BY tsk_posiz0, tsk_uid0, tsk_posiz1, tsk_uid1, tsk_posiz2, tsk_uid2, tsk_posiz3, tsk_uid3 "
            dsTasks = oCldBase.OpenRecordset(sQuery, CLE__APP.DBTIPO.DBAZI, "TASKS")

            ' With no rows the loop is skipped and the totals keep the values the caller passed
            ' in, but the UPDATE still runs with them.
            If dsTasks.Tables("TASKS").Rows.Count <> 0 Then
                bRamoAperto = False
                bSottoRamo = False

                For i As Integer = 0 To dsTasks.Tables("TASKS").Rows.Count - 1
                    With dsTasks.Tables("TASKS").Rows(i)

                        ' Only rows of the requested estimate (number, revision, variant) are
                        ' counted or rewritten. The open-group check below also runs only for
                        ' these rows, so a row of another estimate never closes a group.
                        If NTSCInt(.Item("tsk_prevnum")) = lPrev And NTSCInt(.Item("tsk_prevrev")) = nRev And NTSCInt(.Item("tsk_varid")) = nVar Then
                            ' A grouped summary row (tsk_prevgrup = "S") has already added its own
                            ' planned amounts. While later rows carry that group's task id in the
                            ' uid column of its level, bSottoRamo is set and their base, price,
                            ' remaining and planned amounts are skipped so they are not counted
                            ' twice. Actual cost and differences are still added. The first row
                            ' outside the group clears both flags. Only levels "0" to "2" are
                            ' checked here.
                            If bRamoAperto Then
                                Select Case sLivello
                                    Case "0"
                                        If NTSCInt(.Item("tsk_uid0")) = lUid Then
                                            bSottoRamo = True
                                        Else
                                            bSottoRamo = False
                                            bRamoAperto = False
                                        End If
                                    Case "1"
                                        If NTSCInt(.Item("tsk_uid1")) = lUid Then
                                            bSottoRamo = True
                                        Else
                                            bSottoRamo = False
                                            bRamoAperto = False
                                        End If
                                    Case "2"
                                        If NTSCInt(.Item("tsk_uid2")) = lUid Then
                                            bSottoRamo = True
                                        Else
                                            bSottoRamo = False
                                            bRamoAperto = False
                                        End If
                                End Select
                            End If
                            ' Leaf rows (tsk_summary "N") may be recalculated and are then added
                            ' by their debit/credit code. Summary rows reach the ElseIf below only
                            ' when grouped (tsk_prevgrup "S"); other summary rows add nothing.
                            If NTSCStr(.Item("tsk_summary")) = "N" Then
                                ' Codes "N" and "I" keep the stored amounts. Any other code
                                ' rebuilds tsk_impbase and, depending on the two percentages,
                                ' tsk_basecost and the planned and actual fields.
                                If NTSCStr(.Item("tsk_ricprev")) <> "N" And NTSCStr(.Item("tsk_ricprev")) <> "I" Then
                                    ' Builds the query for the rows of the current row's branch.
                                    ' Level "0" takes all rows of the job; deeper levels take rows
                                    ' whose uid at the level above equals tsk_uidpadre, leaving
                                    ' out the parent row itself. For a level outside "0" to "3" no
                                    ' case runs, so sQuery keeps the last query built and that
                                    ' query is reopened.
                                    Select Case NTSCStr(.Item("tsk_livello"))
                                        Case "0"
                                            sQuery = " SELECT * FROM " & tabella_tasks & _
                                                        " WHERE codditt = " & CStrSQL(strDitta) & " And tsk_commeca = " & lComm
                                            If lInstidTTTasks0 <> 0 Then
                                                sQuery = sQuery & " and instid = " & lInstidTTTasks0
                                            End If
                                            sQuery = sQuery & " ORDER BY tsk_posiz0, tsk_uid0, tsk_posiz1, tsk_uid1, tsk_posiz2, tsk_uid2, tsk_posiz3, tsk_uid3"
                                        Case "1"
                                            ' Example: a level 1 row with tsk_uidpadre 40 gets the
                                            ' rows where tsk_uid0 = 40 and tsk_taskid <> 40, that
                                            ' is, the rows under task 40.
                                            sQuery = " SELECT * FROM " & tabella_tasks & _
                                                   " WHERE codditt = " & CStrSQL(strDitta) & " And tsk_commeca = " & lComm & " and tsk_uid0 = " & (NTSCInt(.Item("tsk_uidpadre"))) & " and tsk_taskid <> " & NTSCInt(.Item("tsk_uidpadre"))
                                            If lInstidTTTasks0 <> 0 Then
                                                sQuery = sQuery & " and instid = " & lInstidTTTasks0
                                            End If
                                            sQuery = sQuery & " ORDER BY tsk_posiz0, tsk_uid0, tsk_posiz1, tsk_uid1, tsk_posiz2, tsk_uid2, tsk_posiz3, tsk_uid3"
                                        Case "2"
                                            sQuery = " SELECT * FROM " & tabella_tasks & _
                                                 " WHERE codditt = " & CStrSQL(strDitta) & " And tsk_commeca = " & lComm & " and tsk_uid1 = " & (NTSCInt(.Item("tsk_uidpadre"))) & " and tsk_taskid <> " & NTSCInt(.Item("tsk_uidpadre"))
                                            If lInstidTTTasks0 <> 0 Then
                                                sQuery = sQuery & " and instid = " & lInstidTTTasks0
                                            End If

                                            sQuery = sQuery & " ORDER BY tsk_posiz0, tsk_uid0, tsk_posiz1, tsk_uid1, tsk_posiz2, tsk_uid2, tsk_posiz3, tsk_uid3"
                                        Case "3"
                                            sQuery = "SELECT * FROM " & tabella_tasks & _
                                                 " WHERE codditt = " & CStrSQL(strDitta) & " And tsk_commeca = " & lComm & " and tsk_uid2 = " & (NTSCInt(.Item("tsk_uidpadre"))) & " and tsk_taskid <> " & NTSCInt(.Item("tsk_uidpadre"))
                                            If lInstidTTTasks0 <> 0 Then
                                                sQuery = sQuery & " and instid = " & lInstidTTTasks0
                                            End If

                                            sQuery = sQuery & " ORDER BY tsk_posiz0, tsk_uid0, tsk_posiz1, tsk_uid1, tsk_posiz2, tsk_uid2, tsk_posiz3, tsk_uid3"

                                    End Select
                                    ' This query runs once per recalculated row, on top of the
                                    ' main query.
                                    dsTasks1 = oCldBase.OpenRecordset(sQuery, CLE__APP.DBTIPO.DBAZI, "TASKS")
                                    ' Starting from zero for each row, the walk adds up the rows
                                    ' that precede this one in the branch result. It stops at the
                                    ' row with the same task id, so the current row itself is
                                    ' never included.
                                    dSommaPrec = 0
                                    j = 0
                                    ' The loop has no end-of-table test and relies on the current
                                    ' task being present in dsTasks1. If it is missing, Rows(j)
                                    ' raises once j passes the last row, and the call ends in the
                                    ' Catch and returns False.
                                    Do While NTSCInt(dsTasks1.Tables("TASKS").Rows(j).Item("tsk_taskid")) <> NTSCInt(.Item("tsk_taskid"))
                                        ' Counts leaves and grouped summaries, matching what the
                                        ' main loop adds; revenue codes and any other darave value
                                        ' fall outside the Select and add nothing. Example:
                                        ' preceding rows D 1000, I 300 and A 200 give dSommaPrec
                                        ' 1100.
                                        If NTSCStr(dsTasks1.Tables("TASKS").Rows(j).Item("tsk_summary")) = "N" Or (NTSCStr(dsTasks1.Tables("TASKS").Rows(j).Item("tsk_summary")) = "S" And NTSCStr(dsTasks1.Tables("TASKS").Rows(j).Item("tsk_prevgrup")) = "S") Then
                                            Select Case NTSCStr(dsTasks1.Tables("TASKS").Rows(j).Item("tsk_darave"))
                                                Case "D", "I"
                                                    dSommaPrec = dSommaPrec + NTSCDec(dsTasks1.Tables("TASKS").Rows(j).Item("tsk_basecost"))
                                                Case "A"
                                                    dSommaPrec = dSommaPrec + -1 * NTSCDec(dsTasks1.Tables("TASKS").Rows(j).Item("tsk_basecost"))
                                            End Select
                                        End If
                                        j = j + 1
                                    Loop
                                    ' Code "T" bases the row on the cost total accumulated so far,
                                    ' which includes the caller's starting value and the rows
                                    ' already processed. A negative running total is stored as 0,
                                    ' and tsk_basecost is left unchanged.
                                    If NTSCStr(.Item("tsk_ricprev")) = "T" Then
                                        If dCostototale < 0 Then
                                            .Item("tsk_impbase") = 0
                                        Else
                                            .Item("tsk_impbase") = dCostototale
                                        End If

                                    ElseIf NTSCStr(.Item("tsk_ricprev")) = "P" Then
                                        ' Code "P" takes the branch prefix sum as its base,
                                        ' floored at 0; as with "T", tsk_basecost is not touched.
                                        If dSommaPrec < 0 Then
                                            dSommaPrec = 0
                                        End If
                                        .Item("tsk_impbase") = dSommaPrec
                                    Else

                                        ' Other codes, such as "S" and "E", take one of three
                                        ' cases by the two percentages. With only tsk_percpr set,
                                        ' the base is the running cost total: 5000 with tsk_percpr
                                        ' 10 gives tsk_impbase 5000 and tsk_basecost 500. When
                                        ' both percentages are nonzero, none of the three cases
                                        ' runs and the row keeps its stored amounts.
                                        If NTSCDec(.Item("tsk_percpz")) = 0 And NTSCDec(.Item("tsk_percpr")) <> 0 Then
                                            If dCostototale < 0 Then
                                                .Item("tsk_impbase") = 0
                                            Else
                                                .Item("tsk_impbase") = dCostototale
                                            End If

                                            ' tsk_impbase was set just above, so this uses the
                                            ' running total floored at zero and never a negative
                                            ' base.
                                            .Item("tsk_basecost") = (NTSCDec(.Item("tsk_impbase")) * NTSCDec(.Item("tsk_percpr"))) / 100


                                            sTskRicPrev = NTSCStr(.Item("tsk_ricprev"))
                                            ' Code "S" records nothing as spent: actual, remaining
                                            ' and planned are 0 and the difference is minus the
                                            ' base cost. Code "E" takes the whole base cost as
                                            ' actual and planned, with no difference. Other codes
                                            ' change only the base fields.
                                            If sTskRicPrev = "S" Then
                                                .Item("tsk_actcost") = 0
                                                .Item("tsk_remcost") = 0
                                                .Item("tsk_cost") = 0
                                                .Item("tsk_diffcost") = -1 * NTSCDec(.Item("tsk_basecost"))

                                                .Item("tsk_totactcost") = 0
                                                .Item("tsk_totremcost") = 0
                                                .Item("tsk_totcost") = 0
                                                .Item("tsk_totdiffcost") = -1 * NTSCDec(.Item("tsk_basecost"))

                                            ElseIf sTskRicPrev = "E" Then

                                                .Item("tsk_actcost") = NTSCDec(.Item("tsk_basecost"))
                                                .Item("tsk_remcost") = 0
                                                .Item("tsk_cost") = NTSCDec(.Item("tsk_actcost"))
                                                .Item("tsk_diffcost") = 0

                                                .Item("tsk_totactcost") = NTSCDec(.Item("tsk_actcost"))
                                                .Item("tsk_totremcost") = 0
                                                .Item("tsk_totcost") = NTSCDec(.Item("tsk_actcost"))
                                                .Item("tsk_totdiffcost") = 0

                                            End If

                                        End If

                                        ' With only tsk_percpz set, the base is the branch prefix
                                        ' sum floored at 0. A prefix of 2000 with tsk_percpz 15
                                        ' gives tsk_basecost 300, and the same "S"/"E" handling as
                                        ' above follows.
                                        If NTSCDec(.Item("tsk_percpz")) <> 0 And NTSCDec(.Item("tsk_percpr")) = 0 Then
                                            If dSommaPrec < 0 Then
                                                dSommaPrec = 0
                                            End If

                                            .Item("tsk_impbase") = dSommaPrec
                                            .Item("tsk_basecost") = (dSommaPrec * NTSCDec(.Item("tsk_percpz"))) / 100

                                            sTskRicPrev = NTSCStr(.Item("tsk_ricprev"))
                                            If sTskRicPrev = "S" Then
                                                .Item("tsk_actcost") = 0
                                                .Item("tsk_remcost") = 0
                                                .Item("tsk_cost") = 0
                                                .Item("tsk_diffcost") = -1 * NTSCDec(.Item("tsk_basecost"))

                                                .Item("tsk_totactcost") = 0
                                                .Item("tsk_totremcost") = 0
                                                .Item("tsk_totcost") = 0
                                                .Item("tsk_totdiffcost") = -1 * NTSCDec(.Item("tsk_basecost"))

                                            ElseIf sTskRicPrev = "E" Then

                                                .Item("tsk_actcost") = NTSCDec(.Item("tsk_basecost"))
                                                .Item("tsk_remcost") = 0
                                                .Item("tsk_cost") = NTSCDec(.Item("tsk_actcost"))
                                                .Item("tsk_diffcost") = 0

                                                .Item("tsk_totactcost") = NTSCDec(.Item("tsk_actcost"))
                                                .Item("tsk_totremcost") = 0
                                                .Item("tsk_totcost") = NTSCDec(.Item("tsk_actcost"))
                                                .Item("tsk_totdiffcost") = 0

                                            End If
                                        End If
                                        ' With both percentages zero the base is still the prefix
                                        ' sum, but the cost becomes 0. For "S" and "E", every
                                        ' planned, actual and difference field is zeroed as well.
                                        If NTSCDec(.Item("tsk_percpz")) = 0 And NTSCDec(.Item("tsk_percpr")) = 0 Then
                                            If dSommaPrec < 0 Then
                                                dSommaPrec = 0
                                            End If

                                            .Item("tsk_impbase") = dSommaPrec
                                            .Item("tsk_basecost") = 0

                                            sTskRicPrev = NTSCStr(.Item("tsk_ricprev"))
                                            If sTskRicPrev = "S" Then
                                                .Item("tsk_actcost") = 0
                                                .Item("tsk_remcost") = 0
                                                .Item("tsk_cost") = 0
                                                .Item("tsk_diffcost") = 0
                                                .Item("tsk_totactcost") = 0
                                                .Item("tsk_totremcost") = 0
                                                .Item("tsk_totcost") = 0
                                                .Item("tsk_totdiffcost") = 0
                                            ElseIf sTskRicPrev = "E" Then
                                                .Item("tsk_actcost") = 0
                                                .Item("tsk_remcost") = 0
                                                .Item("tsk_cost") = 0
                                                .Item("tsk_diffcost") = 0
                                                .Item("tsk_totactcost") = 0
                                                .Item("tsk_totremcost") = 0
                                                .Item("tsk_totcost") = 0
                                                .Item("tsk_totdiffcost") = 0
                                            End If
                                        End If
                                    End If
                                End If
                                ' The rewritten fields are read straight back from the row, so the
                                ' recalculation above feeds these sums. For costs, "D" and "I" add
                                ' and "A" subtracts; "I" rows also go into the three indirect
                                ' totals.
                                Select Case NTSCStr(.Item("tsk_darave"))
                                    Case "D", "I", "A"
                                        If NTSCStr(.Item("tsk_darave")) = "A" Then
                                            k = -1
                                        Else
                                            k = 1
                                        End If
                                        ' Inside an open group the base, price, remaining, planned
                                        ' and indirect base sums are skipped. Actual cost,
                                        ' differences and the indirect actual and planned totals
                                        ' are still added.
                                        If Not bSottoRamo Then
                                            ' Example: an "A" row with tsk_basecost 400 lowers
                                            ' dCostototale by 400.
                                            dCostototale = dCostototale + k * NTSCDec(.Item("tsk_basecost"))
                                            If NTSCStr(.Item("tsk_darave")) = "I" Then
                                                dCostoindirettototale = dCostoindirettototale + k * NTSCDec(.Item("tsk_basecost"))
                                            End If
                                            dPrezzototale = dPrezzototale + k * NTSCDec(.Item("tsk_baseprz"))
                                            dCostorimanente = dCostorimanente + k * NTSCDec(.Item("tsk_remcost"))
                                            dCostoprogrammato = dCostoprogrammato + k * NTSCDec(.Item("tsk_cost"))
                                            dTotalecostorimanente = dTotalecostorimanente + k * NTSCDec(.Item("tsk_totremcost"))
                                            dTotalecostoprogrammato = dTotalecostoprogrammato + k * NTSCDec(.Item("tsk_totcost"))
                                        End If
                                        dCostoeffettivo = dCostoeffettivo + k * NTSCDec(.Item("tsk_actcost"))
                                        If NTSCStr(.Item("tsk_darave")) = "I" Then
                                            dCostoindirettoeffettivo = dCostoindirettoeffettivo + k * NTSCDec(.Item("tsk_actcost"))
                                        End If
                                        If NTSCStr(.Item("tsk_darave")) = "I" Then
                                            dCostoindirettoprogrammato = dCostoindirettoprogrammato + k * NTSCDec(.Item("tsk_cost"))
                                        End If
                                        dDifferenzecosto = dDifferenzecosto + k * NTSCDec(.Item("tsk_diffcost"))
                                        dTotalecostoeffettivo = dTotalecostoeffettivo + k * NTSCDec(.Item("tsk_totactcost"))
                                        dTotaledifferenzecostoprogrammato = dTotaledifferenzecostoprogrammato + k * NTSCDec(.Item("tsk_totdiffcost"))
                                    ' For revenue, "R" and "T" feed the definitivo totals and "S"
                                    ' and "U" feed the acconto totals; "T" and "U" carry sign -1.
                                    ' A darave code matching neither case adds nothing.
                                    Case "R", "T", "S", "U"
                                        If NTSCStr(.Item("tsk_darave")) = "T" Or NTSCStr(.Item("tsk_darave")) = "U" Then
                                            k = -1
                                        Else
                                            k = 1
                                        End If
                                        ' As with costs, the previsto and rimanente revenue sums
                                        ' are skipped inside an open group, while effettivo and
                                        ' differenze are always added.
                                        If Not bSottoRamo Then
                                            If NTSCStr(.Item("tsk_darave")) = "R" Or NTSCStr(.Item("tsk_darave")) = "T" Then
                                                dRicavodefinitivoprevisto = dRicavodefinitivoprevisto + k * NTSCDec(.Item("tsk_basecost"))
                                                dRicavodefinitivorimanente = dRicavodefinitivorimanente + k * NTSCDec(.Item("tsk_remcost"))
                                            Else
                                                dRicavoaccontoprevisto = dRicavoaccontoprevisto + k * NTSCDec(.Item("tsk_basecost"))
                                                dRicavoaccontorimanente = dRicavoaccontorimanente + k * NTSCDec(.Item("tsk_remcost"))

                                            End If
                                        End If
                                        If NTSCStr(.Item("tsk_darave")) = "R" Or NTSCStr(.Item("tsk_darave")) = "T" Then
                                            dRicavodefinitivoeffettivo = dRicavodefinitivoeffettivo + k * NTSCDec(.Item("tsk_actcost"))
                                            dRicavodefinitivodifferenze = dRicavodefinitivodifferenze + k * NTSCDec(.Item("tsk_diffcost"))
                                        Else
                                            dRicavoaccontoeffettivo = dRicavoaccontoeffettivo + k * NTSCDec(.Item("tsk_actcost"))
                                            dRicavoaccontodifferenze = dRicavoaccontodifferenze + k * NTSCDec(.Item("tsk_diffcost"))

                                        End If
                                End Select
                            ElseIf NTSCStr(.Item("tsk_prevgrup")) = "S" Then
                                ' A grouped summary row adds its base cost and base price
                                ' unsigned, whatever its darave code. Only "D" adds remaining and
                                ' planned cost and only "R" adds remaining revenue; this row adds
                                ' no actual amounts or differences.
                                dCostototale = dCostototale + NTSCDec(.Item("tsk_basecost"))
                                dPrezzototale = dPrezzototale + NTSCDec(.Item("tsk_baseprz"))
                                Select Case NTSCStr(.Item("tsk_darave"))
                                    Case "D"
                                        k = 1
                                        dCostorimanente = dCostorimanente + k * NTSCDec(.Item("tsk_remcost"))
                                        dCostoprogrammato = dCostoprogrammato + k * NTSCDec(.Item("tsk_cost"))
                                        dTotalecostorimanente = dTotalecostorimanente + k * NTSCDec(.Item("tsk_totremcost"))
                                        dTotalecostoprogrammato = dTotalecostoprogrammato + k * NTSCDec(.Item("tsk_totcost"))
                                    Case "R"
                                        k = 1
                                        dRicavodefinitivorimanente = dRicavodefinitivorimanente + k * NTSCDec(.Item("tsk_remcost"))
                                End Select
                                ' Opens the group: later matching rows that carry this task id in
                                ' the uid column of this level count as inside it at the top of
                                ' the loop. A later grouped summary row replaces the open group
                                ' instead of nesting inside it.
                                bRamoAperto = True
                                sLivello = NTSCStr(.Item("tsk_livello"))
                                lUid = NTSCInt(.Item("tsk_taskid"))
                            End If

                        End If

                    End With
                Next

            End If
            ' Guards the division: with a zero total cost the markup is stored as 0.
            If dCostototale = 0 Then
                dRicarico = 0
            Else
                ' Example: an agreed price of 12000 and a total cost of 10000 give (12000 - 10000)
                ' / 10000 * 100 = 20.
                dRicarico = (dPrezzoconcordato - dCostototale) / dCostototale * 100
            End If


            ' Writes all totals in one statement, each formatted by CDblSQL, to the estimate row
            ' identified by firm, job, number, revision and variant; pre_ricar receives the markup
            ' computed above.
            sQuery = " UPDATE " & tabella_preventivi & " SET pre_costotot = " & CDblSQL(dCostototale) & _
                    " , pre_prztot = " & CDblSQL(dPrezzototale) & _
                    ", pre_ricar = " & CDblSQL(dRicarico) & _
                    " , pre_actcost = " & CDblSQL(dCostoeffettivo) & _
                    ", pre_remcost = " & CDblSQL(dCostorimanente) & _
                    " , pre_cost = " & CDblSQL(dCostoprogrammato) & _
                    " , pre_diffcost = " & CDblSQL(dDifferenzecosto) & _
                    " , pre_totactcost = " & CDblSQL(dTotalecostoeffettivo) & _
                    " , pre_totremcost = " & CDblSQL(dTotalecostorimanente) & _
                    " , pre_totcost = " & CDblSQL(dTotalecostoprogrammato) & _
                    " , pre_totdiffcost = " & CDblSQL(dTotaledifferenzecostoprogrammato) & _
                    " , pre_basecostind = " & CDblSQL(dCostoindirettototale) & _
                    " , pre_actcostind = " & CDblSQL(dCostoindirettoeffettivo) & _
                    " , pre_costind = " & CDblSQL(dCostoindirettoprogrammato) & _
                    " , pre_basefattdef = " & CDblSQL(dRicavodefinitivoprevisto) & _
                    " , pre_actfattdef = " & CDblSQL(dRicavodefinitivoeffettivo) & _
                    " , pre_remfattdef = " & CDblSQL(dRicavodefinitivorimanente) & _
                    " , pre_difffattdef = " & CDblSQL(dRicavodefinitivodifferenze) & _
                    " , pre_basefattacc = " & CDblSQL(dRicavoaccontoprevisto) & _
                    " , pre_actfattacc = " & CDblSQL(dRicavoaccontoeffettivo) & _
                    " , pre_remfattacc = " & CDblSQL(dRicavoaccontorimanente) & _
                    " , pre_difffattacc = " & CDblSQL(dRicavoaccontodifferenze) & _
                    " WHERE codditt = " & CStrSQL(strDitta) & " And pre_commeca = " & lComm & _
                    " And pre_prevnum = " & lPrev & " And pre_prevrev = " & nRev & " And pre_varid = " & nVar
            ' The instid filter is added only for the TT estimate table, as in the task query.
            If lInstidTTprevent <> 0 Then
                sQuery = sQuery & " and instid = " & lInstidTTprevent
            End If

            ' This statement writes only the estimate totals; the task fields rewritten above are
            ' not part of it.
            oCldBase.Execute(sQuery, CLE__APP.DBTIPO.DBAZI)

            Return True
        Catch ex As Exception
            ' GestError receives the error and the function then ends without a Return, so it
            ' yields False. The ByRef totals keep whatever was added before the failure.
            GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
        End Try

    End Function

End Class
