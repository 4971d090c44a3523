''' <summary>
''' Tests the deletion, update, organisation-chart, retail, unit-of-measure, fiscal-year, release,
''' document-lock and split-payment queries reached through amb.oLB. Each test builds its own
''' Ambiente, seeds rows through Ins in the given order, calls one or a few methods, and checks both
''' the Boolean result and the message returned by reference. Rows for company 'ALTRA' sit beside
''' those of 'PROVA' so the assertions also show that lookups filter on the company passed. Several
''' tests change data, settings or the current user between calls, so the assertions within a test
''' depend on running in order.
''' </summary>
Public Class TestCancellazioniOrganigrammaEBlocchi

    ''' <summary>
    ''' Runs each statement through amb.Esegui in array order, so later inserts can rely on earlier
    ''' ones; an empty array runs nothing.
    ''' </summary>
    Private Shared Sub Ins(amb As Ambiente, ParamArray sqls() As String)
        For Each strSql As String In sqls
            amb.Esegui(strSql)
        Next
    End Sub

    ''' <summary>
    ''' Joins og_progr of every row in the order the query returned them, so an expected string such
    ''' as "1,4,5,6" checks both which entries came back and their order; an empty table gives "".
    ''' </summary>
    Private Shared Function Progr(dtt As DataTable) As String
        Return String.Join(",", dtt.Rows.Cast(Of DataRow).Select(Function(r) r("og_progr").ToString))
    End Function

    <Fact>
    Public Sub IsAnagDeletable_PrimoArchivioCheUsaIlConto()
        Dim amb As New Ambiente
        ' Account 100 is used in prinot and statven for PROVA, and in scaden only for ALTRA;
        ' account 200 is used nowhere.
        Ins(amb, "INSERT INTO scaden (codditt, sc_conto) VALUES ('ALTRA', 100)",
            "INSERT INTO prinot (codditt, pn_conto) VALUES ('PROVA', 100)",
            "INSERT INTO statven (codditt, sv_conto) VALUES ('PROVA', 100)",
            "INSERT INTO prinot (codditt, pn_conto) VALUES ('PROVA', 101)")
        ' The preset value lets the next assertions prove that a True result leaves the message
        ' untouched.
        Dim strMsg As String = "invariato"
        Assert.True(amb.oLB.IsAnagDeletable("PROVA", 200, strMsg))
        Assert.Equal("invariato", strMsg)
        Assert.False(amb.oLB.IsAnagDeletable("PROVA", 100, strMsg))
        ' The expected text is exact, trailing space included, and names Prima nota as the archive
        ' that blocks account 100.
        Assert.Equal("Il cliente/fornitore/sottoconto con codice 100 non puo' essere cancellato in quanto già utilizzato nell'archivio Prima nota ", strMsg)
        ' With the prinot rows gone, the statven row becomes the archive reported next.
        amb.Esegui("DELETE FROM prinot WHERE pn_conto = 100")
        Assert.False(amb.oLB.IsAnagDeletable("PROVA", 100, strMsg))
        Assert.EndsWith("nell'archivio delle Statistiche ", strMsg)
    End Sub

    <Fact>
    Public Sub IsAnagDeletable_OfferteTramiteLeadMatricoleEGpvDisconnesso()
        Dim amb As New Ambiente
        ' Lead 7 belongs to account 300. One offer carries only lead 7 with account 0. The other
        ' carries account 301 and lead 8, which has no leads row. Account 302 appears only in
        ' nnmatric.
        Ins(amb, "INSERT INTO leads (codditt, le_codlead, le_conto, le_coddest) VALUES ('PROVA', 7, 300, 0)",
            "INSERT INTO testoff (codditt, td_tipork, td_conto, td_codlead) VALUES ('PROVA', '!', 0, 7)",
            "INSERT INTO testoff (codditt, td_tipork, td_conto, td_codlead) VALUES ('PROVA', '!', 301, 8)",
            "INSERT INTO nnmatric (codditt, rl_conto) VALUES ('PROVA', 302)")
        Dim strMsg As String = ""
        ' The offer counts through the account of its lead; an offer with no lead is not counted.
        Assert.False(amb.oLB.IsAnagDeletable("PROVA", 300, strMsg))
        Assert.EndsWith("già presente in 'Gestione Offerte'.", strMsg)
        ' Account 301 sits directly in td_conto of an offer, yet it stays deletable here because
        ' its offer resolves through a missing lead.
        Assert.True(amb.oLB.IsAnagDeletable("PROVA", 301, strMsg))
        Assert.False(amb.oLB.IsAnagDeletable("PROVA", 302, strMsg))
        Assert.EndsWith("matricola del Customer Service.", strMsg)
        ' Any reoffconf row of the company blocks every account.
        amb.Esegui("INSERT INTO reoffconf (codditt) VALUES ('PROVA')")
        ' The same account 301 that passed above now fails, and the message is fixed text with no
        ' account number.
        Assert.False(amb.oLB.IsAnagDeletable("PROVA", 301, strMsg))
        Assert.Equal("Non è possibile cancellare clienti/fornitori/sottoconti se è stato configurato il modulo GPV Disconnesso.", strMsg)
    End Sub

    <Fact>
    Public Sub CercaLeadDaConto_SoloConIModuliCrm()
        Dim amb As New Ambiente
        ' Two PROVA leads share account 100 with destinations 1 and 2; lead 9 of ALTRA uses
        ' destination 3.
        Ins(amb, "INSERT INTO leads (codditt, le_codlead, le_conto, le_coddest) VALUES ('PROVA', 7, 100, 1)",
            "INSERT INTO leads (codditt, le_codlead, le_conto, le_coddest) VALUES ('PROVA', 8, 100, 2)",
            "INSERT INTO leads (codditt, le_codlead, le_conto, le_coddest) VALUES ('ALTRA', 9, 100, 3)")
        ' With the fourth and fifth numeric arguments both 0 and no seventh argument, no lead is
        ' returned.
        Assert.Equal(0, amb.oLB.CercaLeadDaConto("PROVA", "C", 100, 1, 0, 0))
        ' Even 4095 and 31 with a seventh argument of 7 return 0 for destination 1, while 32 in
        ' the fifth position (next line) returns lead 7.
        Assert.Equal(0, amb.oLB.CercaLeadDaConto("PROVA", "C", 100, 1, 4095, 31, 7))
        Assert.Equal(7, amb.oLB.CercaLeadDaConto("PROVA", "C", 100, 1, 0, 32))
        ' Destination 2 yields lead 8 either with 4096 in the fourth position or, on the next
        ' line, with both at 0 and 8 as the seventh argument.
        Assert.Equal(8, amb.oLB.CercaLeadDaConto("PROVA", "C", 100, 2, 4096, 0))
        Assert.Equal(8, amb.oLB.CercaLeadDaConto("PROVA", "C", 100, 2, 0, 0, 8))
        ' The destination must match, and only the company's leads count.
        Assert.Equal(0, amb.oLB.CercaLeadDaConto("PROVA", "C", 100, 3, 0, 32))
        Assert.Equal(0, amb.oLB.CercaLeadDaConto("PROVA", "C", 100, 3, 0, 0, 8))
    End Sub

    <Fact>
    Public Sub IsArtiDeletable_PrimoArchivioCheUsaLArticolo()
        Dim amb As New Ambiente
        ' ART1 is in movmag and statven, ART2 only in nnmatrics, and ART3 only in an ALTRA movdis
        ' row, so ART3 counts as unused for PROVA.
        Ins(amb, "INSERT INTO movmag (codditt, mm_codart) VALUES ('PROVA', 'ART1')",
            "INSERT INTO statven (codditt, sv_codart) VALUES ('PROVA', 'ART1')",
            "INSERT INTO nnmatrics (codditt, rl_codart) VALUES ('PROVA', 'ART2')",
            "INSERT INTO movdis (codditt, md_codfigli) VALUES ('ALTRA', 'ART3')")
        Dim strMsg As String = "invariato"
        Assert.True(amb.oLB.IsArtiDeletable("PROVA", "ART3", strMsg))
        Assert.Equal("invariato", strMsg)
        Assert.False(amb.oLB.IsArtiDeletable("PROVA", "ART1", strMsg))
        ' The exact text reports the first blocking archive for ART1, the magazzino documents,
        ' with no trailing space.
        Assert.Equal("L'articolo ART1 non puo' essere cancellato in quanto gia' utilizzato nell'archivio documenti di magazzino", strMsg)
        Assert.False(amb.oLB.IsArtiDeletable("PROVA", "ART2", strMsg))
        Assert.EndsWith("'Anagrafica matricole (parco)'.", strMsg)
    End Sub

    <Fact>
    Public Sub IsCommecaDeletable_PrimoArchivioCheUsaLaCommessa()
        Dim amb As New Ambiente
        ' Job order 7 is in priana and tasks, 8 only in comop, and 9 only in an ALTRA movmag row.
        Ins(amb, "INSERT INTO priana (codditt, pa_commeca) VALUES ('PROVA', 7)",
            "INSERT INTO tasks (codditt, tsk_commeca) VALUES ('PROVA', 7)",
            "INSERT INTO comop (codditt, cop_commeca) VALUES ('PROVA', 8)",
            "INSERT INTO movmag (codditt, mm_commeca) VALUES ('ALTRA', 9)")
        Dim strMsg As String = "invariato"
        Assert.True(amb.oLB.IsCommecaDeletable("PROVA", 9, strMsg))
        Assert.Equal("invariato", strMsg)
        Assert.False(amb.oLB.IsCommecaDeletable("PROVA", 7, strMsg))
        ' The message spans three lines joined by vbCrLf and names only the first blocking
        ' archive, even though tasks also holds job order 7.
        Assert.Equal("La commessa n°7 non può essere eliminata" & vbCrLf & "in quanto già utilizzata in:" & vbCrLf & "Movimenti di Prina Nota di C.A.", strMsg)
        Assert.False(amb.oLB.IsCommecaDeletable("PROVA", 8, strMsg))
        Assert.EndsWith("Operatori Commesse (COMOP).", strMsg)
    End Sub

    <Fact>
    Public Sub IsDestdivDeletable_NominaDestinazioneEContoConILoroNomi()
        Dim amb As New Ambiente
        ' Destination 1 of account 100 is used by a call and by a document's second destination;
        ' the testpac row with destination 2 belongs to account 101, so destination 2 of account
        ' 100 stays free.
        Ins(amb, "INSERT INTO anagra (codditt, an_conto, an_descr1) VALUES ('PROVA', 100, 'Rossi Spa')",
            "INSERT INTO destdiv (codditt, dd_conto, dd_coddest, dd_nomdest) VALUES ('PROVA', 100, 1, 'Magazzino Nord')",
            "INSERT INTO destdiv (codditt, dd_conto, dd_coddest, dd_nomdest) VALUES ('PROVA', 100, 2, 'Sede')",
            "INSERT INTO nnchiam (codditt, op_codchia, op_conto, op_coddest) VALUES ('PROVA', 1, 100, 1)",
            "INSERT INTO testmag (codditt, tm_tipork, tm_conto, tm_coddest, tm_coddest2) VALUES ('PROVA', 'B', 100, 0, 1)",
            "INSERT INTO testpac (codditt, tp_anno, tp_conto, tp_coddest, tp_coddest2) VALUES ('PROVA', 2026, 101, 2, 0)")
        Dim strMsg As String = "invariato"
        Assert.True(amb.oLB.IsDestdivDeletable("PROVA", 100, 2, strMsg))
        Assert.Equal("invariato", strMsg)
        Assert.False(amb.oLB.IsDestdivDeletable("PROVA", 100, 1, strMsg))
        ' The message takes the destination name from dd_nomdest and the account name from
        ' an_descr1.
        Assert.Equal("La destinazione '1' - Magazzino Nord" & vbCrLf & "associata al conto '100' - Rossi Spa" & vbCrLf &
                     "NON può essere eliminata in quanto già presente in: " & vbCrLf & " --> 'Gestione Chiamate'.", strMsg)
        ' A document blocks through its second destination as well.
        amb.Esegui("DELETE FROM nnchiam")
        ' The testmag row has tm_coddest 0 and tm_coddest2 1, so this failure comes only from the
        ' second destination.
        Assert.False(amb.oLB.IsDestdivDeletable("PROVA", 100, 1, strMsg))
        Assert.EndsWith(" --> 'Gestione Documenti'.", strMsg)
    End Sub

    <Fact>
    Public Sub IsGescommUpdatable_ControllaGliArticoliDellaRadice()
        Dim amb As New Ambiente
        ' R-2 is inserted before R-1. R-2 has an order line with job order 5, and R-1 has a
        ' definitive-progressive row with job order 5.
        Ins(amb, "INSERT INTO artico (codditt, ar_codart, ar_codroot) VALUES ('PROVA', 'R', '')",
            "INSERT INTO artico (codditt, ar_codart, ar_codroot) VALUES ('PROVA', 'R-2', 'R')",
            "INSERT INTO artico (codditt, ar_codart, ar_codroot) VALUES ('PROVA', 'R-1', 'R')",
            "INSERT INTO movord (codditt, mo_codart, mo_commeca) VALUES ('PROVA', 'R-2', 5)",
            "INSERT INTO lotcdef (codditt, ld_codart, ld_commeca) VALUES ('PROVA', 'R-1', 5)")
        Dim strMsg As String = "invariato"
        ' N to O tolerates order lines that carry a job order.
        Assert.True(amb.oLB.IsGescommUpdatable("PROVA", "R", True, "N", "O", strMsg))
        ' The unchanged message confirms that a True result does not write to it.
        Assert.Equal("invariato", strMsg)
        ' S to N: the root's articles in code order, each through every check.
        Assert.False(amb.oLB.IsGescommUpdatable("PROVA", "R", True, "S", "N", strMsg))
        ' R-1 is reported although R-2 was inserted first and also carries data, which follows
        ' from the code-order walk.
        Assert.Equal("Per l'articolo 'R-1'," & vbCrLf & "non è possibile cambiare la 'Gestione per commessa', " & vbCrLf &
                     "in quanto esso è presente nell'archivio dei 'Progressivi Definitivi'.", strMsg)
        ' Not as a root: only the article itself.
        Assert.True(amb.oLB.IsGescommUpdatable("PROVA", "R", False, "S", "N", strMsg))
    End Sub

    <Fact>
    Public Sub IsGescommUpdatable_ControlliSecondoIlPassaggio()
        Dim amb As New Ambiente
        ' Article Z has both a proposal and an order line with job order 0, so each transition
        ' below meets exactly the archive it checks.
        Ins(amb, "INSERT INTO artico (codditt, ar_codart, ar_codroot) VALUES ('PROVA', 'Z', '')",
            "INSERT INTO ordlist (codditt, ol_codart, ol_commeca) VALUES ('PROVA', 'Z', 0)",
            "INSERT INTO movord (codditt, mo_codart, mo_commeca) VALUES ('PROVA', 'Z', 0)")
        Dim strMsg As String = ""
        Assert.False(amb.oLB.IsGescommUpdatable("PROVA", "Z", False, "N", "O", strMsg))
        ' Contains is used because the message has more text around the quoted archive and the
        ' missing job-order note.
        Assert.Contains("'Proposte d'Ordine'," & vbCrLf & "senza indicazione del numero di commessa.", strMsg)
        Assert.False(amb.oLB.IsGescommUpdatable("PROVA", "Z", False, "O", "S", strMsg))
        ' Passing from O to S reports the order lines of movord rather than the proposals.
        Assert.EndsWith("presente nell'archivio degli 'Ordini/Impegni'.", strMsg)
        ' O to N, an unchanged value or an unknown one checks nothing.
        Assert.True(amb.oLB.IsGescommUpdatable("PROVA", "Z", False, "O", "N", strMsg))
        ' An unchanged value and an unknown starting value both return True despite the seeded
        ' rows.
        Assert.True(amb.oLB.IsGescommUpdatable("PROVA", "Z", False, "S", "S", strMsg))
        Assert.True(amb.oLB.IsGescommUpdatable("PROVA", "Z", False, "X", "N", strMsg))
    End Sub

    <Fact>
    Public Sub GetOrganig_PerProgressivoContoRuoloEDestinazione()
        Dim amb As New Ambiente
        ' The entries cover each filter. Entry 1 is active; 2 has another role; 3 is marked
        ' servdeleted; 4 is marked og_old; 5 ended in 2020; 6 has destination 2 and lead 9; 7
        ' belongs to account 200. The orgaruoli row gives entry 2 the extra role COMM.
        Dim strIns As String = "INSERT INTO organig (codditt, og_progr, og_conto, og_coddest, og_codlead, og_codruaz, og_servdeleted, og_old, og_dtfine) VALUES "
        Ins(amb, strIns & "('PROVA', 1, 100, 1, 0, 'COMM', 'N', 'N', '2030-01-01 00:00:00')",
            strIns & "('PROVA', 2, 100, 1, 0, 'TECN', 'N', 'N', '2030-01-01 00:00:00')",
            strIns & "('PROVA', 3, 100, 1, 0, 'COMM', 'S', 'N', '2030-01-01 00:00:00')",
            strIns & "('PROVA', 4, 100, 1, 0, 'COMM', 'N', 'S', '2030-01-01 00:00:00')",
            strIns & "('PROVA', 5, 100, 1, 0, 'COMM', 'N', 'N', '2020-01-01 00:00:00')",
            strIns & "('PROVA', 6, 100, 2, 9, 'COMM', 'N', 'N', '2030-01-01 00:00:00')",
            strIns & "('PROVA', 7, 200, 1, 0, 'COMM', 'N', 'N', '2030-01-01 00:00:00')",
            "INSERT INTO orgaruoli (codditt, og_progr, og_codruaz) VALUES ('PROVA', 2, 'COMM')")
        Dim dtt As DataTable = Nothing
        ' Searching by progressive returns entry 2 with its own role TECN and no extra row for its
        ' orgaruoli role.
        Assert.True(amb.oLB.GetOrganig("PROVA", 2, dtt))
        Assert.Equal("TECN", CStr(dtt.Rows(0)("og_codruaz")))
        Assert.Equal(1, dtt.Rows.Count)
        ' AttivaRuoliMultipli off (no setting): the main role only; deleted entries are left out.
        Assert.True(amb.oLB.GetOrganigFromConto("PROVA", 100, 0, "COMM", dtt))
        ' Entries 4 and 5 stay in, so og_old and the end date do not filter this query, while
        ' entry 3 (servdeleted) and entry 2 (role TECN) are excluded.
        Assert.Equal("1,4,5,6", Progr(dtt))
        ' With account 0 and lead 9, entry 6 is found by its lead, and an empty role does not
        ' exclude its COMM role.
        Assert.True(amb.oLB.GetOrganigFromConto("PROVA", 0, 9, "", dtt))
        Assert.Equal("6", Progr(dtt))
        ' Current entries of the destination, deleted ones included.
        Assert.True(amb.oLB.GetOrganigDestFromConto("PROVA", 100, 0, "COMM", dtt, "1"))
        ' Entry 3 comes back despite servdeleted; entries 4 (og_old) and 5 (ended in 2020) are
        ' dropped, and entry 6 has destination 2.
        Assert.Equal("1,3", Progr(dtt))
        ' AttivaRuoliMultipli on: the roles in orgaruoli count too.
        amb.Esegui("INSERT INTO regdir (rd_liv1, rd_liv2, rd_liv3, rd_diput, rd_dipaz, rd_diptdoc) VALUES ('OPZIONI', '.', '.', 'N', 'N', 'N')", CLE__APP.DBTIPO.DBPRC)
        amb.Esegui("INSERT INTO regprop (rp_liv1, rp_liv2, rp_liv3, rp_idut, rp_idaz, rp_idtdoc, rp_nomprop, rp_valprop) VALUES ('OPZIONI', '.', '.', ' ', ' ', ' ', 'AttivaRuoliMultipli', '-1')", CLE__APP.DBTIPO.DBPRC)
        Assert.True(amb.oLB.GetOrganigFromConto("PROVA", 100, 0, "COMM", dtt))
        ' Entry 2 now joins through its orgaruoli role COMM, in progressive order between 1 and 4.
        Assert.Equal("1,2,4,5,6", Progr(dtt))
        Assert.True(amb.oLB.GetOrganigDestFromConto("PROVA", 100, 0, "COMM", dtt, "1"))
        ' Entry 2 joins the destination query as well; the other filters stay as before.
        Assert.Equal("1,2,3", Progr(dtt))
    End Sub

    <Fact>
    Public Sub IsDocRetailEIsDocRetailNew()
        Dim amb As New Ambiente
        ' testmags and testords mark documents A/5 and R/6. testmagc and testord carry the retail
        ' flag: S for A/5 and R/6, N for A/7.
        Ins(amb, "INSERT INTO testmags (codditt, tms_tipork, tms_anno, tms_serie, tms_numdoc) VALUES ('PROVA', 'A', 2026, 'A', 5)",
            "INSERT INTO testords (codditt, tds_tipork, tds_anno, tds_serie, tds_numdoc) VALUES ('PROVA', 'R', 2026, 'A', 6)",
            "INSERT INTO testmagc (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_retail) VALUES ('PROVA', 'A', 2026, 'A', 5, 'S')",
            "INSERT INTO testmagc (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_retail) VALUES ('PROVA', 'A', 2026, 'A', 7, 'N')",
            "INSERT INTO testord (codditt, td_tipork, td_anno, td_serie, td_numord, td_retail) VALUES ('PROVA', 'R', 2026, 'A', 6, 'S')")
        ' IsDocRetail finds the row of the matching type's table, so a different series (B) or
        ' year (2025) returns False.
        Assert.True(amb.oLB.IsDocRetail("PROVA", "A", 2026, "A", 5))
        Assert.True(amb.oLB.IsDocRetail("PROVA", "R", 2026, "A", 6))
        Assert.False(amb.oLB.IsDocRetail("PROVA", "A", 2026, "B", 5))
        Assert.False(amb.oLB.IsDocRetail("PROVA", "A", 2025, "A", 5))
        ' IsDocRetailNew reads the retail flag, so A/7 with 'N' is False and R/5, absent from
        ' testord, is False too.
        Assert.True(amb.oLB.IsDocRetailNew("PROVA", "A", 2026, "A", 5))
        Assert.True(amb.oLB.IsDocRetailNew("PROVA", "R", 2026, "A", 6))
        Assert.False(amb.oLB.IsDocRetailNew("PROVA", "A", 2026, "A", 7))
        Assert.False(amb.oLB.IsDocRetailNew("PROVA", "R", 2026, "A", 5))
        ' A type in neither list names no table: the query fails.
        Assert.Throws(Of SOLNONEXException)(Function() amb.oLB.IsDocRetail("PROVA", "!", 2026, "A", 5))
        ' The two methods surface the failure as different exception types.
        Assert.Throws(Of NTSException)(Function() amb.oLB.IsDocRetailNew("PROVA", "!", 2026, "A", 5))
    End Sub

    <Fact>
    Public Sub CaricaUmMis_PrimaArticoliPoiTabellaDistinguendoMaiuscole()
        Dim amb As New Ambiente
        ' Article units include case variants Kg and KG, a repeated pz, an empty string and a
        ' NULL; A3 belongs to ALTRA. tabumis repeats pz and adds mt.
        Ins(amb, "INSERT INTO artico (codditt, ar_codart, ar_unmis, ar_unmis2, ar_confez2, ar_um4) VALUES ('PROVA', 'A1', 'Kg', 'pz', '', NULL)",
            "INSERT INTO artico (codditt, ar_codart, ar_unmis, ar_unmis2, ar_confez2, ar_um4) VALUES ('PROVA', 'A2', 'KG', 'pz', 'cf', '')",
            "INSERT INTO artico (codditt, ar_codart, ar_unmis, ar_unmis2, ar_confez2, ar_um4) VALUES ('ALTRA', 'A3', 'zz', '', '', '')",
            "INSERT INTO tabumis (codditt, tb_codumis) VALUES ('PROVA', 'pz')",
            "INSERT INTO tabumis (codditt, tb_codumis) VALUES ('PROVA', 'mt')")
        ' The prefilled column and row show that the method replaces the table's contents and
        ' schema.
        Dim dtt As New DataTable
        dtt.Columns.Add("vecchia", GetType(Integer))
        dtt.Rows.Add(1)
        Assert.True(amb.oLB.CaricaUmMis("PROVA", dtt))
        Assert.Equal(1, dtt.Columns.Count)
        Dim lst As List(Of String) = dtt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("tb_codumis"))).ToList
        ' The first four values come from the articles in no fixed order; the comparison is
        ' ordinal, so Kg and KG stay distinct while empty, NULL and ALTRA units are absent.
        Assert.Equal({"KG", "Kg", "cf", "pz"}, lst.Take(4).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray)
        ' The table's units follow the articles' units, and pz is not added twice, so only mt is
        ' appended, giving five values.
        Assert.Equal("mt", lst(4))
        Assert.Equal(5, lst.Count)
        ' Every loaded row has state Unchanged, so the table carries no pending additions.
        Assert.True(dtt.Rows.Cast(Of DataRow).All(Function(r) r.RowState = DataRowState.Unchanged))
    End Sub

    <Fact>
    Public Sub EscompFromDate_EsercizioCheContieneLaData()
        Dim amb As New Ambiente
        ' Fiscal years 2025 and 2026 belong to PROVA; 2024 exists only for ALTRA.
        Ins(amb, "INSERT INTO tabesco (codditt, tb_codesco, tb_dtineser, tb_dtfieser) VALUES ('PROVA', 2025, '2025-01-01 00:00:00', '2025-12-31 00:00:00')",
            "INSERT INTO tabesco (codditt, tb_codesco, tb_dtineser, tb_dtfieser) VALUES ('PROVA', 2026, '2026-01-01 00:00:00', '2026-12-31 00:00:00')",
            "INSERT INTO tabesco (codditt, tb_codesco, tb_dtineser, tb_dtfieser) VALUES ('ALTRA', 2024, '2024-01-01 00:00:00', '2024-12-31 00:00:00')")
        Dim nEscomp As Integer = 0
        Dim dtt As DataTable = Nothing
        ' 31 December 2026 at 18:00 still falls in year 2026 although tb_dtfieser is that day at
        ' midnight, so the time of day does not push a date past the year's end.
        Assert.True(amb.oLB.EscompFromDate("PROVA", New Date(2026, 12, 31, 18, 0, 0), nEscomp, dtt))
        Assert.Equal(2026, nEscomp)
        Assert.Equal(1, dtt.Rows.Count)
        Assert.True(amb.oLB.EscompFromDate("PROVA", New Date(2025, 6, 15), nEscomp, dtt))
        Assert.Equal(2025, nEscomp)
        ' No PROVA year contains mid-2024: the result is False, nEscomp keeps 2025 from the
        ' previous call, and dtt is an empty table rather than Nothing.
        Assert.False(amb.oLB.EscompFromDate("PROVA", New Date(2024, 6, 15), nEscomp, dtt))
        Assert.Equal(2025, nEscomp)
        Assert.Equal(0, dtt.Rows.Count)
    End Sub

    <Fact>
    Public Sub GetBusRelease_DaDatabaseODallaCacheCondivisa()
        Dim amb As New Ambiente
        Ins(amb, "INSERT INTO release (rel_sw, rel_maior, rel_pers) VALUES ('Business', 21, 4)",
            "INSERT INTO release (rel_sw, rel_maior, rel_pers) VALUES ('ALTRO', 9, 9)")
        ' The shared cache holds a RELEASE table with a different major release (22) for
        ' 'BUSINESS', so the asserted value shows which source answered.
        Dim dttCache As DataTable = amb.oApp.DSShared.Tables.Add("RELEASE")
        dttCache.Columns.Add("rel_sw", GetType(String))
        dttCache.Columns.Add("rel_maior", GetType(Integer))
        dttCache.Columns.Add("rel_pers", GetType(Integer))
        dttCache.Rows.Add("BUSINESS", 22, 1)
        dttCache.Rows.Add("ALTRO", 8, 8)
        Dim dtt As DataTable = Nothing
        ' The cache is not enabled: the database.
        Assert.True(amb.oLB.GetBusRelease(dtt))
        ' From the database only two columns come back, and only the 'Business' row, not 'ALTRO'.
        Assert.Equal(2, dtt.Columns.Count)
        Assert.Equal(1, dtt.Rows.Count)
        Assert.Equal(21, CInt(dtt.Rows(0)("rel_maior")))
        ' Once bDSShared is set, the same call reads the cached table, returning all three of its
        ' columns and only the 'BUSINESS' row.
        amb.oApp.bDSShared = True
        Assert.True(amb.oLB.GetBusRelease(dtt))
        Assert.Equal(3, dtt.Columns.Count)
        Assert.Equal(1, dtt.Rows.Count)
        Assert.Equal(22, CInt(dtt.Rows(0)("rel_maior")))
    End Sub

    <Fact>
    Public Sub DocumentLock_AggiuntaControlloERimozione()
        Dim amb As New Ambiente
        Dim dtLuigi As New Date(2026, 12, 15, 9, 0, 0)
        Dim dtMario As New Date(2026, 12, 15, 10, 0, 0)
        ' DDT 10 has two lines, both from order R 3; DDT 11 comes from order R 4. No order is
        ' locked through DDT 11.
        Ins(amb, "INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_ortipo, mm_oranno, mm_orserie, mm_ornum, mm_npnum) VALUES ('PROVA', 'B', 2026, 'A', 10, 'R', 2026, 'A', 3, 0)",
            "INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_ortipo, mm_oranno, mm_orserie, mm_ornum, mm_npnum) VALUES ('PROVA', 'B', 2026, 'A', 10, 'R', 2026, 'A', 3, 0)",
            "INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_ortipo, mm_oranno, mm_orserie, mm_ornum, mm_npnum) VALUES ('PROVA', 'B', 2026, 'A', 11, 'R', 2026, 'A', 4, 0)")
        Dim strMsg As String = "x"
        ' luigi opens the order that DDT 10 comes from.
        amb.oApp.User.Nome = "luigi"
        Assert.True(amb.oLB.DocumentLockAdd("PROVA", dtLuigi, "R", 2026, "A", 3, 0))
        ' mario is told that the DDT is open indirectly, then opens it: one row for it, one for the order.
        amb.oApp.User.Nome = "mario"
        ' The result is True even though the document is locked; the warning arrives only through
        ' the message.
        Assert.True(amb.oLB.DocumentLockCheck("PROVA", dtMario, "B", 2026, "A", 10, 0, strMsg))
        Assert.Contains("è aperto (direttamente o indirettamente) dall'operatore 'luigi'", strMsg)
        Assert.True(amb.oLB.DocumentLockCheck("PROVA", dtMario, "B", 2026, "A", 11, 0, strMsg))
        Assert.Equal("", strMsg)
        ' DDT 10 has two lines from the same order, yet the order gets a single lock row, so this
        ' operator ends up with two rows.
        Assert.True(amb.oLB.DocumentLockAdd("PROVA", dtMario, "B", 2026, "A", 10, 0))
        ' ke_codart holds the operator name and instid is -1 for these rows, so this query selects
        ' just the second operator's locks.
        Dim dtt As DataTable = amb.Leggi("SELECT ke_tipork, ke_numdoc, ke_vers, ke_rigaa FROM ttkeys WHERE ke_codart = 'mario' AND instid = -1 ORDER BY ke_tipork")
        Assert.Equal(2, dtt.Rows.Count)
        Assert.Equal("R", CStr(dtt.Rows(1)("ke_tipork")))
        Assert.Equal(3, CInt(dtt.Rows(1)("ke_numdoc")))
        ' Sorted by ke_tipork, 'B' comes before 'R', so row 0 is the DDT, whose ke_rigaa holds the
        ' current process id.
        Assert.Equal(Process.GetCurrentProcess.Id.ToString, CStr(dtt.Rows(0)("ke_rigaa")))
        ' luigi is told that mario has the DDT open.
        amb.oApp.User.Nome = "luigi"
        Assert.True(amb.oLB.DocumentLockCheck("PROVA", dtLuigi, "B", 2026, "A", 10, 0, strMsg))
        ' Now the DDT is locked directly, so the message omits "(direttamente o indirettamente)"
        ' and describes type B as 'DDT emesso'.
        Assert.StartsWith("Attenzione: il documento di tipo 'DDT emesso', Anno 2026, Serie 'A', Numero 10 " & vbCrLf & "è aperto dall'operatore 'mario' dal '", strMsg)
        ' mario closes it: his rows go, luigi's stays.
        amb.oApp.User.Nome = "mario"
        ' Removal selects this operator's rows, leaving only the first operator's lock on order R
        ' 3.
        Assert.True(amb.oLB.DocumentLockRemove("PROVA", dtMario))
        Assert.Equal(1, amb.Leggi("SELECT * FROM ttkeys").Rows.Count)
        ' A check a day later first clears the locks older than 24 hours.
        Assert.True(amb.oLB.DocumentLockCheck("PROVA", dtMario.AddHours(25), "R", 2026, "A", 3, 0, strMsg))
        Assert.Equal("", strMsg)
        Assert.Equal(0, amb.Leggi("SELECT * FROM ttkeys").Rows.Count)
    End Sub

    <Fact>
    Public Sub DocumentLock_VersioneCollegamentiOrdineEUtentiDiRiserva()
        Dim amb As New Ambiente
        Dim dt As New Date(2026, 12, 15, 10, 0, 0)
        ' Order R 3 links through mo_oa* to '$' 8 and through mo_oq* to '!' 9 version 2; another
        ' operator holds a lock on '!' 9 version 1.
        Ins(amb, "INSERT INTO movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_oatipo, mo_oaanno, mo_oaserie, mo_oanum, mo_oqtipo, mo_oqanno, mo_oqserie, mo_oqnum, mo_oqvers) VALUES ('PROVA', 'R', 2026, 'A', 3, '$', 2026, 'A', 8, '!', 2026, 'A', 9, 2)",
            "INSERT INTO ttkeys (codditt, instid, ke_codart, ke_datreg, ke_tipork, ke_anno, ke_serie, ke_numdoc, ke_vers) VALUES ('PROVA', -1, 'anna', '2026-12-15 09:00:00', '!', 2026, 'A', 9, 1)")
        Dim strMsg As String = ""
        ' The offer's key is on another version than the one the order line refers to.
        Assert.True(amb.oLB.DocumentLockCheck("PROVA", dt, "R", 2026, "A", 3, 0, strMsg))
        Assert.Equal("", strMsg)
        amb.Esegui("UPDATE ttkeys SET ke_vers = 2")
        ' With the lock moved to version 2, the order line's link matches it, and the warning
        ' names the version.
        Assert.True(amb.oLB.DocumentLockCheck("PROVA", dt, "R", 2026, "A", 3, 0, strMsg))
        Assert.Contains(", Numero 9 , Versione 2" & vbCrLf & "è aperto (direttamente o indirettamente) dall'operatore 'anna'", strMsg)
        ' Adding an order locks the documents of both links, the second at its own version.
        Assert.True(amb.oLB.DocumentLockAdd("PROVA", dt, "R", 2026, "A", 3, 0))
        Dim dtt As DataTable = amb.Leggi("SELECT ke_tipork, ke_numdoc, ke_vers FROM ttkeys WHERE ke_codart = 'mario' ORDER BY ke_numdoc")
        ' Three rows follow for the order itself and its two linked documents; row 2 (document 9)
        ' carries version 2 from mo_oqvers.
        Assert.Equal("3,8,9", String.Join(",", dtt.Rows.Cast(Of DataRow).Select(Function(r) r("ke_numdoc").ToString)))
        Assert.Equal(2, CInt(dtt.Rows(2)("ke_vers")))
        ' A user name over 18 characters neither locks nor checks.
        amb.oApp.User.Nome = "utente.di.riserva.19"
        strMsg = "x"
        ' The message is reset from "x" to "" and no warning appears, although other operators'
        ' locks exist.
        Assert.True(amb.oLB.DocumentLockCheck("PROVA", dt, "R", 2026, "A", 3, 0, strMsg))
        Assert.Equal("", strMsg)
        Assert.True(amb.oLB.DocumentLockAdd("PROVA", dt, "B", 2026, "A", 1, 0))
        Assert.True(amb.oLB.DocumentLockRemove("PROVA", dt))
        ' One row from the other operator plus the three from the earlier add remain; the
        ' long-named user's add wrote nothing, and its remove deleted nothing.
        Assert.Equal(4, amb.Leggi("SELECT * FROM ttkeys").Rows.Count)
    End Sub

    <Fact>
    Public Sub CheckCausaleSplitPaymentFromTpbf_CausaleDiTipoP()
        Dim amb As New Ambiente
        ' Causal 10 has movement type 'P' and 20 has 'N'. tabcauc has no company column, while
        ' tabtpbf maps codes 1 and 2 for PROVA and code 3 only for ALTRA.
        Ins(amb, "INSERT INTO tabcauc (tb_codcauc, tb_tipmov) VALUES (10, 'P')",
            "INSERT INTO tabcauc (tb_codcauc, tb_tipmov) VALUES (20, 'N')",
            "INSERT INTO tabtpbf (codditt, tb_codtpbf, tb_codcauc) VALUES ('PROVA', 1, 10)",
            "INSERT INTO tabtpbf (codditt, tb_codtpbf, tb_codcauc) VALUES ('PROVA', 2, 20)",
            "INSERT INTO tabtpbf (codditt, tb_codtpbf, tb_codcauc) VALUES ('ALTRA', 3, 10)")
        Assert.True(amb.oLB.CheckCausaleSplitPaymentFromTpbf("PROVA", 1))
        Assert.False(amb.oLB.CheckCausaleSplitPaymentFromTpbf("PROVA", 2))
        ' Code 3 also points at causal 10, but it belongs to ALTRA, so a PROVA lookup finds
        ' nothing and returns False.
        Assert.False(amb.oLB.CheckCausaleSplitPaymentFromTpbf("PROVA", 3))
    End Sub

End Class
