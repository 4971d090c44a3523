Public Class TestF

    ''' <summary>The rows of a query, one "a b c" per row, joined by "; " (numbers invariant).</summary>
    Private Shared Function Righe(amb As Ambiente, strSql As String) As String
        Return String.Join("; ", amb.Leggi(strSql).Rows.Cast(Of DataRow).Select(
            Function(r) String.Join(" ", r.ItemArray.Select(
                Function(v) Convert.ToString(If(TypeOf v Is Decimal, CObj(CDbl(v)), v), Globalization.CultureInfo.InvariantCulture)))))
    End Function

    ''' <summary>The company tables the analytic postings read: fiscal years, causals, cost codes,
    ''' warehouses, cove codes (40 to 43 are the footer slots, 140 is 40 shifted by 100), accounts.</summary>
    Private Shared Sub Anagrafiche(amb As Ambiente)
        amb.Esegui("INSERT INTO tabesco VALUES ('PROVA', 2026, ' ', '2026-01-01 00:00:00', '2026-12-31 00:00:00'), ('PROVA', 2025, 'N', '2025-01-01 00:00:00', '2025-12-31 00:00:00')")
        amb.Esegui("INSERT INTO tabcaum VALUES (10, 'A', 30, 0), (11, ' ', 30, 0), (12, 'C', 0, 32)")
        amb.Esegui("INSERT INTO tabcaca VALUES (30, 'S', 'N'), (31, 'N', 'N'), (32, 'S', 'S')")
        amb.Esegui("INSERT INTO tabmaga VALUES ('PROVA', 1, 4, ' '), ('PROVA', 2, 5, ' ')")
        amb.Esegui("INSERT INTO tabcove VALUES ('PROVA', 20, 0, 500, 600, 520), ('PROVA', 22, 0, 530, 630, 0), ('PROVA', 40, 0, 700, 800, 0), " &
                   "('PROVA', 41, 0, 703, 803, 0), ('PROVA', 42, 0, 701, 801, 0), ('PROVA', 43, 900, 702, 802, 0), ('PROVA', 140, 0, 710, 810, 0)")
        amb.Esegui("INSERT INTO anagra VALUES ('PROVA', 900, 'S', 0), ('PROVA', 7001, ' ', 100)")
        For Each nConto As Integer In {400, 520, 540, 600, 630, 700, 701, 702, 710, 800, 801, 802, 810}
            amb.Esegui("INSERT INTO anagca VALUES ('PROVA', " & nConto & ", 'H', " & If(nConto = 600, "'N'", "'S'") & ", 'S', 'S', 'S', 'S', 'S', 'S')")
        Next
        amb.Esegui("INSERT INTO tabpeve VALUES (1, 40, 41, 42, 43)")
        amb.Esegui("INSERT INTO tabpeac VALUES (1, 40, 41, 42, 43)")
        amb.Esegui("INSERT INTO tabtpbf VALUES ('PROVA', 3, 31)")
        amb.Esegui("INSERT INTO tabpecx VALUES ('PROVA', 33)")
    End Sub

    Private Shared Sub Testata(amb As Ambiente, strTipork As String, lNumdoc As Integer, nMagimp As Integer, strSpese As String)
        amb.Esegui("INSERT INTO testmag VALUES ('PROVA', '" & strTipork & "', 2026, 'A', " & lNumdoc & ", '2026-03-15 00:00:00', 7001, 7001, " & nMagimp &
                   ", 1, 3, " & strSpese & ", 11, 'FAM', 0, ' ', 0, '2026-03-15 00:00:00')")
    End Sub

    ''' <summary>A movmag row (with its keymag row): riga, causal, cove code, contra account, quantity,
    ''' value, unit, article, phase, and the linked production row (type T riga) or 0.</summary>
    Private Shared Sub Riga(amb As Ambiente, strTipork As String, lNumdoc As Integer, nRiga As Integer, nCausale As Integer, nControp As Integer, nContocontr As Integer,
                            dQuant As Decimal, dValore As Decimal, strUnmis As String, strCodart As String, nFase As Integer, nPrriga As Integer)
        amb.Esegui("INSERT INTO movmag VALUES ('PROVA', '" & strTipork & "', 2026, 'A', " & lNumdoc & ", " & nRiga & ", " & nCausale & ", 1, 0, " & nControp & ", " & nContocontr &
                   ", " & dQuant & ", " & dValore & ", '" & strUnmis & "', 11, 'FAM', 0, ' ', 0, 0, '2026-03-10 00:00:00', '2026-03-14 00:00:00', '" & strCodart & "', " & nFase &
                   ", '2026-03-15 00:00:00', '" & If(nPrriga = 0, " ", "T") & "', 2026, 'A', " & lNumdoc & ", " & nPrriga & ")")
        amb.Esegui("INSERT INTO keymag VALUES ('PROVA', '" & strTipork & "', 2026, 'A', " & lNumdoc & ", " & nRiga & ", " & nCausale & ", 1)")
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
        amb.Esegui("INSERT INTO lavcent VALUES ('PROVA', 'T', 2026, 'A', 7, 1, 1, 22, 540, 80, 20, 0, 0, 1, 2, 15, 'LAV', 0, ' ', 0), " &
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
        amb.Esegui("INSERT INTO regdir VALUES ('BSVEPNFA', 'OPZIONI', '.', 'N', 'N', 'N')", CLE__APP.DBTIPO.DBPRC)
        amb.Esegui("INSERT INTO regprop VALUES ('BSVEPNFA', 'OPZIONI', '.', ' ', ' ', ' ', 'UsaAggContropAnagra', '1')", CLE__APP.DBTIPO.DBPRC)
        amb.Esegui("INSERT INTO dalconf VALUES ('TABCOVE', 'tabcove', 'tb_codcove', ' ', 'N', 'S', 'D', 'tb_')", CLE__APP.DBTIPO.DBPRC)
        amb.oApp.DbAp.dttDalconf = amb.Leggi("SELECT * FROM dalconf", CLE__APP.DBTIPO.DBPRC)
        Testata(amb, "A", 6, 1, "10, 0, 4, 0")
        Assert.True(amb.oLB.ScriviPriana2DaTestmag("PROVA", "A", 2026, "A", 6, "15/03/2026", Nothing, 3, False, False, False))
        Assert.Equal("1 1 710 D 10 0 31; 1 2 810 A -10 0 31; 2 1 701 D 4 0 31; 2 2 801 A -4 0 31", Righe(amb, SelPriana))
        ' The footer lines hold no quantity: 0, as the other steps write it.
        Assert.Equal("4", Righe(amb, "SELECT count(*) FROM priana2 WHERE pa2_quant = 0 AND pa2_quantda = 0 AND pa2_unmis = ' '"))
    End Sub

End Class
