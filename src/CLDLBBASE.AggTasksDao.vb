Imports System.Data.Common
Imports SytaVan.CLN__STD

Partial Public Class CLDLBBASE
    Inherits MarshalByRefObject

#Region "Aggiornam. valori tasks a seguito conferma SAL su progext"
    '****************************************************************************
    Public Overridable Function AggTasksDao(ByVal strDitta As String, ByVal strNomtabin As String,
    ByVal lIIin As Integer, ByVal strNomtabout As String, ByVal lIIout As Integer,
    ByVal lCommeca As Integer, ByVal lEsecid As Integer, ByVal bDallinizio As Boolean,
    ByVal bVissforbudg As Boolean, ByVal bAbortsforbudg As Boolean,
    ByRef dbConn As DbConnection, ByRef nErrcode As Integer) As Boolean
        ' Tb holds the execution record; only its first row is read, even if the filter matches
        ' more than one.
        Dim Tb As DataTable
        ' TbTask holds the task row found through Tb's pes_taskid; its first row is edited in
        ' memory and then turned into the UPDATE.
        Dim TbTask As DataTable
        Dim strSQL As String
        Dim nSegno As Integer
        Dim strTipork As String

        ' strSQL is reassigned before each statement so that the Catch block hands GestError the
        ' statement in progress when the failure happened.
        strSQL = ""
        ' Both tables exist before the Try so the Finally block can call Clear on them even when
        ' the first query throws.
        TbTask = New DataTable
        Tb = New DataTable
        Dim dblevasord As Decimal
        Dim dblevascost As Decimal
        Try

            ' The execution record is matched on company, pes_commeca and pes_esecid; the company
            ' string goes through CStrSQL, and the integer keys are concatenated as numbers.
            strSQL = "SELECT * from " & strNomtabin _
            & " where codditt = " & CStrSQL(strDitta) _
            & " and pes_commeca = " & lCommeca _
            & " and pes_esecid = " & lEsecid
            ' A zero lIIin adds no instid filter, so the record is matched on the other keys
            ' alone.
            If lIIin <> 0 Then
                strSQL = strSQL & " and instid = " & lIIin
            End If

            Tb = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            ' An empty result stops the update before anything is changed; the Catch block below
            ' then wraps this exception again through GestError.
            If Tb.Rows.Count = 0 Then
                Throw New SOLNONEXException(oApp.Tr(Me, 129417430009501953, "record inesistente su  |" & strNomtabin & lCommeca & "/" & lEsecid & "| !  "))
            End If

            ' The task is located through the record's own pes_taskid rather than a parameter, so
            ' that id must exist under the same company and lCommeca in strNomtabout.
            strSQL = "SELECT * from " & strNomtabout _
            & " where codditt = " & CStrSQL(strDitta) _
            & " And tsk_commeca = " & lCommeca _
            & " and tsk_taskid = " & Tb.Rows(0).Item("pes_taskid").ToString()
            ' lIIout filters instid on the task table the same way lIIin does on the record table;
            ' the UPDATE repeats this filter so the row read is the row written.
            If lIIout <> 0 Then strSQL = strSQL & " and instid = " & lIIout

            TbTask = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            ' A missing task row also aborts with nothing written, because the UPDATE is only
            ' built at the end.
            If TbTask.Rows.Count = 0 Then
                Throw New SOLNONEXException(oApp.Tr(Me, 129417430919970703, "record inesistente su  |" & strNomtabout & lCommeca & "| id. rk esecuzione :| " & lEsecid & "| !  "))
            End If
            nSegno = NTSCInt(Tb.Rows(0).Item("pes_segno"))

            ' Only 1 and -1 are handled; any other pes_segno skips all accumulation, but the
            ' percentages, totals and release flag below are still recomputed and the row is still
            ' rewritten.
            If nSegno = 1 Then 'SEghiamento
                strTipork = Tb.Rows(0).Item("pes_tipork").ToString
                '    'Imputazione consuntivi ed altre prestazioni analitiche fatte su task non ancora partiti

                If strTipork = "O" Then
                    'Imputazione consuntivi ed altre prestazioni analitiche ordinate
                    'Solo se il task non è a preventivo ma a SAL Continuo, aggiorno i campi di esecuzione
                    TbTask.Rows(0).Item("tsk_ordcost") = NTSCDec(TbTask.Rows(0).Item("tsk_ordcost")) + NTSCDec(Tb.Rows(0).Item("pes_costesec"))
                    ' Work and quantity follow the same rule as cost, but unlike cost they are
                    ' never guarded by tsk_prevgrup.
                    TbTask.Rows(0).Item("tsk_ordwork") = NTSCDec(TbTask.Rows(0).Item("tsk_ordwork")) + NTSCDec(Tb.Rows(0).Item("pes_workesec"))
                    TbTask.Rows(0).Item("tsk_ordqta") = NTSCDec(TbTask.Rows(0).Item("tsk_ordqta")) + NTSCDec(Tb.Rows(0).Item("pes_qtaesec"))
                    ' The flag is copied straight from pes_salcon and overwrites the task's value;
                    ' the cancel branch resets it to "C" instead of restoring what it held before.
                    TbTask.Rows(0).Item("tsk_ordflevas") = Tb.Rows(0).Item("pes_salcon")
                    ' When tsk_prevgrup is "F", the remaining cost and the cost progressive stay
                    ' untouched, while ordcost and the work and quantity figures still change.
                    If TbTask.Rows(0).Item("tsk_prevgrup").ToString <> "F" Then
                        ' The remaining figure falls by the executed amount and rises by
                        ' pes_diffcost. Example: 600 - 100 + 20 = 520; with ordcost already raised
                        ' from 200 to 300 above, ordcostprg below becomes 300 + 520 = 820.
                        TbTask.Rows(0).Item("tsk_ordremcost") = NTSCDec(TbTask.Rows(0).Item("tsk_ordremcost")) - NTSCDec(Tb.Rows(0).Item("pes_costesec")) + NTSCDec(Tb.Rows(0).Item("pes_diffcost"))
                    End If
                    TbTask.Rows(0).Item("tsk_ordremwork") = NTSCDec(TbTask.Rows(0).Item("tsk_ordremwork")) - NTSCDec(Tb.Rows(0).Item("pes_workesec")) + NTSCDec(Tb.Rows(0).Item("pes_diffwork"))
                    TbTask.Rows(0).Item("tsk_ordremqta") = NTSCDec(TbTask.Rows(0).Item("tsk_ordremqta")) - NTSCDec(Tb.Rows(0).Item("pes_qtaesec")) + NTSCDec(Tb.Rows(0).Item("pes_diffqta"))
                    If TbTask.Rows(0).Item("tsk_prevgrup").ToString <> "F" Then
                        ' The progressives must come after the ordcost and ordremcost updates,
                        ' because they add up the new values.
                        TbTask.Rows(0).Item("tsk_ordcostprg") = NTSCDec(TbTask.Rows(0).Item("tsk_ordcost")) + NTSCDec(TbTask.Rows(0).Item("tsk_ordremcost"))
                    End If
                    TbTask.Rows(0).Item("tsk_ordworkprg") = NTSCDec(TbTask.Rows(0).Item("tsk_ordwork")) + NTSCDec(TbTask.Rows(0).Item("tsk_ordremwork"))
                    TbTask.Rows(0).Item("tsk_ordqtaprg") = NTSCDec(TbTask.Rows(0).Item("tsk_ordqta")) + NTSCDec(TbTask.Rows(0).Item("tsk_ordremqta"))
                    ' The ord diff totals keep a running sum of the pes_diff* adjustments applied
                    ' to the remaining figures.
                    TbTask.Rows(0).Item("tsk_orddiffcost") = NTSCDec(TbTask.Rows(0).Item("tsk_orddiffcost")) + NTSCDec(Tb.Rows(0).Item("pes_diffcost"))
                    TbTask.Rows(0).Item("tsk_orddiffwork") = NTSCDec(TbTask.Rows(0).Item("tsk_orddiffwork")) + NTSCDec(Tb.Rows(0).Item("pes_diffwork"))
                    TbTask.Rows(0).Item("tsk_orddiffqta") = NTSCDec(TbTask.Rows(0).Item("tsk_orddiffqta")) + NTSCDec(Tb.Rows(0).Item("pes_diffqta"))

                Else 'Imputazione di consuntivi estesi o altre prestazioni comunque fatte su task attivo
                    ' For any pes_tipork other than "O", the executed amounts go to the act*
                    ' fields instead of the ord* ones.
                    TbTask.Rows(0).Item("tsk_actwork") = NTSCDec(TbTask.Rows(0).Item("tsk_actwork")) + NTSCDec(Tb.Rows(0).Item("pes_workesec"))
                    TbTask.Rows(0).Item("tsk_actqta") = NTSCDec(TbTask.Rows(0).Item("tsk_actqta")) + NTSCDec(Tb.Rows(0).Item("pes_qtaesec"))
                    TbTask.Rows(0).Item("tsk_actcost") = NTSCDec(TbTask.Rows(0).Item("tsk_actcost")) + NTSCDec(Tb.Rows(0).Item("pes_costesec"))
                    ' tsk_flevas takes pes_salcon for every type except "S", while "S" and "R"
                    ' also set tsk_ordflevas; so an "R" record sets both flags and an "S" record
                    ' sets only the ordered one.
                    If Tb.Rows(0).Item("pes_tipork").ToString <> "S" Then
                        TbTask.Rows(0).Item("tsk_flevas") = Tb.Rows(0).Item("pes_salcon")
                    End If

                    If Tb.Rows(0).Item("pes_tipork").ToString = "S" Or Tb.Rows(0).Item("pes_tipork").ToString = "R" Then
                        TbTask.Rows(0).Item("tsk_ordflevas") = Tb.Rows(0).Item("pes_salcon")
                    End If
                    If TbTask.Rows(0).Item("tsk_prevgrup").ToString <> "F" Then
                        ' This is the same remaining/progressive rule as in the ordered branch,
                        ' applied to the rem* fields: remcost drops by costesec and rises by
                        ' pes_diffcost, then tsk_cost = actcost + remcost; the cost part is
                        ' skipped when tsk_prevgrup is "F".
                        TbTask.Rows(0).Item("tsk_remcost") = NTSCDec(TbTask.Rows(0).Item("tsk_remcost")) - NTSCDec(Tb.Rows(0).Item("pes_costesec")) + NTSCDec(Tb.Rows(0).Item("pes_diffcost"))
                    End If
                    TbTask.Rows(0).Item("tsk_remwork") = NTSCDec(TbTask.Rows(0).Item("tsk_remwork")) - NTSCDec(Tb.Rows(0).Item("pes_workesec")) + NTSCDec(Tb.Rows(0).Item("pes_diffwork"))
                    TbTask.Rows(0).Item("tsk_remqta") = NTSCDec(TbTask.Rows(0).Item("tsk_remqta")) - NTSCDec(Tb.Rows(0).Item("pes_qtaesec")) + NTSCDec(Tb.Rows(0).Item("pes_diffqta"))
                    If TbTask.Rows(0).Item("tsk_prevgrup").ToString <> "F" Then
                        TbTask.Rows(0).Item("tsk_cost") = NTSCDec(TbTask.Rows(0).Item("tsk_actcost")) + NTSCDec(TbTask.Rows(0).Item("tsk_remcost"))
                    End If
                    TbTask.Rows(0).Item("tsk_work") = NTSCDec(TbTask.Rows(0).Item("tsk_actwork")) + NTSCDec(TbTask.Rows(0).Item("tsk_remwork"))
                    TbTask.Rows(0).Item("tsk_qta") = NTSCDec(TbTask.Rows(0).Item("tsk_actqta")) + NTSCDec(TbTask.Rows(0).Item("tsk_remqta"))
                    TbTask.Rows(0).Item("tsk_diffcost") = NTSCDec(TbTask.Rows(0).Item("tsk_diffcost")) + NTSCDec(Tb.Rows(0).Item("pes_diffcost"))
                    TbTask.Rows(0).Item("tsk_diffwork") = NTSCDec(TbTask.Rows(0).Item("tsk_diffwork")) + NTSCDec(Tb.Rows(0).Item("pes_diffwork"))
                    TbTask.Rows(0).Item("tsk_diffqta") = NTSCDec(TbTask.Rows(0).Item("tsk_diffqta")) + NTSCDec(Tb.Rows(0).Item("pes_diffqta"))

                    ' A record of type "R" or "S" on a task whose tsk_tipotask is 1, 3, 5, 7 or 8
                    ' is posted twice: once to the act* fields above and once to the ord* fields
                    ' here, so both progressives move by the same amounts.
                    If (Tb.Rows(0).Item("pes_tipork").ToString = "R" Or Tb.Rows(0).Item("pes_tipork").ToString = "S") And
                        (TbTask.Rows(0).Item("tsk_tipotask").ToString = "1" Or TbTask.Rows(0).Item("tsk_tipotask").ToString = "3" Or
                         TbTask.Rows(0).Item("tsk_tipotask").ToString = "5" Or
                         TbTask.Rows(0).Item("tsk_tipotask").ToString = "7" Or
                         TbTask.Rows(0).Item("tsk_tipotask").ToString = "8") Then

                        TbTask.Rows(0).Item("tsk_orddiffcost") = NTSCDec(TbTask.Rows(0).Item("tsk_orddiffcost")) + NTSCDec(Tb.Rows(0).Item("pes_diffcost"))
                        TbTask.Rows(0).Item("tsk_orddiffwork") = NTSCDec(TbTask.Rows(0).Item("tsk_orddiffwork")) + NTSCDec(Tb.Rows(0).Item("pes_diffwork"))
                        TbTask.Rows(0).Item("tsk_orddiffqta") = NTSCDec(TbTask.Rows(0).Item("tsk_orddiffqta")) + NTSCDec(Tb.Rows(0).Item("pes_diffqta"))

                        If TbTask.Rows(0).Item("tsk_prevgrup").ToString <> "F" Then
                            TbTask.Rows(0).Item("tsk_ordremcost") = NTSCDec(TbTask.Rows(0).Item("tsk_ordremcost")) - NTSCDec(Tb.Rows(0).Item("pes_costesec")) + NTSCDec(Tb.Rows(0).Item("pes_diffcost"))
                        End If
                        TbTask.Rows(0).Item("tsk_ordremwork") = NTSCDec(TbTask.Rows(0).Item("tsk_ordremwork")) - NTSCDec(Tb.Rows(0).Item("pes_workesec")) + NTSCDec(Tb.Rows(0).Item("pes_diffwork"))
                        TbTask.Rows(0).Item("tsk_ordremqta") = NTSCDec(TbTask.Rows(0).Item("tsk_ordremqta")) - NTSCDec(Tb.Rows(0).Item("pes_qtaesec")) + NTSCDec(Tb.Rows(0).Item("pes_diffqta"))
                        TbTask.Rows(0).Item("tsk_ordcost") = NTSCDec(TbTask.Rows(0).Item("tsk_ordcost")) + NTSCDec(Tb.Rows(0).Item("pes_costesec"))
                        TbTask.Rows(0).Item("tsk_ordwork") = NTSCDec(TbTask.Rows(0).Item("tsk_ordwork")) + NTSCDec(Tb.Rows(0).Item("pes_workesec"))
                        TbTask.Rows(0).Item("tsk_ordqta") = NTSCDec(TbTask.Rows(0).Item("tsk_ordqta")) + NTSCDec(Tb.Rows(0).Item("pes_qtaesec"))

                        If TbTask.Rows(0).Item("tsk_prevgrup").ToString <> "F" Then
                            ' These progressives are rebuilt only after ordcost and ordremcost
                            ' have both been updated in this block.
                            TbTask.Rows(0).Item("tsk_ordcostprg") = NTSCDec(TbTask.Rows(0).Item("tsk_ordcost")) + NTSCDec(TbTask.Rows(0).Item("tsk_ordremcost"))
                        End If
                        TbTask.Rows(0).Item("tsk_ordworkprg") = NTSCDec(TbTask.Rows(0).Item("tsk_ordwork")) + NTSCDec(TbTask.Rows(0).Item("tsk_ordremwork"))
                        TbTask.Rows(0).Item("tsk_ordqtaprg") = NTSCDec(TbTask.Rows(0).Item("tsk_ordqta")) + NTSCDec(TbTask.Rows(0).Item("tsk_ordremqta"))

                    End If

                    ' Dates move only when tsk_progdate is "S" or "F", and only when a non-"O"
                    ' record is applied; the cancel branch never touches them.
                    If TbTask.Rows(0).Item("tsk_progdate").ToString = "S" Or TbTask.Rows(0).Item("tsk_progdate").ToString = "F" Then

                        ' The actual start is filled once, by the first record that gets here;
                        ' later records leave it as it is.
                        If TbTask.Rows(0).Item("tsk_actstart").Equals(DBNull.Value) Then
                            TbTask.Rows(0).Item("tsk_actstart") = Tb.Rows(0).Item("pes_data")
                        End If

                        ' A record whose pes_salcon is "S" sets the actual finish to its date and
                        ' overwrites any earlier actual finish.
                        If Tb.Rows(0).Item("pes_salcon").ToString = "S" Then
                            TbTask.Rows(0).Item("tsk_actfinish") = Tb.Rows(0).Item("pes_data")
                        End If
                        ' The planned start takes the actual start only while the planned start is
                        ' still empty.
                        If Not TbTask.Rows(0).Item("tsk_actstart").Equals(DBNull.Value) And TbTask.Rows(0).Item("tsk_startdate").Equals(DBNull.Value) Then
                            TbTask.Rows(0).Item("tsk_startdate") = TbTask.Rows(0).Item("tsk_actstart")
                        End If

                        ' If an actual finish exists and the planned finish is empty, it is
                        ' copied. Otherwise, when the actual start and both baseline dates exist,
                        ' the baseline length is laid onto the actual start. Otherwise
                        ' tsk_basefinish is copied, which may itself be empty. The middle case
                        ' also runs when an actual finish exists but the planned finish was
                        ' already filled.
                        If Not TbTask.Rows(0).Item("tsk_actfinish").Equals(DBNull.Value) And TbTask.Rows(0).Item("tsk_finishdate").Equals(DBNull.Value) Then
                            TbTask.Rows(0).Item("tsk_finishdate") = TbTask.Rows(0).Item("tsk_actfinish")
                        ElseIf Not TbTask.Rows(0).Item("tsk_actstart").Equals(DBNull.Value) And Not TbTask.Rows(0).Item("tsk_basestart").Equals(DBNull.Value) And Not TbTask.Rows(0).Item("tsk_basefinish").Equals(DBNull.Value) Then
                            ' DateDiff counts the days from baseline start to baseline finish.
                            ' Example: a 12-day baseline and an actual start on day 5 give a
                            ' planned finish on day 17.
                            TbTask.Rows(0).Item("tsk_finishdate") = NTSCDate(TbTask.Rows(0).Item("tsk_actstart")).AddDays(DateDiff("d", NTSCDate(TbTask.Rows(0).Item("tsk_basestart")), NTSCDate(TbTask.Rows(0).Item("tsk_basefinish"))))
                        Else
                            TbTask.Rows(0).Item("tsk_finishdate") = TbTask.Rows(0).Item("tsk_basefinish")
                        End If

                    End If
                End If    'End n

            ElseIf nSegno = -1 Then 'Annullamento
                strTipork = Tb.Rows(0).Item("pes_tipork").ToString
                ' Cancelling mirrors applying with every sign flipped. Example: ordcost 300 - 100
                ' = 200 and ordremcost 520 + 100 - 20 = 600, so ordcostprg returns to 800.
                If strTipork = "O" Then
                    'Solo se il task non è a preventivo ma a SAL Continuo, aggiorno i campi di esecuzione
                    TbTask.Rows(0).Item("tsk_ordcost") = NTSCDec(TbTask.Rows(0).Item("tsk_ordcost")) - NTSCDec(Tb.Rows(0).Item("pes_costesec"))
                    TbTask.Rows(0).Item("tsk_ordwork") = NTSCDec(TbTask.Rows(0).Item("tsk_ordwork")) - NTSCDec(Tb.Rows(0).Item("pes_workesec"))
                    TbTask.Rows(0).Item("tsk_ordqta") = NTSCDec(TbTask.Rows(0).Item("tsk_ordqta")) - NTSCDec(Tb.Rows(0).Item("pes_qtaesec"))
                    TbTask.Rows(0).Item("tsk_ordflevas") = "C"
                    If TbTask.Rows(0).Item("tsk_prevgrup").ToString <> "F" Then
                        TbTask.Rows(0).Item("tsk_ordremcost") = NTSCDec(TbTask.Rows(0).Item("tsk_ordremcost")) + NTSCDec(Tb.Rows(0).Item("pes_costesec")) - NTSCDec(Tb.Rows(0).Item("pes_diffcost"))
                    End If
                    TbTask.Rows(0).Item("tsk_ordremwork") = NTSCDec(TbTask.Rows(0).Item("tsk_ordremwork")) + NTSCDec(Tb.Rows(0).Item("pes_workesec")) - NTSCDec(Tb.Rows(0).Item("pes_diffwork"))
                    TbTask.Rows(0).Item("tsk_ordremqta") = NTSCDec(TbTask.Rows(0).Item("tsk_ordremqta")) + NTSCDec(Tb.Rows(0).Item("pes_qtaesec")) - NTSCDec(Tb.Rows(0).Item("pes_diffqta"))
                    If TbTask.Rows(0).Item("tsk_prevgrup").ToString <> "F" Then
                        TbTask.Rows(0).Item("tsk_ordcostprg") = NTSCDec(TbTask.Rows(0).Item("tsk_ordcost")) + NTSCDec(TbTask.Rows(0).Item("tsk_ordremcost"))
                    End If
                    TbTask.Rows(0).Item("tsk_ordworkprg") = NTSCDec(TbTask.Rows(0).Item("tsk_ordwork")) + NTSCDec(TbTask.Rows(0).Item("tsk_ordremwork"))
                    TbTask.Rows(0).Item("tsk_ordqtaprg") = NTSCDec(TbTask.Rows(0).Item("tsk_ordqta")) + NTSCDec(TbTask.Rows(0).Item("tsk_ordremqta"))
                    TbTask.Rows(0).Item("tsk_orddiffcost") = NTSCDec(TbTask.Rows(0).Item("tsk_orddiffcost")) - NTSCDec(Tb.Rows(0).Item("pes_diffcost"))
                    TbTask.Rows(0).Item("tsk_orddiffwork") = NTSCDec(TbTask.Rows(0).Item("tsk_orddiffwork")) - NTSCDec(Tb.Rows(0).Item("pes_diffwork"))
                    TbTask.Rows(0).Item("tsk_orddiffqta") = NTSCDec(TbTask.Rows(0).Item("tsk_orddiffqta")) - NTSCDec(Tb.Rows(0).Item("pes_diffqta"))
                Else 'Imputazione di consuntivi estesi o altre prestazioni comunque fatte su task attivo
                    TbTask.Rows(0).Item("tsk_actwork") = NTSCDec(TbTask.Rows(0).Item("tsk_actwork")) - NTSCDec(Tb.Rows(0).Item("pes_workesec"))
                    TbTask.Rows(0).Item("tsk_actqta") = NTSCDec(TbTask.Rows(0).Item("tsk_actqta")) - NTSCDec(Tb.Rows(0).Item("pes_qtaesec"))
                    TbTask.Rows(0).Item("tsk_actcost") = NTSCDec(TbTask.Rows(0).Item("tsk_actcost")) - NTSCDec(Tb.Rows(0).Item("pes_costesec"))
                    ' tsk_flevas is reset to "C" for every non-"O" record here, including "S",
                    ' which left this flag unchanged when it was applied.
                    TbTask.Rows(0).Item("tsk_flevas") = "C"
                    If Tb.Rows(0).Item("pes_tipork").ToString = "S" Or Tb.Rows(0).Item("pes_tipork").ToString = "R" Then
                        TbTask.Rows(0).Item("tsk_ordflevas") = "C"
                    End If
                    If TbTask.Rows(0).Item("tsk_prevgrup").ToString <> "F" Then
                        TbTask.Rows(0).Item("tsk_remcost") = NTSCDec(TbTask.Rows(0).Item("tsk_remcost")) + NTSCDec(Tb.Rows(0).Item("pes_costesec")) - NTSCDec(Tb.Rows(0).Item("pes_diffcost"))
                    End If
                    TbTask.Rows(0).Item("tsk_remwork") = NTSCDec(TbTask.Rows(0).Item("tsk_remwork")) + NTSCDec(Tb.Rows(0).Item("pes_workesec")) - NTSCDec(Tb.Rows(0).Item("pes_diffwork"))
                    TbTask.Rows(0).Item("tsk_remqta") = NTSCDec(TbTask.Rows(0).Item("tsk_remqta")) + NTSCDec(Tb.Rows(0).Item("pes_qtaesec")) - NTSCDec(Tb.Rows(0).Item("pes_diffqta"))
                    If TbTask.Rows(0).Item("tsk_prevgrup").ToString <> "F" Then
                        TbTask.Rows(0).Item("tsk_cost") = NTSCDec(TbTask.Rows(0).Item("tsk_actcost")) + NTSCDec(TbTask.Rows(0).Item("tsk_remcost"))
                    End If
                    TbTask.Rows(0).Item("tsk_work") = NTSCDec(TbTask.Rows(0).Item("tsk_actwork")) + NTSCDec(TbTask.Rows(0).Item("tsk_remwork"))
                    TbTask.Rows(0).Item("tsk_qta") = NTSCDec(TbTask.Rows(0).Item("tsk_actqta")) + NTSCDec(TbTask.Rows(0).Item("tsk_remqta"))
                    TbTask.Rows(0).Item("tsk_diffcost") = NTSCDec(TbTask.Rows(0).Item("tsk_diffcost")) - NTSCDec(Tb.Rows(0).Item("pes_diffcost"))
                    TbTask.Rows(0).Item("tsk_diffwork") = NTSCDec(TbTask.Rows(0).Item("tsk_diffwork")) - NTSCDec(Tb.Rows(0).Item("pes_diffwork"))
                    TbTask.Rows(0).Item("tsk_diffqta") = NTSCDec(TbTask.Rows(0).Item("tsk_diffqta")) - NTSCDec(Tb.Rows(0).Item("pes_diffqta"))
                    ' This is the same type and tipotask test as when applying, so the ord*
                    ' amounts added there by the double posting are taken back here.
                    If (Tb.Rows(0).Item("pes_tipork").ToString = "R" Or Tb.Rows(0).Item("pes_tipork").ToString = "S") And
                    (TbTask.Rows(0).Item("tsk_tipotask").ToString = "1" Or TbTask.Rows(0).Item("tsk_tipotask").ToString = "3" Or
                     TbTask.Rows(0).Item("tsk_tipotask").ToString = "5" Or
                     TbTask.Rows(0).Item("tsk_tipotask").ToString = "7" Or
                     TbTask.Rows(0).Item("tsk_tipotask").ToString = "8") Then

                        TbTask.Rows(0).Item("tsk_ordcost") = NTSCDec(TbTask.Rows(0).Item("tsk_ordcost")) - NTSCDec(Tb.Rows(0).Item("pes_costesec"))
                        TbTask.Rows(0).Item("tsk_ordwork") = NTSCDec(TbTask.Rows(0).Item("tsk_ordwork")) - NTSCDec(Tb.Rows(0).Item("pes_workesec"))
                        TbTask.Rows(0).Item("tsk_ordqta") = NTSCDec(TbTask.Rows(0).Item("tsk_ordqta")) - NTSCDec(Tb.Rows(0).Item("pes_qtaesec"))
                        If TbTask.Rows(0).Item("tsk_prevgrup").ToString <> "F" Then
                            TbTask.Rows(0).Item("tsk_ordremcost") = NTSCDec(TbTask.Rows(0).Item("tsk_ordremcost")) + NTSCDec(Tb.Rows(0).Item("pes_costesec")) - NTSCDec(Tb.Rows(0).Item("pes_diffcost"))
                        End If
                        TbTask.Rows(0).Item("tsk_ordremwork") = NTSCDec(TbTask.Rows(0).Item("tsk_ordremwork")) + NTSCDec(Tb.Rows(0).Item("pes_workesec")) - NTSCDec(Tb.Rows(0).Item("pes_diffwork"))
                        TbTask.Rows(0).Item("tsk_ordremqta") = NTSCDec(TbTask.Rows(0).Item("tsk_ordremqta")) + NTSCDec(Tb.Rows(0).Item("pes_qtaesec")) - NTSCDec(Tb.Rows(0).Item("pes_diffqta"))
                        If TbTask.Rows(0).Item("tsk_prevgrup").ToString <> "F" Then
                            TbTask.Rows(0).Item("tsk_ordcostprg") = NTSCDec(TbTask.Rows(0).Item("tsk_ordcost")) + NTSCDec(TbTask.Rows(0).Item("tsk_ordremcost"))
                        End If
                        TbTask.Rows(0).Item("tsk_ordworkprg") = NTSCDec(TbTask.Rows(0).Item("tsk_ordwork")) + NTSCDec(TbTask.Rows(0).Item("tsk_ordremwork"))
                        TbTask.Rows(0).Item("tsk_ordqtaprg") = NTSCDec(TbTask.Rows(0).Item("tsk_ordqta")) + NTSCDec(TbTask.Rows(0).Item("tsk_ordremqta"))
                        TbTask.Rows(0).Item("tsk_orddiffcost") = NTSCDec(TbTask.Rows(0).Item("tsk_orddiffcost")) - NTSCDec(Tb.Rows(0).Item("pes_diffcost"))
                        TbTask.Rows(0).Item("tsk_orddiffwork") = NTSCDec(TbTask.Rows(0).Item("tsk_orddiffwork")) - NTSCDec(Tb.Rows(0).Item("pes_diffwork"))
                        TbTask.Rows(0).Item("tsk_orddiffqta") = NTSCDec(TbTask.Rows(0).Item("tsk_orddiffqta")) - NTSCDec(Tb.Rows(0).Item("pes_diffqta"))
                    End If
                End If
            End If

            If NTSCDec(TbTask.Rows(0).Item("tsk_cost")) <> 0 Then
                ' The executed share is actcost / cost * 100, and it is 0 when tsk_cost is 0,
                ' which avoids dividing by zero. Example: 250 / 1000 * 100 = 25.
                dblevascost = (NTSCDec(TbTask.Rows(0).Item("tsk_actcost")) / NTSCDec(TbTask.Rows(0).Item("tsk_cost"))) * 100 'derivo le percentuali di evasione
            Else
                dblevascost = 0
            End If
            ' The ordered cost share: ordcost over ordcostprg.
            ' Example: 300 / 820 * 100 is about 36.59.
            If NTSCDec(TbTask.Rows(0).Item("tsk_ordcostprg")) <> 0 Then
                dblevasord = (NTSCDec(TbTask.Rows(0).Item("tsk_ordcost")) / NTSCDec(TbTask.Rows(0).Item("tsk_ordcostprg"))) * 100
            Else
                dblevasord = 0
            End If

            ' Both percentages are stored for every record, whichever branch ran above.
            TbTask.Rows(0).Item("tsk_pctworkcomp") = dblevascost
            TbTask.Rows(0).Item("tsk_pctordcomp") = dblevasord

            ' The ordered figures become the tot* values outright when tsk_ordflevas is "S" or
            ' "V", tsk_flevas is "C" and the ordered cost progressive is not zero.
            If (TbTask.Rows(0).Item("tsk_ordflevas").ToString = "S" Or TbTask.Rows(0).Item("tsk_ordflevas").ToString = "V") And
                TbTask.Rows(0).Item("tsk_flevas").ToString = "C" And NTSCDec(TbTask.Rows(0).Item("tsk_ordcostprg")) <> 0 Then
                TbTask.Rows(0).Item("tsk_totcost") = TbTask.Rows(0).Item("tsk_ordcostprg")
                TbTask.Rows(0).Item("tsk_totdiffcost") = TbTask.Rows(0).Item("tsk_orddiffcost")
                TbTask.Rows(0).Item("tsk_totwork") = TbTask.Rows(0).Item("tsk_ordworkprg")
                TbTask.Rows(0).Item("tsk_totdiffwork") = TbTask.Rows(0).Item("tsk_orddiffwork")
                TbTask.Rows(0).Item("tsk_totqta") = TbTask.Rows(0).Item("tsk_ordqtaprg")
                TbTask.Rows(0).Item("tsk_totdiffqta") = TbTask.Rows(0).Item("tsk_orddiffqta")
                TbTask.Rows(0).Item("tsk_totactcost") = TbTask.Rows(0).Item("tsk_ordcost")
                TbTask.Rows(0).Item("tsk_totremcost") = TbTask.Rows(0).Item("tsk_ordremcost")
            Else
                ' Otherwise the side with the higher completion share supplies the tot* values,
                ' and a tie goes to the executed figures. Example: 25 against 30 picks the ordered
                ' figures; 30 against 30 picks the executed ones.
                If dblevascost >= dblevasord Then
                    TbTask.Rows(0).Item("tsk_totcost") = TbTask.Rows(0).Item("tsk_cost")
                    TbTask.Rows(0).Item("tsk_totdiffcost") = TbTask.Rows(0).Item("tsk_diffcost")
                    TbTask.Rows(0).Item("tsk_totwork") = TbTask.Rows(0).Item("tsk_work")
                    TbTask.Rows(0).Item("tsk_totdiffwork") = TbTask.Rows(0).Item("tsk_diffwork")
                    TbTask.Rows(0).Item("tsk_totqta") = TbTask.Rows(0).Item("tsk_qta")
                    TbTask.Rows(0).Item("tsk_totdiffqta") = TbTask.Rows(0).Item("tsk_diffqta")
                    TbTask.Rows(0).Item("tsk_totactcost") = TbTask.Rows(0).Item("tsk_actcost")
                    TbTask.Rows(0).Item("tsk_totremcost") = TbTask.Rows(0).Item("tsk_remcost")
                Else
                    TbTask.Rows(0).Item("tsk_totcost") = TbTask.Rows(0).Item("tsk_ordcostprg")
                    TbTask.Rows(0).Item("tsk_totdiffcost") = TbTask.Rows(0).Item("tsk_orddiffcost")
                    TbTask.Rows(0).Item("tsk_totwork") = TbTask.Rows(0).Item("tsk_ordworkprg")
                    TbTask.Rows(0).Item("tsk_totdiffwork") = TbTask.Rows(0).Item("tsk_orddiffwork")
                    TbTask.Rows(0).Item("tsk_totqta") = TbTask.Rows(0).Item("tsk_ordqtaprg")
                    TbTask.Rows(0).Item("tsk_totdiffqta") = TbTask.Rows(0).Item("tsk_orddiffqta")
                    TbTask.Rows(0).Item("tsk_totactcost") = TbTask.Rows(0).Item("tsk_ordcost")
                    TbTask.Rows(0).Item("tsk_totremcost") = TbTask.Rows(0).Item("tsk_ordremcost")
                End If
            End If

            'IN CASO DI AVANZAMENTO BRUSCO LO STATO RESTA RILASCIATO
            If TbTask.Rows(0).Item("tsk_rilasciato").ToString = "N" And TbTask.Rows(0).Item("tsk_flevas").ToString = "S" Then TbTask.Rows(0).Item("tsk_rilasciato") = "S"

            ' GetQueryUpdate builds the SET list from the edited task row, with "tsk_" passed as
            ' the prefix; the WHERE repeats the task query's keys so the same row is written back.
            strSQL = "UPDATE " & strNomtabout & " SET "
            strSQL = strSQL & oCldBase.GetQueryUpdate(TbTask, TbTask.Rows(0), "tsk_", "")
            strSQL = strSQL & " WHERE " _
            & " codditt = " & CStrSQL(strDitta) _
            & " And tsk_commeca = " & lCommeca _
            & " and tsk_taskid = " & Tb.Rows(0).Item("pes_taskid").ToString()
            If lIIout <> 0 Then strSQL = strSQL & " AND instid = " & lIIout

            ' The statement runs on the caller's dbConn; this method opens no transaction of its
            ' own.
            oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            ' The tables are cleared here on success and again in Finally, so both ways out drop
            ' the loaded rows.
            TbTask.Clear()
            Tb.Clear()

            Return True

        Catch ex As Exception
            ' Every failure, including the two missing-record errors thrown above, leaves through
            ' this wrap with the current strSQL passed to GestError; the method returns only True
            ' or throws.
            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        Finally
            TbTask.Clear()
            Tb.Clear()
        End Try

    End Function

    '****************************************************************************
#End Region


End Class
