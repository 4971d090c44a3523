Imports System.Globalization

''' <summary>Tasks and their executions, lots, due dates.</summary>
Public Class TestTaskEsecuzioniLottiEScadenze

    ''' <summary>
    ''' Formats with the invariant culture, so a decimal such as 0.5 is written with a dot on any
    ''' machine locale, as the SQL literals built below need.
    ''' </summary>
    Private Shared Function N(d As Decimal) As String
        Return d.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A planned task of job 7 in TASKS (or in strTab, with instid when lInstid is not 0).</summary>
    Private Shared Sub Task(amb As Ambiente, lTaskid As Integer, lPadre As Integer, strGestcost As String, dCost As Decimal, dQta As Decimal, dWork As Decimal,
                            Optional strPrevgrup As String = "N", Optional strTipotask As String = "2", Optional strTab As String = "TASKS", Optional lInstid As Integer = 0)
        ' The row starts with summary and released 'N', programmed dates 'S', both completion
        ' flags 'C' and base unit cost 5. dCost fills base, current, remaining, order-remaining
        ' and programmed-order cost, dQta the three quantity columns and dWork the three work
        ' columns, so remaining starts equal to the baseline. The instid column and its value
        ' appear only when lInstid is not 0.
        amb.Esegui("INSERT INTO " & strTab & " (codditt, " & If(lInstid <> 0, "instid, ", "") & "tsk_commeca, tsk_taskid, tsk_uidpadre, tsk_descr, tsk_darave, tsk_tipotask, tsk_gestcost," &
                   " tsk_prevgrup, tsk_summary, tsk_rilasciato, tsk_progdate, tsk_flevas, tsk_ordflevas, tsk_basecostun, tsk_basecost, tsk_cost, tsk_remcost, tsk_ordremcost," &
                   " tsk_ordcostprg, tsk_baseqta, tsk_qta, tsk_remqta, tsk_basework, tsk_work, tsk_remwork) VALUES ('PROVA', " & If(lInstid <> 0, lInstid & ", ", "") & "7, " &
                   lTaskid & ", " & lPadre & ", 'Task " & lTaskid & "', 'D', '" & strTipotask & "', '" & strGestcost & "', '" & strPrevgrup & "', 'N', 'N', 'S', 'C', 'C', 5, " &
                   N(dCost) & ", " & N(dCost) & ", " & N(dCost) & ", " & N(dCost) & ", " & N(dCost) & ", " & N(dQta) & ", " & N(dQta) & ", " & N(dQta) & ", " &
                   N(dWork) & ", " & N(dWork) & ", " & N(dWork) & ")")
    End Sub

    ''' <summary>An execution of job 7: quantity, work, cost and their variations (diff).</summary>
    Private Shared Sub Esec(amb As Ambiente, strTab As String, lInstid As Integer, lEsecid As Integer, lTaskid As Integer, strTipork As String, nSegno As Integer,
                            dQta As Decimal, dWork As Decimal, dCost As Decimal, dDiffqta As Decimal, dDiffwork As Decimal, dDiffcost As Decimal,
                            Optional strSalcon As String = "C", Optional strData As String = "2026-03-15", Optional strElabor As String = "")
        ' pes_elabor is written only when strElabor is not empty, and instid only when lInstid is
        ' not 0. The date gets a midnight time part, so it compares with the dd/MM/yyyy limits
        ' passed to the replay calls.
        amb.Esegui("INSERT INTO " & strTab & " (codditt, " & If(lInstid <> 0, "instid, ", "") & If(strElabor <> "", "pes_elabor, ", "") &
                   "pes_commeca, pes_esecid, pes_taskid, pes_tipork, pes_segno, pes_qtaesec, pes_workesec, pes_costesec, pes_diffqta, pes_diffwork, pes_diffcost," &
                   " pes_salcon, pes_data) VALUES ('PROVA', " & If(lInstid <> 0, lInstid & ", ", "") & If(strElabor <> "", "'" & strElabor & "', ", "") & "7, " & lEsecid & ", " &
                   lTaskid & ", '" & strTipork & "', " & nSegno & ", " & N(dQta) & ", " & N(dWork) & ", " & N(dCost) & ", " & N(dDiffqta) & ", " & N(dDiffwork) & ", " &
                   N(dDiffcost) & ", '" & strSalcon & "', '" & strData & " 00:00:00')")
    End Sub

    ''' <summary>LegTasksCompleteDao as a caller calls it: remaining qta/work/cost, then base cost/qta/work.</summary>
    Private Shared Function Residui(amb As Ambiente, strTab As String, lIIpes As Integer, lIItt As Integer, lTaskid As Integer, lEscludi As Integer,
                                    bDaordini As Boolean, ByRef strGestcost As String, Optional ByRef bOk As Boolean = True) As Decimal()
        ' These receive the task's description, sign, type, group flag and release flag only to
        ' fill the ByRef parameters; nothing here checks them.
        Dim strDes As String = "", strDa As String = "", strTipo As String = "", strPrev As String = "", strRil As String = ""
        Dim dQ, dW, dC, dBc, dBu, dBw, dBq As Decimal
        ' Company PROVA and job 7 are fixed. bOk takes the method's return value, so a caller can
        ' see a failure and still get the six amounts.
        bOk = amb.oLB.LegTasksCompleteDao("PROVA", strTab, lIIpes, lIItt, 7, lTaskid, lEscludi, "", False, strDes, strDa, strTipo, strGestcost,
                                          dQ, dW, dC, dBc, dBu, dBw, dBq, strPrev, bDaordini, strRil)
        ' Result order: remaining quantity, work and cost, then base cost, base quantity and base
        ' work. dBu is read but left out of the array.
        Return New Decimal() {dQ, dW, dC, dBc, dBq, dBw}
    End Function

    ' LegTasksCompleteDao, AggTasksDao -------------------------------------------------------------

    <Fact>
    Public Sub LegTasksCompleteDao_ProceduraECopiaConRicalcolo()
        ' Outside order mode only executions 1 and 2 count for instance 3: execution 3 is an
        ' order, 4 is the one passed to exclude, 5 belongs to instance 8 and 6 to task 11.
        Dim amb As New Ambiente
        Task(amb, 10, 0, "5", 1000, 10, 40)
        Task(amb, 11, 0, "5", 500, 5, 20)
        Esec(amb, "TTPROESEC", 3, 1, 10, "M", 1, 2, 8, 300, 0, 0, 50)
        Esec(amb, "TTPROESEC", 3, 2, 10, "R", 1, 1, 4, 100, 0.5D, 2, 20)
        Esec(amb, "TTPROESEC", 3, 3, 10, "O", 1, 9, 9, 999, 0, 0, 0)
        Esec(amb, "TTPROESEC", 3, 4, 10, "M", 1, 1, 1, 111, 0, 0, 0)
        Esec(amb, "TTPROESEC", 8, 5, 10, "M", 1, 1, 1, 222, 0, 0, 0)
        Esec(amb, "TTPROESEC", 3, 6, 11, "M", 1, 1, 1, 333, 0, 0, 0)
        ' Procedure path for task 10 (1000 cost, 10 quantity, 40 work): quantity 10 − 2 − 1 + 0.5
        ' = 7.5, work 40 − 8 − 4 + 2 = 30, cost 1000 − 300 + 50 − 100 + 20 = 670. Each counted
        ' execution takes off its amount and adds back its variation, the baselines stay 1000, 10
        ' and 40, and the lower-case table name is accepted.
        Dim strGest As String = ""
        ' TTPROESEC: the server procedure, leaving out execution 4, instance 8, task 11 and the order.
        Assert.Equal(New Decimal() {7.5D, 30, 670, 1000, 10, 40}, Residui(amb, "ttproesec", 3, 5, 10, 4, False, strGest))
        Assert.Equal("5", strGest)
        ' In order mode only the 'O' execution 3 (9, 9, 999) is taken from the baselines: 10 − 9 =
        ' 1, 40 − 9 = 31 and 1000 − 999 = 1. The 'R' row leaves this side alone because task 10
        ' has type 2.
        Assert.Equal(New Decimal() {1, 31, 1, 1000, 10, 40}, Residui(amb, "TTPROESEC", 3, 5, 10, 4, True, strGest))
        ' Any other table: the task is copied into TTTASKS and the executions of that table (here
        ' instance 3's, in PROESEB) replayed; the R/S variations raise the baselines.
        amb.Esegui("INSERT INTO proeseb (codditt, pes_commeca, pes_esecid, pes_taskid, pes_tipork, pes_segno, pes_qtaesec, pes_workesec, pes_costesec, pes_diffqta, pes_diffwork," &
                   " pes_diffcost, pes_salcon, pes_data) SELECT codditt, pes_commeca, pes_esecid, pes_taskid, pes_tipork, pes_segno, pes_qtaesec, pes_workesec, pes_costesec," &
                   " pes_diffqta, pes_diffwork, pes_diffcost, pes_salcon, pes_data FROM ttproesec WHERE instid = 3")
        ' The copy into PROESEB drops instid, so lIIpes 0 reads those rows. The remaining values
        ' match the procedure path, while the baselines grow by the 'R' variations alone: 1000 +
        ' 20 = 1020, 10 + 0.5 = 10.5 and 40 + 2 = 42.
        Assert.Equal(New Decimal() {7.5D, 30, 670, 1020, 10.5D, 42}, Residui(amb, "PROESEB", 0, 5, 10, 4, False, strGest))
        ' The one TTTASKS copy carries instance 5, which is the lIItt passed, and the replayed
        ' totals: actual cost 300 + 100 = 400, remaining 670, ordered cost 999 and order-remaining
        ' 1000 − 999 = 1. Its flag is still 'C'.
        Dim dtt As DataTable = amb.Leggi("SELECT instid, tsk_actcost, tsk_remcost, tsk_ordcost, tsk_ordremcost, tsk_flevas FROM tttasks")
        Assert.Equal(1, dtt.Rows.Count)
        Assert.Equal(New Decimal() {5, 400, 670, 999, 1}, Enumerable.Range(0, 5).Select(Function(i) NTSCDec(dtt.Rows(0)(i))).ToArray)
        Assert.Equal("C", dtt.Rows(0)("tsk_flevas"))
        ' In order mode the order-remaining columns are read.
        Assert.Equal(New Decimal() {1, 31, 1, 1020, 10.5D, 42}, Residui(amb, "PROESEB", 0, 5, 10, 4, True, strGest))
    End Sub

    <Fact>
    Public Sub AggTasksDao_ApplicaEStornaUnEsecuzione()
        ' Execution 1 is an 'M' on task 10 with salcon 'S' and pes_elabor 'N', cost 300 and cost
        ' variation 50.
        Dim amb As New Ambiente
        Task(amb, 10, 0, "5", 1000, 10, 40)
        Esec(amb, "PROESEB", 0, 1, 10, "M", 1, 2, 8, 300, 0, 0, 50, "S", "2026-03-15", "N")
        Assert.True(amb.oLB.AggTasksDao("PROVA", "PROESEB", 0, "TASKS", 0, 7, 1, False, False, False, Nothing, 0))
        Dim strSql As String = "SELECT tsk_actcost, tsk_remcost, tsk_cost, tsk_diffcost, tsk_pctworkcomp, tsk_totcost, tsk_flevas, tsk_rilasciato, tsk_actstart, tsk_actfinish FROM tasks"
        Dim dtr As DataRow = amb.Leggi(strSql).Rows(0)
        ' Actual cost is 300, remaining 1000 − 300 + 50 = 750, current cost 1000 + 50 = 1050,
        ' variation 50, percent complete 300 / 1050 × 100 and total 1050. Both sides are rounded
        ' to four places, so the comparison is exact.
        Assert.Equal(New Decimal() {300, 750, 1050, 50, Math.Round(300D / 1050D * 100D, 4), 1050}, Enumerable.Range(0, 6).Select(Function(i) Math.Round(NTSCDec(dtr(i)), 4)).ToArray)
        ' The execution's salcon 'S' sets the completion flag, and its date becomes both actual
        ' start and actual finish of the now released task.
        Assert.Equal("S", dtr("tsk_flevas"))
        Assert.Equal("S", dtr("tsk_rilasciato"))
        Assert.Equal(New Date(2026, 3, 15), dtr("tsk_actstart"))
        Assert.Equal(New Date(2026, 3, 15), dtr("tsk_actfinish"))
        ' The reversal (pes_segno -1) of the same amounts, replayed by AggTasksCompleteDao: the
        ' execution already processed (elabor 'S') and the one after the date limit are skipped.
        Esec(amb, "PROESEB", 0, 2, 10, "M", -1, 2, 8, 300, 0, 0, 50, "S", "2026-03-20", "N")
        ' Execution 3 is already marked processed.
        Esec(amb, "PROESEB", 0, 3, 10, "M", 1, 1, 1, 77, 0, 0, 0, "C", "2026-03-20", "S")
        ' Execution 4 is dated 20/04, after the 31/03 limit.
        Esec(amb, "PROESEB", 0, 4, 10, "R", 1, 1, 1, 88, 1, 1, 1, "C", "2026-04-20", "N")
        Dim dQ, dW, dC As Decimal
        ' Of the four rows of task 10, only 1 and 2 are replayed. Execution 2 repeats execution
        ' 1's amounts with sign −1.
        Assert.True(amb.oLB.AggTasksCompleteDao("PROVA", "PROESEB", 0, "TASKS", 0, 7, 10, 1, False, False, False, "31/03/2026", Nothing, 0, dQ, dW, dC))
        dtr = amb.Leggi(strSql).Rows(0)
        ' The +1 and −1 rows cancel, so remaining and current cost go back to 1000, with zero
        ' actual cost, variation and percent. The flag returns to 'C' although execution 2 had
        ' salcon 'S', and the three out values are 0.
        Assert.Equal(New Decimal() {0, 1000, 1000, 0, 0, 1000}, Enumerable.Range(0, 6).Select(Function(i) NTSCDec(dtr(i))).ToArray)
        Assert.Equal("C", dtr("tsk_flevas"))
        Assert.Equal(New Decimal() {0, 0, 0}, {dQ, dW, dC})
        ' On task types 1/3/5/7/8 an 'R' also books the ordered side; an 'O' books only that side.
        Task(amb, 20, 0, "5", 1000, 10, 40, strTipotask:="1")
        ' Task 20 has type 1. The 'R' has 1 quantity, 2 work, 100 cost and a 10 cost variation;
        ' the 'O' has 50 cost.
        Esec(amb, "PROESEB", 0, 11, 20, "R", 1, 1, 2, 100, 0, 0, 10)
        Esec(amb, "PROESEB", 0, 12, 20, "O", 1, 1, 2, 50, 0, 0, 0)
        strSql = "SELECT tsk_ordcost, tsk_ordremcost, tsk_ordcostprg, tsk_orddiffcost, tsk_actcost FROM tasks WHERE tsk_taskid = 20"
        Assert.True(amb.oLB.AggTasksCompleteDao("PROVA", "PROESEB", 0, "TASKS", 0, 7, 20, 0, True, False, False, "31/12/2099", Nothing, 0, dQ, dW, dC))
        ' Ordered cost is 100 + 50 = 150, order-remaining 1000 − 150 + 10 = 860, programmed order
        ' 1000 + 10 = 1010, order variation 10, and actual cost 100 from the 'R' alone. dC,
        ' appended last, is 10.
        Assert.Equal(New Decimal() {150, 860, 1010, 10, 100, 10}, Enumerable.Range(0, 5).Select(Function(i) NTSCDec(amb.Leggi(strSql).Rows(0)(i))).Concat({dC}).ToArray)
        amb.Esegui("UPDATE proeseb SET pes_segno = -1 WHERE pes_taskid = 20")
        Assert.True(amb.oLB.AggTasksCompleteDao("PROVA", "PROESEB", 0, "TASKS", 0, 7, 20, 0, True, False, False, "31/12/2099", Nothing, 0, dQ, dW, dC))
        ' Once both rows carry sign −1, the replay leaves ordered cost, order-remaining,
        ' programmed order and order variation at 0, 1000, 1000 and 0, with actual cost 0, while
        ' dC becomes −10.
        Assert.Equal(New Decimal() {0, 1000, 1000, 0, 0, -10}, Enumerable.Range(0, 5).Select(Function(i) NTSCDec(amb.Leggi(strSql).Rows(0)(i))).Concat({dC}).ToArray)
    End Sub

    <Fact>
    Public Sub LegTasksCompleteDao_ModiDiCostoPadreEErrori()
        Dim amb As New Ambiente
        Dim strGest As String = ""
        ' Each cost mode zeroes what it does not track (remaining qta/work/cost, base cost/qta/work).
        Dim attesi As Decimal()() = {New Decimal() {0, 0, 0, 0, 0, 0}, New Decimal() {0, 0, 700, 1000, 0, 0}, New Decimal() {8, 0, 700, 1000, 10, 0},
                                     New Decimal() {0, 32, 700, 1000, 0, 40}, New Decimal() {8, 32, 700, 1000, 10, 40}}
        ' Each mode gets its own task, 21 to 25, and one 'M' of 2 quantity, 8 work and 300 cost
        ' against 1000/10/40. Expected: mode 1 all zero, mode 2 cost 700 with base 1000, mode 3
        ' adds quantity 8 with base 10, mode 4 adds work 32 with base 40, mode 5 gives all six.
        For nModo As Integer = 1 To 5
            Task(amb, 20 + nModo, 0, nModo.ToString, 1000, 10, 40)
            Esec(amb, "PROESEB", 0, nModo, 20 + nModo, "M", 1, 2, 8, 300, 0, 0, 0)
            ' Traced: 1000 − 300 = 700, 10 − 2 = 8, 40 − 8 = 32.
            Assert.Equal(attesi(nModo - 1), Residui(amb, "PROESEB", 0, 5, 20 + nModo, 0, False, strGest))
        Next
        ' Group 'F': the parent's baseline less the executions of all its children (in PROESEB).
        Task(amb, 30, 0, "5", 2000, 20, 80)
        ' Tasks 31 and 32 have group flag 'F' under parent 30 (2000, 20, 80). Their own 100/1/1
        ' figures are not what the group read returns.
        Task(amb, 31, 30, "5", 100, 1, 1, "F")
        Task(amb, 32, 30, "5", 100, 1, 1, "F")
        Esec(amb, "PROESEB", 0, 11, 31, "M", 1, 3, 10, 300, 0, 0, 50)
        Esec(amb, "PROESEB", 0, 12, 32, "R", 1, 2, 5, 200, 1, 2, 30)
        ' Read from task 31: quantity 20 − 3 − 2 + 1 = 16, work 80 − 10 − 5 + 2 = 67, cost 2000 −
        ' 300 + 50 − 200 + 30 = 1580. The baselines add only the 'R' row's variations: 2030, 21
        ' and 82.
        Assert.Equal(New Decimal() {16, 67, 1580, 2030, 21, 82}, Residui(amb, "PROESEB", 0, 5, 31, 0, False, strGest))
        ' The group has no 'O' execution, so the order-mode remaining values equal these raised
        ' baselines.
        Assert.Equal(New Decimal() {21, 82, 2030, 2030, 21, 82}, Residui(amb, "PROESEB", 0, 5, 31, 0, True, strGest))
        ' A parent in mode 2 gives only the cost; hours and quantity stay the task's own, less its
        ' execution 11.
        amb.Esegui("UPDATE tasks SET tsk_gestcost = '2' WHERE tsk_taskid = 30")
        ' Quantity and work now come from task 31 alone: 1 − 3 = −2 and 1 − 10 = −9. Remaining and
        ' base cost, 1580 and 2030, still come from the group.
        Assert.Equal(New Decimal() {-2, -9, 1580, 2030, 2, 3}, Residui(amb, "PROESEB", 0, 5, 31, 0, False, strGest))
        ' A missing task or parent gives False; the procedure path has no row and throws.
        Dim bOk As Boolean
        ' Parent 99 has no row.
        Task(amb, 33, 99, "5", 100, 1, 1, "F")
        ' bOk receives False through the optional ByRef, and the returned array is ignored.
        Residui(amb, "PROESEB", 0, 5, 33, 0, False, strGest, bOk)
        Assert.False(bOk)
        ' Task 77 has no row at all.
        Residui(amb, "PROESEB", 0, 5, 77, 0, False, strGest, bOk)
        Assert.False(bOk)
        ' On TTPROESEC the same missing task raises NTSException instead of returning False.
        Assert.Throws(Of NTSException)(Sub() Residui(amb, "TTPROESEC", 3, 5, 77, 0, False, strGest))
        ' An execution whose task is missing: AggTasksDao throws, so AggTasksCompleteDao throws too.
        Esec(amb, "TTPROESEC", 4, 40, 78, "M", 1, 1, 1, 1, 0, 0, 0)
        ' Execution 40 of instance 4 points at task 78, which has no row in TASKS.
        Dim d As Decimal
        ' One variable fills all three ByRef outputs, since only the exception matters here.
        Assert.Throws(Of NTSException)(Function() amb.oLB.AggTasksCompleteDao("PROVA", "TTPROESEC", 4, "TASKS", 0, 7, 78, 0, True, False, False, "31/12/2099", Nothing, 0, d, d, d))
    End Sub

    ' LegTaskGr, LegGestCostPadreDao, LegTaskRk, ControllaSalconFratelliDao ------------------------

    <Fact>
    Public Sub LegTaskGr_LegGestCostPadre_LegTaskRk()
        ' Task 11 is a group child of task 10, whose cost mode is 4; task 11 itself has mode 3 and
        ' type 5. Task 13 points at parent 50, which has no row.
        Dim amb As New Ambiente
        Task(amb, 10, 0, "4", 100, 1, 1)
        Task(amb, 11, 10, "3", 100, 1, 1, "F", "5")
        Task(amb, 13, 50, "1", 100, 1, 1)
        Dim s(5) As String
        ' Job and task ids go in as strings. The six outputs come back as description, sign, task
        ' type, cost mode, group flag and summary flag.
        Assert.True(amb.oLB.LegTaskGr("PROVA", "7", "11", "TASKS", 0, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal({"Task 11", "D", "5", "3", "F", "N"}, s)
        ' For a child, the parent's cost mode is returned. A root task, a task whose parent is
        ' missing and a missing task each give "2".
        Assert.Equal("4", amb.oLB.LegGestCostPadreDao("PROVA", 7, 11))
        Assert.Equal({"2", "2", "2"}, {amb.oLB.LegGestCostPadreDao("PROVA", 7, 10), amb.oLB.LegGestCostPadreDao("PROVA", 7, 13), amb.oLB.LegGestCostPadreDao("PROVA", 7, 99)})
        ' Returns True when the task exists for the job given; task 99 and job 0 find nothing.
        Assert.True(amb.oLB.LegTaskRk("PROVA", 7, 11))
        Assert.False(amb.oLB.LegTaskRk("PROVA", 7, 99))
        Assert.False(amb.oLB.LegTaskRk("PROVA", 0, 11))
    End Sub

    <Fact>
    Public Sub LegTaskGr_IdVuotiObbligatoriEIstanza()
        Dim amb As New Ambiente
        ' Task 12 exists only as a TTTASKS row of instance 2, not in TASKS.
        Task(amb, 12, 0, "5", 100, 1, 1, strTab:="TTTASKS", lInstid:=2)
        Dim s() As String = {"x", "x", "x", "x", "x", "x"}
        ' Task id "0" gives True, blanks the first two outputs and leaves the other four as they
        ' were.
        Assert.True(amb.oLB.LegTaskGr("PROVA", "7", "0", "TASKS", 0, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal({"", "", "x", "x", "x", "x"}, s)
        ' An empty job id also gives True with an empty description.
        Assert.True(amb.oLB.LegTaskGr("PROVA", "", "12", "TASKS", 0, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal("", s(0))
        ' Id 0 with the flag True gives the description "******" instead of a blank.
        Assert.True(amb.oLB.LegTaskGr("PROVA", "7", "0", "TASKS", 0, True, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal("******", s(0))
        ' A non-numeric task id gives "******" even with the flag False.
        Assert.True(amb.oLB.LegTaskGr("PROVA", "7", "abc", "TASKS", 0, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal("******", s(0))
        ' The task is not in TASKS, so the result is False with a blank description.
        Assert.False(amb.oLB.LegTaskGr("PROVA", "7", "12", "TASKS", 0, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal("", s(0))
        ' " 007" is still read as job 7, and table TTTASKS with instance 2 finds the copy;
        ' instance 3 does not.
        Assert.True(amb.oLB.LegTaskGr("PROVA", " 007", "12", "TTTASKS", 2, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal("Task 12", s(0))
        Assert.False(amb.oLB.LegTaskGr("PROVA", "7", "12", "TTTASKS", 3, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
    End Sub

    <Fact>
    Public Sub ControllaSalconFratelliDao_ElencaIFratelliNonCompleti()
        Dim amb As New Ambiente
        ' Parent 30 has children 31 to 33. Task 50's parent 45 has no other child.
        Task(amb, 30, 0, "5", 1000, 10, 10)
        For lTask As Integer = 31 To 33
            Task(amb, lTask, 30, "5", 100, 1, 1)
        Next
        Task(amb, 50, 45, "5", 100, 1, 1)
        ' Task 32 has one 'M' with 'S'. Task 33 has an 'M' with 'C' and an 'O' with 'Q'. Task 31
        ' has none.
        Esec(amb, "TTPROESEC", 2, 1, 32, "M", 1, 1, 1, 10, 0, 0, 0, "S")
        Esec(amb, "TTPROESEC", 2, 2, 33, "M", 1, 1, 1, 10, 0, 0, 0, "C")
        Esec(amb, "TTPROESEC", 2, 3, 33, "O", 1, 1, 1, 10, 0, 0, 0, "Q")
        Dim strMess As String = "x"
        ' Each sibling is copied into TTTASKS, its executions replayed, and its flag checked.
        Assert.False(amb.oLB.ControllaSalconFratelliDao("PROVA", "TTPROESEC", 2, "TTTASKS", 4, 7, 31, False, strMess, Nothing))
        ' Checked from task 31 with the flag False, sibling 32 passes on its 'S' and 33 is listed.
        ' Each entry starts with a space.
        Assert.Equal(" task n. 33", strMess)
        ' Instance 4 holds two rows: the siblings are copied, task 31 is not.
        Assert.Equal(2, amb.Leggi("SELECT * FROM tttasks WHERE instid = 4").Rows.Count)
        ' With the flag True the result flips: 32, which has no 'O' row, is listed, and 33, whose
        ' 'O' row has 'Q', is not.
        Assert.False(amb.oLB.ControllaSalconFratelliDao("PROVA", "TTPROESEC", 2, "TTTASKS", 6, 7, 31, True, strMess, Nothing))
        Assert.Equal(" task n. 32", strMess)
        ' From task 32 both other siblings are listed, in task order.
        Assert.False(amb.oLB.ControllaSalconFratelliDao("PROVA", "TTPROESEC", 2, "TTTASKS", 8, 7, 32, False, strMess, Nothing))
        Assert.Equal(" task n. 31 task n. 33", strMess)
        ' No sibling: True with an empty message.
        Assert.True(amb.oLB.ControllaSalconFratelliDao("PROVA", "TTPROESEC", 2, "TTTASKS", 9, 7, 50, False, strMess, Nothing))
        ' The earlier text in strMess is replaced, not appended to.
        Assert.Equal("", strMess)
    End Sub


    ' AggProeseb, AggProesebDaPrianaDao ------------------------------------------------------------

    ''' <summary>The caller's analytic rows (pa_ columns) of registration 15/03/2026 n. 5.</summary>
    Private Shared Function Righe(strNome As String, ParamArray valori()() As Decimal) As DataTable
        ' Each values array is {pa_progr, task, quantity, amount}. Job 7, zero dispatched quantity
        ' and value, salcon 'C', sign 'D', origin 'N', a note and date 15/03/2026 are fixed, and
        ' the table takes the stored table's name.
        Dim dtt As New DataTable(strNome)
        For Each c As String In {"pa_progr", "pa_commeca", "pa_pmtaskid"} : dtt.Columns.Add(c, GetType(Integer)) : Next
        For Each c As String In {"pa_quantda", "pa_importoda", "pa_pmqtadis", "pa_pmvaldis"} : dtt.Columns.Add(c, GetType(Decimal)) : Next
        For Each c As String In {"pa_pmsalcon", "pa_darave", "pa_origine", "pa_note"} : dtt.Columns.Add(c, GetType(String)) : Next
        dtt.Columns.Add("pa_datreg", GetType(Date))
        For Each r As Decimal() In valori
            ' CInt turns the decimal progr and task back into integers for their Integer columns.
            dtt.Rows.Add(CInt(r(0)), 7, CInt(r(1)), r(2), r(3), 0, 0, "C", "D", "N", "nota", New Date(2026, 3, 15))
        Next
        Return dtt
    End Function

    ''' <summary>An analytic row of registration 15/03/2026 n. 5 in priana, ttprianax (lInstid) or priana2.</summary>
    Private Shared Sub Riga(amb As Ambiente, strTab As String, lProgr As Integer, lTask As Integer, dQta As Decimal, dImp As Decimal, Optional lInstid As Integer = 0)
        ' PRIANA2 uses the pa2_ prefix and pa2_idwbs for the task; the other tables use pa_ and
        ' pa_pmtaskid. Registration number 5, its date, sign 'D', origin 'N' and salcon 'C' are
        ' fixed.
        Dim strP As String = If(strTab = "priana2", "pa2_", "pa_")
        amb.Esegui("INSERT INTO " & strTab & " (codditt, " & If(lInstid <> 0, "instid, ", "") & strP & "progr, " & strP & "commeca, " &
                   If(strTab = "priana2", "pa2_idwbs", "pa_pmtaskid") & ", " & strP & "numreg, " & strP & "datreg, " & strP & "darave, " & strP & "origine, " &
                   strP & "quantda, " & strP & "importoda, " & strP & "pmsalcon) VALUES ('PROVA', " & If(lInstid <> 0, lInstid & ", ", "") & lProgr & ", 7, " & lTask &
                   ", 5, '2026-03-15 00:00:00', 'D', 'N', " & N(dQta) & ", " & N(dImp) & ", 'C')")
    End Sub

    ''' <summary>The executions written, in order: pa_progr, sign, cost, quantity and type.</summary>
    Private Shared Function Scritte(amb As Ambiente) As String
        ' Executions are listed by ascending pes_esecid as progr:sign:cost:quantity followed
        ' directly by the type letter. For example, "1:-1:100:4P" is a reversal of 100 cost and 4
        ' quantity; "0.##" drops trailing zeros.
        Return String.Join(" ", amb.Leggi("SELECT pes_paprogr, pes_segno, pes_costesec, pes_qtaesec, pes_tipork FROM proeseb ORDER BY pes_esecid").Rows.Cast(Of DataRow).Select(
                           Function(r) r(0).ToString & ":" & r(1).ToString & ":" & NTSCDec(r(2)).ToString("0.##", CultureInfo.InvariantCulture) & ":" &
                                       NTSCDec(r(3)).ToString("0.##", CultureInfo.InvariantCulture) & r(4).ToString))
    End Function

    <Fact>
    Public Sub AggProeseb_StornaEScriveLeRigheCambiate()
        Dim amb As New Ambiente
        ' Rows 1 to 3 on task 10, plus row 6 with no task, form registration 5 before the change.
        Task(amb, 10, 0, "5", 1000, 10, 10)
        Task(amb, 11, 0, "5", 1000, 10, 10)
        Riga(amb, "priana", 1, 10, 4, 100)
        Riga(amb, "priana", 2, 10, 1, 50)
        Riga(amb, "priana", 3, 10, 2, 30)
        Riga(amb, "priana", 6, 0, 1, 10)
        ' Row 1 changed, row 2 gone, row 3 the same, row 4 new.
        Dim dtt As DataTable = Righe("PRIANA", {1, 10, 4, 120}, {3, 10, 2, 30}, {4, 11, 3, 70})
        ' Writes, in order: reversal of old row 1 at 100, new row 1 at 120, reversal of row 2 at
        ' 50, new row 4 at 70. Unchanged row 3 and task-less row 6 write nothing, and each row has
        ' type 'P'.
        Assert.True(amb.oLB.AggProeseb("", Nothing, "PROVA", "15/03/2026", 5, dtt, ""))
        Assert.Equal("1:-1:100:4P 1:1:120:4P 2:-1:50:1P 4:1:70:3P", Scritte(amb))
        ' Execution 4 takes its task, note and date from the new row and its operator name from
        ' the environment.
        Dim dtr As DataRow = amb.Leggi("SELECT * FROM proeseb WHERE pes_esecid = 4").Rows(0)
        Assert.Equal({"11", "mario", "nota", "2026-03-15"}, {dtr("pes_taskid").ToString, dtr("pes_opnome").ToString, dtr("pes_note").ToString, CDate(dtr("pes_data")).ToString("yyyy-MM-dd")})
        ' The 'PE' counter of job 7 ends at 4, one number for each execution written.
        Assert.Equal(4, NTSCInt(amb.Leggi("SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = 'PE' AND tb_numcodl = 7").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub AggProeseb_Priana2BsciPriaECancellazione()
        ' PRIANA2: pa2_idwbs is the task; a task in cost mode 2 gets no quantity.
        Dim amb As New Ambiente
        ' The reversal of row 1 and its new version both carry quantity 0 although the rows hold
        ' 4; row 2 on task 10 keeps its 1, and row 3 with no task is skipped.
        Task(amb, 10, 0, "5", 1000, 10, 10)
        Task(amb, 12, 0, "2", 1000, 10, 10)
        Riga(amb, "priana2", 1, 12, 4, 100)
        Riga(amb, "priana2", 2, 10, 1, 50)
        Riga(amb, "priana2", 3, 0, 1, 10)
        Assert.True(amb.oLB.AggProeseb("", Nothing, "PROVA", "15/03/2026", 5, Righe("PRIANA2", {1, 12, 4, 120}, {3, 0, 1, 10}), ""))
        Assert.Equal("1:-1:100:0P 1:1:120:0P 2:-1:50:1P", Scritte(amb))
        ' BSCIPRIA: the new rows come from TTPRIANAX instance lNumreg, strDatreg lists the pa_progr.
        amb = New Ambiente
        Task(amb, 10, 0, "5", 1000, 10, 10)
        Task(amb, 11, 0, "5", 1000, 10, 10)
        Riga(amb, "priana", 1, 10, 4, 100)
        Riga(amb, "priana", 2, 10, 1, 50)
        Riga(amb, "ttprianax", 1, 10, 4, 125, 9)
        Riga(amb, "ttprianax", 5, 11, 3, 70, 9)
        ' New row 1 is written at TTPRIANAX's 125, not the 120 in the DataTable. Row 5, absent
        ' from PRIANA, is written as new, and row 2, absent from TTPRIANAX, is reversed.
        Assert.True(amb.oLB.AggProeseb("BSCIPRIA", Nothing, "PROVA", "(1, 2)", 9, Righe("TTPRIANAX", {1, 10, 4, 120}), ""))
        Assert.Equal("1:-1:100:4P 1:1:125:4P 2:-1:50:1P 5:1:70:3P", Scritte(amb))
        ' State D: every row of the registration is reversed.
        amb.Esegui("DELETE FROM proeseb")
        ' An empty DataTable with state 'D' reverses rows 1 and 2 at their stored amounts.
        Assert.True(amb.oLB.AggProeseb("", Nothing, "PROVA", "15/03/2026", 5, Righe("PRIANA"), "D"))
        Assert.Equal("1:-1:100:4P 2:-1:50:1P", Scritte(amb))
        ' An in-memory row without a match writes nothing.
        Assert.True(amb.oLB.AggProesebDaPrianaDao("PROVA", 0, "TTPRIANA", 0, "PROESEB", 0, 8, Nothing, Righe("PRIANA", {1, 10, 4, 120})))
        ' The count stays at 2 after the call on TTPRIANA with instance 0.
        Assert.Equal(2, amb.Leggi("SELECT * FROM proeseb").Rows.Count)
    End Sub

    ' TrovaEsecIdDa..., AggProesebDa...Dao ---------------------------------------------------------

    Private Shared Sub EsecDoc(amb As Ambiente, lInstid As Integer, lEsecid As Integer, strTipork As String, strDoc As String, nRiga As Integer, Optional nOlprogr As Integer = 0)
        ' 'O' rows fill the pes_or columns and pes_ornum, and other types fill the pes_mm columns
        ' and pes_mmnum. strDoc must give type, year, series and number as SQL literals, in that
        ' order. Every row is on job 7, task 10.
        Dim strP As String = If(strTipork = "O", "pes_or", "pes_mm")
        amb.Esegui("INSERT INTO ttproesec (codditt, instid, pes_commeca, pes_esecid, pes_taskid, pes_tipork, " & strP & "tipork, " & strP & "anno, " & strP & "serie, " &
                   If(strTipork = "O", "pes_ornum", "pes_mmnum") & ", " & strP & "riga, pes_olprogr) VALUES ('PROVA', " & lInstid & ", 7, " & lEsecid & ", 10, '" &
                   strTipork & "', " & strDoc & ", " & nRiga & ", " & nOlprogr & ")")
    End Sub

    <Fact>
    Public Sub TrovaEsecId_UltimaEsecuzioneDellaRiga()
        Dim amb As New Ambiente
        EsecDoc(amb, 1, 3, "M", "'A', 2026, 'A', 100", 1)
        EsecDoc(amb, 1, 5, "M", "'A', 2026, 'A', 100", 1)
        EsecDoc(amb, 2, 8, "M", "'A', 2026, 'A', 100", 1)
        EsecDoc(amb, 1, 4, "M", "'A', 2026, 'A', 100", 2)
        EsecDoc(amb, 1, 6, "O", "'R', 2026, 'A', 200", 1)
        EsecDoc(amb, 1, 7, "L", "'A', 2026, 'A', 100", 1, 2)
        EsecDoc(amb, 1, 9, "L", "'A', 2026, 'A', 100", 1, 3)
        ' Both lambdas fix company, table and the keys A/2026/A. Mag varies instance, job, number
        ' and line; Lav varies instance, job and the olprogr line.
        Dim Mag = Function(lII As Integer, lCom As Integer, lNum As Integer, nRiga As Integer) amb.oLB.TrovaEsecIdDaMovmag("PROVA", "TTPROESEC", lII, lCom, "A", 2026, "A", lNum, nRiga)
        Dim Lav = Function(lII As Integer, lCom As Integer, nRigaa As Integer) amb.oLB.TrovaEsecIdDaLavcent("PROVA", "TTPROESEC", lII, lCom, "A", 2026, "A", 100, 1, nRigaa)
        Assert.Equal({5, 8, 4, 0, 0}, {Mag(1, 7, 100, 1), Mag(0, 0, 100, 1), Mag(1, 7, 100, 2), Mag(1, 8, 100, 1), Mag(1, 7, 101, 1)})
        Assert.Equal({6, 0}, {amb.oLB.TrovaEsecIdDaMovord("PROVA", "TTPROESEC", 1, 7, "R", 2026, "A", 200, 1), amb.oLB.TrovaEsecIdDaMovord("PROVA", "TTPROESEC", 1, 7, "A", 2026, "A", 100, 1)})
        ' Lav matches pes_olprogr: 2 gives 7, 3 with instance and job 0 gives 9, and 4 gives 0.
        Assert.Equal({7, 9, 0}, {Lav(1, 7, 2), Lav(0, 0, 3), Lav(1, 7, 4)})
    End Sub

    ''' <summary>The executions written to TTPROESEC instance 3, in order.</summary>
    Private Shared Function Movimenti(amb As Ambiente) As String
        ' Only instance 3, by esecid. In each row, strings and nulls appear as text and numbers
        ' pass through NTSCDec with "0.##"; values are space-separated and rows joined by " | ".
        Dim strCol() As String = {"pes_tipork", "pes_esecid", "pes_taskid", "pes_qtaesec", "pes_workesec", "pes_costesec", "pes_diffqta", "pes_diffwork", "pes_diffcost", "pes_segno",
                                  "pes_mmnum", "pes_ornum", "pes_olprogr", "pes_salcon"}
        Return String.Join(" | ", amb.Leggi("SELECT " & String.Join(", ", strCol) & " FROM ttproesec WHERE instid = 3 ORDER BY pes_esecid").Rows.Cast(Of DataRow).Select(
                           Function(r) String.Join(" ", r.ItemArray.Select(Function(o) If(TypeOf o Is String OrElse IsDBNull(o), o.ToString, NTSCDec(o).ToString("0.##", CultureInfo.InvariantCulture))))))
    End Function

    <Fact>
    Public Sub AggProesebDaMovimenti_DalleTabelle()
        Dim amb As New Ambiente
        ' Modes 5, 2 and 4 let each source show a different mix of tracked quantity and work.
        Task(amb, 10, 0, "5", 1000, 10, 10)
        Task(amb, 11, 0, "2", 1000, 10, 10)
        Task(amb, 12, 0, "4", 1000, 10, 10)
        amb.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_testci) VALUES (5, 'A')")
        amb.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_commeca, mm_pmtaskid, mm_causale, mm_darave, mm_quant, mm_valore," &
                   " mm_pmqtadis, mm_pmvaldis, mm_pmsalcon, mm_note) VALUES ('PROVA', 'A', 2026, 'A', 100, 1, 7, 10, 5, 'D', 10, 500, 4, 100, 'S', 'n1'), " &
                   "('PROVA', 'A', 2026, 'A', 101, 1, 7, 11, 5, 'D', 1, 1, 0, 0, 'C', '')")
        amb.Esegui("INSERT INTO movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_commeca, mo_pmtaskid, mo_darave, mo_quant, mo_valoremm," &
                   " mo_pmqtadis, mo_pmvaldis, mo_pmsalcon, mo_note) VALUES ('PROVA', 'R', 2026, 'A', 200, 1, 7, 11, 'D', 6, 300, 2, 50, 'C', 'n2'), " &
                   "('PROVA', 'R', 2026, 'A', 201, 1, 7, 10, 'D', 1, 1, 0, 0, 'C', '')")
        amb.Esegui("INSERT INTO lavcent (codditt, lce_tipork, lce_anno, lce_serie, lce_numdoc, lce_riga, lce_rigaa, lce_commeca, lce_pmtaskid, lce_tempese, lce_qtaes," &
                   " lce_valore, lce_pmqtadis, lce_pmqtadisq, lce_pmvaldis, lce_pmsalcon, lce_note) VALUES ('PROVA', 'A', 2026, 'A', 100, 1, 2, 7, 12, 10, 5, 500, 4, 1, 420, 'C', 'n3'), " &
                   "('PROVA', 'A', 2026, 'A', 100, 1, 3, 7, 10, 1, 1, 1, 0, 0, 0, 'C', '')")
        ' The movement row on task 10 becomes an 'M' with quantity 10 and cost 500. Its variations
        ' are 10 + 4 = 14 and 500 + 100 = 600, with sign 1, number 100 and salcon 'S'.
        Assert.True(amb.oLB.AggProesebDaMovmagDao("PROVA", 0, "MOVMAG", 0, "TTPROESEC", 3, "A", 2026, "A", 100, 1, "15/03/2026", Nothing, Nothing))
        ' The order row on task 11, in mode 2, gets quantity 0 and cost 300 from mo_valoremm. Its
        ' cost variation is 300 + 50 = 350, with sign −1 and order number 200 in pes_ornum.
        Assert.True(amb.oLB.AggProesebDaMovordDao("PROVA", 1, "MOVORD", 0, "TTPROESEC", 3, "R", 2026, "A", 200, 1, "15/03/2026", Nothing, Nothing))
        Assert.True(amb.oLB.AggProesebDaLavcentDao("PROVA", 0, "LAVCENT", 0, "TTPROESEC", 3, "A", 2026, "A", 100, 1, 2, "15/03/2026", Nothing, Nothing))
        ' Movement: causal A gives sign -1 (10 + 4, 500 + 100); order class R gives -1 and mode 2
        ' no quantity; work centre in mode 4: hours 10, less 4 planned, value 500 less 420.
        Assert.Equal("M 1 10 10 0 500 14 0 600 1 100 0 0 S | O 2 11 0 0 300 0 0 350 -1 0 200 0 C | L 3 12 0 10 500 0 6 80 1 100 0 2 C", Movimenti(amb))
        ' Execution 1 also copies the movement's type, year, series, line and note, plus the
        ' environment's operator name and the date passed.
        Dim dtr As DataRow = amb.Leggi("SELECT * FROM ttproesec WHERE pes_esecid = 1").Rows(0)
        Assert.Equal({"A", "2026", "A", "1", "n1", "mario", "2026-03-15"}, {dtr("pes_mmtipork").ToString, dtr("pes_mmanno").ToString, dtr("pes_mmserie").ToString, dtr("pes_mmriga").ToString,
                                                                        dtr("pes_note").ToString, dtr("pes_opnome").ToString, CDate(dtr("pes_data")).ToString("yyyy-MM-dd")})
    End Sub

    <Fact>
    Public Sub AggProesebDaMovimenti_RigheInMemoriaSegniEErrori()
        Dim amb As New Ambiente
        Task(amb, 10, 0, "5", 1000, 10, 10)
        ' Causal 6 has 'D' and causal 7 has 'X'. Causal 99, used by row 3, has no entry.
        amb.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_testci) VALUES (6, 'D'), (7, 'X')")
        Dim dttMM As New DataTable("MMTRANS")
        For Each c As String In {"ec_riga", "ec_commeca", "ec_pmtaskid", "ec_causale", "ec_quant", "ec_valore", "ec_valoremm", "ec_pmqtadis", "ec_pmvaldis", "ec_pmsalcon", "ec_note", "ec_tipork"}
            dttMM.Columns.Add(c, If(c.StartsWith("ec_pms") OrElse c.EndsWith("note") OrElse c.EndsWith("tipork"), GetType(String), GetType(Decimal)))
        Next
        ' All four rows share quantity 10, value 500, order value 300 and dispatched 4 and 100;
        ' they differ in causal, job and ec_tipork.
        dttMM.Rows.Add(1, 7, 10, 6, 10, 500, 300, 4, 100, "C", "a", "O")
        dttMM.Rows.Add(2, 7, 10, 7, 10, 500, 300, 4, 100, "C", "b", "R")
        dttMM.Rows.Add(3, 7, 10, 99, 10, 500, 300, 4, 100, "C", "c", "O")
        dttMM.Rows.Add(4, 0, 10, 6, 10, 500, 300, 4, 100, "C", "d", "O")
        Dim oLB As CLDLBBASE = amb.oLB
        Dim Mag = Function(nOp As Integer, strTab As String, lII As Integer, lRiga As Integer, dtt As DataTable) _
                      oLB.AggProesebDaMovmagDao("PROVA", nOp, strTab, lII, "TTPROESEC", 3, "A", 2026, "A", 100, lRiga, "15/03/2026", Nothing, dtt)
        ' In memory (lII 0): the causal's D gives +1 and any other letter 0; the order class R gives -1.
        Assert.True(Mag(0, "MMTRANS", 0, 1, dttMM))
        Assert.True(Mag(0, "MMTRANS", 0, 2, dttMM))
        Assert.True(oLB.AggProesebDaMovordDao("PROVA", 0, "MOTRANS", 0, "TTPROESEC", 3, "O", 2026, "A", 100, 1, "15/03/2026", Nothing, dttMM))
        Assert.True(oLB.AggProesebDaMovordDao("PROVA", 0, "MOTRANS", 0, "TTPROESEC", 3, "R", 2026, "A", 100, 2, "15/03/2026", Nothing, dttMM))
        Dim dttLce As New DataTable("MMLAVCE")
        For Each c As String In {"lce_riga", "lce_rigaa", "lce_commeca", "lce_pmtaskid", "lce_tempese", "lce_qtaes", "lce_valore", "lce_pmqtadis", "lce_pmqtadisq", "lce_pmvaldis", "lce_pmsalcon", "lce_note"}
            dttLce.Columns.Add(c, If(c.StartsWith("lce_pms") OrElse c.EndsWith("note"), GetType(String), GetType(Decimal)))
        Next
        dttLce.Rows.Add(1, 2, 7, 10, 10, 5, 500, 4, 1, 420, "S", "e")
        ' The work-centre row gives quantity 5, work 10 and cost 500, and salcon 'S'. Its
        ' variations are 5 − 1 = 4 (using lce_pmqtadisq), 10 − 4 = 6 and 500 − 420 = 80, with
        ' olprogr 2.
        Assert.True(oLB.AggProesebDaLavcentDao("PROVA", 0, "MMLAVCE", 0, "TTPROESEC", 3, "A", 2026, "A", 100, 1, 2, "15/03/2026", Nothing, dttLce))
        ' From the table with lII not 0 the sign comes from darave, and the line number alone picks the row.
        amb.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_commeca, mm_pmtaskid, mm_darave, mm_quant, mm_valore," &
                   " mm_pmqtadis, mm_pmvaldis, mm_pmsalcon) VALUES ('PROVA', 'B', 2025, 'Z', 9, 5, 7, 10, 'A', 10, 500, 4, 100, 'C')")
        Assert.True(Mag(1, "MOVMAG", 1, 5, Nothing))
        Assert.Equal("M 1 10 10 0 500 6 0 400 1 100 0 0 C | M 2 10 10 0 500 10 0 500 1 100 0 0 C | O 3 10 10 0 300 6 0 200 1 0 100 0 C | " &
                     "O 4 10 10 0 300 14 0 400 1 0 100 0 C | L 5 10 5 10 500 4 6 80 1 100 0 2 S | M 6 10 10 0 500 14 0 600 -1 100 0 0 C", Movimenti(amb))
        ' A line with no job writes nothing and takes no number; a missing causal, line or row throws.
        Assert.True(Mag(0, "MMTRANS", 0, 4, dttMM))
        ' The counter reads 6 after six executions written; the skipped row took no number.
        Assert.Equal(6, NTSCInt(amb.Leggi("SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = 'PE'").Rows(0)(0)))
        Assert.Throws(Of NTSException)(Function() Mag(0, "MMTRANS", 0, 3, dttMM))
        Assert.Throws(Of NTSException)(Function() Mag(0, "MOVMAG", 0, 5, Nothing))
        Assert.Throws(Of NTSException)(Function() oLB.AggProesebDaMovordDao("PROVA", 0, "MOVORD", 0, "TTPROESEC", 3, "R", 2026, "A", 200, 1, "15/03/2026", Nothing, Nothing))
        Assert.Throws(Of NTSException)(Function() oLB.AggProesebDaLavcentDao("PROVA", 0, "MMLAVCE", 0, "TTPROESEC", 3, "A", 2026, "A", 100, 1, 9, "15/03/2026", Nothing, dttLce))
        ' Six rows remain, so the calls that threw wrote nothing.
        Assert.Equal(6, amb.Leggi("SELECT * FROM ttproesec").Rows.Count)
    End Sub

    ' Lottox..., ScadenAggDtprevincpag -------------------------------------------------------------

    <Fact>
    Public Sub Lottox_CreaIdLeggiIdEUnivocita()
        Dim amb As New Ambiente
        ' lId starts at −1, so the asserts show that the out value is set.
        Dim lId As Integer = -1
        ' An empty analotti gives 1.
        Assert.True(amb.oLB.LottoxCreaID("PROVA", lId))
        Assert.Equal(1, lId)
        amb.Esegui("INSERT INTO analotti (codditt, alo_lotto, alo_codart, alo_lottox) VALUES ('PROVA', 1500, 'ART1', 'L01'), ('PROVA', 1501, 'ART2', 'L02')," &
                   " ('PROVA', 999999500, 'ART3', 'X'), ('ALTRA', 2000, 'ART1', 'L03')")
        ' With 1500 and 1501 for PROVA the next id is 1502; the row 999999500 and the other
        ' company's 2000 do not raise it.
        Assert.True(amb.oLB.LottoxCreaID("PROVA", lId))
        Assert.Equal(1502, lId)
        ' A match returns its alo_lotto. L03 exists only under ALTRA, so the call gives 0 while
        ' still returning True.
        Assert.True(amb.oLB.LottoxGetID("PROVA", "ART1", "L01", lId))
        Assert.Equal(1500, lId)
        Assert.True(amb.oLB.LottoxGetID("PROVA", "ART1", "L03", lId))
        Assert.Equal(0, lId)
        ' A lot code already used by another item.
        Dim strArt As String = "x"
        ' Lower-case "l02" clashes with ART2's L02, so the comparison ignores case here, and the
        ' other item comes back in strArt.
        Assert.False(amb.oLB.LottoxCheckLottoUnivoco("PROVA", "ART1", "l02", strArt))
        Assert.Equal("ART2", strArt)
        ' The item that owns the code gives True and a cleared strArt, and an unused code also
        ' gives True.
        Assert.True(amb.oLB.LottoxCheckLottoUnivoco("PROVA", "ART2", "L02", strArt))
        Assert.Equal("", strArt)
        Assert.True(amb.oLB.LottoxCheckLottoUnivoco("PROVA", "ART2", "L03", strArt))
    End Sub

    ''' <summary>A due date (10/03/2026 unless given) of a document of 01/03/2026, open and not blocked.</summary>
    Private Shared Sub Scad(amb As Ambiente, strTab As String, lConto As Integer, strDarave As String, nCodstpg As Integer, Optional strIntegr As String = "N",
                            Optional strSaldato As String = "N", Optional strDatsca As String = "2026-03-10")
        ' The due-date flag is not blocked ('N'), the document date is 01/03/2026, and both dates
        ' get a midnight time part.
        amb.Esegui("INSERT INTO " & strTab & " (codditt, sc_conto, sc_darave, sc_codstpg, sc_integr, sc_flsaldato, sc_fldatprbl, sc_datdoc, sc_datsca) VALUES ('PROVA', " &
                   lConto & ", '" & strDarave & "', " & nCodstpg & ", '" & strIntegr & "', '" & strSaldato & "', 'N', '2026-03-01 00:00:00', '" & strDatsca & " 00:00:00')")
    End Sub

    Private Shared Function Previste(amb As Ambiente, strTab As String) As String
        ' Due dates are listed in insertion order by rowid as dd/MM, with "-" for null, so rows
        ' left untouched still show.
        Return String.Join(" ", amb.Leggi("SELECT sc_dtprevip FROM " & strTab & " ORDER BY rowid").Rows.Cast(Of DataRow).Select(
                           Function(r) If(IsDBNull(r(0)), "-", CDate(r(0)).ToString("dd/MM"))))
    End Function

    Private Shared Sub Ritardi(amb As Ambiente)
        ' Accounts 100 and 900 have rating A, 200 has B and 300 has C.
        amb.Esegui("INSERT INTO anagra (codditt, an_conto, an_codanag, an_trating) VALUES ('PROVA', 100, 1, 'A'), ('PROVA', 200, 2, 'B'), ('PROVA', 300, 3, 'C'), ('PROVA', 900, 9, 'A')")
        ' Only account 100 with method 1 has an account-level delay, 15 days.
        amb.Esegui("INSERT INTO clistpg (codditt, cts_conto, cts_codstpg, cts_ggritmed) VALUES ('PROVA', 100, 1, 15)")
        ' Rating delays for method 1: B has 20 incoming and 25 paying days, A has 1 and 1.
        amb.Esegui("INSERT INTO tabrtst (codditt, tb_codstpg, tb_trating, tb_ggritmed, tb_ggritmedpag) VALUES ('PROVA', 1, 'B', 20, 25), ('PROVA', 1, 'A', 1, 1)")
        ' Method 2 has 30 incoming and 5 paying days; method 1 has 2 and 2.
        amb.Esegui("INSERT INTO tabstpg (tb_codstpg, tb_ggmedinc, tb_ggmedpag) VALUES (2, 30, 5), (1, 2, 2)")
    End Sub

    <Fact>
    Public Sub ScadenAggDtprevincpag_PrimoRitardoNonNullo()
        Dim amb As New Ambiente
        Ritardi(amb)
        Scad(amb, "scaden", 100, "D", 1)
        Scad(amb, "scaden", 200, "D", 1)
        Scad(amb, "scaden", 200, "A", 1)
        Scad(amb, "scaden", 300, "D", 2)
        Scad(amb, "scaden", 300, "A", 2)
        Scad(amb, "scaden", 300, "D", 3)
        Scad(amb, "scaden", 300, "D", 2, strSaldato:="S")
        Scad(amb, "scaden", 900, "D", 1)
        ' From due date 10/03: account 100 adds 15 to give 25/03, its rating's 1 day unused.
        ' Account 200 adds 20 (D) to give 30/03 and 25 (A) to give 04/04, from rating B. Account
        ' 300 on method 2 adds 30 to give 09/04 or 5 to give 15/03. Method 3 has no row, leaving
        ' 10/03.
        Assert.True(amb.oLB.ScadenAggDtprevincpag("PROVA", False, "01/01/2026", "31/12/2026", "01/01/2026", "31/12/2026", 1, 3, 100, 300, "E"))
        ' Account delay, rating delay (D, A), payment method days (D, A), none; settled and out of range untouched.
        Assert.Equal("25/03 30/03 04/04 09/04 15/03 10/03 - -", Previste(amb, "scaden"))
    End Sub

    <Fact>
    Public Sub ScadenAggDtprevincpag_ScadenecTipoEIntervalli()
        Dim amb As New Ambiente
        Ritardi(amb)
        ' Four scadenec rows: account 100 with integr S, N, and S dated 2027, and account 200 with
        ' S. The scaden row is a control.
        Scad(amb, "scadenec", 100, "D", 1, "S")
        Scad(amb, "scadenec", 100, "D", 1, "N")
        Scad(amb, "scadenec", 100, "D", 1, "S", strDatsca:="2027-01-10")
        Scad(amb, "scadenec", 200, "D", 1, "S")
        Scad(amb, "scaden", 100, "D", 1, "S")
        ' With the flag True only scadenec changes, and only its first row gets 25/03. The N row,
        ' the 2027 row and account 200's row stay null, as does the scaden row.
        Assert.True(amb.oLB.ScadenAggDtprevincpag("PROVA", True, "01/01/2026", "31/12/2026", "01/01/2026", "31/12/2026", 1, 1, 1, 999, "S"))
        Assert.Equal("25/03 - - -", Previste(amb, "scadenec"))
        Assert.Equal("-", Previste(amb, "scaden"))
        ' Widening the first range to 2027 and moving the second to start on 13/03 leaves the list
        ' unchanged.
        Assert.True(amb.oLB.ScadenAggDtprevincpag("PROVA", True, "01/01/2026", "31/12/2027", "13/03/2026", "31/12/2026", 1, 9, 1, 999, "E"))
        Assert.Equal("25/03 - - -", Previste(amb, "scadenec"))
    End Sub

End Class
