''' <summary>
''' Tests the document counters: tabnuma per company, type, series and year, and tabnumg with no
''' company, read with LegNuma/LegNumg (next number, nothing written, optionally creating the
''' counter) and written with AggNuma/AggNumg (forward-only when checking, with a message when the
''' number is moved), plus DelNuma, which gives back only the last number and moves paired counters
''' with it. They also test GetSettingBus, which picks a property from regdir/regprop by user,
''' company and document type, along the SQL Server and the other database path, through the
''' BS__GREG cache when shared data is on, and as a whole table of properties; Impostazioni seeds
''' the rows these tests share.
''' </summary>
Public Class TestNumeratoriEImpostazioni

    Private Function Prog(amb As Ambiente, strTipo As String, Optional strDitta As String = "PROVA") As Integer
        ' Rows(0) throws when the counter is missing, so this helper is only used where a row must
        ' exist.
        Return CInt(amb.Leggi("SELECT tb_numprog FROM tabnuma WHERE codditt = '" & strDitta & "' AND tb_numtipo = '" & strTipo & "'").Rows(0)(0))
    End Function

    Private Sub Numeratore(amb As Ambiente, strDitta As String, strTipo As String, lProg As Integer)
        ' Counters are seeded with series " " and year 2026, the values every call below passes.
        amb.Esegui("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog, tb_numprog2, tb_numval, tb_numval2) VALUES ('" & strDitta & "', '" & strTipo & "', ' ', 2026, " & lProg & ", 0, 0, 0)")
    End Sub

    <Fact>
    Public Sub LegAggDelNuma_NumeratoreDellaDitta()
        Dim amb As New Ambiente
        Numeratore(amb, "PROVA", "DV", 41)
        Numeratore(amb, "ALTRA", "DV", 9)
        ' LegNuma returns the stored value plus one (41 gives 42) without writing, as the next
        ' assertion shows AggNuma storing 42.
        Assert.Equal(42, amb.oLB.LegNuma("PROVA", "DV", " ", 2026, False, Nothing))
        Assert.Equal(42, amb.oLB.AggNuma("PROVA", "DV", " ", 2026, 42, True, True, "", Nothing))
        Assert.Equal(42, Prog(amb, "DV"))
        ' The other company's counter with the same type is untouched.
        Assert.Equal(9, Prog(amb, "DV", "ALTRA"))
        ' Only the last number issued is given back.
        Assert.True(amb.oLB.DelNuma("PROVA", "DV", " ", 2026, 40, Nothing))
        Assert.Equal(42, Prog(amb, "DV"))
        ' 42 is the last number issued, so it is given back and the counter drops to 41.
        Assert.True(amb.oLB.DelNuma("PROVA", "DV", " ", 2026, 42, Nothing))
        Assert.Equal(41, Prog(amb, "DV"))
        ' The data layer hands LegNuma and AggNuma on to the same code.
        Assert.Equal(42, amb.oCldBase.LegNuma("PROVA", "DV", " ", 2026, False, Nothing))
        ' With checking off, 45 is written though it skips 42 to 44.
        Assert.Equal(45, amb.oCldBase.AggNuma("PROVA", "DV", " ", 2026, 45, False, False))
        Assert.Equal(45, Prog(amb, "DV"))
    End Sub

    <Fact>
    Public Sub AggNuma_ControllaSoloAvantiEContatoreMancante()
        Dim amb As New Ambiente
        Numeratore(amb, "PROVA", "DV", 50)
        Dim strMsg As String = ""
        ' 48 is not beyond the stored 50, so the next free number 51 is assigned and written, and
        ' the message names it.
        Assert.Equal(51, amb.oLB.AggNuma("PROVA", "DV", " ", 2026, 48, True, True, strMsg, Nothing))
        Assert.Contains("Il nuovo numero assegnato è 51", strMsg)
        Assert.Equal(51, Prog(amb, "DV"))
        ' With the last flag False, 50 is still moved forward to 52 and written, but the message
        ' comes back empty.
        Assert.Equal(52, amb.oLB.AggNuma("PROVA", "DV", " ", 2026, 50, True, False, strMsg, Nothing))
        Assert.Equal("", strMsg)
        ' Without bControlla the number may go back.
        Assert.Equal(30, amb.oLB.AggNuma("PROVA", "DV", " ", 2026, 30, False, True, strMsg, Nothing))
        Assert.Equal(30, Prog(amb, "DV"))
        ' A missing counter: nothing is written, lNewProg comes back with a message.
        Assert.Equal(7, amb.oLB.AggNuma("PROVA", "XX", " ", 2026, 7, True, True, strMsg, Nothing))
        Assert.Contains("mancante", strMsg)
        Assert.Equal(0, amb.Leggi("SELECT * FROM tabnuma WHERE tb_numtipo = 'XX'").Rows.Count)
        Assert.Equal(0, amb.oLB.LegNuma("PROVA", "XX", " ", 2026, False, Nothing))
        ' With bCrea True the counter is created at 0 and 1 is returned, as Prog confirms.
        Assert.Equal(1, amb.oLB.LegNuma("PROVA", "XX", " ", 2026, True, Nothing))
        Assert.Equal(0, Prog(amb, "XX"))
    End Sub

    <Fact>
    Public Sub DelNuma_TConUEHConY()
        Dim amb As New Ambiente
        Numeratore(amb, "PROVA", "T", 5)
        Numeratore(amb, "PROVA", "U", 7)
        Numeratore(amb, "PROVA", "H", 3)
        Numeratore(amb, "PROVA", "Y", 3)
        ' Giving back T 5 also lowers U from 7 to 6, though 7 is not the number given back.
        amb.oLB.DelNuma("PROVA", "T", " ", 2026, 5, Nothing)
        Assert.Equal(4, Prog(amb, "T"))
        Assert.Equal(6, Prog(amb, "U"))
        Assert.Equal(3, Prog(amb, "H"))
        ' H lowers Y with it, while U stays at 6.
        amb.oLB.DelNuma("PROVA", "H", " ", 2026, 3, Nothing)
        Assert.Equal(2, Prog(amb, "H"))
        Assert.Equal(2, Prog(amb, "Y"))
        Assert.Equal(6, Prog(amb, "U"))
    End Sub

    <Fact>
    Public Sub LegAggNumg_NumeratoreGlobale()
        Dim amb As New Ambiente
        amb.Esegui("INSERT INTO tabnumg (tb_numtipog, tb_numserieg, tb_numcodlg, tb_numprogg) VALUES ('AN', ' ', 0, 10)")
        amb.Esegui("INSERT INTO tabnumg (tb_numtipog, tb_numserieg, tb_numcodlg, tb_numprogg) VALUES ('AN', 'B', 0, 90)")
        Dim strMsg As String = ""
        Assert.Equal(11, amb.oLB.LegNumg("AN", " ", 0, False, Nothing))
        Assert.Equal(11, amb.oLB.AggNumg("AN", " ", 0, 11, True, True, strMsg))
        ' Series B is a separate counter: 5 is not beyond 90, so 91 is assigned and named in the
        ' message.
        Assert.Equal(91, amb.oLB.AggNumg("AN", "B", 0, 5, True, True, strMsg))
        Assert.Contains("91", strMsg)
        Assert.Equal(11, CInt(amb.Leggi("SELECT tb_numprogg FROM tabnumg WHERE tb_numserieg = ' '").Rows(0)(0)))
        ' A missing counter gives 0; bCrea creates it.
        Assert.Equal(0, amb.oLB.AggNumg("ZZ", " ", 0, 4, False, False, strMsg))
        Assert.Contains("mancante", strMsg)
        Assert.Equal(1, amb.oLB.LegNumg("ZZ", " ", 0, True, Nothing))
        ' After bCrea the counter exists at 0, so a plain read also gives 1.
        Assert.Equal(1, amb.oLB.LegNumg("ZZ", " ", 0, False, Nothing))
    End Sub

    Private Sub Impostazioni(amb As Ambiente)
        Dim prc As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBPRC
        ' The BSVEBOLL/OPZIONI key depends on user, company and document type; OPZIONI/./. depends
        ' on none, so its property has blank ids.
        amb.Esegui("INSERT INTO regdir (rd_liv1, rd_liv2, rd_liv3, rd_diput, rd_dipaz, rd_diptdoc) VALUES ('BSVEBOLL', 'OPZIONI', '.', 'S', 'S', 'S')", prc)
        amb.Esegui("INSERT INTO regdir (rd_liv1, rd_liv2, rd_liv3, rd_diput, rd_dipaz, rd_diptdoc) VALUES ('OPZIONI', '.', '.', 'N', 'N', 'N')", prc)
        ' Rows differ in one of user, company or document type, so each assertion shows which
        ' dimension picked the value.
        amb.Esegui("INSERT INTO regprop (rp_liv1, rp_liv2, rp_liv3, rp_idut, rp_idaz, rp_idtdoc, rp_nomprop, rp_valprop) VALUES ('BSVEBOLL', 'OPZIONI', '.', 'mario', 'PROVA', 'B', 'Stampa', 'mario-prova-B')", prc)
        amb.Esegui("INSERT INTO regprop (rp_liv1, rp_liv2, rp_liv3, rp_idut, rp_idaz, rp_idtdoc, rp_nomprop, rp_valprop) VALUES ('BSVEBOLL', 'OPZIONI', '.', 'anna', 'PROVA', 'B', 'Stampa', 'anna-prova-B')", prc)
        amb.Esegui("INSERT INTO regprop (rp_liv1, rp_liv2, rp_liv3, rp_idut, rp_idaz, rp_idtdoc, rp_nomprop, rp_valprop) VALUES ('BSVEBOLL', 'OPZIONI', '.', 'mario', 'ALTRA', 'B', 'Stampa', 'mario-altra-B')", prc)
        amb.Esegui("INSERT INTO regprop (rp_liv1, rp_liv2, rp_liv3, rp_idut, rp_idaz, rp_idtdoc, rp_nomprop, rp_valprop) VALUES ('BSVEBOLL', 'OPZIONI', '.', 'mario', 'PROVA', 'A', 'Stampa', 'mario-prova-A')", prc)
        amb.Esegui("INSERT INTO regprop (rp_liv1, rp_liv2, rp_liv3, rp_idut, rp_idaz, rp_idtdoc, rp_nomprop, rp_valprop) VALUES ('BSVEBOLL', 'OPZIONI', '.', 'mario', 'PROVA', 'B', 'Copie', '2')", prc)
        amb.Esegui("INSERT INTO regprop (rp_liv1, rp_liv2, rp_liv3, rp_idut, rp_idaz, rp_idtdoc, rp_nomprop, rp_valprop) VALUES ('OPZIONI', '.', '.', ' ', ' ', ' ', 'AttivaRuoliMultipli', '-1')", prc)
    End Sub

    <Fact>
    Public Sub GetSettingBus_DipendeDaUtenteDittaETipoDocumento()
        Dim amb As New Ambiente
        Impostazioni(amb)
        ' The SQL Server path (the stored procedure) and the join used elsewhere give the same answers.
        For Each strTipo As String In {"SQLServer", "Altro"}
            amb.oApp.DbAp.Tipo = strTipo
            ' Key parts are matched regardless of case, as the lowercase key finds the uppercase
            ' rows.
            Assert.Equal("mario-prova-B", amb.oLB.GetSettingBus("bsveboll", "opzioni", ".", "Stampa", "x", "B", "def"))
            Assert.Equal("mario-prova-A", amb.oLB.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "Stampa", "x", "A", "def"))
            Assert.Equal("mario-altra-B", amb.oLB.GetSettingBusDitt("ALTRA", "BSVEBOLL", "OPZIONI", ".", "Stampa", "x", "B", "def"))
            Assert.Equal("-1", amb.oLB.GetSettingBus("OPZIONI", ".", ".", "AttivaRuoliMultipli", "0", " ", "0"))
            ' Document type C and the missing property both fall back to the default.
            Assert.Equal("def", amb.oLB.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "Stampa", "x", "C", "def"))
            Assert.Equal("def", amb.oLB.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "Manca", "x", "B", "def"))
        Next
        amb.oApp.User.Nome = "anna"
        Assert.Equal("anna-prova-B", amb.oLB.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "Stampa", "x", "B", "def"))
        ' With no settings database type the answer is empty, not the default.
        amb.oApp.DbAp.Tipo = ""
        ' With an empty database type the answer is an empty string, not "def".
        Assert.Equal("", amb.oLB.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "Stampa", "x", "B", "def"))
    End Sub

    <Fact>
    Public Sub GetSettingBus_CacheBS__GREG()
        Dim amb As New Ambiente
        Impostazioni(amb)
        ' The cache table mirrors the settings columns; lookups read it only once bDSShared is
        ' True.
        Dim dtt As DataTable = amb.oApp.DSShared.Tables.Add("BS__GREG")
        For Each strCol As String In {"rp_liv1", "rp_liv2", "rp_liv3", "rp_nomprop", "rd_dipaz", "rp_idaz", "rd_diptdoc", "rp_idtdoc", "rp_valprop"}
            dtt.Columns.Add(strCol, GetType(String))
        Next
        dtt.Rows.Add("BSVEBOLL", "OPZIONI", ".", "Stampa", "S", "ALTRA", "N", " ", "altra")
        dtt.Rows.Add("BSVEBOLL", "OPZIONI", ".", "Stampa", "S", "PROVA", "S", "A", "prova-A")
        ' The row with rd_diptdoc "N" serves any document type, so B gets "cache" while A matches
        ' its own row; the ALTRA row is ignored for PROVA.
        dtt.Rows.Add("BSVEBOLL", "OPZIONI", ".", "Stampa", "S", "PROVA", "N", " ", "cache")
        amb.oApp.bDSShared = True
        Assert.Equal("cache", amb.oLB.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "Stampa", "x", "B", "def"))
        Assert.Equal("prova-A", amb.oLB.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "Stampa", "x", "A", "def"))
        ' A key the cache lacks gives the default, though the database holds it.
        Assert.Equal("def", amb.oLB.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "Copie", "x", "B", "def"))
        ' Keys without OPZIONI are read from the database.
        amb.Esegui("INSERT INTO regdir (rd_liv1, rd_liv2, rd_liv3, rd_diput, rd_dipaz, rd_diptdoc) VALUES ('BSVEBOLL', 'STAMPA', '.', 'N', 'N', 'N')", CLE__APP.DBTIPO.DBPRC)
        amb.Esegui("INSERT INTO regprop (rp_liv1, rp_liv2, rp_liv3, rp_idut, rp_idaz, rp_idtdoc, rp_nomprop, rp_valprop) VALUES ('BSVEBOLL', 'STAMPA', '.', ' ', ' ', ' ', 'Modulo', 'M1')", CLE__APP.DBTIPO.DBPRC)
        ' This key has STAMPA, not OPZIONI, as its second level, and its value M1 is found in the
        ' database with the cache on.
        Assert.Equal("M1", amb.oLB.GetSettingBus("BSVEBOLL", "STAMPA", ".", "Modulo", "x", "B", "def"))
    End Sub

    <Fact>
    Public Sub GetSettingBus_TabellaDelleProprieta()
        Dim amb As New Ambiente
        Impostazioni(amb)
        Dim dtt As DataTable = Nothing
        ' This overload fills a table with the properties of the user, company and document type
        ' B: Copie and Stampa, with Copie first.
        Assert.True(amb.oLB.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "B", dtt))
        Assert.Equal(2, dtt.Rows.Count)
        Assert.Equal("Copie", dtt.Rows(0)("rp_nomprop"))
        Assert.Equal("mario-prova-B", dtt.Rows(1)("rp_valprop"))
        ' No properties for type C: False, with an empty table instead of Nothing.
        Assert.False(amb.oLB.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "C", dtt))
        Assert.Equal(0, dtt.Rows.Count)
    End Sub

End Class
