''' <summary>Currency, VAT, accounts and registry.</summary>
Public Class TestValuteIvaContiEAnagrafiche

    ''' <summary>
    ''' Returns the first column of the first row, reading the company database unless tipoDb says
    ''' otherwise; an empty result makes Rows(0) fail, so callers query only values that must exist.
    ''' </summary>
    Private Shared Function Valore(amb As Ambiente, strSql As String, Optional tipoDb As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZI) As Object
        Return amb.Leggi(strSql, tipoDb).Rows(0)(0)
    End Function

    ''' <summary>One company-independent setting (REGDIR and REGPROP in the process database).</summary>
    Private Shared Sub Impostazione(amb As Ambiente, strLiv1 As String, strLiv2 As String, strProp As String, strValore As String)
        ' The directory row goes in before its property row, with liv3 '.' and blank user, company
        ' and document type, so the option applies whatever the context; arguments are pasted into
        ' the SQL text and must not contain single quotes.
        amb.Esegui("INSERT INTO regdir (rd_liv1, rd_liv2, rd_liv3, rd_diput, rd_dipaz, rd_diptdoc) VALUES ('" & strLiv1 & "', '" & strLiv2 & "', '.', 'N', 'N', 'N')", CLE__APP.DBTIPO.DBPRC)
        amb.Esegui("INSERT INTO regprop (rp_liv1, rp_liv2, rp_liv3, rp_idut, rp_idaz, rp_idtdoc, rp_nomprop, rp_valprop) VALUES ('" & strLiv1 & "', '" & strLiv2 & "', '.', ' ', ' ', ' ', '" & strProp & "', '" & strValore & "')", CLE__APP.DBTIPO.DBPRC)
    End Sub

    ''' <summary>
    ''' Four currencies: 1 is non-EU with daily rates, divides and keeps 3 decimals; 2 is non-EU
    ''' with monthly rates, multiplies and keeps 0; 3 is EU with fixed euro rate 0.25 and 2
    ''' decimals; 4 is EU with a zero fixed rate, used to reach the cancel paths.
    ''' </summary>
    Private Shared Sub Valute(amb As Ambiente)
        amb.Esegui("INSERT INTO tabvalu (tb_codvalu, tb_ue, tb_cambmens, tb_cambeuro, tb_moltdiv, tb_perqtav, tb_ndec) VALUES " &
                   "(1, 'N', 'N', 0, 'D', 1, 3), (2, 'N', 'S', 0, 'M', 1, 0), (3, 'S', 'N', 0.25, 'D', 1, 2), (4, 'S', 'N', 0, 'D', 1, 2)")
    End Sub

    <Fact>
    Public Sub CambioDelGiornoEMensile()
        Dim amb As New Ambiente
        Valute(amb)
        ' The first write for a day stores the rate cut to about six significant digits: 1.0876543
        ' is read back as 1.08765.
        amb.oLB.AggiornaCambio(1, "2026-03-16", 1.0876543D, False)
        Assert.Equal(1.08765D, amb.oLB.CercaCambioDiOggi(1, "2026-03-16"))
        ' With the last argument False an existing rate for the same day is kept, so 1.2 is
        ' ignored.
        amb.oLB.AggiornaCambio(1, "2026-03-16", 1.2D, False)
        Assert.Equal(1.08765D, amb.oLB.CercaCambioDiOggi(1, "2026-03-16"))
        ' Passing True overwrites the day's rate.
        amb.oLB.AggiornaCambio(1, "2026-03-16", 1.2D, True)
        Assert.Equal(1.2D, amb.oLB.CercaCambioDiOggi(1, "2026-03-16"))
        ' A daily rate counts on its own date only.
        Assert.Equal(0D, amb.oLB.CercaCambioDiOggi(1, "2026-03-17"))
        ' A monthly rate is stored on the first of the month; the newest from the first up to the date wins.
        amb.oLB.AggiornaCambio(2, "2026-03-20", 150.123456D, False)
        ' Currency 2 has monthly rates, so the write on the 20th is stored on the 1st.
        Assert.Equal(New Date(2026, 3, 1), CDate(Valore(amb, "SELECT wx_dtvalid FROM cambi WHERE wx_codvalu = 2")))
        ' Rows written directly: one on the 10th of the month and one on the 27th of the month
        ' before, to check which row a lookup chooses.
        amb.Esegui("INSERT INTO cambi (wx_codvalu, wx_dtvalid, wx_cambio) VALUES (2, '2026-03-10 00:00:00', 160.5), (2, '2026-02-27 00:00:00', 170)")
        ' On the 9th only the row of the 1st lies between the 1st and the date; 150.123456 comes
        ' back as 150.123, six significant digits.
        Assert.Equal(150.123D, amb.oLB.CercaCambioDiOggi(2, "2026-03-09"))
        ' On the 25th both the 1st and the 10th qualify and the later one, 160.5, wins.
        Assert.Equal(160.5D, amb.oLB.CercaCambioDiOggi(2, "2026-03-25"))
        ' In the next month nothing is dated between its 1st and the date, and earlier months do
        ' not carry over, so the result is 0.
        Assert.Equal(0D, amb.oLB.CercaCambioDiOggi(2, "2026-04-05"))
        ' The row on the 27th is found although it is not on a 1st, because the search covers the
        ' whole span from the month's first day to the date.
        Assert.Equal(170D, amb.oLB.CercaCambioDiOggi(2, "2026-02-28"))
        ' Smaller rates keep more decimals: about six significant digits.
        amb.oLB.AggiornaCambio(1, "2026-03-18", 0.000456789123D, False)
        ' 0.000456789123 keeps nine decimals, 0.000456789, still six significant digits.
        Assert.Equal(0.000456789D, amb.oLB.CercaCambioDiOggi(1, "2026-03-18"))
        ' One row from AggiornaCambio plus the two inserted directly; the ignored and monthly
        ' writes added none.
        Assert.Equal(3L, CLng(Valore(amb, "SELECT COUNT(*) FROM cambi WHERE wx_codvalu = 2")))
    End Sub

    <Fact>
    Public Sub AliquotaCalcoloEScorporoIva()
        Dim amb As New Ambiente
        ' Each VAT code has the same number as its rate.
        amb.Esegui("INSERT INTO tabciva (tb_codciva, tb_aliq) VALUES (22, 22), (10, 10)")
        Assert.Equal(22D, amb.oLB.AliquotaIva(22))
        Assert.Equal(10D, amb.oLB.AliquotaIva(10))
        ' Rounding type "M" with 2 decimals rounds to nearest; otherwise it rounds up.
        Assert.Equal(2.2D, amb.oLB.CalcolaIva(10.01D, 22))
        ' With 3 decimals the rounding is upward: 10.0101 × 10% = 1.00101 becomes 1.002.
        Assert.Equal(1.002D, amb.oLB.CalcolaIva(10.0101D, 10, 3))
        ' Rounding type "E" rounds upward even at 2 decimals, so the same 2.2022 now gives 2.21.
        amb.oApp.oGvar.strTipoArrotondamentoIvaEuro = "E"
        Assert.Equal(2.21D, amb.oLB.CalcolaIva(10.01D, 22))
        ' Exact results are unchanged, and a negative amount gives the mirrored tax with no
        ' rounding step.
        Assert.Equal(22D, amb.oLB.CalcolaIva(100D, 22))
        Assert.Equal(-22D, amb.oLB.CalcolaIva(-100D, 22))
        Assert.Equal(0D, amb.oLB.CalcolaIva(0D, 22))
        Dim dImponibile, dImposta As Decimal
        ' Scorporo splits a gross amount into taxable and tax through its ByRef outputs: 122 at
        ' 22% gives 100 and 22.
        amb.oLB.Scorporo(122D, 22, dImponibile, dImposta)
        Assert.Equal({100D, 22D}, {dImponibile, dImposta})
        amb.oLB.Scorporo(100.004D, 22, dImponibile, dImposta)
        ' 100.004 / 1.22 ≈ 81.9705, and the two parts returned total 100.00, the gross at 2
        ' decimals.
        Assert.Equal({81.97D, 18.03D}, {dImponibile, dImposta})
        ' At 3 decimals the parts 100.005 and 10.001 total 110.006, the gross kept at three
        ' decimals.
        amb.oLB.Scorporo(110.0064D, 10, dImponibile, dImposta, 3)
        Assert.Equal({100.005D, 10.001D}, {dImponibile, dImposta})
    End Sub

    <Fact>
    Public Sub ConversioniEuroValuta()
        Dim amb As New Ambiente
        Valute(amb)
        Dim dOggi As Date = Today, bCancel As Boolean
        ' Euro to currency: "D" divides by the rate passed, any other flag multiplies; EU currencies use tb_cambeuro.
        Assert.Equal(90.91D, amb.oLB.ConvImpValuta("PROVA", False, 100D, 1, dOggi, 1.1D))
        ' With True the same division keeps five decimals.
        Assert.Equal(90.90909D, amb.oLB.ConvImpValuta("PROVA", True, 100D, 1, dOggi, 1.1D))
        ' Currency 2 multiplies: 100 × 1.1 = 110.
        Assert.Equal(110D, amb.oLB.ConvImpValuta("PROVA", False, 100D, 2, dOggi, 1.1D))
        ' For EU currency 3 the passed rate 9 is ignored and tb_cambeuro 0.25 is used: 100 / 0.25
        ' = 400.
        Assert.Equal(400D, amb.oLB.ConvImpValuta("PROVA", False, 100D, 3, dOggi, 9D))
        ' Currency code 0 returns the amount untouched, four decimals included.
        Assert.Equal(123.4567D, amb.oLB.ConvImpValuta("PROVA", False, 123.4567D, 0, dOggi, 9D))
        ' A zero rate yields 0 rather than a division error.
        Assert.Equal(0D, amb.oLB.ConvImpValuta("PROVA", False, 100D, 1, dOggi, 0D))
        ' Currency 4 has a zero fixed euro rate, so the result is 0 and the optional bCancel is
        ' set.
        Assert.Equal(0D, amb.oLB.ConvImpValuta("PROVA", False, 100D, 4, dOggi, 1D, bCancel))
        Assert.True(bCancel)
        ' Currency to euro: the reverse direction; the rate used comes back, a bad fixed rate sets bCancel.
        Dim dCambio As Decimal = 1.1D
        ' Reverse of the division: 90.91 × 1.1 = 100.001, returned as 100.
        Assert.Equal(100D, amb.oLB.ConvImpEur(False, 90.91D, 1, dOggi, dCambio, bCancel))
        ' For a non-EU currency dCambio comes back as passed.
        Assert.Equal(1.1D, dCambio)
        ' Currency 2 reverses its multiplication: 110 / 1.1 = 100.
        Assert.Equal(100D, amb.oLB.ConvImpEur(False, 110D, 2, dOggi, dCambio, bCancel))
        dCambio = 9D
        ' The passed 9 is replaced by the fixed rate: 400 × 0.25 = 100, and dCambio now holds
        ' 0.25.
        Assert.Equal(100D, amb.oLB.ConvImpEur(False, 400D, 3, dOggi, dCambio, bCancel))
        Assert.Equal(0.25D, dCambio)
        Assert.False(bCancel)
        ' With currency 4 the zero fixed rate gives a result of 0, sets bCancel and is written
        ' back into dCambio.
        Assert.Equal(0D, amb.oLB.ConvImpEur(False, 400D, 4, dOggi, dCambio, bCancel))
        Assert.True(bCancel)
        Assert.Equal(0D, dCambio)
        ' Code 0 with True returns the amount with its three decimals; bCancel is optional here.
        Assert.Equal(55.555D, amb.oLB.ConvImpEur(True, 55.555D, 0, dOggi, dCambio))
    End Sub

    <Fact>
    Public Sub DecimaliDellaValuta()
        Dim amb As New Ambiente
        Valute(amb)
        ' Without NdecDaTabvalu, codes 0, 99 and 1 give 2 decimals and code 100 gives 0, whatever
        ' tabvalu holds.
        Assert.Equal({2, 2, 0, 2}, {amb.oLB.TrovaNdec(0), amb.oLB.TrovaNdec(99), amb.oLB.TrovaNdec(100), amb.oLB.TrovaNdec(1)})
        amb.oApp.NdecDaTabvalu = True
        ' With the flag, tb_ndec is read for codes 1 to 3, while code 100, absent from tabvalu,
        ' still gives 0.
        Assert.Equal({3, 0, 2, 0}, {amb.oLB.TrovaNdec(1), amb.oLB.TrovaNdec(2), amb.oLB.TrovaNdec(3), amb.oLB.TrovaNdec(100)})
    End Sub

    <Fact>
    Public Sub EmailUtenteInterno()
        Dim amb As New Ambiente
        ' An internal row and an external row in company PROVA, plus an internal row in company
        ' ALTRA under the same operator code.
        amb.Esegui("INSERT INTO organig (codditt, og_tipork, og_coperat, og_email) VALUES ('PROVA', 'I', 'mario', 'mario@prova.it'), " &
                   "('PROVA', 'E', 'luigi', 'luigi@fuori.it'), ('ALTRA', 'I', 'mario', 'mario@altra.it')")
        ' The operator code is matched without regard to case, and the company picks the row.
        Assert.Equal("mario@prova.it", amb.oLB.GetEmailBusUser("PROVA", "MARIO"))
        Assert.Equal("mario@altra.it", amb.oLB.GetEmailBusUser("ALTRA", "mario"))
        ' Only internal rows (og_tipork 'I') count; the external operator gets an empty string.
        Assert.Equal("", amb.oLB.GetEmailBusUser("PROVA", "luigi"))
    End Sub

    <Fact>
    Public Sub ContoDaPartitaIvaCodiceFiscaleAnagen()
        Dim amb As New Ambiente
        ' Accounts 101 (customer) and 201 (supplier) share VAT number, tax code and entry 7; 301
        ' repeats them in company ALTRA; 102 has its own codes.
        amb.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_pariva, an_codfis, an_codanag) VALUES ('PROVA', 101, 'C', 'IT01', 'CF01', 7), " &
                   "('PROVA', 201, 'F', 'IT01', 'CF01', 7), ('ALTRA', 301, 'C', 'IT01', 'CF01', 7), ('PROVA', 102, 'C', 'IT02', 'CF02', 8)")
        ' The type filter leaves out supplier 201, which has the same VAT number.
        Assert.Equal(101, amb.oLB.TrovaContoCFDaPivaCodfisAnagen("PROVA", "C", "IT01", "", 0))
        ' The general entry code alone is enough, and the type picks the supplier.
        Assert.Equal(201, amb.oLB.TrovaContoCFDaPivaCodfisAnagen("PROVA", "F", "", "", 7))
        ' Tax code "cf02" finds CF02, so the match ignores case, and an empty type filters
        ' nothing.
        Assert.Equal(102, amb.oLB.TrovaContoCFDaPivaCodfisAnagen("PROVA", "", "", "cf02", 0))
        ' With all three identifiers given, the company decides among otherwise equal rows.
        Assert.Equal(301, amb.oLB.TrovaContoCFDaPivaCodfisAnagen("ALTRA", "C", "IT01", "CF01", 7))
        ' VAT number of one record and tax code of another match no single row, so 0 comes back.
        Assert.Equal(0, amb.oLB.TrovaContoCFDaPivaCodfisAnagen("PROVA", "C", "IT01", "CF02", 0))
    End Sub

    <Fact>
    Public Sub ContoDaContropartitaAziendaPianoECache()
        Dim amb As New Ambiente
        ' Both companies use chart PC1, which links them to the chart-level counterparts in
        ' tabcovp.
        amb.Esegui("INSERT INTO tabanaz (codditt, tb_azcodpcon) VALUES ('PROVA', 'PC1'), ('ALTRA', 'PC1')")
        ' Company-level counterparts: code 5 in PROVA, code 6 in ALTRA.
        amb.Esegui("INSERT INTO tabcove (codditt, tb_codcove, tb_concove) VALUES ('PROVA', 5, 1001), ('ALTRA', 6, 3006)")
        ' Chart-level counterparts; code 7 sits under PC2, which no company uses.
        amb.Esegui("INSERT INTO tabcovp (tb_codpcon, tb_codcovp, tb_concove) VALUES ('PC1', 5, 2005), ('PC1', 6, 2006), ('PC2', 7, 2007)")
        ' The same checks run twice: first on the database, then on the shared cache after the
        ' tables are emptied.
        Dim Controlla = Sub()
                            ' A company-level code wins over the chart-level one with the same
                            ' number (1001, not 2005).
                            Assert.Equal(1001, amb.oLB.TrovaContoDaCodcontr("PROVA", 5))
                            ' ALTRA has no company-level code 5, so the lookup falls back to chart
                            ' PC1 and gets 2005.
                            Assert.Equal(2005, amb.oLB.TrovaContoDaCodcontr("ALTRA", 5))
                            Assert.Equal(3006, amb.oLB.TrovaContoDaCodcontr("ALTRA", 6))
                            ' Code 6 is only in PC1's chart for PROVA, giving 2006; when no code
                            ' is found the account passed in (555) comes back, also for code 0.
                            Assert.Equal(2006, amb.oLB.TrovaContoDaContrEConto("PROVA", 6, 555))
                            Assert.Equal(555, amb.oLB.TrovaContoDaContrEConto("PROVA", 7, 555))
                            Assert.Equal(555, amb.oLB.TrovaContoDaContrEConto("PROVA", 0, 555))
                            ' TrovaContoDaCodcontr has no fallback account and returns 0 for an
                            ' unknown code.
                            Assert.Equal(0, amb.oLB.TrovaContoDaCodcontr("PROVA", 10000))
                        End Sub
        Controlla()
        ' With the shared cache on and holding the three tables, the database is not read.
        For Each strTab As String In {"TABCOVE", "TABANAZ", "TABCOVP"}
            ' Each table is loaded into the shared DataSet under its own name before its rows are
            ' deleted, so only the cache still holds them.
            amb.oCldBase.OpenRecordset("SELECT * FROM " & strTab, CLE__APP.DBTIPO.DBAZI, strTab, amb.oApp.DSShared)
            amb.Esegui("DELETE FROM " & strTab)
        Next
        ' Without this flag the second run would read the emptied tables and fail.
        amb.oApp.bDSShared = True
        Controlla()
    End Sub

    <Fact>
    Public Sub NumeroRegistrazionePerDataEPerAnno()
        Dim amb As New Ambiente
        ' The number runs per company and date, starting at 1 and going up on each call.
        Assert.Equal(1, amb.oLB.LegAggRegcDitt("PROVA", "2026-03-15"))
        Assert.Equal(2, amb.oLB.LegAggRegcDitt("PROVA", "2026-03-15"))
        Assert.Equal(1, amb.oLB.LegAggRegcDitt("PROVA", "2026-03-16"))
        Assert.Equal(1, amb.oLB.LegAggRegcDitt("ALTRA", "2026-03-15"))
        Dim dbConn As System.Data.Common.DbConnection = amb.oCldBase.GetConnection(CLE__APP.DBTIPO.DBAZI)
        ' Passing an open connection continues the same counter.
        Assert.Equal(3, amb.oLB.LegAggRegcDitt("PROVA", "2026-03-15", dbConn))
        ' tabregb keeps the last number handed out for that company and date.
        Assert.Equal(3L, CLng(Valore(amb, "SELECT tb_regbnum FROM tabregb WHERE codditt = 'PROVA' AND tb_regbdata = '2026-03-15 00:00:00'")))
        ' With NumerazioneSuAnno the count runs per year, on the row dated 1 January.
        Impostazione(amb, "OPZIONI", ".", "NumerazioneSuAnno", "-1")
        ' In per-year mode a new row dated 1 January starts at 1, apart from the per-day rows.
        Assert.Equal(1, amb.oLB.LegAggRegcDitt("PROVA", "2026-05-20"))
        ' A later date in the same year takes the next number from the 1 January row.
        Assert.Equal(2, amb.oLB.LegAggRegcDitt("PROVA", "2026-11-02", dbConn))
        Assert.Equal(2L, CLng(Valore(amb, "SELECT tb_regbnum FROM tabregb WHERE codditt = 'PROVA' AND tb_regbdata = '2026-01-01 00:00:00'")))
        ' Rows: PROVA on two days, ALTRA on one, and PROVA's yearly row.
        Assert.Equal(4L, CLng(Valore(amb, "SELECT COUNT(*) FROM tabregb")))
    End Sub

    <Fact>
    Public Sub AnagraficaGeneraleEStorico()
        Dim amb As New Ambiente
        ' Entry 7 has two history periods, inserted newest first; entry 8 has one.
        amb.Esegui("INSERT INTO anagen (ag_codanag, ag_descr1) VALUES (7, 'Rossi'), (8, 'Bianchi')")
        amb.Esegui("INSERT INTO anasto (as_codanag, as_datini, as_datfin) VALUES (7, '2023-01-01 00:00:00', '2025-12-31 00:00:00'), " &
                   "(7, '2020-01-01 00:00:00', '2022-12-31 00:00:00'), (8, '2021-01-01 00:00:00', '2021-12-31 00:00:00')")
        Dim dtt As DataTable = Nothing
        ' Date.MinValue reads the current record; dtt is filled by reference, and its TableName
        ' tells which table the row came from.
        Assert.True(amb.oLB.LegAngeDataRkAll(7, Date.MinValue, dtt))
        Assert.Equal({"ANAGEN", "Rossi"}, {dtt.TableName, dtt.Rows(0)("ag_descr1").ToString})
        ' A date inside a history period returns that period's ANASTO row.
        Assert.True(amb.oLB.LegAngeDataRkAll(7, New Date(2024, 6, 1), dtt))
        Assert.Equal("ANASTO", dtt.TableName)
        Assert.Equal(2023, CDate(dtt.Rows(0)("as_datini")).Year)
        ' With no period covering the date, the earliest history row is returned.
        Assert.True(amb.oLB.LegAngeDataRkAll(7, New Date(2030, 1, 1), dtt))
        Assert.Equal(2020, CDate(dtt.Rows(0)("as_datini")).Year)
        ' An entry with neither current record nor history gives False, with or without a date.
        Assert.False(amb.oLB.LegAngeDataRkAll(9, New Date(2024, 6, 1), dtt))
        Assert.False(amb.oLB.LegAngeDataRkAll(9, Date.MinValue, dtt))
    End Sub

    <Fact>
    Public Sub IdIstanzaAziendaEProcessoConGiro()
        Dim amb As New Ambiente
        ' A new installation's work tables start from 0.
        Assert.Equal(1, amb.oLB.GetTblInstId("TTKEYS", False))
        Assert.Equal(2, amb.oLB.GetTblInstId("ttkeys", False))
        ' Counter set to 41, with rows already present under the next id 42 and under 7 and 1.
        amb.Esegui("UPDATE ordertbl SET ot_instid = 41 WHERE ot_nometab = 'ttanconf'")
        amb.Esegui("INSERT INTO ttanconf (instid, codditt, an_conto) VALUES (42, 'PROVA', 1), (42, 'PROVA', 2), (7, 'PROVA', 3), (1, 'PROVA', 4)")
        ' Handing out 42 deletes the rows left under 42, leaving those of accounts 3 and 4.
        Assert.Equal(42, amb.oLB.GetTblInstId("TTANCONF", False))
        Assert.Equal("7,1", String.Join(",", amb.Leggi("SELECT instid FROM ttanconf ORDER BY an_conto").Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString)))
        ' The counter row now holds the id just handed out.
        Assert.Equal(42L, CLng(Valore(amb, "SELECT ot_instid FROM ordertbl WHERE ot_nometab = 'TTANCONF'")))
        ' After 1,000,000 the id wraps to 1, and the rows left under it are deleted.
        amb.Esegui("UPDATE ordertbl SET ot_instid = 1000000 WHERE ot_nometab = 'ttanconf'")
        ' The counter goes past 1,000,000 and wraps to 1; with a connection passed, the rows under
        ' 1 are cleared and only the row under 7 stays.
        Assert.Equal(1, amb.oLB.GetTblInstId("ttanconf", False, amb.oCldBase.GetConnection(CLE__APP.DBTIPO.DBAZI)))
        Assert.Equal(1L, CLng(Valore(amb, "SELECT COUNT(*) FROM ttanconf")))
        ' Reset deletes the rows of the given id without moving the counter, which stays at 1.
        Assert.True(amb.oLB.ResetTblInstId("TTANCONF", False, 7))
        Assert.Equal(0L, CLng(Valore(amb, "SELECT COUNT(*) FROM ttanconf")))
        Assert.Equal(1L, CLng(Valore(amb, "SELECT ot_instid FROM ordertbl WHERE ot_nometab = 'ttanconf'")))
        ' The process database keeps its own counter.
        amb.Esegui("CREATE TABLE ttprova (instid int, xx_dato varchar(10))", CLE__APP.DBTIPO.DBPRC)
        amb.Esegui("INSERT INTO ordertbl (ot_nometab, ot_perditta, ot_instid) VALUES ('TTPROVA', 'N', 5)", CLE__APP.DBTIPO.DBPRC)
        amb.Esegui("INSERT INTO ttprova (instid, xx_dato) VALUES (6, 'a'), (3, 'b'), (3, 'c')", CLE__APP.DBTIPO.DBPRC)
        ' True selects the process database: id 6 is handed out and its row removed, leaving two
        ' rows under 3.
        Assert.Equal(6, amb.oLB.GetTblInstId("TTPROVA", True))
        Assert.Equal(2L, CLng(Valore(amb, "SELECT COUNT(*) FROM ttprova", CLE__APP.DBTIPO.DBPRC)))
        Assert.True(amb.oLB.ResetTblInstId("TTPROVA", True, 3))
        Assert.Equal(0L, CLng(Valore(amb, "SELECT COUNT(*) FROM ttprova", CLE__APP.DBTIPO.DBPRC)))
        ' The company database counter is not touched by the process database calls.
        Assert.Equal(1L, CLng(Valore(amb, "SELECT ot_instid FROM ordertbl WHERE ot_nometab = 'ttanconf'")))
    End Sub

    <Fact>
    Public Sub InvalidaLiquidazioniIva()
        Dim amb As New Ambiente
        ' Rows for PROVA in months 4, 5 and 13 of one year and month 1 of the next with activity 0
        ' and tb_prodef 'P', plus one with activity 1, one with tb_prodef 'M' and one in company
        ' ALTRA.
        amb.Esegui("INSERT INTO tablipe (codditt, tb_lipeanno, tb_lipemese, tb_lipecodatti, tb_prodef, tb_darielab) VALUES " &
                   "('PROVA', 2026, 4, 0, 'P', 'N'), ('PROVA', 2026, 5, 0, 'P', 'N'), ('PROVA', 2026, 13, 0, 'P', 'N'), ('PROVA', 2027, 1, 0, 'P', 'N'), " &
                   "('PROVA', 2026, 6, 1, 'P', 'N'), ('PROVA', 2026, 7, 0, 'M', 'N'), ('ALTRA', 2026, 6, 0, 'P', 'N')")
        ' From a date in month 5, only month 5 and month 1 of the next year are flagged; months 4
        ' and 13, the activity 1 row, the 'M' row and the other company stay unflagged.
        Assert.True(amb.oLB.InvalidaLiqIVA("PROVA", "2026-05-10"))
        Dim dtt As DataTable = amb.Leggi("SELECT codditt, tb_lipeanno, tb_lipemese FROM tablipe WHERE tb_darielab = 'S' ORDER BY tb_lipeanno, tb_lipemese")
        Assert.Equal("PROVA 2026 5|PROVA 2027 1", String.Join("|", dtt.Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString & " " & r(1).ToString & " " & r(2).ToString)))
    End Sub

    <Fact>
    Public Sub EsisteBudgetPerTipo()
        Dim amb As New Ambiente
        ' A type 'L' budget for family FAM1 and a type 'E' budget for cost centre 12, both for
        ' account 100 in the same year.
        amb.Esegui("INSERT INTO budget (bu_tipork, bu_escomp, bu_conto, bu_commeca, bu_subcommeca, bu_codcena, bu_codcfam) VALUES " &
                   "('L', 2026, 100, 0, ' ', 0, 'FAM1'), ('E', 2026, 100, 0, ' ', 12, ' ')")
        ' Type 'L' must match account, family and year; another family or year gives False.
        Assert.True(amb.oLB.EsisteBudget("PROVA", "L", 100, 0, "FAM1", 0, "", 2026, True))
        Assert.False(amb.oLB.EsisteBudget("PROVA", "L", 100, 0, "FAM2", 0, "", 2026, True))
        Assert.False(amb.oLB.EsisteBudget("PROVA", "L", 100, 0, "FAM1", 0, "", 2025, True))
        ' Type 'E' matches on the cost centre: 12 is found, 13 is not.
        Assert.True(amb.oLB.EsisteBudget("PROVA", "E", 100, 12, "", 0, "", 2026, True))
        Assert.False(amb.oLB.EsisteBudget("PROVA", "E", 100, 13, "", 0, "", 2026, True))
        ' With the last argument False the result is True although no row matches account 999.
        Assert.True(amb.oLB.EsisteBudget("PROVA", "E", 999, 13, "", 0, "", 2026, False))
        ' Job orders are not checked against the budget: True even with no row for them.
        Assert.True(amb.oLB.EsisteBudget("PROVA", "C", 300, 0, "", 56, "SUB9", 0, True))
    End Sub

    ''' <summary>A chart group, class and master, each coded lConto, and the account on them.</summary>
    Private Shared Sub Conto(amb As Ambiente, lConto As Integer, nSezbil As Integer, strDarave As String, strTipomast As String, nSezbilm As Integer, strCksegno As String)
        ' Group, class and master all use code lConto in chart PC1: the balance section comes from
        ' the group, debit or credit from the class, master type and master section from the
        ' master, and the sign check from the account.
        amb.Esegui("INSERT INTO tabgruc (tb_codpcon, tb_codgruc, tb_sezbil) VALUES ('PC1', " & lConto & ", " & nSezbil & ")")
        amb.Esegui("INSERT INTO tabclas (tb_codpcon, tb_gruclas, tb_codclas, tb_darave) VALUES ('PC1', " & lConto & ", " & lConto & ", '" & strDarave & "')")
        amb.Esegui("INSERT INTO tabmast (tb_codpcon, tb_clasmast, tb_codmast, tb_tipomast, tb_sezbilm) VALUES ('PC1', " & lConto & ", " & lConto & ", '" & strTipomast & "', " & nSezbilm & ")")
        amb.Esegui("INSERT INTO anagra (codditt, an_conto, an_codmast, an_codpcon, an_cksegno) VALUES ('PROVA', " & lConto & ", " & lConto & ", 'PC1', '" & strCksegno & "')")
    End Sub

    <Fact>
    Public Sub TipoContoPerOgniClasse()
        Dim amb As New Ambiente
        ' A chart that is not for professionals, and structure 'N', under which tb_sezbilm is not
        ' used.
        amb.Esegui("INSERT INTO tabpcon (tb_codpcon, tb_pcprof) VALUES ('PC1', 'N')")
        amb.Esegui("INSERT INTO tabanaz (codditt, tb_azcodpcon, tb_struttura) VALUES ('PROVA', 'PC1', 'N')")
        ' Expected letters by account: master types C and F give C and F; section 1 gives A for
        ' debit and Q for credit; section 2 gives K for debit and R for credit; sections 3 and 4
        ' give O and Z.
        Conto(amb, 1, 1, "D", "C", 0, " ") : Conto(amb, 2, 2, "A", "F", 0, " ")
        ' Account 5 is a debit in section 1 but has sign check "2" and gives Q, like a credit.
        Conto(amb, 3, 1, "D", " ", 0, " ") : Conto(amb, 4, 1, "A", " ", 0, " ") : Conto(amb, 5, 1, "D", " ", 0, "2")
        ' Account 8 is a credit in section 2 but has sign check "1" and gives K, like a debit.
        Conto(amb, 6, 2, "D", " ", 0, " ") : Conto(amb, 7, 2, "A", " ", 0, " ") : Conto(amb, 8, 2, "A", " ", 0, "1")
        ' Account 9 has master section 1, ignored under structure 'N', so it gives O for section
        ' 3.
        Conto(amb, 9, 3, "D", " ", 1, " ") : Conto(amb, 10, 4, "D", " ", 0, " ")
        Dim strTipi As String = ""
        For lConto As Integer = 1 To 10
            strTipi &= amb.oLB.RitornaTipoConto(lConto, "PROVA")
        Next
        Assert.Equal("CFAQQKRKOZ", strTipi)
        ' With tb_struttura "B" a non-zero tb_sezbilm replaces the group's section.
        amb.Esegui("UPDATE tabanaz SET tb_struttura = 'B'")
        ' Account 9's master section 1 now counts and gives A; account 10 has master section 0 and
        ' keeps Z.
        Assert.Equal("AZ", amb.oLB.RitornaTipoConto(9, "PROVA") & amb.oLB.RitornaTipoConto(10, "PROVA"))
    End Sub

    <Fact>
    Public Sub DataNellEsercizio()
        Dim amb As New Ambiente
        ' Each company's current fiscal year, used when no year is passed.
        amb.Esegui("INSERT INTO tabanaz (codditt, tb_escomp) VALUES ('PROVA', 2026), ('ALTRA', 2025)")
        ' PROVA's fiscal years run from mid-year to mid-year; ALTRA's runs over the calendar year.
        amb.Esegui("INSERT INTO tabesco (codditt, tb_codesco, tb_dtineser, tb_dtfieser) VALUES ('PROVA', 2026, '2025-07-01 00:00:00', '2026-06-30 00:00:00'), " &
                   "('PROVA', 2025, '2024-07-01 00:00:00', '2025-06-30 00:00:00'), ('ALTRA', 2025, '2025-01-01 00:00:00', '2025-12-31 00:00:00')")
        ' Both bounds are inside the year, while the day after its end is not.
        Assert.True(amb.oLB.DataInEsercizio("PROVA", New Date(2025, 7, 1)))
        Assert.True(amb.oLB.DataInEsercizio("PROVA", New Date(2026, 6, 30)))
        Assert.False(amb.oLB.DataInEsercizio("PROVA", New Date(2026, 7, 1)))
        ' An explicit year checks that year's range instead of the current one.
        Assert.True(amb.oLB.DataInEsercizio("PROVA", New Date(2025, 3, 1), 2025))
        Assert.True(amb.oLB.DataInEsercizio("ALTRA", New Date(2025, 12, 31)))
        Assert.False(amb.oLB.DataInEsercizio("ALTRA", New Date(2024, 12, 31)))
    End Sub

    Private Shared Function Colonna(amb As Ambiente, strSql As String) As String
        ' Joins each row's values with spaces and the rows with "|"; a DBNull prints as an empty
        ' string, so null columns leave blank gaps.
        Return String.Join("|", amb.Leggi(strSql).Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(o) o.ToString))))
    End Function

    <Fact>
    Public Sub AggiornaAnagenPerOrigine()
        Dim amb As New Ambiente
        ' Entry 7 is linked to two accounts in PROVA, one in ALTRA and two companies; entry 8 to
        ' one account and company TERZA.
        amb.Esegui("INSERT INTO anagen (ag_codanag, ag_descr1, ag_indir, ag_citta, ag_email) VALUES (7, 'Rossi Spa', 'Via Nuova 1', 'Milano', 'r@rossi.it'), (8, 'Bianchi', 'Via B', 'Roma', 'b@b.it')")
        amb.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_codanag, an_descr1, an_indir) VALUES ('PROVA', 101, 'C', 7, 'vecchio', 'v'), " &
                   "('PROVA', 201, 'F', 7, 'vecchio', 'v'), ('ALTRA', 101, 'C', 7, 'vecchio', 'v'), ('PROVA', 102, 'C', 8, 'altro', 'v')")
        amb.Esegui("INSERT INTO destgen (dd_codanag, dd_coddest, dd_nomdest, dd_inddest) VALUES (7, 1, 'Magazzino', 'Via A'), (7, 2, 'Ufficio', 'Via B'), (8, 1, 'Sede', 'Via C')")
        amb.Esegui("INSERT INTO destdiv (codditt, dd_conto, dd_coddest, dd_codlead, dd_nomdest, dd_inddest) VALUES ('PROVA', 101, 1, 0, 'vecchia', 'v')")
        amb.Esegui("INSERT INTO tabanaz (codditt, tb_azcodanag, tb_azrags1) VALUES ('PROVA', 7, 'vecchio'), ('ALTRA', 7, 'vecchio'), ('TERZA', 8, 'altro')")
        amb.Esegui("INSERT INTO anazul (codditt, ul_coddest, ul_nomdest) VALUES ('PROVA', 1, 'vecchia')")
        ' From a customer record: every other record of the entry is updated, addresses included.
        Assert.True(amb.oLB.AggiornaAnagen("PROVA", "ANAGRA", 7, 101))
        Assert.Equal("ALTRA 101 Rossi Spa Via Nuova 1 mario|PROVA 101 vecchio v |PROVA 102 altro v |PROVA 201 Rossi Spa Via Nuova 1 mario",
                     Colonna(amb, "SELECT codditt, an_conto, an_descr1, an_indir, an_opnome FROM anagra ORDER BY codditt, an_conto"))
        ' The entry's addresses are copied to every one of its accounts, the starting one
        ' included, replacing PROVA 101's old address.
        Assert.Equal("ALTRA 101 1 Magazzino|ALTRA 101 2 Ufficio|PROVA 101 1 Magazzino|PROVA 101 2 Ufficio|PROVA 201 1 Magazzino|PROVA 201 2 Ufficio",
                     Colonna(amb, "SELECT codditt, dd_conto, dd_coddest, dd_nomdest FROM destdiv ORDER BY codditt, dd_conto, dd_coddest"))
        ' Company records of entry 7 are updated in both companies; TERZA belongs to entry 8.
        Assert.Equal("ALTRA Rossi Spa mario|PROVA Rossi Spa mario|TERZA altro ", Colonna(amb, "SELECT codditt, tb_azrags1, tb_azopnome FROM tabanaz ORDER BY codditt"))
        ' Each company of the entry gets the entry's addresses: PROVA's old row is replaced and
        ' the missing ones are added.
        Assert.Equal("ALTRA 1 Magazzino|ALTRA 2 Ufficio|PROVA 1 Magazzino|PROVA 2 Ufficio", Colonna(amb, "SELECT codditt, ul_coddest, ul_nomdest FROM anazul ORDER BY codditt, ul_coddest"))
        ' From a company record: that company is skipped, every customer record is updated.
        amb.Esegui("UPDATE anagen SET ag_descr1 = 'Rossi 2'")
        ' Starting from company ALTRA, that company keeps its old name while every account of
        ' entry 7 is updated, PROVA 101 included.
        Assert.True(amb.oLB.AggiornaAnagen("ALTRA", "TABANAZ", 7, 0))
        Assert.Equal("Rossi 2|Rossi 2|Rossi 2|altro", Colonna(amb, "SELECT an_descr1 FROM anagra ORDER BY an_codanag, codditt, an_conto"))
        Assert.Equal("ALTRA Rossi Spa|PROVA Rossi 2|TERZA altro", Colonna(amb, "SELECT codditt, tb_azrags1 FROM tabanaz ORDER BY codditt"))
        ' Another origin does nothing; from the entry itself everything is updated, leads too when there are any.
        amb.Esegui("UPDATE anagen SET ag_descr1 = 'Rossi 3'")
        ' An unknown origin still returns True but writes nothing.
        Assert.True(amb.oLB.AggiornaAnagen("PROVA", "ALTRO", 7, 0))
        Assert.Equal(0L, CLng(Valore(amb, "SELECT COUNT(*) FROM anagra WHERE an_descr1 = 'Rossi 3'")))
        amb.Esegui("INSERT INTO leads (codditt, le_codlead, le_conto, le_coddest, le_opinc, le_descr1) VALUES ('PROVA', 50, 101, 0, 3, 'vecchio')")
        ' Starting from the entry, all three accounts, both companies and the lead of account 101
        ' are updated.
        Assert.True(amb.oLB.AggiornaAnagen("PROVA", "ANAGEN", 7, 0))
        Assert.Equal(3L, CLng(Valore(amb, "SELECT COUNT(*) FROM anagra WHERE an_descr1 = 'Rossi 3'")))
        Assert.Equal("ALTRA Rossi 3|PROVA Rossi 3|TERZA altro", Colonna(amb, "SELECT codditt, tb_azrags1 FROM tabanaz ORDER BY codditt"))
        Assert.Equal("Rossi 3", Valore(amb, "SELECT le_descr1 FROM leads WHERE le_codlead = 50").ToString)
    End Sub

    <Fact>
    Public Sub LeadsDaAnagen()
        Dim amb As New Ambiente
        ' Default CRM user for leads created by the procedure.
        Impostazione(amb, "BS--CLIE", "OPZIONI", "UtentePredefinitoCrm", "anna")
        ' Entry 7 has customer 101, supplier 201 and account 301 of type S in PROVA, and customer
        ' 101 in ALTRA.
        amb.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_codanag, an_descr1, an_indir, an_email) VALUES ('PROVA', 101, 'C', 7, 'Rossi', 'Via 1', 'r@r.it'), " &
                   "('PROVA', 201, 'F', 7, 'Rossi forn', 'Via 2', 'f@r.it'), ('PROVA', 301, 'S', 7, 'Rossi sp', 'Via 3', ''), ('ALTRA', 101, 'C', 7, 'Rossi', 'Via 1', '')")
        ' Each PROVA account already has a lead on address 0, with le_opinc 3, 4 and 5.
        amb.Esegui("INSERT INTO leads (codditt, le_codlead, le_conto, le_coddest, le_opinc, le_descr1) VALUES ('PROVA', 50, 101, 0, 3, 'vecchio'), " &
                   "('PROVA', 60, 201, 0, 4, 'vecchio'), ('PROVA', 70, 301, 0, 5, 'vecchio')")
        ' PROVA 101 has two addresses, one with a 40-character second name and one with a null
        ' name; 201, 301 and ALTRA 101 have one each.
        amb.Esegui("INSERT INTO destdiv (codditt, dd_conto, dd_coddest, dd_codlead, dd_nomdest, dd_nomdest2, dd_inddest) VALUES " &
                   "('PROVA', 101, 1, 0, 'Magazzino', '" & New String("x"c, 40) & "', 'Via A'), ('PROVA', 101, 2, 0, NULL, 'U', 'Via B'), ('PROVA', 201, 1, 0, 'Deposito', 'D', 'Via C'), " &
                   "('PROVA', 301, 1, 0, 'Spese', 'S', 'Via D'), ('ALTRA', 101, 1, 0, 'Magazzino', 'M', 'Via A')")
        ' Counter C8 starts at 10, so new lead codes begin at 11.
        amb.Esegui("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog) VALUES ('PROVA', 'C8', ' ', 0, 10)")
        ' Access row already present for code 12, which the procedure is about to hand out.
        amb.Esegui("INSERT INTO acclead (codditt, opcr_codlead, opcr_opnome, opcr_crmmod, opcr_crmvis) VALUES ('PROVA', 12, 'gino', 'N', 'S')")
        amb.Esegui("INSERT INTO anaext (codditt, ax_conto, ax_coddest, ax_codlead, ax_tipork) VALUES ('ALTRA', 0, 0, 99, 'L')")
        Assert.True(amb.oLB.AggiornaLeadsDaAnagen(7))
        ' A lead for each address without one, numbered from counter C8, the account's le_opinc carried over.
        Dim dtt As DataTable = amb.Leggi("SELECT le_conto, le_coddest, le_codlead, dd_codlead, le_opinc FROM leads INNER JOIN destdiv ON leads.codditt = destdiv.codditt " &
                                         "AND le_conto = dd_conto AND le_coddest = dd_coddest ORDER BY le_conto, le_coddest")
        ' Leads are created for both addresses of 101 and the one of 201, but not for 301 or for
        ' company ALTRA.
        Assert.Equal("101 1|101 2|201 1", String.Join("|", dtt.Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString & " " & r(1).ToString)))
        Assert.Equal({11L, 12L, 13L}, dtt.Rows.Cast(Of DataRow)().Select(Function(r) CLng(r("le_codlead"))).OrderBy(Function(n) n).ToArray)
        Assert.True(dtt.Rows.Cast(Of DataRow)().All(Function(r) CLng(r("le_codlead")) = CLng(r("dd_codlead"))))
        ' Each new lead takes le_opinc from its account's address-0 lead: 3 and 3 for 101, 4 for
        ' 201.
        Assert.Equal("3 3 4", String.Join(" ", dtt.Rows.Cast(Of DataRow)().Select(Function(r) r("le_opinc").ToString)))
        ' The counter ends at the last code handed out.
        Assert.Equal(13L, CLng(Valore(amb, "SELECT tb_numprog FROM tabnuma")))
        ' Addresses that got no lead keep dd_codlead 0.
        Assert.Equal("0 0", Colonna(amb, "SELECT dd_codlead FROM destdiv WHERE dd_conto = 301 OR codditt = 'ALTRA'").Replace("|", " "))
        ' New codes 11 and 13 get the default CRM user with both flags 'S'; the existing row for
        ' 12 keeps its values.
        Assert.Equal("11 anna S S|12 gino N S|13 anna S S", Colonna(amb, "SELECT opcr_codlead, opcr_opnome, opcr_crmmod, opcr_crmvis FROM acclead ORDER BY opcr_codlead"))
        ' Each new lead gets a PROVA row of type L carrying the operator; ALTRA's own row is left
        ' alone.
        Assert.Equal("PROVA 11 L mario|PROVA 12 L mario|PROVA 13 L mario", Colonna(amb, "SELECT codditt, ax_codlead, ax_tipork, ax_opnome FROM anaext WHERE codditt = 'PROVA' ORDER BY ax_codlead"))
        ' Leads of customer accounts are refreshed from the account and its addresses; others keep what they had.
        Assert.Equal("101 0 Rossi  Via 1 r@r.it mario|101 1 Magazzino " & New String("x"c, 30) & " Via A  mario|101 2   U Via B  mario|201 0 vecchio    |201 1 Rossi forn    |301 0 vecchio    ",
                     Colonna(amb, "SELECT le_conto, le_coddest, le_descr1, le_descr2, le_indir, le_email, le_opnome FROM leads ORDER BY le_conto, le_coddest"))
        ' The three refreshed rows are account 101's; above, the 40-character second name comes
        ' back cut to 30 and the null name comes back empty, while 201 and 301 keep their data.
        Assert.Equal(3L, CLng(Valore(amb, "SELECT COUNT(*) FROM leads WHERE le_servdtua IS NOT NULL")))
        ' A second run finds no address without a lead.
        Assert.True(amb.oLB.AggiornaLeadsDaAnagen(7))
        ' Three old and three new leads; the second run added none.
        Assert.Equal(6L, CLng(Valore(amb, "SELECT COUNT(*) FROM leads")))
    End Sub

    <Fact>
    Public Sub RiempiTtanconfDalleDitteDelGruppo()
        Dim amb As New Ambiente
        ' PCP is a chart for professionals and PCA is not; this picks the standard chart,
        ' Standard-PR or Standard-AZ.
        amb.Esegui("INSERT INTO tabpcon (tb_codpcon, tb_pcprof) VALUES ('PCP', 'S'), ('PCA', 'N')")
        ' an_funzion links each account to an anagpc standard row, and an_opzgest holds per-field
        ' flags; account 103 has an_funzion 0.
        amb.Esegui("INSERT INTO anagra (codditt, an_conto, an_codpcon, an_funzion, an_opzgest, an_voceirap, an_indiidd, an_azcom, an_stsepro) VALUES " &
                   "('PROVA', 101, 'PCA', 900, 'NSNNNS', 1, 'A', 'A', 'A'), ('PROVA', 102, 'PCA', 900, 'NNNNNN', 2, 'A', 'A', 'A'), " &
                   "('ALTRA', 101, 'PCP', 901, 'NSSSSS', 3, 'A', 'A', 'A'), ('TERZA', 101, 'PCA', 900, 'SSSSSS', 4, 'A', 'A', 'A'), ('PROVA', 103, 'PCA', 0, 'SSSSSS', 5, 'A', 'A', 'A')")
        amb.Esegui("INSERT INTO anagpc (pc_conto, pc_codpcon, pc_voceirap, pc_indiidd, pc_azcom, pc_stsepro) VALUES (900, 'Standard-AZ', 77, 'Z', 'Z', 'Z'), " &
                   "(901, 'Standard-PR', 88, 'P', 'P', 'P'), (901, 'Standard-AZ', 99, 'Q', 'Q', 'Q')")
        ' Old rows under id 5 must be replaced, and the row under id 6 must survive.
        amb.Esegui("INSERT INTO ttanconf (instid, codditt, an_conto) VALUES (5, 'PROVA', 999), (6, 'PROVA', 998)")
        ' Only PROVA and ALTRA are filled; TERZA is left out.
        Assert.True(amb.oLB.RiempiTtanconf(5, "PROVA, 'ALTRA'"))
        ' ALTRA 101 takes every value from Standard-PR; PROVA 101 takes only two (77 and Z) from
        ' Standard-AZ as its an_opzgest allows; 102 and 103 keep their own values.
        Assert.Equal("ALTRA 101 Standard-PR 88 P P P|PROVA 101 Standard-AZ 77 A Z A|PROVA 102 Standard-AZ 2 A A A|PROVA 103 Standard-AZ 5 A A A",
                     Colonna(amb, "SELECT codditt, an_conto, an_pdcbase, an_voceirap, an_indiidd, an_azcom, an_stsepro FROM ttanconf WHERE instid = 5 ORDER BY codditt, an_conto"))
        ' Rows under other ids are not touched.
        Assert.Equal("998", Colonna(amb, "SELECT an_conto FROM ttanconf WHERE instid = 6"))
    End Sub

    <Fact>
    Public Sub Regole_CodiciSconosciutiEErrori()
        Dim amb As New Ambiente
        Valute(amb)
        ' Decimals now come from tabvalu, so an unknown code shows the default.
        amb.oApp.NdecDaTabvalu = True
        ' Unknown currency: no rate, nothing written, nothing converted, 2 decimals.
        Assert.Equal(0D, amb.oLB.CercaCambioDiOggi(9, "2026-03-16"))
        ' A forced write for an unknown currency and for an EU fixed-rate currency stores nothing.
        amb.oLB.AggiornaCambio(9, "2026-03-16", 1.5D, True)
        amb.oLB.AggiornaCambio(3, "2026-03-16", 1.5D, True)
        Assert.Equal(0L, CLng(Valore(amb, "SELECT COUNT(*) FROM cambi")))
        ' EU fixed-rate currencies have rate 1.
        Assert.Equal(1D, amb.oLB.CercaCambioDiOggi(3, "2026-03-16"))
        Dim dCambio As Decimal = 2D, bCancel As Boolean
        ' An unknown currency converts to 0 both ways, and dCambio is left as passed.
        Assert.Equal(0D, amb.oLB.ConvImpValuta("PROVA", False, 100D, 9, Today, 2D))
        Assert.Equal(0D, amb.oLB.ConvImpEur(False, 100D, 9, Today, dCambio, bCancel))
        Assert.Equal(2D, dCambio)
        ' Code 9 is not in tabvalu, so the default 2 decimals apply.
        Assert.Equal(2, amb.oLB.TrovaNdec(9))
        ' Unknown VAT code: rate 0, no tax, the gross amount is the taxable one.
        Assert.Equal(0D, amb.oLB.AliquotaIva(99))
        Assert.Equal(0D, amb.oLB.CalcolaIva(100D, 99))
        Dim dImponibile, dImposta As Decimal
        amb.oLB.Scorporo(100.004D, 99, dImponibile, dImposta)
        ' With rate 0 the gross amount is returned unrounded and the tax is 0.
        Assert.Equal({100.004D, 0D}, {dImponibile, dImposta})
        ' Errors: no identifier, unknown fiscal year or account, a table without a counter.
        Assert.Contains("Indicare almeno", Assert.Throws(Of NTSException)(Function() amb.oLB.TrovaContoCFDaPivaCodfisAnagen("PROVA", "C", "", "", 0)).Message)
        amb.Esegui("INSERT INTO tabanaz (codditt, tb_escomp) VALUES ('PROVA', 2026)")
        ' The current fiscal year is set but has no tabesco row, and the message names the year.
        Assert.Contains("esercizio contabile numero 2026", Assert.Throws(Of NTSException)(Function() amb.oLB.DataInEsercizio("PROVA", Today)).Message)
        ' Account 5 does not exist yet, so its type cannot be found.
        Assert.Contains("per il conto 5", Assert.Throws(Of NTSException)(Function() amb.oLB.RitornaTipoConto(5, "PROVA")).Message)
        ' A table without an ordertbl counter raises an error naming it.
        Assert.Contains("non è stata trovata la tabella 'TTNESSUNA'", Assert.Throws(Of NTSException)(Function() amb.oLB.GetTblInstId("TTNESSUNA", False)).Message)
        ' A section outside 1 to 4 has no class.
        amb.Esegui("INSERT INTO tabpcon (tb_codpcon, tb_pcprof) VALUES ('PC1', 'N')")
        amb.Esegui("UPDATE tabanaz SET tb_azcodpcon = 'PC1', tb_struttura = 'N'")
        ' Same setup as the class test, but with section 5.
        Conto(amb, 5, 5, "D", " ", 0, " ")
        ' The error is the same one raised for a missing account.
        Assert.Contains("per il conto 5", Assert.Throws(Of NTSException)(Function() amb.oLB.RitornaTipoConto(5, "PROVA")).Message)
    End Sub

End Class
