Imports System.Globalization

''' <summary>Group G: tasks and their executions, lots, due dates (CLDLBBASE.22.vb to .28.vb).</summary>
Public Class TestG

    Private Shared Function N(d As Decimal) As String
        Return d.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A planned task of job 7 in TASKS (or in strTab, with instid when lInstid is not 0).</summary>
    Private Shared Sub Task(amb As Ambiente, lTaskid As Integer, lPadre As Integer, strGestcost As String, dCost As Decimal, dQta As Decimal, dWork As Decimal,
                            Optional strPrevgrup As String = "N", Optional strTipotask As String = "2", Optional strTab As String = "TASKS", Optional lInstid As Integer = 0)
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
        amb.Esegui("INSERT INTO " & strTab & " (codditt, " & If(lInstid <> 0, "instid, ", "") & If(strElabor <> "", "pes_elabor, ", "") &
                   "pes_commeca, pes_esecid, pes_taskid, pes_tipork, pes_segno, pes_qtaesec, pes_workesec, pes_costesec, pes_diffqta, pes_diffwork, pes_diffcost," &
                   " pes_salcon, pes_data) VALUES ('PROVA', " & If(lInstid <> 0, lInstid & ", ", "") & If(strElabor <> "", "'" & strElabor & "', ", "") & "7, " & lEsecid & ", " &
                   lTaskid & ", '" & strTipork & "', " & nSegno & ", " & N(dQta) & ", " & N(dWork) & ", " & N(dCost) & ", " & N(dDiffqta) & ", " & N(dDiffwork) & ", " &
                   N(dDiffcost) & ", '" & strSalcon & "', '" & strData & " 00:00:00')")
    End Sub

    ''' <summary>LegTasksCompleteDao as a caller calls it: remaining qta/work/cost, then base cost/qta/work.</summary>
    Private Shared Function Residui(amb As Ambiente, strTab As String, lIIpes As Integer, lIItt As Integer, lTaskid As Integer, lEscludi As Integer,
                                    bDaordini As Boolean, ByRef strGestcost As String, Optional ByRef bOk As Boolean = True) As Decimal()
        Dim strDes As String = "", strDa As String = "", strTipo As String = "", strPrev As String = "", strRil As String = ""
        Dim dQ, dW, dC, dBc, dBu, dBw, dBq As Decimal
        bOk = amb.oLB.LegTasksCompleteDao("PROVA", strTab, lIIpes, lIItt, 7, lTaskid, lEscludi, "", False, strDes, strDa, strTipo, strGestcost,
                                          dQ, dW, dC, dBc, dBu, dBw, dBq, strPrev, bDaordini, strRil)
        Return New Decimal() {dQ, dW, dC, dBc, dBq, dBw}
    End Function

    ' G1 -------------------------------------------------------------------------------------------

    <Fact>
    Public Sub LegTasksCompleteDao_ProceduraECopiaConRicalcolo()
        Dim amb As New Ambiente
        Task(amb, 10, 0, "5", 1000, 10, 40)
        Task(amb, 11, 0, "5", 500, 5, 20)
        Esec(amb, "TTPROESEC", 3, 1, 10, "M", 1, 2, 8, 300, 0, 0, 50)
        Esec(amb, "TTPROESEC", 3, 2, 10, "R", 1, 1, 4, 100, 0.5D, 2, 20)
        Esec(amb, "TTPROESEC", 3, 3, 10, "O", 1, 9, 9, 999, 0, 0, 0)
        Esec(amb, "TTPROESEC", 3, 4, 10, "M", 1, 1, 1, 111, 0, 0, 0)
        Esec(amb, "TTPROESEC", 8, 5, 10, "M", 1, 1, 1, 222, 0, 0, 0)
        Esec(amb, "TTPROESEC", 3, 6, 11, "M", 1, 1, 1, 333, 0, 0, 0)
        Dim strGest As String = ""
        ' TTPROESEC: the server procedure, leaving out execution 4, instance 8, task 11 and the order.
        Assert.Equal(New Decimal() {7.5D, 30, 670, 1000, 10, 40}, Residui(amb, "ttproesec", 3, 5, 10, 4, False, strGest))
        Assert.Equal("5", strGest)
        Assert.Equal(New Decimal() {1, 31, 1, 1000, 10, 40}, Residui(amb, "TTPROESEC", 3, 5, 10, 4, True, strGest))
        ' Any other table: the task is copied into TTTASKS and its executions replayed; the R/S
        ' variations raise the baselines.
        Assert.Equal(New Decimal() {7.5D, 30, 670, 1020, 10.5D, 42}, Residui(amb, "PROESEB", 3, 5, 10, 4, False, strGest))
        Dim dtt As DataTable = amb.Leggi("SELECT instid, tsk_actcost, tsk_remcost, tsk_ordcost, tsk_ordremcost, tsk_flevas FROM tttasks")
        Assert.Equal(1, dtt.Rows.Count)
        Assert.Equal(New Decimal() {5, 400, 670, 999, 1}, Enumerable.Range(0, 5).Select(Function(i) NTSCDec(dtt.Rows(0)(i))).ToArray)
        Assert.Equal("C", dtt.Rows(0)("tsk_flevas"))
        ' In order mode the order-remaining columns are read.
        Assert.Equal(New Decimal() {1, 31, 1, 1020, 10.5D, 42}, Residui(amb, "PROESEB", 3, 5, 10, 4, True, strGest))
    End Sub

    <Fact>
    Public Sub AggTasksDao_ApplicaEStornaUnEsecuzione()
        Dim amb As New Ambiente
        Task(amb, 10, 0, "5", 1000, 10, 40)
        Esec(amb, "PROESEB", 0, 1, 10, "M", 1, 2, 8, 300, 0, 0, 50, "S", "2026-03-15", "N")
        Assert.True(amb.oLB.AggTasksDao("PROVA", "PROESEB", 0, "TASKS", 0, 7, 1, False, False, False, Nothing, 0))
        Dim strSql As String = "SELECT tsk_actcost, tsk_remcost, tsk_cost, tsk_diffcost, tsk_pctworkcomp, tsk_totcost, tsk_flevas, tsk_rilasciato, tsk_actstart, tsk_actfinish FROM tasks"
        Dim dtr As DataRow = amb.Leggi(strSql).Rows(0)
        Assert.Equal(New Decimal() {300, 750, 1050, 50, Math.Round(300D / 1050D * 100D, 4), 1050}, Enumerable.Range(0, 6).Select(Function(i) Math.Round(NTSCDec(dtr(i)), 4)).ToArray)
        Assert.Equal("S", dtr("tsk_flevas"))
        Assert.Equal("S", dtr("tsk_rilasciato"))
        Assert.Equal(New Date(2026, 3, 15), dtr("tsk_actstart"))
        Assert.Equal(New Date(2026, 3, 15), dtr("tsk_actfinish"))
        ' The reversal (pes_segno -1) of the same amounts, replayed by AggTasksCompleteDao: the
        ' execution already processed (elabor 'S') and the one after the date limit are skipped.
        Esec(amb, "PROESEB", 0, 2, 10, "M", -1, 2, 8, 300, 0, 0, 50, "S", "2026-03-20", "N")
        Esec(amb, "PROESEB", 0, 3, 10, "M", 1, 1, 1, 77, 0, 0, 0, "C", "2026-03-20", "S")
        Esec(amb, "PROESEB", 0, 4, 10, "R", 1, 1, 1, 88, 1, 1, 1, "C", "2026-04-20", "N")
        Dim dQ, dW, dC As Decimal
        Assert.True(amb.oLB.AggTasksCompleteDao("PROVA", "PROESEB", 0, "TASKS", 0, 7, 10, 1, False, False, False, "31/03/2026", Nothing, 0, dQ, dW, dC))
        dtr = amb.Leggi(strSql).Rows(0)
        Assert.Equal(New Decimal() {0, 1000, 1000, 0, 0, 1000}, Enumerable.Range(0, 6).Select(Function(i) NTSCDec(dtr(i))).ToArray)
        Assert.Equal("C", dtr("tsk_flevas"))
        Assert.Equal(New Decimal() {0, 0, 0}, {dQ, dW, dC})
    End Sub

    <Fact>
    Public Sub LegTasksCompleteDao_ModiDiCostoPadreEErrori()
        Dim amb As New Ambiente
        Dim strGest As String = ""
        ' Each cost mode zeroes what it does not track (remaining qta/work/cost, base cost/qta/work).
        Dim attesi As Decimal()() = {New Decimal() {0, 0, 0, 0, 0, 0}, New Decimal() {0, 0, 700, 1000, 0, 0}, New Decimal() {8, 0, 700, 1000, 10, 0},
                                     New Decimal() {0, 32, 700, 1000, 0, 40}, New Decimal() {8, 32, 700, 1000, 10, 40}}
        For nModo As Integer = 1 To 5
            Task(amb, 20 + nModo, 0, nModo.ToString, 1000, 10, 40)
            Esec(amb, "TTPROESEC", 3, nModo, 20 + nModo, "M", 1, 2, 8, 300, 0, 0, 0)
            Assert.Equal(attesi(nModo - 1), Residui(amb, "PROESEB", 3, 5, 20 + nModo, 0, False, strGest))
        Next
        ' Group 'F': the parent's baseline less the executions of all its children (in PROESEB).
        Task(amb, 30, 0, "5", 2000, 20, 80)
        Task(amb, 31, 30, "5", 100, 1, 1, "F")
        Task(amb, 32, 30, "5", 100, 1, 1, "F")
        Esec(amb, "PROESEB", 0, 11, 31, "M", 1, 3, 10, 300, 0, 0, 50)
        Esec(amb, "PROESEB", 0, 12, 32, "R", 1, 2, 5, 200, 1, 2, 30)
        Assert.Equal(New Decimal() {16, 67, 1580, 2030, 21, 82}, Residui(amb, "PROESEB", 0, 5, 31, 0, False, strGest))
        Assert.Equal(New Decimal() {21, 82, 2030, 2030, 21, 82}, Residui(amb, "PROESEB", 0, 5, 31, 0, True, strGest))
        ' A parent in mode 2 gives only the cost; hours and quantity stay the task's own.
        amb.Esegui("UPDATE tasks SET tsk_gestcost = '2' WHERE tsk_taskid = 30")
        Assert.Equal(New Decimal() {1, 1, 1580, 2030, 2, 3}, Residui(amb, "PROESEB", 0, 5, 31, 0, False, strGest))
        ' A missing task or parent gives False; the procedure path has no row and throws.
        Dim bOk As Boolean
        Task(amb, 33, 99, "5", 100, 1, 1, "F")
        Residui(amb, "PROESEB", 0, 5, 33, 0, False, strGest, bOk)
        Assert.False(bOk)
        Residui(amb, "PROESEB", 0, 5, 77, 0, False, strGest, bOk)
        Assert.False(bOk)
        Assert.Throws(Of NTSException)(Sub() Residui(amb, "TTPROESEC", 3, 5, 77, 0, False, strGest))
        ' An execution whose task is missing: AggTasksDao throws, so AggTasksCompleteDao throws too.
        Esec(amb, "TTPROESEC", 4, 40, 78, "M", 1, 1, 1, 1, 0, 0, 0)
        Dim d As Decimal
        Assert.Throws(Of NTSException)(Function() amb.oLB.AggTasksCompleteDao("PROVA", "TTPROESEC", 4, "TASKS", 0, 7, 78, 0, True, False, False, "31/12/2099", Nothing, 0, d, d, d))
    End Sub

    ' G2, G3 ---------------------------------------------------------------------------------------

    <Fact>
    Public Sub LegTaskGr_LegGestCostPadre_LegTaskRk()
        Dim amb As New Ambiente
        Task(amb, 10, 0, "4", 100, 1, 1)
        Task(amb, 11, 10, "3", 100, 1, 1, "F", "5")
        Task(amb, 13, 50, "1", 100, 1, 1)
        Dim s(5) As String
        Assert.True(amb.oLB.LegTaskGr("PROVA", "7", "11", "TASKS", 0, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal({"Task 11", "D", "5", "3", "F", "N"}, s)
        Assert.Equal("4", amb.oLB.LegGestCostPadreDao("PROVA", 7, 11))
        Assert.Equal({"2", "2", "2"}, {amb.oLB.LegGestCostPadreDao("PROVA", 7, 10), amb.oLB.LegGestCostPadreDao("PROVA", 7, 13), amb.oLB.LegGestCostPadreDao("PROVA", 7, 99)})
        Assert.True(amb.oLB.LegTaskRk("PROVA", 7, 11))
        Assert.False(amb.oLB.LegTaskRk("PROVA", 7, 99))
        Assert.False(amb.oLB.LegTaskRk("PROVA", 0, 11))
    End Sub

    <Fact>
    Public Sub LegTaskGr_IdVuotiObbligatoriEIstanza()
        Dim amb As New Ambiente
        Task(amb, 12, 0, "5", 100, 1, 1, strTab:="TTTASKS", lInstid:=2)
        Dim s() As String = {"x", "x", "x", "x", "x", "x"}
        Assert.True(amb.oLB.LegTaskGr("PROVA", "7", "0", "TASKS", 0, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal({"", "", "x", "x", "x", "x"}, s)
        Assert.True(amb.oLB.LegTaskGr("PROVA", "", "12", "TASKS", 0, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal("", s(0))
        Assert.True(amb.oLB.LegTaskGr("PROVA", "7", "0", "TASKS", 0, True, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal("******", s(0))
        Assert.True(amb.oLB.LegTaskGr("PROVA", "7", "abc", "TASKS", 0, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal("******", s(0))
        Assert.False(amb.oLB.LegTaskGr("PROVA", "7", "12", "TASKS", 0, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal("", s(0))
        Assert.True(amb.oLB.LegTaskGr("PROVA", " 007", "12", "TTTASKS", 2, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
        Assert.Equal("Task 12", s(0))
        Assert.False(amb.oLB.LegTaskGr("PROVA", "7", "12", "TTTASKS", 3, False, s(0), s(1), s(2), s(3), s(4), s(5), Nothing))
    End Sub

    <Fact>
    Public Sub ControllaSalconFratelliDao_ElencaIFratelliNonCompleti()
        Dim amb As New Ambiente
        Task(amb, 30, 0, "5", 1000, 10, 10)
        For lTask As Integer = 31 To 33
            Task(amb, lTask, 30, "5", 100, 1, 1)
        Next
        Task(amb, 50, 45, "5", 100, 1, 1)
        Esec(amb, "TTPROESEC", 2, 1, 32, "M", 1, 1, 1, 10, 0, 0, 0, "S")
        Esec(amb, "TTPROESEC", 2, 2, 33, "M", 1, 1, 1, 10, 0, 0, 0, "C")
        Esec(amb, "TTPROESEC", 2, 3, 33, "O", 1, 1, 1, 10, 0, 0, 0, "Q")
        Dim strMess As String = "x"
        ' Each sibling is copied into TTTASKS, its executions replayed, and its flag checked.
        Assert.False(amb.oLB.ControllaSalconFratelliDao("PROVA", "TTPROESEC", 2, "TTTASKS", 4, 7, 31, False, strMess, Nothing))
        Assert.Equal(" task n. 33", strMess)
        Assert.Equal(2, amb.Leggi("SELECT * FROM tttasks WHERE instid = 4").Rows.Count)
        Assert.False(amb.oLB.ControllaSalconFratelliDao("PROVA", "TTPROESEC", 2, "TTTASKS", 6, 7, 31, True, strMess, Nothing))
        Assert.Equal(" task n. 32", strMess)
        Assert.False(amb.oLB.ControllaSalconFratelliDao("PROVA", "TTPROESEC", 2, "TTTASKS", 8, 7, 32, False, strMess, Nothing))
        Assert.Equal(" task n. 31 task n. 33", strMess)
        ' No sibling: True with an empty message.
        Assert.True(amb.oLB.ControllaSalconFratelliDao("PROVA", "TTPROESEC", 2, "TTTASKS", 9, 7, 50, False, strMess, Nothing))
        Assert.Equal("", strMess)
    End Sub

End Class
