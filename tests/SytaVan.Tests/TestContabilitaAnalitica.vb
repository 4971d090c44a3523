Public Class TestContabilitaAnalitica

    ''' <summary>The rows of a query, one "a b c" per row, joined by "; " (numbers invariant).</summary>
    Private Shared Function Righe(amb As Ambiente, strSql As String) As String
        Return String.Join("; ", amb.Leggi(strSql).Rows.Cast(Of DataRow).Select(
            Function(r) String.Join(" ", r.ItemArray.Select(
                Function(v) Convert.ToString(If(TypeOf v Is Decimal, CObj(CDbl(v)), v), Globalization.CultureInfo.InvariantCulture)))))
    End Function

    ''' <summary>The company tables the analytic postings read: fiscal years, causals, cost codes,
    ''' warehouses, cove codes (40 to 43 are the footer slots, 140 is 40 shifted by 100), accounts.</summary>
    Private Shared Sub Anagrafiche(amb As Ambiente)
        amb.Esegui("INSERT INTO tabesco (codditt, tb_codesco, tb_gestcadp, tb_dtineser, tb_dtfieser) VALUES ('PROVA', 2026, ' ', '2026-01-01 00:00:00', '2026-12-31 00:00:00'), ('PROVA', 2025, 'N', '2025-01-01 00:00:00', '2025-12-31 00:00:00')")
        amb.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_testci, tb_codcacadd, tb_codcacalv) VALUES (10, 'A', 30, 0), (11, ' ', 30, 0), (12, 'C', 0, 32)")
        amb.Esegui("INSERT INTO tabcaca (tb_codcaca, tb_dqta, tb_aqta) VALUES (30, 'S', 'N'), (31, 'N', 'N'), (32, 'S', 'S')")
        amb.Esegui("INSERT INTO tabmaga (codditt, tb_codmaga, tb_codstab, tb_flclavo) VALUES ('PROVA', 1, 4, ' '), ('PROVA', 2, 5, ' ')")
        amb.Esegui("INSERT INTO tabcove (codditt, tb_codcove, tb_concove, tb_concova, tb_concovag, tb_concova2) VALUES ('PROVA', 20, 0, 500, 600, 520), ('PROVA', 22, 0, 530, 630, 0), ('PROVA', 40, 0, 700, 800, 0), " &
                   "('PROVA', 41, 0, 703, 803, 0), ('PROVA', 42, 0, 701, 801, 0), ('PROVA', 43, 900, 702, 802, 0), ('PROVA', 140, 0, 710, 810, 0)")
        amb.Esegui("INSERT INTO anagra (codditt, an_conto, an_flci, an_agcontrop) VALUES ('PROVA', 900, 'S', 0), ('PROVA', 7001, ' ', 100)")
        For Each nConto As Integer In {400, 520, 540, 600, 630, 700, 701, 702, 710, 800, 801, 802, 810}
            amb.Esegui("INSERT INTO anagca (codditt, ac_conto, ac_unmis, ac_richcena, ac_richcfam, ac_richcomm, ac_richdivi, ac_richstab, ac_richarti, ac_richcli) VALUES ('PROVA', " & nConto & ", 'H', " & If(nConto = 600, "'N'", "'S'") & ", 'S', 'S', 'S', 'S', 'S', 'S')")
        Next
        amb.Esegui("INSERT INTO tabpeve (tb_codpeve, tb_contrriac, tb_contrriin, tb_contrimba, tb_contrribo) VALUES (1, 40, 41, 42, 43)")
        amb.Esegui("INSERT INTO tabpeac (tb_codpeac, tb_acontrriac, tb_acontrriin, tb_acontrimba, tb_acontrribo) VALUES (1, 40, 41, 42, 43)")
        amb.Esegui("INSERT INTO tabtpbf (codditt, tb_codtpbf, tb_codcacadd) VALUES ('PROVA', 3, 31)")
        amb.Esegui("INSERT INTO tabpecx (codditt, tb_cauqtapro) VALUES ('PROVA', 33)")
    End Sub

    Private Shared Sub Testata(amb As Ambiente, strTipork As String, lNumdoc As Integer, nMagimp As Integer, strSpese As String)
        amb.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc, tm_codcli, tm_conto, tm_magimp, tm_magaz, tm_tipobf, tm_speacc, tm_speinc, tm_speimb, tm_bolli, tm_codcena, tm_codcfam, tm_commeca, tm_subcommeca, tm_coddivi, tm_ultagg) VALUES ('PROVA', '" & strTipork & "', 2026, 'A', " & lNumdoc & ", '2026-03-15 00:00:00', 7001, 7001, " & nMagimp &
                   ", 1, 3, " & strSpese & ", 11, 'FAM', 0, ' ', 0, '2026-03-15 00:00:00')")
    End Sub

    ''' <summary>A movmag row (with its keymag row): riga, causal, cove code, contra account, quantity,
    ''' value, unit, article, phase, and the linked production row (type T riga) or 0.</summary>
    Private Shared Sub Riga(amb As Ambiente, strTipork As String, lNumdoc As Integer, nRiga As Integer, nCausale As Integer, nControp As Integer, nContocontr As Integer,
                            dQuant As Decimal, dValore As Decimal, strUnmis As String, strCodart As String, nFase As Integer, nPrriga As Integer)
        amb.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_causale, mm_magaz, mm_magaz2, mm_controp, mm_contocontr, mm_quant, mm_valore, mm_unmis, mm_codcena, mm_codcfam, mm_commeca, mm_subcommeca, mm_pmtaskid, mm_coddivi, mm_datini, mm_datfin, mm_codart, mm_fase, mm_ultagg, mm_prtipo, mm_pranno, mm_prserie, mm_prnum, mm_prriga) VALUES ('PROVA', '" & strTipork & "', 2026, 'A', " & lNumdoc & ", " & nRiga & ", " & nCausale & ", 1, 0, " & nControp & ", " & nContocontr &
                   ", " & dQuant & ", " & dValore & ", '" & strUnmis & "', 11, 'FAM', 0, ' ', 0, 0, '2026-03-10 00:00:00', '2026-03-14 00:00:00', '" & strCodart & "', " & nFase &
                   ", '2026-03-15 00:00:00', '" & If(nPrriga = 0, " ", "T") & "', 2026, 'A', " & lNumdoc & ", " & nPrriga & ")")
        amb.Esegui("INSERT INTO keymag (codditt, km_tipork, km_anno, km_serie, km_numdoc, km_riga, km_causale, km_magaz) VALUES ('PROVA', '" & strTipork & "', 2026, 'A', " & lNumdoc & ", " & nRiga & ", " & nCausale & ", 1)")
    End Sub

    Private Const SelPriana As String = "SELECT pa2_progr, pa2_rigarg, pa2_conto, pa2_darave, pa2_importo, pa2_quant, pa2_codcaca FROM priana2 ORDER BY pa2_progr, pa2_rigarg"

    <Fact>
    Public Sub ScriviPriana2DaTestmag_DdtDiVendita_CoppieDiRigaEDiSpesePiede()
        Dim amb As New Ambiente
        Anagrafiche(amb)
        Testata(amb, "B", 5, 1, "10, 0, 4, 2")
        Riga(amb, "B", 5, 1, 10, 20, 400, 2, 50, "PZ", "ART1", 0, 0)
        Riga(amb, "B", 5, 2, 10, 20, 400, 3, 30, "PZ", "ART2", 0, 0)
        Riga(amb, "B", 5, 3, 11, 20, 400, 1, 9, "PZ", "ART3", 0, 0)   ' causal with no tb_testci: left out
        Riga(amb, "B", 5, 4, 10, 20, 400, 0, 0, "PZ", "ART4", 0, 0)   ' no quantity and no value: left out
        amb.Esegui("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog) VALUES ('PROVA', 'PX', ' ', 0, 99)")

        Assert.True(amb.oLB.ScriviPriana2DaTestmag("PROVA", "B", 2026, "A", 5, "15/03/2026", Nothing, 1, False, False, False))

        ' An unload causal (A) gives ke_vers -1: the row's contra account 400 is credited, the cove's
        ' 600 debited; the quantity goes on the side whose cost-code flag (tb_dqta) allows it. The
        ' footer charges of a sale (slots 0, 2 and 7; cove 43 passes through an_flci of its account
        ' 900) credit tb_concova and debit tb_concovag, with no quantity. LegNuma hands out the
        ' stored value + 1 and the code stores first + rows, so number 102 is skipped.
        Assert.Equal("100 1 600 D 50 2 30; 100 2 400 A -50 0 30; 101 1 600 D 30 3 30; 101 2 400 A -30 0 30; " &
                     "103 1 800 D 10 0 31; 103 2 700 A -10 0 31; 104 1 801 D 4 0 31; 104 2 701 A -4 0 31; 105 1 802 D 2 0 31; 105 2 702 A -2 0 31", Righe(amb, SelPriana))
        Assert.Equal("106", Righe(amb, "SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = 'PX'"))
        ' Each line points at the other of its pair; ac_richcena 'N' of account 600 blanks the cost centre.
        Assert.Equal("2 0 2026 B 5 1 N; 1 11 2026 B 5 1 N", Righe(amb, "SELECT pa2_idrigacontrop, pa2_codcena, pa2_escomp, pa2_mmtipork, pa2_numdoc, pa2_mmriga, pa2_integr FROM priana2 WHERE pa2_progr = 100 ORDER BY pa2_conto DESC"))
        ' The work rows left in ttkeys are the footer step's, one per charge, each with its amount.
        Assert.Equal("800 700 10; 801 701 4; 802 702 2", Righe(amb, "SELECT ke_conto, ke_coddest, ke_importo FROM ttkeys WHERE instid = 1 ORDER BY ke_progr"))
    End Sub

    <Fact>
    Public Sub ScriviPriana2DaTestmag_DocumentoT_ScarichiLavorazioniEQuantita()
        Dim amb As New Ambiente
        Anagrafiche(amb)
        Testata(amb, "T", 7, 2, "0, 0, 0, 0")
        Testata(amb, "U", 7, 2, "0, 0, 0, 0")
        Riga(amb, "U", 7, 1, 10, 20, 400, 4, 12, "KG", "COMP1", 0, 1)
        Riga(amb, "U", 7, 2, 10, 20, 400, 1, 3, "KG", "COMP2", 0, 1)
        Riga(amb, "T", 7, 1, 12, 20, 0, 5, 0, "PZ", "PROD1", 1, 0)
        Riga(amb, "T", 7, 2, 12, 20, 0, 2, 0, "PZ", "PROD2", 1, 0)
        amb.Esegui("INSERT INTO lavcent (codditt, lce_tipork, lce_anno, lce_serie, lce_numdoc, lce_riga, lce_rigaa, lce_controp, lce_contocontr, lce_valore, lce_valmo, lce_qtaes, lce_qtascart, lce_tempatte, lce_tempese, lce_codcena, lce_codcfam, lce_commeca, lce_subcommeca, lce_pmtaskid) VALUES ('PROVA', 'T', 2026, 'A', 7, 1, 1, 22, 540, 80, 20, 0, 0, 1, 2, 15, 'LAV', 0, ' ', 0), " &
                   "('PROVA', 'T', 2026, 'A', 7, 1, 2, 22, 540, 0, 0, 0, 0, 0, 0, 15, 'LAV', 0, ' ', 0), " &
                   "('PROVA', 'T', 2026, 'A', 7, 2, 1, 22, 540, 5, 0, 0, 0, 0, 1, 15, 'LAV', 0, ' ', 0)")

        Assert.True(amb.oLB.ScriviPriana2DaTestmag("PROVA", "T", 2026, "A", 7, "15/03/2026", Nothing, 2, False, False, False))

        ' With no PX counter LegNuma creates it. The unload rows (type U, always ke_vers 1) come first
        ' (1, 2); then the labour pairs of each lavcent line with a value (4, 5): value plus labour
        ' on the line's contra account, hours as quantity on both sides; then one debit-only quantity
        ' line per production row on tb_concova2 under the category of tabpecx (7, 8).
        Assert.Equal("1 1 400 D 12 4 30; 1 2 600 A -12 0 30; 2 1 400 D 3 1 30; 2 2 600 A -3 0 30; " &
                     "4 1 540 D 100 3 32; 4 2 630 A -100 -3 32; 5 1 540 D 5 1 32; 5 2 630 A -5 -1 32; " &
                     "7 1 520 D 0 5 33; 8 1 520 D 0 2 33", Righe(amb, SelPriana))
        Assert.Equal("9", Righe(amb, "SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = 'PX'"))
        ' An unload line takes article, phase and dates from its production row, its contra line from
        ' itself; labour lines carry the lavcent cost centre and line number.
        Assert.Equal("PROD1 1 2026-03-10 T 11 0; COMP1 0 2026-03-10 T 0 0; PROD1 1 2026-03-10 T 15 1; PROD1 1 2026-03-10 T 15 1; PZ PROD1 1 T 11 0",
                     Righe(amb, "SELECT pa2_codart, pa2_fase, substr(pa2_datini, 1, 10), pa2_mmtiporkt, pa2_codcena, pa2_lcerigaa FROM priana2 WHERE pa2_progr IN (1, 4) ORDER BY pa2_progr, pa2_rigarg") &
                     "; " & Righe(amb, "SELECT pa2_unmis, pa2_codart, pa2_fase, pa2_mmtiporkt, pa2_codcena, pa2_lcerigaa FROM priana2 WHERE pa2_progr = 7"))
        ' The footer step found no charge and left the work table empty.
        Assert.Equal("0", Righe(amb, "SELECT count(*) FROM ttkeys WHERE instid = 2"))

        ' Rewriting only unloads and production quantities: the labour pairs are not written again.
        Assert.True(amb.oLB.ScriviPriana2DaTestmag("PROVA", "T", 2026, "A", 7, "15/03/2026", Nothing, 2, True, False, False))
        Assert.Equal("10 400; 11 400; 13 520; 14 520", Righe(amb, "SELECT pa2_progr, pa2_conto FROM priana2 WHERE pa2_progr > 9 AND pa2_rigarg = 1 ORDER BY pa2_progr"))
    End Sub

    <Fact>
    Public Sub ScriviPriana2DaTestmag_EsercizioAcquistoEContropAggiuntiva()
        Dim amb As New Ambiente
        Anagrafiche(amb)
        Testata(amb, "B", 5, 1, "10, 0, 4, 2")
        Riga(amb, "B", 5, 1, 10, 20, 400, 2, 50, "PZ", "ART1", 0, 0)
        amb.Esegui("INSERT INTO ttkeys (instid, codditt) VALUES (3, 'PROVA')")
        ' Only unloads and production rewritten, not a T document: nothing to do, nothing touched.
        Assert.True(amb.oLB.ScriviPriana2DaTestmag("PROVA", "B", 2026, "A", 5, "15/03/2026", Nothing, 3, True, False, False))
        Assert.Equal("1", Righe(amb, "SELECT count(*) FROM ttkeys WHERE instid = 3"))
        ' A date in no fiscal year, or in one with analytic accounting off (tb_gestcadp N): True,
        ' nothing written, the work rows of the instance cleared.
        Assert.True(amb.oLB.ScriviPriana2DaTestmag("PROVA", "B", 2026, "A", 5, "15/03/2027", Nothing, 3, False, False, False))
        Assert.True(amb.oLB.ScriviPriana2DaTestmag("PROVA", "B", 2026, "A", 5, "15/03/2025", Nothing, 3, False, False, False))
        Assert.Equal("0 0", Righe(amb, "SELECT (SELECT count(*) FROM ttkeys), (SELECT count(*) FROM priana2)"))

        ' A purchase document, with the option on (stored without the trailing blank the code asks
        ' with, found as SQL Server finds it): the account's an_agcontrop 100 moves cove 40 to 140,
        ' while 42 stays (no 142). A purchase debits tb_concova and credits tb_concovag.
        amb.Esegui("INSERT INTO regdir (rd_liv1, rd_liv2, rd_liv3, rd_diput, rd_dipaz, rd_diptdoc) VALUES ('BSVEPNFA', 'OPZIONI', '.', 'N', 'N', 'N')", CLE__APP.DBTIPO.DBPRC)
        amb.Esegui("INSERT INTO regprop (rp_liv1, rp_liv2, rp_liv3, rp_idut, rp_idaz, rp_idtdoc, rp_nomprop, rp_valprop) VALUES ('BSVEPNFA', 'OPZIONI', '.', ' ', ' ', ' ', 'UsaAggContropAnagra', '1')", CLE__APP.DBTIPO.DBPRC)
        Testata(amb, "A", 6, 1, "10, 0, 4, 0")
        Assert.True(amb.oLB.ScriviPriana2DaTestmag("PROVA", "A", 2026, "A", 6, "15/03/2026", Nothing, 3, False, False, False))
        Assert.Equal("1 1 710 D 10 0 31; 1 2 810 A -10 0 31; 2 1 701 D 4 0 31; 2 2 801 A -4 0 31", Righe(amb, SelPriana))
        ' The footer lines hold no quantity: 0, as the other steps write it.
        Assert.Equal("4", Righe(amb, "SELECT count(*) FROM priana2 WHERE pa2_quant = 0 AND pa2_quantda = 0 AND pa2_unmis = ' '"))
    End Sub

    Private Shared Sub Schema(amb As Ambiente, strCoddica As String, ParamArray strRighe() As String)
        For Each strRiga As String In strRighe
            amb.Esegui("INSERT INTO caschebud (pb_tipork, pb_codgrua, pb_escompg, pb_rev, pb_codtcdc, pb_coddica, pb_riga, pb_ordin, pb_codscbg, pb_tipovoc, pb_tipoconsu, pb_darave) VALUES ('E', 1, 2026, 1, 0, '" & strCoddica & "', " & strRiga & ")")
        Next
    End Sub

    ''' <summary>cabudget rows of scheme E/1/2026, month 3: "riga, cost centre, val, qta, valcon, qtacon".</summary>
    Private Shared Sub Budget(amb As Ambiente, strCoddica As String, nRev As Integer, ParamArray strRighe() As String)
        For Each strRiga As String In strRighe
            Dim s() As String = strRiga.Split(","c)
            amb.Esegui("INSERT INTO cabudget (codditt, bu_tipork, bu_codgrua, bu_escompg, bu_rev, bu_codtcdc, bu_coddica, bu_coddicv, bu_riga, bu_mese, bu_anno, bu_codcena, bu_codcfam, bu_commeca, bu_coddivi, bu_codstab, bu_codart, bu_fase, bu_codcli, bu_val, bu_qta, bu_valcon, bu_qtacon) VALUES ('PROVA', 'E', 1, 2026, " & nRev & ", 0, '" & strCoddica & "', ' ', " & s(0) & ", 3, 2026, " & s(1) &
                       ", ' ', 0, 0, 0, ' ', 0, 0, " & s(2) & ", " & s(3) & ", " & s(4) & ", " & s(5) & ")")
        Next
    End Sub

    Private Const SelBudget As String = "SELECT bu_rev, bu_riga, bu_codcena, bu_val, bu_qta, bu_valcon, bu_qtacon FROM cabudget ORDER BY bu_rev, bu_codcena, bu_riga"

    <Fact>
    Public Sub AggTotaliBudgetCa2_SubtotaliETotaliDellaRevisione()
        Dim amb As New Ambiente
        amb.Esegui("INSERT INTO tabscbg (tb_codscbg, tb_ordin) VALUES (1, 1), (2, 2)")
        ' riga, order, section, budget type, consumption type, side: 10 and 20 feed the subtotal 30 of
        ' section 1, 40 the total 50 of section 2.
        Schema(amb, "CA1", "10, 1, 1, 'V', 'V', 'D'", "20, 2, 1, 'V', 'V', 'A'", "30, 3, 1, 'S', 'S', 'D'", "40, 1, 2, 'V', 'V', 'D'", "50, 2, 2, 'T', 'T', 'D'")
        Budget(amb, "CA1", 1, "10,11,100,1,40,1", "20,11,30,2,10,1", "30,11,0,0,0,0", "40,11,7,3,5,2", "50,11,0,0,0,0",
                              "10,12,8,1,0,0", "30,12,0,0,0,0", "40,12,0,0,0,0", "50,12,0,0,0,0")
        ' Another revision of the same budget keeps its own totals.
        Budget(amb, "CA1", 2, "10,11,5,5,5,5", "30,11,999,9,99,9")

        Assert.True(amb.oLB.AggTotaliBudgetCa2("PROVA", "E", 1, 2026, 1, 0, "CA1", ""))

        ' Credit (A) detail rows count negative, quantities unsigned; one sum per cost centre.
        Assert.Equal("1 10 11 100 1 40 1; 1 20 11 30 2 10 1; 1 30 11 70 3 30 2; 1 40 11 7 3 5 2; 1 50 11 7 3 5 2; " &
                     "1 10 12 8 1 0 0; 1 30 12 8 1 0 0; 1 40 12 0 0 0 0; 1 50 12 0 0 0 0; " &
                     "2 10 11 5 5 5 5; 2 30 11 999 9 99 9", Righe(amb, SelBudget))
    End Sub

    <Fact>
    Public Sub AggTotaliBudgetCa2_SegnoFiltroETotaleDopoSubtotale()
        Dim amb As New Ambiente
        amb.Esegui("INSERT INTO tabscbg (tb_codscbg, tb_ordin) VALUES (1, 1)")
        ' 20 is a credit subtotal for the budget but a detail for consumption; 30 is a total right
        ' after a subtotal.
        Schema(amb, "CA2", "10, 1, 1, 'V', 'V', 'D'", "20, 2, 1, 'S', 'V', 'A'", "30, 3, 1, 'T', 'T', 'D'")
        Budget(amb, "CA2", 1, "10,11,50,2,6,1", "20,11,0,0,4,1", "30,11,111,1,0,0", "10,12,60,1,0,0", "20,12,5,5,5,5", "30,12,0,0,0,0")

        ' The filter of a type E budget is a cost centre: centre 12 is left as it was.
        Assert.True(amb.oLB.AggTotaliBudgetCa2("PROVA", "E", 1, 2026, 1, 0, "CA2", "11"))

        ' The credit subtotal stores its sum negated (-50); the total right after it has no detail
        ' rows of its own and keeps 111 for the budget, while its consumption sums 6 - 4.
        Assert.Equal("1 10 11 50 2 6 1; 1 20 11 -50 2 4 1; 1 30 11 111 1 2 2; 1 10 12 60 1 0 0; 1 20 12 5 5 5 5; 1 30 12 0 0 0 0", Righe(amb, SelBudget))
    End Sub

    <Fact>
    Public Sub CercaContrda_ProgrammiETipiDocumento()
        Dim amb As New Ambiente
        amb.Esegui("INSERT INTO artico (codditt, ar_codart, ar_sotgru) VALUES ('PROVA', 'ART1', 0), ('PROVA', 'ART2', 5)")
        ' Item rules (two windows hold 15/03), a generic rule of subgroup 5, a BSDBAVLA rule of centre 3.
        amb.Esegui("INSERT INTO contrda (codditt, cd_codart, cd_conto, cd_codsgme, cd_codcent, cd_fase, cd_codcaum, cd_dtinval, cd_dtfival, cd_codtcon, cd_codpcam, cd_codclaq, cd_codlivq) VALUES ('PROVA', 'ART1', 100, 0, 0, 0, 10, '2026-01-01 00:00:00', '2026-06-30 00:00:00', 1, 2, 3, 4), " &
                   "('PROVA', 'ART1', 100, 0, 0, 0, 10, '2026-03-01 00:00:00', '2026-12-31 00:00:00', 5, 6, 7, 8), " &
                   "('PROVA', ' ', 100, 5, 0, 0, 10, '2026-01-01 00:00:00', '2026-12-31 00:00:00', 9, 9, 9, 9), " &
                   "('PROVA', 'ART1', 100, 0, 3, 0, 0, '2026-01-01 00:00:00', '2026-12-31 00:00:00', 11, 12, 13, 14)")
        Dim Cerca = Function(strProg As String, strTipork As String, strCodart As String, nCent As Integer, nCaum As Integer, strData As String, bCollaudi As Boolean) As String
                        Dim c() As Integer = {-1, -1, -1, -1}
                        Dim b As Boolean = amb.oLB.CercaContrda("PROVA", strProg, strTipork, 0, 100, nCent, strCodart, nCaum, 0, strData, bCollaudi, c(0), c(1), c(2), c(3), Nothing)
                        Return b & " " & String.Join(" ", c)
                    End Function
        ' The item's own rule with the latest start wins; without one, the generic rule of its subgroup.
        Assert.Equal("True 5 6 7 8", Cerca("BSVEBOLL", "T", "ART1", 0, 10, "15/03/2026", False))
        Assert.Equal("True 1 2 3 4", Cerca("BSVEBOLL", "T", "ART1", 0, 10, "15/02/2026", False))
        Assert.Equal("True 9 9 9 9", Cerca("BSVEBOLL", "M", "ART2", 0, 10, "15/03/2026", False))
        Assert.Equal("False -1 -1 -1 -1", Cerca("BSVEBOLL", "L", "ART2", 0, 11, "15/03/2026", False))
        Assert.Equal("False -1 -1 -1 -1", Cerca("BSVEBOLL", "Z", "ART1", 0, 10, "15/03/2027", False))
        ' Issued documents (A, B) only when tests on issued documents are on; other types never.
        Assert.Equal("False -1 -1 -1 -1", Cerca("BSVEBOLL", "B", "ART1", 0, 10, "15/03/2026", False))
        Assert.Equal("True 5 6 7 8", Cerca("BSVEBOLL", "A", "ART1", 0, 10, "15/03/2026", True))
        Assert.Equal("False -1 -1 -1 -1", Cerca("BSVEBOLL", "C", "ART1", 0, 10, "15/03/2026", True))
        ' BSDBAVLA matches the centre and only rules with no causal.
        Assert.Equal("True 11 12 13 14", Cerca("BSDBAVLA", "T", "ART1", 3, 10, "15/03/2026", False))
        Assert.Equal("False -1 -1 -1 -1", Cerca("BSDBAVLA", "T", "ART1", 0, 10, "15/03/2026", False))
        ' A program it does not handle: True, codes untouched.
        Assert.Equal("True -1 -1 -1 -1", Cerca("BSVEFATT", "T", "ART1", 0, 10, "15/03/2026", False))
    End Sub

    Private Const ColPes As String = "codditt, pes_commeca, pes_esecid, pes_taskid, pes_qtaesec, pes_tipork, pes_paprogr, pes_segno, pes_data, pes_elabor"

    <Fact>
    Public Sub Caricattproesebappo_EsecuzioniDelTaskODelGruppo()
        Dim amb As New Ambiente
        amb.Esegui("INSERT INTO tasks (codditt, tsk_commeca, tsk_taskid, tsk_uidpadre, tsk_prevgrup) VALUES " &
                   "('PROVA', 1, 10, 100, 'N'), ('PROVA', 1, 11, 100, 'S'), ('PROVA', 1, 12, 100, 'S'), ('PROVA', 1, 13, 200, 'S')")
        amb.Esegui("INSERT INTO proeseb (" & ColPes & ") VALUES ('PROVA', 1, 1, 10, 2, 'P', 0, 1, '2026-03-15 00:00:00', 'N'), " &
                   "('PROVA', 1, 2, 11, 3, 'O', 0, -1, '2026-03-15 00:00:00', 'N'), ('PROVA', 1, 3, 12, 4, 'P', 0, 1, '2026-03-15 00:00:00', 'N'), " &
                   "('PROVA', 1, 4, 13, 5, 'P', 0, 1, '2026-03-15 00:00:00', 'N'), ('PROVA', 2, 5, 10, 6, 'P', 0, 1, '2026-03-15 00:00:00', 'N')")
        Const SelTt As String = "SELECT instid, pes_commeca, pes_esecid, pes_taskid, pes_qtaesec, pes_tipork, pes_segno FROM ttproesec ORDER BY instid, pes_esecid"

        ' A task outside a group (tsk_prevgrup N) brings its own executions only.
        Assert.True(amb.oLB.Caricattproesebappo("PROVA", 7, 1, 10, Nothing))
        Assert.Equal("7 1 1 10 2 P 1", Righe(amb, SelTt))
        ' A task of a group brings those of every task under the same parent, once each, however often called.
        Assert.True(amb.oLB.Caricattproesebappo("PROVA", 7, 1, 11, Nothing))
        Assert.True(amb.oLB.Caricattproesebappo("PROVA", 7, 1, 12, Nothing))
        Assert.Equal("7 1 1 10 2 P 1; 7 1 2 11 3 O -1; 7 1 3 12 4 P 1", Righe(amb, SelTt))
        ' No such task: False, nothing copied.
        Assert.False(amb.oLB.Caricattproesebappo("PROVA", 8, 1, 99, Nothing))
        Assert.Equal("0", Righe(amb, "SELECT count(*) FROM ttproesec WHERE instid = 8"))
    End Sub

    <Fact>
    Public Sub TrovaEsecIdDaPriana_UltimaEsecuzioneDellaRegistrazione()
        Dim amb As New Ambiente
        amb.Esegui("INSERT INTO proeseb (" & ColPes & ") VALUES ('PROVA', 1, 4, 10, 1, 'P', 100, 1, null, 'N'), ('PROVA', 2, 9, 10, 1, 'P', 100, 1, null, 'N'), " &
                   "('PROVA', 1, 7, 10, 1, 'P', 100, 1, null, 'N'), ('PROVA', 1, 12, 10, 1, 'O', 100, 1, null, 'N'), ('PROVA', 1, 15, 10, 1, 'P', 101, 1, null, 'N')")
        amb.Esegui("INSERT INTO ttproesec (instid, " & ColPes & ") VALUES (7, 'PROVA', 1, 3, 10, 1, 'P', 100, 1, null, 'N'), (8, 'PROVA', 1, 6, 10, 1, 'P', 100, 1, null, 'N')")
        ' Only type P executions of the entry count; 0 for project or instance means any.
        Assert.Equal(9, amb.oLB.TrovaEsecIdDaPriana("PROVA", "PROESEB", 0, 0, 100))
        Assert.Equal(7, amb.oLB.TrovaEsecIdDaPriana("PROVA", "PROESEB", 0, 1, 100))
        Assert.Equal(3, amb.oLB.TrovaEsecIdDaPriana("PROVA", "TTPROESEC", 7, 1, 100))
        Assert.Equal(6, amb.oLB.TrovaEsecIdDaPriana("PROVA", "TTPROESEC", 0, 0, 100))
        Assert.Equal(0, amb.oLB.TrovaEsecIdDaPriana("PROVA", "PROESEB", 0, 2, 101))
        Assert.Throws(Of SOLNONEXException)(Function() amb.oLB.TrovaEsecIdDaPriana("PROVA", "NESSUNA", 0, 0, 100))
    End Sub

End Class
