Imports System.Data.Common

''' <summary>Group H: agenda, job-order recalculation, chapter roll-ups.</summary>
Public Class TestH

    ' ---- rows ------------------------------------------------------------------------------------

    Private Shared Sub Ins(amb As Ambiente, strTab As String, strCampi As String, strValori As String)
        amb.Esegui("INSERT INTO " & strTab & " (codditt, " & strCampi & ") VALUES ('PROVA', " & strValori & ")")
    End Sub

    ''' <summary>
    ''' One task of job lComm, estimate lPrev/0/0. strPercorso is the path of task ids from the top
    ''' ("1.2.3" is task 3 under 2 under 1): it gives taskid, uidpadre, livello, uid0-3 and posiz0-3.
    ''' strAltro ("col=val, col=val") adds or overrides columns.
    ''' </summary>
    Private Shared Sub Task(amb As Ambiente, lComm As Integer, lPrev As Integer, strPercorso As String, strSumm As String, strDarave As String,
                            lCost As Integer, lPrz As Integer, Optional strAltro As String = "", Optional strTab As String = "tasks", Optional lInst As Integer = 0)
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
        dic("tsk_summary") = "'" & strSumm & "'" : dic("tsk_prevgrup") = "'N'" : dic("tsk_darave") = "'" & strDarave & "'" : dic("tsk_ricprev") = "'N'"
        dic("tsk_basecost") = lCost.ToString : dic("tsk_baseprz") = lPrz.ToString
        For Each strCoppia As String In strAltro.Split(","c)
            If strCoppia.Trim = "" Then Continue For
            Dim kv() As String = strCoppia.Split("="c)
            dic(kv(0).Trim) = kv(1).Trim
        Next
        If lInst <> 0 Then dic("instid") = lInst.ToString
        Ins(amb, strTab, String.Join(", ", dic.Keys), String.Join(", ", dic.Values))
    End Sub

    Private Shared Sub Prev(amb As Ambiente, lComm As Integer, strValori As String, Optional strTab As String = "prevent", Optional lInst As Integer = 0)
        ' strValori: pre_prevnum, pre_prevrev, pre_varid, pre_intest, pre_stato, pre_przconc
        Ins(amb, strTab, If(lInst <> 0, "instid, ", "") & "pre_commeca, pre_prevnum, pre_prevrev, pre_varid, pre_intest, pre_stato, pre_przconc",
            If(lInst <> 0, lInst & ", ", "") & lComm & ", " & strValori)
    End Sub

    Private Shared Function Riga(amb As Ambiente, strSql As String) As DataRow
        Dim dtt As DataTable = amb.Leggi(strSql)
        Assert.Equal(1, dtt.Rows.Count)
        Return dtt.Rows(0)
    End Function

    Private Shared Function Dec(oValore As Object) As Decimal
        Return Math.Round(NTSCDec(oValore), 4)
    End Function

    ' ---- H1 GetDataAgendaSTD ---------------------------------------------------------------------

    ''' <summary>Operators 1 mario, 2 luigi, 3 anna; activities 10-14 and CRM actions 20-24 (see the tests).</summary>
    Private Shared Sub Agenda(amb As Ambiente)
        Ins(amb, "leads", "le_codlead, le_descr1", "1, 'Rossi srl'")
        Ins(amb, "nnchiam", "op_codchia, op_codtchi, op_codart, op_oggetto", "5, 1, 'ART1', 'Guasto'")
        Ins(amb, "artico", "ar_codart, ar_descr", "'ART1', 'Caldaia'")
        Ins(amb, "organig", "og_progr, og_coperat, og_codcope", "1, 'mario', 1")
        Ins(amb, "organig", "og_progr, og_coperat, og_codcope", "2, 'luigi', 1")
        Ins(amb, "organig", "og_progr, og_coperat, og_codcope", "3, 'anna', 1")
        Ins(amb, "tabcope", "tb_codcope, tb_flcs", "1, 'S'")
        Ins(amb, "tabtaco", "tb_codtaco, tb_color, tb_agenda", "1, 255, 'S'")
        Ins(amb, "tabtchi", "tb_codtchi", "1")
        Const strAp As String = "ap_codattp, ap_codlead, ap_codchia, ap_codtaco, ap_opinc, ap_opinc1, ap_opinc2, ap_opinc3, ap_flevas, ap_confermato, ap_dataprev, ap_note"
        Ins(amb, "attprevc", strAp, "10, 1, 5, 1, 1, 2, 0, 3, 'N', 'S', '2026-03-10 00:00:00', 'nota10'")
        Ins(amb, "attprevc", strAp, "11, 1, 5, 1, 2, 0, 1, 0, 'S', 'S', '2026-03-20 00:00:00', ''")
        Ins(amb, "attprevc", strAp, "12, 1, 5, 1, 1, 0, 0, 0, 'N', 'S', '2026-04-02 00:00:00', ''")
        Ins(amb, "attprevc", strAp, "13, 1, 5, 1, 1, 0, 0, 0, 'N', 'N', '2026-03-11 00:00:00', ''")
        Ins(amb, "attprevc", strAp, "14, 1, 5, 1, 1, 0, 0, 0, 'C', 'S', '2026-03-12 00:00:00', ''")
        Ins(amb, "attprevcd", "apd_codattp, apd_tiporiga, apd_quant", "10, 'O', 90")
        Ins(amb, "attprevcd", "apd_codattp, apd_tiporiga, apd_quant", "10, 'M', 5")
        Ins(amb, "attprevcd", "apd_codattp, apd_tiporiga, apd_quant", "11, 'O', 60")
        Const strCa As String = "ca_codcrac, ca_codlead, ca_codtaco, ca_oggetto, ca_dataprev, ca_temppr, ca_note"
        Const strCap As String = "cap_codcrac, cap_status, cap_opcrmincpr, cap_dataes, cap_tempes"
        Ins(amb, "cract", strCa, "20, 1, 1, 'Telefonata', '2026-03-05 00:00:00', 45, 'nota20'")
        Ins(amb, "cractopp", strCap, "20, 'D', 'mario', NULL, 0")
        Ins(amb, "cract", strCa, "21, 1, 1, 'Visita', '2026-02-27 00:00:00', 30, ''")
        Ins(amb, "cractopp", strCap, "21, 'E', 'mario', '2026-03-02 00:00:00', 25")
        Ins(amb, "cract", strCa, "22, 1, 1, 'Annullata', '2026-03-06 00:00:00', 15, ''")
        Ins(amb, "cractopp", strCap, "22, 'A', 'mario', NULL, 0")
        Ins(amb, "cract", strCa, "23, 1, 1, 'Di luigi', '2026-03-07 00:00:00', 10, ''")
        Ins(amb, "cractopp", strCap, "23, 'D', 'luigi', NULL, 0")
        Ins(amb, "cract", strCa, "24, 1, 1, 'Annullata di luigi', '2026-03-08 00:00:00', 10, ''")
        Ins(amb, "cractopp", strCap, "24, 'A', 'luigi', NULL, 0")
        Ins(amb, "acccrm", "opcr_opnome, opcr_alopnome, opcr_crmvis", "'mario', 'mario', 'S'")
        Ins(amb, "acccrm", "opcr_opnome, opcr_alopnome, opcr_crmvis", "'mario', 'luigi', 'N'")
    End Sub

    Private Shared Function Elenco(dtt As DataTable) As String
        Dim lst As New System.Collections.Generic.List(Of String)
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
        Assert.True(amb.oLB.GetDataAgendaSTD("PROVA", "2026-03-01", "2026-03-31", "mario", True, True, True, False, dtt))
        ' Activity 10 (90 minutes, slots 1 and 3) gives one row per operator with a third each;
        ' 11 has mario in slot 2 only, which does not count in the divisor; 20 is planned in
        ' March, 21 executed in March; 12 is in April, 13 unconfirmed, 22 cancelled, 23-24 luigi's.
        Assert.Equal("10:anna:30:D 10:luigi:30:D 10:mario:30:D 11:luigi:60:E 11:mario:60:E 14:mario:0:E 20:mario:45:D 21:mario:30:E",
                     Elenco(dtt))
        Dim dtr As DataRow = dtt.Select("ca_codcrac = 10 AND xx_operat = 'anna'")(0)
        Assert.Equal("nota10", NTSCStr(dtr("ca_note")))
        Assert.Equal("Caldaia", NTSCStr(dtr("xx_codart")))
        Assert.Equal(255, NTSCInt(dtr("tb_color")))
        Assert.Equal("nota20", NTSCStr(dtt.Select("ca_codcrac = 20")(0)("ca_note")))
        Assert.Equal(25D, NTSCDec(dtt.Select("ca_codcrac = 21")(0)("cap_tempes")))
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
        Assert.Equal("10:anna:30:D 10:luigi:30:D 10:mario:30:D 11:luigi:60:E 11:mario:60:E 14:mario:0:E 20:mario:45:D 21:mario:30:E 22:mario:15:A",
                     Elenco(dtt))
        amb.Esegui("DROP TABLE cractopp")
        Dim ex As NTSException = Assert.Throws(Of NTSException)(Function() amb.oLB.GetDataAgendaSTD("PROVA", "2026-03-01", "2026-03-31", "mario", True, True, True, True, dtt))
        Assert.Contains("cractopp", ex.Message)
    End Sub

End Class
