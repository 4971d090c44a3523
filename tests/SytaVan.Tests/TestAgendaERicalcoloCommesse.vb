Imports System.Data.Common

''' <summary>Agenda, job-order recalculation, chapter roll-ups.</summary>
Public Class TestAgendaERicalcoloCommesse

    ' ---- rows ------------------------------------------------------------------------------------

    Private Shared Sub Ins(amb As Ambiente, strTab As String, strCampi As String, strValori As String)
        ' strValori is spliced in as raw SQL, so text values carry their own quotes and NULL is
        ' written bare. Every row gets the company code PROVA in codditt, which is the code the
        ' tests pass to the methods.
        amb.Esegui("INSERT INTO " & strTab & " (codditt, " & strCampi & ") VALUES ('PROVA', " & strValori & ")")
    End Sub

    ''' <summary>
    ''' One task of job lComm, estimate lPrev/0/0. strPercorso is the path of task ids from the top
    ''' ("1.2.3" is task 3 under 2 under 1): it gives taskid, uidpadre, livello, uid0-3 and posiz0-3.
    ''' strAltro ("col=val, col=val") adds or overrides columns.
    ''' </summary>
    Private Shared Sub Task(amb As Ambiente, lComm As Integer, lPrev As Integer, strPercorso As String, strSumm As String, strDarave As String,
                            lCost As Integer, lPrz As Integer, Optional strAltro As String = "", Optional strTab As String = "tasks", Optional lInst As Integer = 0)
        ' For "1.2.3" the ids are 1, 2, 3, which give taskid 3, uidpadre 2, livello 2, and uid0-3
        ' and posiz0-3 both 1, 2, 3, 0. A top-level "4" gives uidpadre 0 and livello 0.
        Dim strId() As String = strPercorso.Split("."c)
        Dim dic As New System.Collections.Generic.Dictionary(Of String, String)
        dic("tsk_commeca") = lComm.ToString : dic("tsk_prevnum") = lPrev.ToString : dic("tsk_prevrev") = "0" : dic("tsk_varid") = "0"
        dic("tsk_taskid") = strId(strId.Length - 1)
        dic("tsk_uidpadre") = If(strId.Length > 1, strId(strId.Length - 2), "0")
        dic("tsk_livello") = (strId.Length - 1).ToString
        For k As Integer = 0 To 3
            dic("tsk_uid" & k) = If(k < strId.Length, strId(k), "0")
            dic("tsk_posiz" & k) = dic("tsk_uid" & k)
        Next
        ' Text columns get their quotes here and numbers go in bare. The defaults prevgrup N and
        ' ricprev N can be overridden through strAltro.
        dic("tsk_summary") = "'" & strSumm & "'" : dic("tsk_prevgrup") = "'N'" : dic("tsk_darave") = "'" & strDarave & "'" : dic("tsk_ricprev") = "'N'"
        dic("tsk_basecost") = lCost.ToString : dic("tsk_baseprz") = lPrz.ToString
        ' Each pair is split at '=' and assigned by key, so it can replace any column set above;
        ' one test uses tsk_uid0=99 this way. Values therefore cannot contain ',' or '=', and text
        ' values need their own quotes.
        For Each strCoppia As String In strAltro.Split(","c)
            If strCoppia.Trim = "" Then Continue For
            Dim kv() As String = strCoppia.Split("="c)
            dic(kv(0).Trim) = kv(1).Trim
        Next
        ' instid is written only for a nonzero lInst. It is what tells apart the rows of different
        ' instances in the tt tables.
        If lInst <> 0 Then dic("instid") = lInst.ToString
        ' The Keys and Values of one Dictionary enumerate in matching order, so the column names
        ' and the values line up.
        Ins(amb, strTab, String.Join(", ", dic.Keys), String.Join(", ", dic.Values))
    End Sub

    ''' <summary>
    ''' With a nonzero lInst, instid goes first in both the column list and the value list.
    ''' </summary>
    Private Shared Sub Prev(amb As Ambiente, lComm As Integer, strValori As String, Optional strTab As String = "prevent", Optional lInst As Integer = 0)
        ' strValori: pre_prevnum, pre_prevrev, pre_varid, pre_intest, pre_stato, pre_przconc
        Ins(amb, strTab, If(lInst <> 0, "instid, ", "") & "pre_commeca, pre_prevnum, pre_prevrev, pre_varid, pre_intest, pre_stato, pre_przconc",
            If(lInst <> 0, lInst & ", ", "") & lComm & ", " & strValori)
    End Sub

    Private Shared Function Riga(amb As Ambiente, strSql As String) As DataRow
        Dim dtt As DataTable = amb.Leggi(strSql)
        ' A lookup that finds no row, or more than one, fails the test here instead of returning
        ' the wrong row.
        Assert.Equal(1, dtt.Rows.Count)
        Return dtt.Rows(0)
    End Function

    Private Shared Function Dec(oValore As Object) As Decimal
        ' Rounding to four places lets stored floating values compare with decimal literals. For
        ' example, the markup 790 / 1210 * 100 = 65.28925... reads back as 65.2893.
        Return Math.Round(NTSCDec(oValore), 4)
    End Function

    ' ---- GetDataAgendaSTD ------------------------------------------------------------------------

    ''' <summary>Operators 1 mario, 2 luigi, 3 anna; activities 10-14 and CRM actions 20-24 (see the tests).</summary>
    Private Shared Sub Agenda(amb As Ambiente)
        Ins(amb, "leads", "le_codlead, le_descr1", "1, 'Rossi srl'")
        Ins(amb, "nnchiam", "op_codchia, op_codtchi, op_codart, op_oggetto", "5, 1, 'ART1', 'Guasto'")
        Ins(amb, "artico", "ar_codart, ar_descr", "'ART1', 'Caldaia'")
        Ins(amb, "organig", "og_progr, og_coperat, og_codcope", "1, 'mario', 1")
        Ins(amb, "organig", "og_progr, og_coperat, og_codcope", "2, 'luigi', 1")
        Ins(amb, "organig", "og_progr, og_coperat, og_codcope", "3, 'anna', 1")
        Ins(amb, "tabcope", "tb_codcope, tb_flcs", "1, 'S'")
        ' This is the only activity type, with colour 255 and agenda flag S; the first test reads
        ' tb_color back through the result.
        Ins(amb, "tabtaco", "tb_codtaco, tb_color, tb_agenda", "1, 255, 'S'")
        Ins(amb, "tabtchi", "tb_codtchi", "1")
        Const strAp As String = "ap_codattp, ap_codlead, ap_codchia, ap_codtaco, ap_opinc, ap_opinc1, ap_opinc2, ap_opinc3, ap_flevas, ap_confermato, ap_dataprev, ap_note"
        ' Activity 10 has operators 1, 2 and 3 in slots ap_opinc, ap_opinc1 and ap_opinc3. Its 'O'
        ' line of 90 is split three ways into 30 each, and the first test shows that the 'M' line
        ' of 5 adds nothing.
        Ins(amb, "attprevc", strAp, "10, 1, 5, 1, 1, 2, 0, 3, 'N', 'S', '2026-03-10 00:00:00', 'nota10'")
        ' Operators 2 and 1 share the 60 minutes of activity 11, 30 each; ap_flevas S shows as
        ' status E.
        Ins(amb, "attprevc", strAp, "11, 1, 5, 1, 2, 0, 1, 0, 'S', 'S', '2026-03-20 00:00:00', ''")
        Ins(amb, "attprevc", strAp, "12, 1, 5, 1, 1, 0, 0, 0, 'N', 'S', '2026-04-02 00:00:00', ''")
        Ins(amb, "attprevc", strAp, "13, 1, 5, 1, 1, 0, 0, 0, 'N', 'N', '2026-03-11 00:00:00', ''")
        ' ap_flevas is C, yet the status shows as E. With no detail lines its minutes are 0.
        Ins(amb, "attprevc", strAp, "14, 1, 5, 1, 1, 0, 0, 0, 'C', 'S', '2026-03-12 00:00:00', ''")
        Ins(amb, "attprevcd", "apd_codattp, apd_tiporiga, apd_quant", "10, 'O', 90")
        Ins(amb, "attprevcd", "apd_codattp, apd_tiporiga, apd_quant", "10, 'M', 5")
        Ins(amb, "attprevcd", "apd_codattp, apd_tiporiga, apd_quant", "11, 'O', 60")
        Const strCa As String = "ca_codcrac, ca_codlead, ca_codtaco, ca_oggetto, ca_dataprev, ca_temppr, ca_note"
        Const strCap As String = "cap_codcrac, cap_status, cap_opcrmincpr, cap_dataes, cap_tempes"
        Ins(amb, "cract", strCa, "20, 1, 1, 'Telefonata', '2026-03-05 00:00:00', 45, 'nota20'")
        ' Action 20 is planned inside the range and is still open (status D), with no execution
        ' date.
        Ins(amb, "cractopp", strCap, "20, 'D', 'mario', NULL, 0")
        Ins(amb, "cract", strCa, "21, 1, 1, 'Visita', '2026-02-27 00:00:00', 30, ''")
        ' Action 21 is planned before the range but executed inside it, so it is picked up with
        ' its planned 30 minutes and its executed 25.
        Ins(amb, "cractopp", strCap, "21, 'E', 'mario', '2026-03-02 00:00:00', 25")
        Ins(amb, "cract", strCa, "22, 1, 1, 'Annullata', '2026-03-06 00:00:00', 15, ''")
        Ins(amb, "cractopp", strCap, "22, 'A', 'mario', NULL, 0")
        Ins(amb, "cract", strCa, "23, 1, 1, 'Di luigi', '2026-03-07 00:00:00', 10, ''")
        Ins(amb, "cractopp", strCap, "23, 'D', 'luigi', NULL, 0")
        Ins(amb, "cract", strCa, "24, 1, 1, 'Annullata di luigi', '2026-03-08 00:00:00', 10, ''")
        Ins(amb, "cractopp", strCap, "24, 'A', 'luigi', NULL, 0")
        ' These rows set the user's CRM visibility: yes on their own actions, no on the second
        ' operator's. The second test relies on this.
        Ins(amb, "acccrm", "opcr_opnome, opcr_alopnome, opcr_crmvis", "'mario', 'mario', 'S'")
        Ins(amb, "acccrm", "opcr_opnome, opcr_alopnome, opcr_crmvis", "'mario', 'luigi', 'N'")
    End Sub

    Private Shared Function Elenco(dtt As DataTable) As String
        Dim lst As New System.Collections.Generic.List(Of String)
        ' Sorting by code and then by operator makes the string independent of row order.
        ' Activities and CRM actions share the ca_ columns, so activity 10 also reads through
        ' ca_codcrac.
        For Each dtr As DataRow In dtt.Select("", "ca_codcrac, xx_operat")
            lst.Add(NTSCInt(dtr("ca_codcrac")) & ":" & NTSCStr(dtr("xx_operat")) & ":" & NTSCDec(dtr("ca_temppr")) & ":" & NTSCStr(dtr("cap_status")))
        Next
        Return String.Join(" ", lst.ToArray)
    End Function

    <Fact>
    Public Sub GetDataAgendaSTD_AttivitaEAzioniCrmDiUnOperatore()
        Dim amb As New Ambiente
        Agenda(amb)
        Dim dtt As DataTable = Nothing
        ' dtt starts as Nothing and is used afterwards, so the last parameter must be ByRef and
        ' the method fills it.
        Assert.True(amb.oLB.GetDataAgendaSTD("PROVA", "2026-03-01", "2026-03-31", "mario", True, True, True, False, dtt))
        ' Activity 10 (90 minutes, slots 1 and 3) gives one row per operator with a third each;
        ' 11 has mario in slot 2 only, a half each; 20 is planned in March, 21 executed in March;
        ' 12 is in April, 13 unconfirmed, 22 cancelled, 23-24 luigi's.
        Assert.Equal("10:anna:30:D 10:luigi:30:D 10:mario:30:D 11:luigi:30:E 11:mario:30:E 14:mario:0:E 20:mario:45:D 21:mario:30:E",
                     Elenco(dtt))
        Dim dtr As DataRow = dtt.Select("ca_codcrac = 10 AND xx_operat = 'anna'")(0)
        Assert.Equal("nota10", NTSCStr(dtr("ca_note")))
        Assert.Equal("Caldaia", NTSCStr(dtr("xx_codart")))
        Assert.Equal(255, NTSCInt(dtr("tb_color")))
        Assert.Equal("nota20", NTSCStr(dtt.Select("ca_codcrac = 20")(0)("ca_note")))
        Assert.Equal(25D, NTSCDec(dtt.Select("ca_codcrac = 21")(0)("cap_tempes")))
        ' No pending changes means the rows of the returned table have been accepted.
        Assert.Null(dtt.GetChanges)
    End Sub

    <Fact>
    Public Sub GetDataAgendaSTD_ListaDiOperatoriStatiEVisibilitaCrm()
        Dim amb As New Ambiente
        Agenda(amb)
        Dim dtt As DataTable = Nothing
        ' A quoted list; not from the agenda, so CRM actions need mario's visibility on their
        ' operator (acccrm); only cancelled actions asked for. bDaeseguire False drops the 'C'
        ' activities, not the 'N' ones; bEseguito False drops 'S'.
        Assert.True(amb.oLB.GetDataAgendaSTD("PROVA", "2026-03-01", "2026-03-31", "'mario', 'luigi'", False, False, False, True, dtt))
        Assert.Equal("10:anna:30:D 10:luigi:30:D 10:mario:30:D 22:mario:15:A", Elenco(dtt))
        ' The same list from the agenda: not the user alone, so the visibility rule still drops
        ' luigi's action 23.
        Assert.True(amb.oLB.GetDataAgendaSTD("PROVA", "2026-03-01", "2026-03-31", "'mario', 'luigi'", True, True, True, True, dtt))
        Assert.Equal("10:anna:30:D 10:luigi:30:D 10:mario:30:D 11:luigi:30:E 11:mario:30:E 14:mario:0:E 20:mario:45:D 21:mario:30:E 22:mario:15:A",
                     Elenco(dtt))
        ' Dropping a table the query reads makes it fail. The failure surfaces as an NTSException
        ' that names the table, not as a False result.
        amb.Esegui("DROP TABLE cractopp")
        Dim ex As NTSException = Assert.Throws(Of NTSException)(Function() amb.oLB.GetDataAgendaSTD("PROVA", "2026-03-01", "2026-03-31", "mario", True, True, True, True, dtt))
        Assert.Contains("cractopp", ex.Message)
    End Sub

    ' ---- RicalcolaCommessa ----------------------------------------------------------------------

    ''' <summary>
    ''' Job 100: estimate 1 (state 3, agreed 1200) with chapter 1 over tasks 2 and 3; estimate 2
    ''' (state 6, agreed 600) with a cost 4 and a revenue 5; estimate 3 (state 5, agreed 300);
    ''' the summary row 999999999/999/999.
    ''' </summary>
    Private Shared Sub Commessa(amb As Ambiente, Optional strTask As String = "tasks", Optional lInstTask As Integer = 0,
                                Optional strPrev As String = "prevent", Optional lInstPrev As Integer = 0)
        ' States 3 and 6 are recalculated and state 5 is not, as the test asserts. The agreed
        ' prices 1200 and 600 sum to the 1800 behind the job markup.
        Prev(amb, 100, "1, 0, 0, 'I', '3', 1200", strPrev, lInstPrev)
        Prev(amb, 100, "2, 0, 0, 'I', '6', 600", strPrev, lInstPrev)
        Prev(amb, 100, "3, 0, 0, 'I', '5', 300", strPrev, lInstPrev)
        Prev(amb, 100, "999999999, 999, 999, 'N', '', 0", strPrev, lInstPrev)
        Task(amb, 100, 1, "1", "S", "D", 0, 0, "", strTask, lInstTask)
        ' The children of chapter 1 give cost 400 + 600 = 1000 and price 500 + 700 = 1200, the
        ' figures asserted on the chapter and on estimate 1.
        Task(amb, 100, 1, "1.2", "N", "D", 400, 500, "tsk_actcost=100, tsk_baseqta=4, tsk_basework=10", strTask, lInstTask)
        Task(amb, 100, 1, "1.3", "N", "D", 600, 700, "tsk_baseqta=6, tsk_basework=20", strTask, lInstTask)
        Task(amb, 100, 2, "4", "N", "D", 500, 550, "tsk_actcost=50", strTask, lInstTask)
        ' darave R makes task 5 a revenue. Its base 600 and actual 200 go to pre_basefattdef and
        ' pre_actfattdef, not into the cost.
        Task(amb, 100, 2, "5", "N", "R", 600, 0, "tsk_actcost=200", strTask, lInstTask)
        Task(amb, 100, 3, "6", "N", "D", 900, 900, "", strTask, lInstTask)
    End Sub

    Private Shared Function Preventivo(amb As Ambiente, lPrev As Integer, Optional strTab As String = "prevent", Optional strFiltro As String = "", Optional lComm As Integer = 100) As DataRow
        Return Riga(amb, "SELECT * FROM " & strTab & " WHERE pre_commeca = " & lComm & " AND pre_prevnum = " & lPrev & strFiltro)
    End Function

    <Fact>
    Public Sub RicalcolaCommessa_TotaliDellaCommessaSullaRigaRiepilogo()
        Dim amb As New Ambiente
        Commessa(amb)
        Dim z As Decimal = 0
        ' The single variable z is passed for every figure argument; only the rows written to
        ' prevent are checked.
        Assert.True(amb.oLB.RicalcolaCommessa(0, 100, 0, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, "PROVA"))
        ' Estimates 1 and 2 are recalculated, 3 (state 5) is not; the job sums them.
        Dim dtr As DataRow = Preventivo(amb, 1)
        ' Markup is measured on the agreed price against cost: (1200 - 1000) / 1000 * 100 = 20.
        ' The actual cost of 100 comes from task 1.2.
        Assert.Equal(New Decimal() {1000, 1200, 20, 100}, {Dec(dtr("pre_costotot")), Dec(dtr("pre_prztot")), Dec(dtr("pre_ricar")), Dec(dtr("pre_actcost"))})
        dtr = Preventivo(amb, 2)
        ' For estimate 2, (600 - 500) / 500 * 100 = 20 comes from the agreed 600; the summed price
        ' of 550 would give 10 instead.
        Assert.Equal(New Decimal() {500, 550, 20, 600, 200}, {Dec(dtr("pre_costotot")), Dec(dtr("pre_prztot")), Dec(dtr("pre_ricar")), Dec(dtr("pre_basefattdef")), Dec(dtr("pre_actfattdef"))})
        Assert.True(IsDBNull(Preventivo(amb, 3)("pre_costotot")))
        ' Job: cost 1500, price 1750; markup from the agreed prices of 1 and 2 (1800) against that
        ' cost = 20.
        dtr = Preventivo(amb, 999999999)
        ' For the job, cost is 1000 + 500, price is 1200 + 550, markup is (1800 - 1500) / 1500 *
        ' 100 = 20 and actual cost is 100 + 50. The 900 of estimate 3 is left out.
        Assert.Equal(New Decimal() {1500, 1750, 20, 150, 600, 200}, {Dec(dtr("pre_costotot")), Dec(dtr("pre_prztot")), Dec(dtr("pre_ricar")), Dec(dtr("pre_actcost")), Dec(dtr("pre_basefattdef")), Dec(dtr("pre_actfattdef"))})
        ' The chapters were refreshed first.
        dtr = Riga(amb, "SELECT * FROM tasks WHERE tsk_taskid = 1")
        Assert.Equal(New Decimal() {1000, 1200}, {Dec(dtr("tsk_basecost")), Dec(dtr("tsk_baseprz"))})
    End Sub

    <Fact>
    Public Sub RicalcolaCommessa_CopieTTSullaConnessioneDelChiamante()
        Dim amb As New Ambiente
        Commessa(amb, "tttasks", 7, "ttprevent", 8)
        ' This summary row for instance 9 must stay untouched, which shows that the work is
        ' limited to instance 8.
        Prev(amb, 100, "999999999, 999, 999, 'N', '', 0", "ttprevent", 9)
        Dim dbConn As DbConnection = amb.oCldBase.GetConnection(CLE__APP.DBTIPO.DBAZI)
        ' The transaction is set on traDb before the call and dbConn is passed in, so the method's
        ' writes can be undone by the rollback below.
        amb.oCldBase.traDb = dbConn.BeginTransaction
        Dim z As Decimal = 0
        Assert.True(amb.oLB.RicalcolaCommessa(7, 100, 8, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, z, "PROVA", dbConn))
        Assert.Equal(1500D, Dec(Preventivo(amb, 999999999, "ttprevent", " AND instid = 8")("pre_costotot")))
        Assert.True(IsDBNull(Preventivo(amb, 999999999, "ttprevent", " AND instid = 9")("pre_costotot")))
        ' The chapter in tttasks is refreshed too: 400 + 600 = 1000.
        Assert.Equal(1000D, Dec(Riga(amb, "SELECT tsk_basecost FROM tttasks WHERE tsk_taskid = 1")(0)))
        ' Everything ran in the caller's transaction.
        amb.oCldBase.traDb.Rollback()
        amb.oCldBase.traDb = Nothing
        Assert.True(IsDBNull(Preventivo(amb, 999999999, "ttprevent", " AND instid = 8")("pre_costotot")))
    End Sub

    ' ---- EseguiRicalcolo ------------------------------------------------------------------------

    ''' <summary>
    ''' Job 200, estimate 1 (agreed 2000): cost 1 (1000), credit 2 (100), indirect 3 (200), 4 at 10 %
    ''' of the running cost with ricprev S, final revenue 5, advance revenue 6; estimate 2 has 7.
    ''' </summary>
    Private Shared Sub Preventivo200(amb As Ambiente, Optional strTask As String = "tasks", Optional strPrev As String = "prevent", Optional lInst As Integer = 0)
        Prev(amb, 200, "1, 0, 0, 'I', '3', 2000", strPrev, lInst)
        Task(amb, 200, 1, "1", "N", "D", 1000, 1100, "tsk_actcost=300, tsk_remcost=700, tsk_cost=1000", strTask, lInst)
        Task(amb, 200, 1, "2", "N", "A", 100, 0, "", strTask, lInst)
        Task(amb, 200, 1, "3", "N", "I", 200, 250, "tsk_actcost=50, tsk_cost=200", strTask, lInst)
        ' Task 4 has no base figures of its own. With ricprev S and percpr 10 it takes 10 % of the
        ' cost built up by tasks 1-3, 1000 - 100 + 200 = 1100, which gives 110.
        Task(amb, 200, 1, "4", "N", "D", 0, 0, "tsk_ricprev='S', tsk_percpr=10", strTask, lInst)
        Task(amb, 200, 1, "5", "N", "R", 1500, 0, "tsk_actcost=500", strTask, lInst)
        Task(amb, 200, 1, "6", "N", "S", 400, 0, "", strTask, lInst)
        ' Task 7 belongs to estimate 2, so its 9999 must stay out of the totals of estimate 1.
        Task(amb, 200, 2, "7", "N", "D", 9999, 0, "", strTask, lInst)
    End Sub

    <Fact>
    Public Sub EseguiRicalcolo_UnPreventivoRestituisceESalvaITotali()
        Dim amb As New Ambiente
        Preventivo200(amb)
        ' The same data goes into the tt tables again under instance 5. An estimate row for
        ' instance 6 with no tasks shows that only instance 5 is written.
        Preventivo200(amb, "tttasks", "ttprevent", 5)
        Prev(amb, 200, "1, 0, 0, 'I', '3', 2000", "ttprevent", 6)
        Dim t(20) As Decimal
        ' Each of the 21 elements of t is filled through the call, so these parameters are ByRef.
        Assert.True(amb.oLB.EseguiRicalcolo(1, 0, 0, 0, 200, 0, 2000, t(0), t(1), t(2), t(3), t(4), t(5), t(6), t(7), t(8), t(9), t(10), t(11), t(12), t(13), t(14), t(15), t(16), t(17), t(18), t(19), t(20), "PROVA"))
        ' Cost 1000 - 100 + 200 + 110 (10 % of 1100, all still to do: difference -110); price
        ' 1100 + 250; actual 300 + 50; indirect 200; revenues 1500 (500 actual) and 400.
        Dim dAttesi() As Decimal = {1210, 1350, 350, 700, 1200, -110, 0, 0, 0, -110, 200, 50, 200, 1500, 500, 0, 0, 400, 0, 0, 0}
        ' Assert.Equal on arrays compares element by element, so the order of the 21 figures
        ' matters.
        Assert.Equal(dAttesi, t)
        Dim dtr As DataRow = Preventivo(amb, 1, lComm:=200)
        ' The markup is (2000 - 1210) / 1210 * 100 = 65.28925..., which Dec rounds to 65.2893.
        Assert.Equal(New Decimal() {1210, 1350, 65.2893D, -110, 1500}, {Dec(dtr("pre_costotot")), Dec(dtr("pre_prztot")), Dec(dtr("pre_ricar")), Dec(dtr("pre_diffcost")), Dec(dtr("pre_basefattdef"))})
        ' The overload with a connection, on the work copies of instance 5 only.
        Dim t2(20) As Decimal
        ' The fourth and sixth arguments are 5 where the first call had 0, and the figures must
        ' still match those from the plain tables.
        Assert.True(amb.oLB.EseguiRicalcolo(1, 0, 0, 5, 200, 5, 2000, t2(0), t2(1), t2(2), t2(3), t2(4), t2(5), t2(6), t2(7), t2(8), t2(9), t2(10), t2(11), t2(12), t2(13), t2(14), t2(15), t2(16), t2(17), t2(18), t2(19), t2(20), "PROVA",
                                            amb.oCldBase.GetConnection(CLE__APP.DBTIPO.DBAZI)))
        Assert.Equal(dAttesi, t2)
        Assert.Equal(1210D, Dec(Preventivo(amb, 1, "ttprevent", " AND instid = 5", 200)("pre_costotot")))
        Assert.True(IsDBNull(Preventivo(amb, 1, "ttprevent", " AND instid = 6", 200)("pre_costotot")))
    End Sub

    <Fact>
    Public Sub EseguiRicalcolo_RamoRaggruppatoPercentualiEErrore()
        Dim amb As New Ambiente
        Prev(amb, 210, "1, 0, 0, 'I', '3', 0")
        Prev(amb, 210, "2, 0, 0, 'I', '3', 0")
        ' Grouped chapter 1 counts with its own figures; 2 and 3 under it add only their actual
        ' cost; 3 is 10 % of the siblings before it (300) and counts as executed ('E').
        Task(amb, 210, 1, "1", "S", "D", 800, 900, "tsk_prevgrup='S', tsk_remcost=500, tsk_cost=800")
        Task(amb, 210, 1, "1.2", "N", "D", 300, 350, "tsk_actcost=40")
        Task(amb, 210, 1, "1.3", "N", "D", 0, 0, "tsk_ricprev='E', tsk_percpz=10")
        ' 4 closes the branch; 5 ('T') keeps its base cost.
        Task(amb, 210, 1, "4", "N", "D", 100, 120)
        Task(amb, 210, 1, "5", "N", "D", 50, 0, "tsk_ricprev='T'")
        Dim t(20) As Decimal
        Assert.True(amb.oLB.EseguiRicalcolo(1, 0, 0, 0, 210, 0, 0, t(0), t(1), t(2), t(3), t(4), t(5), t(6), t(7), t(8), t(9), t(10), t(11), t(12), t(13), t(14), t(15), t(16), t(17), t(18), t(19), t(20), "PROVA"))
        ' Cost is 800 + 100 + 50 = 950, because the 300 of 1.2 does not add. Price is 900 + 120 =
        ' 1020. Actual cost is 40 from 1.2 plus 30 (10 % of 300) from the executed 1.3, giving 70.
        ' The last two figures are the chapter's remaining 500 and cost 800.
        Assert.Equal(New Decimal() {950, 1020, 70, 500, 800}, {t(0), t(1), t(2), t(3), t(4)})
        Assert.Equal(950D, Dec(Preventivo(amb, 1, lComm:=210)("pre_costotot")))
        ' A level-1 task missing from its parent's list: False, and the estimate is not written.
        Task(amb, 210, 2, "7.8", "N", "D", 10, 0, "tsk_ricprev='S', tsk_uid0=99")
        Dim t2(20) As Decimal
        Assert.False(amb.oLB.EseguiRicalcolo(2, 0, 0, 0, 210, 0, 0, t2(0), t2(1), t2(2), t2(3), t2(4), t2(5), t2(6), t2(7), t2(8), t2(9), t2(10), t2(11), t2(12), t2(13), t2(14), t2(15), t2(16), t2(17), t2(18), t2(19), t2(20), "PROVA"))
        Assert.True(IsDBNull(Preventivo(amb, 2, lComm:=210)("pre_costotot")))
    End Sub

    ' ---- AggiornaPadri, AggiornaCostiCapitolo, AggiornaEvasioniCapitolo ---------------------------

    Private Shared Function Tsk(amb As Ambiente, lComm As Integer, lId As Integer, Optional strTab As String = "tasks", Optional strFiltro As String = "") As DataRow
        Return Riga(amb, "SELECT * FROM " & strTab & " WHERE tsk_commeca = " & lComm & " AND tsk_taskid = " & lId & strFiltro)
    End Function

    ''' <summary>
    ''' The order is price, cost, quantity, hours; note that Task takes cost before price.
    ''' </summary>
    Private Shared Function Cifre(dtr As DataRow) As Decimal()
        Return {Dec(dtr("tsk_baseprz")), Dec(dtr("tsk_basecost")), Dec(dtr("tsk_baseqta")), Dec(dtr("tsk_basework"))}
    End Function

    Private Shared Function Evas(dtr As DataRow) As String
        ' The fulfilment, order-fulfilment and released flags are joined, so "CS" means C, S and
        ' an empty third flag.
        Return NTSCStr(dtr("tsk_flevas")) & NTSCStr(dtr("tsk_ordflevas")) & NTSCStr(dtr("tsk_rilasciato"))
    End Function

    <Fact>
    Public Sub AggiornaPadri_CostiEdEvasioniDeiCapitoli()
        Dim amb As New Ambiente
        Prev(amb, 300, "1, 0, 0, 'I', '3', 0")
        Prev(amb, 300, "2, 0, 0, 'I', '5', 0")
        ' Chapter 1 uses cost mode 5 and chapter 1.2 uses mode 2. Estimate 2 is in state 5, so its
        ' chapter 10 must not change.
        Task(amb, 300, 1, "1", "S", "D", 0, 0, "tsk_gestcost='5'")
        Task(amb, 300, 1, "1.2", "S", "D", 0, 0, "tsk_gestcost='2', tsk_baseqta=99, tsk_basework=88")
        Task(amb, 300, 1, "1.2.3", "N", "D", 100, 150, "tsk_baseqta=1, tsk_basework=2, tsk_flevas='S', tsk_ordflevas='S'")
        Task(amb, 300, 1, "1.2.4", "N", "D", 200, 250, "tsk_baseqta=3, tsk_basework=4, tsk_flevas='C', tsk_ordflevas='S'")
        ' For the grouped chapter, its own price 1200, cost 1000, quantity 5 and hours 6 go up to
        ' chapter 1, and the 7 and 8 of its child are ignored.
        Task(amb, 300, 1, "1.5", "S", "D", 1000, 1200, "tsk_prevgrup='S', tsk_gestcost='5', tsk_baseqta=5, tsk_basework=6")
        Task(amb, 300, 1, "1.5.6", "N", "D", 7, 8, "tsk_prevgrup='F', tsk_flevas='S', tsk_ordflevas='S'")
        Task(amb, 300, 1, "1.7", "N", "D", 50, 60, "tsk_baseqta=7, tsk_basework=8, tsk_flevas='Q', tsk_ordflevas='S'")
        ' Task 8 is top-level, outside chapter 1, so its 10 is in no total.
        Task(amb, 300, 1, "8", "N", "D", 10, 10)
        Task(amb, 300, 2, "10", "S", "D", 0, 0, "tsk_gestcost='5'")
        Task(amb, 300, 2, "10.11", "N", "D", 500, 600, "tsk_flevas='S'")
        Assert.True(amb.oLB.AggiornaPadri(0, 300, 0, "PROVA"))
        ' 1.2 (mode 2) totals price and cost and keeps its quantity and hours; the grouped 1.5
        ' keeps its own figures; 1 (mode 5) totals everything; 10 (estimate in state 5) is left.
        Assert.Equal(New Decimal() {400, 300, 99, 88}, Cifre(Tsk(amb, 300, 2)))
        Assert.Equal(New Decimal() {1200, 1000, 5, 6}, Cifre(Tsk(amb, 300, 5)))
        ' For chapter 1, price is 400 + 1200 + 60 = 1660, cost is 300 + 1000 + 50 = 1350, quantity
        ' is 99 + 5 + 7 = 111 and hours are 88 + 6 + 8 = 102. These take the 99 and 88 that 1.2
        ' kept.
        Assert.Equal(New Decimal() {1660, 1350, 111, 102}, Cifre(Tsk(amb, 300, 1)))
        Assert.Equal(New Decimal() {0, 0, 0, 0}, Cifre(Tsk(amb, 300, 10)))
        ' Fulfilment: a 'C' child gives 'C', 'S' children give 'S' (released); the childless 1.7
        ' keeps its 'Q', which neither blocks nor gives 'S'.
        Assert.Equal("CS", Evas(Tsk(amb, 300, 2)))
        Assert.Equal("SSS", Evas(Tsk(amb, 300, 5)))
        Assert.Equal("CS", Evas(Tsk(amb, 300, 1)))
        Assert.Equal("QS", Evas(Tsk(amb, 300, 7)))
        Assert.Equal("", Evas(Tsk(amb, 300, 10)))
    End Sub

    <Fact>
    Public Sub AggiornaCostiCapitolo_ModiDiGestioneCostiSulleCopieTT()
        Dim amb As New Ambiente
        For Each lInst As Integer In {4, 5}
            Prev(amb, 310, "1, 0, 0, 'I', '3', 0", "ttprevent", lInst)
            ' Both instances start with chapter cost 11, quantity 12, hours 13 and price 0. The
            ' children total price 330, cost 300, quantity 4 and hours 6.
            Task(amb, 310, 1, "1", "S", "D", 11, 0, "tsk_baseqta=12, tsk_basework=13", "tttasks", lInst)
            Task(amb, 310, 1, "1.2", "N", "D", 100, 110, "tsk_baseqta=1, tsk_basework=2", "tttasks", lInst)
            Task(amb, 310, 1, "1.3", "N", "D", 200, 220, "tsk_baseqta=3, tsk_basework=4", "tttasks", lInst)
        Next
        Dim strFiltro As String = " AND instid = 4"
        ' Mode 1 manages neither quantity, hours nor cost: they keep the values handed in.
        Assert.True(amb.oLB.AggiornaCostiCapitolo(1, "N", "1", "S", 0, 21, 22, 23, 4, 310, 4, "PROVA"))
        Assert.Equal(New Decimal() {330, 21, 22, 23}, Cifre(Tsk(amb, 310, 1, "tttasks", strFiltro)))
        ' Mode 3 leaves out the hours, mode 4 the quantity.
        Assert.True(amb.oLB.AggiornaCostiCapitolo(1, "N", "3", "S", 0, 21, 22, 23, 4, 310, 4, "PROVA"))
        ' Mode 3 sums cost 100 + 200 = 300 and quantity 1 + 3 = 4, and keeps the handed-in 23
        ' hours.
        Assert.Equal(New Decimal() {330, 300, 4, 23}, Cifre(Tsk(amb, 310, 1, "tttasks", strFiltro)))
        Assert.True(amb.oLB.AggiornaCostiCapitolo(1, "N", "4", "S", 0, 21, 22, 23, 4, 310, 4, "PROVA"))
        ' Mode 4 keeps the handed-in quantity 22 and sums hours 2 + 4 = 6.
        Assert.Equal(New Decimal() {330, 300, 22, 6}, Cifre(Tsk(amb, 310, 1, "tttasks", strFiltro)))
        ' A grouped chapter or a task that is no chapter is left as it is.
        Assert.True(amb.oLB.AggiornaCostiCapitolo(1, "S", "5", "S", 0, 0, 0, 0, 4, 310, 4, "PROVA"))
        Assert.True(amb.oLB.AggiornaCostiCapitolo(1, "N", "5", "N", 0, 0, 0, 0, 4, 310, 4, "PROVA"))
        Assert.Equal(New Decimal() {330, 300, 22, 6}, Cifre(Tsk(amb, 310, 1, "tttasks", strFiltro)))
        ' The other instance is untouched.
        Assert.Equal(New Decimal() {0, 11, 12, 13}, Cifre(Tsk(amb, 310, 1, "tttasks", " AND instid = 5")))
    End Sub

    <Fact>
    Public Sub AggiornaEvasioniCapitolo_TreLivelliSottoIlCapitolo()
        Dim amb As New Ambiente
        Prev(amb, 320, "1, 0, 0, 'I', '3', 0")
        Prev(amb, 320, "2, 0, 0, 'I', '5', 0")
        ' There are three chapter levels: 1, 1.2 and 1.2.3. One call on chapter 1 settles all of
        ' them, as the asserts on 2 and 3 show.
        Task(amb, 320, 1, "1", "S", "D", 0, 0)
        Task(amb, 320, 1, "1.2", "S", "D", 0, 0)
        Task(amb, 320, 1, "1.2.3", "S", "D", 0, 0)
        ' The deepest level is read as stored: 'S' with 'Q' gives 'S', a blank is neutral there.
        Task(amb, 320, 1, "1.2.3.4", "N", "D", 0, 0, "tsk_flevas='S', tsk_ordflevas='S'")
        Task(amb, 320, 1, "1.2.3.5", "N", "D", 0, 0, "tsk_flevas='Q'")
        Task(amb, 320, 1, "1.2.6", "N", "D", 0, 0, "tsk_flevas='Q', tsk_ordflevas='S'")
        ' Higher up a blank status gives 'C'; the 'C' child of an estimate in state 5 is left out.
        Task(amb, 320, 1, "1.7", "N", "D", 0, 0, "tsk_flevas='S'")
        Task(amb, 320, 2, "1.9", "N", "D", 0, 0, "tsk_flevas='C', tsk_ordflevas='C'")
        Assert.True(amb.oLB.AggiornaEvasioniCapitolo(1, "", "", 0, 320, 0, False, "PROVA"))
        Assert.Equal("SSS", Evas(Tsk(amb, 320, 3)))
        Assert.Equal("SSS", Evas(Tsk(amb, 320, 2)))
        Assert.Equal("SCS", Evas(Tsk(amb, 320, 1)))
        ' Leaf task 5 keeps its own Q, and its other two flags stay blank.
        Assert.Equal("Q", Evas(Tsk(amb, 320, 5)))
    End Sub

End Class
