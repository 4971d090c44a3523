Imports System.Data.Common

''' <summary>
''' Checks the data layer's code-table and activity-log helpers, reached through amb.oLB. Each test
''' builds a fresh Ambiente and seeds rows with raw SQL through Esegui. Those rows go to the process
''' database when PRC is passed and to the company database otherwise. Each test then calls the
''' layer and reads the effect back with Leggi. Dichiara and Setting write the configuration rows
''' (dalconf declarations, regprop switches) that the calls under test consult, so they must run
''' before those calls. Colonne, Maga and Righe flatten tables into strings so that a whole result
''' is compared in one assertion.
''' </summary>
Public Class TestTabelleCodiciEActLog

    ''' <summary>
    ''' Passed to Esegui and Leggi to target the process database. Several tests read actlog from
    ''' both databases and expect rows in only one of them, which shows where each log was written.
    ''' </summary>
    Private Const PRC As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBPRC

    ''' <summary>Declares tables in the process database's dalconf and reloads the in-memory copy, as
    ''' the data layer does when it opens the database.</summary>
    Private Shared Sub Dichiara(amb As Ambiente, ParamArray righe() As String)
        For Each strRiga As String In righe
            ' Each argument is an already-quoted VALUES list in the column order above: name,
            ' physical table, key fields, description field, key-type flag, per-company flag,
            ' database letter, prefix. For example, "'TAB', 'TAB', 'tb_cod', 'tb_des', 'N', 'S',
            ' 'D', 'tb_'".
            amb.Esegui("INSERT INTO dalconf (dl_nome, dl_nometab, dl_campichiave, dl_descampo, dl_tipocampichiave, dl_perditta, dl_db, dl_prefisso) VALUES (" & strRiga & ")", PRC)
        Next
        ' Reloaded once after the loop with every dalconf row, so the schema's own declarations
        ' stay alongside the new ones.
        amb.oApp.DbAp.dttDalconf = amb.Leggi("SELECT * FROM dalconf", PRC)
    End Sub

    ''' <summary>The per-company tabcove, declared by the schema, with its rows.</summary>
    Private Shared Function AmbienteTabcove() As Ambiente
        Dim amb As New Ambiente
        ' Two companies' rows, inserted in code order 2, 1, 3. Reads that return 1, 2, 3 for PROVA
        ' only therefore show both the ordering by key and the company filter.
        amb.Esegui("INSERT INTO tabcove (codditt, tb_codcove, tb_descove, tb_concove) VALUES ('PROVA', 2, 'Banca', 102), ('PROVA', 1, 'Cassa', 101), ('PROVA', 3, 'Posta', 103), ('ALTRA', 1, 'Altro', 201)")
        Return amb
    End Function

    ''' <summary>
    ''' Turns the ScriviActlog property on ("-1") or off ("0") for one program under the OPZIONI
    ''' key. Both values are spliced into SQL unquoted, so they must not contain an apostrophe.
    ''' </summary>
    Private Shared Sub Setting(amb As Ambiente, strProg As String, strValore As String)
        amb.Esegui("INSERT INTO regdir (rd_liv1, rd_liv2, rd_liv3, rd_diput, rd_dipaz, rd_diptdoc) VALUES ('" & strProg & "', 'OPZIONI', '.', 'N', 'N', 'N')", PRC)
        amb.Esegui("INSERT INTO regprop (rp_liv1, rp_liv2, rp_liv3, rp_idut, rp_idaz, rp_idtdoc, rp_nomprop, rp_valprop) VALUES ('" & strProg & "', 'OPZIONI', '.', ' ', ' ', ' ', 'ScriviActlog', '" & strValore & "')", PRC)
    End Sub

    Private Shared Function Colonne(dtt As DataTable) As String
        ' Lower-cased so that assertions do not depend on the case the provider returns for column
        ' names.
        Return String.Join(",", dtt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName.ToLower))
    End Function

    Private Shared Function Maga(dtt As DataTable) As DataTable
        ' Projects TABMAGA onto a fixed list and order of columns, so that extra columns and their
        ' position do not affect the comparison. The xx_ columns are the descriptions the read
        ' adds.
        Return dtt.DefaultView.ToTable(False, "codditt", "tb_codmaga", "tb_desmaga", "tb_magass", "tb_magconto", "tb_coddest", "tb_codstab", "xx_magconto", "xx_magass", "xx_coddest", "xx_desstab")
    End Function

    Private Shared Function Righe(dtt As DataTable) As String
        ' Rows are joined by ";" and values by "|". A null value becomes empty through NTSCStr, as
        ' the trailing empty ts value in the TABCOVE assertion shows. For example, rows (1, "a")
        ' and (2, Null) give "1|a;2|".
        Return String.Join(";", dtt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) CLN__STD.NTSCStr(v)))))
    End Function

    ''' <summary>
    ''' Stands in for the script engine once assigned to oScriptE: it records each hook call and
    ''' returns Nothing.
    ''' </summary>
    Private Class Script
        Implements INT__SCRIPT
        Public ReadOnly Chiamate As New List(Of String)
        Public Function Exec(strNome As String, oApp As CLE__APP, oCaller As Object, drRow As DataRow) As Object Implements INT__SCRIPT.Exec
            ' The row state is captured at the moment of the call, which lets a test prove the
            ' hook runs before the changes are accepted.
            Chiamate.Add(strNome & ":" & drRow.RowState.ToString)
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' A False flag reads the company database and True reads the process database. Only the
    ''' structure comes back: the name upper-cased, no rows, and no ts column.
    ''' </summary>
    <Fact>
    Public Sub GetTableStructure_ColonneSenzaRigheNeTs()
        Dim amb As Ambiente = AmbienteTabcove()
        amb.Esegui("INSERT INTO profil (prf_codice, prf_nome) VALUES ('A', 'Uno'), ('B', 'Due')", PRC)
        Dim dtt As DataTable = Nothing
        Assert.True(amb.oLB.GetTableStructure("tabcove", False, dtt))
        Assert.Equal("TABCOVE", dtt.TableName)
        Assert.StartsWith("codditt,tb_codcove,tb_descove,tb_concove,tb_", Colonne(dtt))
        ' A comma is appended so that a ts in last position would still match ",ts,".
        Assert.DoesNotContain(",ts,", Colonne(dtt) & ",")
        Assert.Equal(0, dtt.Rows.Count)
        ' The mixed-case "Profil" still resolves, and the two profil rows inserted earlier do not
        ' appear.
        Assert.True(amb.oLB.GetTableStructure("Profil", True, dtt))
        Assert.Equal("PROFIL", dtt.TableName)
        Assert.Equal("prf_codice,prf_nome", Colonne(dtt))
        Assert.Equal(0, dtt.Rows.Count)
        ' The process table is not in the company database.
        Assert.Throws(Of NTSException)(Function() amb.oLB.GetTableStructure("profil", False, dtt))
    End Sub

    ''' <summary>
    ''' The first argument picks which ordertbl is consulted: True reads the company's copy, False
    ''' reads the process database's rows inserted here. That is why "profil" is per company only
    ''' with False.
    ''' </summary>
    <Fact>
    Public Sub IsPerDittaEIsDbMultiDitta()
        Dim amb As New Ambiente
        amb.Esegui("INSERT INTO ordertbl (ot_nometab, ot_perditta) VALUES ('profil', 'S'), ('abi', 'N')", PRC)
        ' A new installation's ordertbl says which code tables are per company.
        Assert.True(amb.oLB.IsPerDitta(True, "TABCOVE"))
        Assert.False(amb.oLB.IsPerDitta(True, "tabling"))
        Assert.False(amb.oLB.IsPerDitta(True, "profil"))
        Assert.True(amb.oLB.IsPerDitta(False, "profil"))
        Assert.False(amb.oLB.IsPerDitta(False, "abi"))
        ' The company's ordertbl loaded when the database was opened is read first; the table only
        ' for a name that copy lacks.
        amb.Esegui("UPDATE ordertbl SET ot_perditta = 'S' WHERE ot_nometab = 'tabling'")
        amb.Esegui("INSERT INTO ordertbl (ot_nometab, ot_perditta) VALUES ('ttnuova', 'S')")
        Assert.False(amb.oLB.IsPerDitta(True, "tabling"))
        Assert.True(amb.oLB.IsPerDitta(True, "ttnuova"))

        Dim strDitta As String = "x"
        ' Before any tabanaz insert, the call answers False and sets the ByRef argument to
        ' "PROVA".
        Assert.False(amb.oLB.IsDbMultiDitta(strDitta))
        Assert.Equal("PROVA", strDitta)
        amb.Esegui("INSERT INTO tabanaz (codditt) VALUES ('UNICA')")
        ' With one row, that row's code is returned.
        Assert.False(amb.oLB.IsDbMultiDitta(strDitta))
        Assert.Equal("UNICA", strDitta)
        amb.Esegui("INSERT INTO tabanaz (codditt) VALUES ('SECONDA')")
        strDitta = "x"
        ' With two rows the answer is True and the argument keeps the value it had.
        Assert.True(amb.oLB.IsDbMultiDitta(strDitta))
        Assert.Equal("x", strDitta)
        ' With the shared cache on, its TABANAZ copy is read instead of the table.
        amb.oApp.bDSShared = True
        amb.oApp.DSShared.Tables.Add("TABANAZ").Columns.Add("codditt")
        amb.oApp.DSShared.Tables("TABANAZ").Rows.Add("CACHE")
        ' The cache holds a single row while the table holds two, so the result "CACHE" proves the
        ' cache was read.
        Assert.False(amb.oLB.IsDbMultiDitta(strDitta))
        Assert.Equal("CACHE", strDitta)
    End Sub

    ''' <summary>
    ''' The fourth argument is "S" here for the text bank code and "N" for numeric codes.
    ''' </summary>
    <Fact>
    Public Sub ValCodiceDb_TabelleFisseEDichiarate()
        Dim amb As Ambiente = AmbienteTabcove()
        amb.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1) VALUES ('PROVA', 101, 'C', 'Rossi'), ('PROVA', 102, 'F', 'Bianchi'), ('PROVA', 103, 'S', 'Cassa'), ('ALTRA', 104, 'C', 'Verdi')")
        amb.Esegui("INSERT INTO destdiv (codditt, dd_conto, dd_coddest, dd_nomdest) VALUES ('PROVA', 101, 1, 'Sede'), ('PROVA', 101, 2, 'Magazzino')")
        amb.Esegui("INSERT INTO attprevc (codditt, ap_codattp) VALUES ('PROVA', 5), ('PROVA', 6)")
        amb.Esegui("INSERT INTO abi (abiabi, abibanc) VALUES ('03069', 'Intesa'), ('05034', 'BPM')", PRC)
        Dim strDes As String = ""
        ' The ANAGRA variants differ only in the an_tipo accepted: CF accepts 101 (type C), F
        ' accepts 102, and S rejects 101, clearing strDes.
        Assert.True(amb.oLB.ValCodiceDb("101", "PROVA", "ANAGRACF", "N", strDes))
        Assert.Equal("Rossi", strDes)
        Assert.True(amb.oLB.ValCodiceDb("102", "PROVA", "ANAGRAF", "N", strDes))
        Assert.Equal("Bianchi", strDes)
        Assert.False(amb.oLB.ValCodiceDb("101", "PROVA", "ANAGRAS", "N", strDes))
        Assert.Equal("", strDes)
        ' Account 104 belongs to ALTRA, so it is not found for PROVA.
        Assert.False(amb.oLB.ValCodiceDb("104", "PROVA", "ANAGRACF", "N", strDes))
        ' strFilter1 supplies the account, and the code is the destination. Code 2 under 101 gives
        ' "Magazzino".
        Assert.True(amb.oLB.ValCodiceDb("2", "PROVA", "DESTDIV", "N", strDes, Nothing, "101"))
        Assert.Equal("Magazzino", strDes)
        ' Bank codes are in the process database.
        Assert.True(amb.oLB.ValCodiceDb("05034", "", "ABI", "S", strDes))
        Assert.Equal("BPM", strDes)
        ' A table handed in receives the record.
        Dim dtt As New DataTable
        ' The projection keeps the comparison to the columns seeded here.
        Assert.True(amb.oLB.ValCodiceDb("101", "PROVA", "ANAGRACF", "N", strDes, dtt))
        Assert.Equal("PROVA|101|C|Rossi", Righe(dtt.DefaultView.ToTable(False, "codditt", "an_conto", "an_tipo", "an_descr1")))
        ' A table with no description column is checked all the same.
        Assert.True(amb.oLB.ValCodiceDb("6", "PROVA", "ATTPREVC", "N", strDes))
        Assert.Equal("", strDes)
        Assert.False(amb.oLB.ValCodiceDb("7", "PROVA", "ATTPREVC", "N", strDes))
        ' A four-letter name stands for TABxxxx; the schema declares the code tables.
        Assert.True(amb.oLB.ValCodiceDb("2", "PROVA", "COVE", "N", strDes))
        Assert.Equal("Banca", strDes)
        Assert.False(amb.oLB.ValCodiceDb("4", "PROVA", "TABCOVE", "N", strDes))
        amb.Esegui("INSERT INTO tabstab (codditt, tb_codstab, tb_desstab) VALUES ('PROVA', 1, 'Milano'), ('ALTRA', 2, 'Roma')")
        Assert.True(amb.oLB.ValCodiceDb("1", "PROVA", "TABSTAB", "N", strDes))
        Assert.Equal("Milano", strDes)
        Assert.False(amb.oLB.ValCodiceDb("2", "PROVA", "TABSTAB", "N", strDes))
    End Sub

    ''' <summary>
    ''' The table handed in with the empty code ends with no columns, so it is reset even though no
    ''' lookup runs.
    ''' </summary>
    <Fact>
    Public Sub ValCodiceDb_CodiceVuotoOZeroEErrori()
        Dim amb As Ambiente = AmbienteTabcove()
        Dim strDes As String = "x"
        ' An empty code, or a numeric code equal to 0, is valid with no lookup, for any name.
        Dim dtt As New DataTable("X")
        dtt.Columns.Add("a")
        Assert.True(amb.oLB.ValCodiceDb("", "PROVA", "NESSUNA", "S", strDes, dtt))
        Assert.Equal("", strDes)
        Assert.Equal(0, dtt.Columns.Count)
        Assert.True(amb.oLB.ValCodiceDb("0", "PROVA", "NESSUNA", "N", strDes))
        ' Any other code needs a known or declared name, and a per-company table a company.
        Assert.Throws(Of NTSException)(Function() amb.oLB.ValCodiceDb("1", "PROVA", "NESSUNA", "N", strDes))
        ' TABCOVE is per company, so an empty company throws rather than returning False.
        Assert.Throws(Of NTSException)(Function() amb.oLB.ValCodiceDb("1", "", "TABCOVE", "N", strDes))
    End Sub

    ''' <summary>
    ''' tabcovp has no codditt column, so an empty company is accepted.
    ''' </summary>
    <Fact>
    Public Sub TabellaDichiarataConPiuChiavi()
        Dim amb As New Ambiente
        Setting(amb, "BSTBCOVP", "-1")
        amb.Esegui("INSERT INTO tabcovp (tb_codcovp, tb_codpcon, tb_descovp) VALUES (8, 'Standard-AZ', 'Banca AZ'), (7, 'Standard-PR', 'Cassa PR'), (7, 'Standard-AZ', 'Cassa AZ')")
        ' ValCodiceDb pairs the keys, in order, with the code and strFilter1.
        Dim strDes As String = ""
        Assert.True(amb.oLB.ValCodiceDb("7", "", "TABCOVP", "N", strDes, Nothing, "Standard-PR"))
        Assert.Equal("Cassa PR", strDes)
        ' Code 8 exists only with Standard-AZ, so pairing it with Standard-PR finds nothing.
        Assert.False(amb.oLB.ValCodiceDb("8", "", "TABCOVP", "N", strDes, Nothing, "Standard-PR"))
        ' LeggiTabellaSemplice orders by every key.
        Dim ds As DataSet = Nothing
        ' With the True flag only key and description columns come back; the TABCOVE read shows
        ' codditt dropped the same way.
        Assert.True(amb.oLB.LeggiTabellaSemplice("PROVA", "TABCOVP", ds, True, ""))
        Dim dtt As DataTable = ds.Tables("TABCOVP")
        Assert.Equal("7|Standard-AZ|Cassa AZ;7|Standard-PR|Cassa PR;8|Standard-AZ|Banca AZ", Righe(dtt))
        ' ScriviTabellaSemplice finds each row by all its keys, and the log keeps them all.
        dtt.Rows(1)("tb_descovp") = "Cassa PR bis"
        ' One update and one delete are pending; the third row is unchanged and must not be
        ' written or logged.
        dtt.Rows(2).Delete()
        Assert.True(amb.oLB.ScriviTabellaSemplice("PROVA", "TABCOVP", dtt, "BSTBCOVP", "BSTBCOVP", "Contropartite"))
        Assert.Equal("7|Standard-AZ|Cassa AZ;7|Standard-PR|Cassa PR bis", Righe(amb.Leggi("SELECT tb_codcovp, tb_codpcon, tb_descovp FROM tabcovp ORDER BY tb_codcovp, tb_codpcon")))
        ' The delete of 8 is logged before the update of 7, and the update's data holds the
        ' description before the write ("Cassa PR", not "bis"). In al_key, text keys are quoted
        ' and joined by commas in key order.
        Assert.Equal("8,'Standard-AZ'|tb_codcovp = 8§tb_codpcon = Standard-AZ§tb_descovp = Banca AZ§tb_concove = §;7,'Standard-PR'|tb_codcovp = 7§tb_codpcon = Standard-PR§tb_descovp = Cassa PR§tb_concove = §",
                     Righe(amb.Leggi("SELECT al_key, al_dati FROM actlog ORDER BY al_progr")))
    End Sub

    <Fact>
    Public Sub LeggiTabellaSemplice_TabelleDichiarateTabmagaETabpaga()
        Dim amb As Ambiente = AmbienteTabcove()
        Dim ds As DataSet = Nothing
        Assert.True(amb.oLB.LeggiTabellaSemplice("PROVA", "TABCOVE", ds))
        ' Only PROVA rows come back, in code order, with the ts column present but empty.
        Assert.Equal("PROVA|1|Cassa|101|;PROVA|2|Banca|102|;PROVA|3|Posta|103|", Righe(ds.Tables("TABCOVE").DefaultView.ToTable(False, "codditt", "tb_codcove", "tb_descove", "tb_concove", "ts")))
        ' The condition string filters the rows in the read, and the True flag trims the columns.
        Assert.True(amb.oLB.LeggiTabellaSemplice("PROVA", "TABCOVE", ds, True, "tb_concove > 101"))
        Assert.Equal("tb_codcove,tb_descove", Colonne(ds.Tables("TABCOVE")))
        Assert.Equal("2|Banca;3|Posta", Righe(ds.Tables("TABCOVE")))

        amb.Esegui("INSERT INTO tabmaga (codditt, tb_codmaga, tb_desmaga, tb_magass, tb_magconto, tb_coddest, tb_codstab) VALUES ('PROVA', 1, 'Centrale', 0, 101, 1, 1), ('PROVA', 2, 'Deposito', 1, 0, 0, 0), ('ALTRA', 1, 'Altro', 0, 0, 0, 0)")
        amb.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1) VALUES ('PROVA', 101, 'C', 'Rossi')")
        amb.Esegui("INSERT INTO destdiv (codditt, dd_conto, dd_coddest, dd_nomdest) VALUES ('PROVA', 101, 1, 'Sede')")
        amb.Esegui("INSERT INTO tabstab (codditt, tb_codstab, tb_desstab) VALUES ('PROVA', 1, 'Milano')")
        Assert.True(amb.oLB.LeggiTabellaSemplice("PROVA", "TABMAGA", ds))
        Dim dtt As DataTable = ds.Tables("TABMAGA")
        Assert.Equal("codditt,tb_codmaga,tb_desmaga,tb_magass,tb_magconto,tb_coddest,tb_codstab,xx_magconto,xx_magass,xx_coddest,xx_desstab", Colonne(Maga(dtt)))
        ' Each xx_ column is a description looked up from another table. The account 101 gives
        ' "Rossi", destination 1 of 101 gives "Sede", site 1 gives "Milano", and tb_magass 1 gives
        ' "Centrale". Zero codes give empty values.
        Assert.Equal("PROVA|1|Centrale|0|101|1|1|Rossi||Sede|Milano;PROVA|2|Deposito|1|0|0|0||Centrale||", Righe(Maga(dtt)))
        Assert.True(amb.oLB.LeggiTabellaSemplice("PROVA", "TABMAGA", ds, False, "tb_codmaga > 1"))
        ' Deposito still gets "Centrale" although the filter excludes warehouse 1, so the lookup
        ' is not limited to the filtered rows.
        Assert.Equal("PROVA|2|Deposito|1|0|0|0||Centrale||", Righe(Maga(ds.Tables("TABMAGA"))))

        amb.Esegui("INSERT INTO tabpaga (tb_codpaga, tb_despaga, tb_concassp) VALUES (3, 'RiBa', 0), (1, 'Rimessa', 1), (2, 'Bonifico', 2)")
        amb.Esegui("INSERT INTO tabcovg (tb_codcovg, tb_descovg) VALUES (1, 'Cassa'), (2, 'Banca')")
        Assert.True(amb.oLB.LeggiTabellaSemplice("PROVA", "TABPAGA", ds, False, "tb_codpaga >= 2"))
        ' The fourth column is the tabcovg description for tb_concassp. Code 0 has none and gives
        ' an empty value.
        Assert.Equal("2|Bonifico|2|Banca;3|RiBa|0|", Righe(ds.Tables("TABPAGA")))
    End Sub

    <Fact>
    Public Sub TabelleTab_PerDittaSecondoOrdertbl()
        Dim amb As Ambiente = AmbienteTabcove()
        ' The generic TAB declaration in place of tabcove's own.
        amb.Esegui("DELETE FROM dalconf WHERE dl_nome = 'TABCOVE'", PRC)
        Dichiara(amb, "'TAB', 'TAB', 'tb_cod', 'tb_des', 'N', 'S', 'D', 'tb_'")
        Dim ds As DataSet = Nothing
        Dim strDes As String = ""
        ' ALTRA holds only code 1, so code 3 fails while TABCOVE is still treated as per company.
        Assert.False(amb.oLB.ValCodiceDb("3", "ALTRA", "TABCOVE", "N", strDes))
        ' ordertbl, not the generic declaration, says whether a TAB table is per company.
        amb.Esegui("UPDATE ordertbl SET ot_perditta = 'N' WHERE ot_nometab = 'tabcove'")
        ' The per-company answer comes from this copy, so it must be reloaded after the UPDATE;
        ' the generic declaration's 'S' is then ignored.
        amb.oApp.Db.dttOrderTbl = amb.Leggi("SELECT * FROM ordertbl")
        amb.oLB.LeggiTabellaSemplice("PROVA", "TABCOVE", ds)
        ' All four rows come back, ALTRA's included, once the table is no longer per company.
        Assert.Equal(4, ds.Tables("TABCOVE").Rows.Count)
        Assert.True(amb.oLB.ValCodiceDb("3", "", "TABCOVE", "N", strDes))
        Assert.Equal("Posta", strDes)
        ' A name dalconf does not declare is an error.
        Assert.Throws(Of NTSException)(Function() amb.oLB.LeggiTabellaSemplice("PROVA", "NESSUNA", ds))
        Assert.Throws(Of NTSException)(Function() amb.oLB.ScriviTabellaSemplice("PROVA", "NESSUNA", New DataTable, "", "", ""))
    End Sub

    <Fact>
    Public Sub ScriviTabellaSemplice_CancellaInserisceAggiornaConScript()
        Dim amb As Ambiente = AmbienteTabcove()
        Dim ds As DataSet = Nothing
        amb.oLB.LeggiTabellaSemplice("PROVA", "TABCOVE", ds)
        Dim dtt As DataTable = ds.Tables("TABCOVE")
        dtt.Rows(0).Delete()
        dtt.Rows(1)("tb_descove") = "Banca nuova"
        ' The values follow the read's column order (codditt, code, description, account), with ts
        ' left at its default.
        dtt.Rows.Add("PROVA", 1, "Nuova cassa", 111)
        dtt.Rows.Add("PROVA", 4, "Carta", 104)
        Dim oScript As New Script
        amb.oLB.oScriptE = oScript
        Assert.True(amb.oLB.ScriviTabellaSemplice("PROVA", "TABCOVE", dtt, "", "", ""))
        ' Deletes run first, so code 1 deleted and added again stays; each hook sees its row pending.
        Assert.Equal("ALTRA|1|Altro|201;PROVA|1|Nuova cassa|111;PROVA|2|Banca nuova|102;PROVA|3|Posta|103;PROVA|4|Carta|104",
                     Righe(amb.Leggi("SELECT codditt, tb_codcove, tb_descove, tb_concove FROM tabcove ORDER BY codditt, tb_codcove")))
        ' The hook order is deletes, then inserts, then updates, and every row is still in its
        ' pending state when its hook runs.
        Assert.Equal({"ScriviTabellaSemplice_DELETE:Deleted", "ScriviTabellaSemplice_INSERT:Added", "ScriviTabellaSemplice_INSERT:Added", "ScriviTabellaSemplice_UPDATE:Modified"}, oScript.Chiamate)
        ' GetChanges returning Nothing shows the changes were accepted after a successful write.
        Assert.Null(dtt.GetChanges)

        ' A failing delete puts its row back, and the error comes out.
        Dichiara(amb, "'ARCHIVIO', 'archivio', 'ar_cod', 'ar_des', 'N', 'N', 'D', 'ar_'")
        dtt = New DataTable("ARCHIVIO")
        dtt.Columns.Add("ar_cod", GetType(Integer))
        dtt.Rows.Add(1)
        dtt.Rows.Add(2)
        ' Accepting here leaves only the delete pending. Without it, both rows would be Added and
        ' the call would try inserts instead.
        dtt.AcceptChanges()
        dtt.Rows(1).Delete()
        Assert.Throws(Of NTSException)(Function() amb.oLB.ScriviTabellaSemplice("PROVA", "ARCHIVIO", dtt, "", "", ""))
        Assert.Equal(DataRowState.Unchanged, dtt.Rows(1).RowState)
    End Sub

    <Fact>
    Public Sub ScriviTabellaSemplice_AggiornaLaCacheSottoIlNomeFisico()
        Dim amb As New Ambiente
        ' The logical name TABLINGP maps to the physical table tabling, with text keys.
        Dichiara(amb, "'TABLINGP', 'tabling', 'tb_codling', 'tb_desling', 'S', 'N', 'D', 'tb_'")
        amb.Esegui("INSERT INTO tabling (tb_codling, tb_desling) VALUES ('IT', 'Italiano'), ('EN', 'Inglese')")
        amb.oApp.bDSShared = True
        ' Loads the shared cache under the physical name TABLING, which is the table the write
        ' must update.
        amb.oCldBase.OpenRecordset("SELECT * FROM tabling", CLE__APP.DBTIPO.DBAZI, "TABLING", amb.oApp.DSShared)
        Dim ds As DataSet = Nothing
        amb.oLB.LeggiTabellaSemplice("PROVA", "TABLINGP", ds)
        Dim dtt As DataTable = ds.Tables("TABLINGP")
        dtt.Rows(0)("tb_desling") = "English"
        dtt.Rows.Add("DE", "Tedesco")
        ' An explicit connection to the company database is passed in, and the write uses it.
        Dim dbConn As DbConnection = amb.oCldBase.GetConnection(CLE__APP.DBTIPO.DBAZI)
        Assert.True(amb.oLB.ScriviTabellaSemplice("PROVA", "TABLINGP", dtt, "", "", "", dbConn))
        ' ValCodiceDb reads the cache, under the physical name, and finds the new rows there.
        Dim strDes As String = ""
        Assert.True(amb.oLB.ValCodiceDb("DE", "", "TABLINGP", "S", strDes))
        Assert.Equal("Tedesco", strDes)
        Assert.True(amb.oLB.ValCodiceDb("EN", "", "TABLINGP", "S", strDes))
        Assert.Equal("English", strDes)
        ' The write stamps the cached table with a Date under DBCacheDate.
        Assert.IsType(Of Date)(amb.oApp.DSShared.Tables("TABLING").ExtendedProperties("DBCacheDate"))
    End Sub

    <Fact>
    Public Sub ScriviActLog_PrimarioESecondariDaStructlog()
        Dim amb As New Ambiente
        amb.oApp.ScriviActlogD = True
        amb.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1) VALUES ('PROVA', 101, 'C', 'Rossi'), ('PROVA', 102, 'F', 'Bianchi')")
        amb.Esegui("INSERT INTO destdiv (codditt, dd_conto, dd_coddest, dd_nomdest) VALUES ('PROVA', 101, 1, 'Sede'), ('PROVA', 101, 2, 'Magazzino'), ('PROVA', 102, 1, 'Altra')")
        ' STRUCTLOG describes the object. The primary row ANAGRA lists the columns to log, their
        ' labels in the same order, and the key columns that the key string is matched to. destdiv
        ' is a secondary read by the same key. The leads row has no select and yields no log row.
        amb.Esegui("INSERT INTO structlog (cb_nomogglog, cb_nomtab, cb_tabprim, cb_sqlselect, cb_descaselect, cb_sqlkey) VALUES " &
                   "('BSANAGRA', 'ANAGRA', 'S', 'an_descr1, an_tipo', 'Ragione sociale,Tipo', 'codditt,an_conto'), " &
                   "('BSANAGRA', 'destdiv', 'N', 'dd_coddest, dd_nomdest', 'Destinazione,Nome', 'codditt,dd_conto'), " &
                   "('BSANAGRA', 'leads', 'N', NULL, NULL, NULL)", PRC)
        Assert.True(amb.oLB.ScriviActLog("PROVA", "BSANAGRA", "BSANAGRA", "ANAGRA", "'PROVA',101", "M", "D", "Modifica cliente", False))
        Dim dtt As DataTable = amb.Leggi("SELECT al_progr, codditt, al_nomogglog, al_nomtab, al_tabprim, al_desogglog, al_opnome, al_nomprog, al_tipoop, al_key, al_dati, al_progrpadr FROM actlog ORDER BY al_progr")
        ' Each logged value is written as label = value followed by §. The primary row has parent
        ' 0, and each secondary row points to the primary's al_progr (1).
        Assert.Equal("1|PROVA|BSANAGRA|ANAGRA|S|Modifica cliente|mario|BSANAGRA|M|'PROVA',101|Ragione sociale = Rossi§Tipo = C§|0;" &
                     "2|PROVA|BSANAGRA|destdiv|N|Modifica cliente|mario|BSANAGRA|M|'PROVA',101|Destinazione = 1§Nome = Sede§|1;" &
                     "3|PROVA|BSANAGRA|destdiv|N|Modifica cliente|mario|BSANAGRA|M|'PROVA',101|Destinazione = 2§Nome = Magazzino§|1", Righe(dtt))
        ' With no company value the primary record is not read, and the destinations are read by
        ' the account alone; with no value at all, only the primary row is written.
        Assert.True(amb.oLB.ScriviActLog("PROVA", "BSANAGRA", "BSANAGRA", "ANAGRA", ",101", "M", "D", "Senza ditta", False))
        Assert.True(amb.oLB.ScriviActLog("PROVA", "BSANAGRA", "BSANAGRA", "ANAGRA", "", "M", "D", "Senza chiave", False))
        ' Progressives continue from 4. Rows 5 and 6 belong to primary 4, and the call with no key
        ' writes only row 7.
        Assert.Equal("4|ANAGRA||0;5|destdiv|Destinazione = 1§Nome = Sede§|4;6|destdiv|Destinazione = 2§Nome = Magazzino§|4;7|ANAGRA||0",
                     Righe(amb.Leggi("SELECT al_progr, al_nomtab, al_dati, al_progrpadr FROM actlog WHERE al_progr > 3 ORDER BY al_progr")))
        ' With the flag on and no program setting, the log goes to the company database only.
        Assert.Equal(0, amb.Leggi("SELECT * FROM actlog", PRC).Rows.Count)
    End Sub

    <Fact>
    Public Sub ScriviActLog_ApostrofoNellaChiaveSulDatabaseDiProcesso()
        Dim amb As New Ambiente
        ' Logging is switched on through the program's own setting.
        Setting(amb, "BSPROFIL", "-1")
        Dichiara(amb, "'PROFIL', 'profil', 'prf_codice', 'prf_nome', 'S', 'N', 'A', 'prf_'")
        amb.Esegui("INSERT INTO profil (prf_codice, prf_nome) VALUES ('L''uno', 'Primo'), ('Due', 'Secondo')", PRC)
        amb.Esegui("INSERT INTO trcval (trv_codice, trv_valbus) VALUES ('L''uno', 'A'), ('L''uno', 'B'), ('Due', 'C')", PRC)
        amb.Esegui("INSERT INTO structlog (cb_nomogglog, cb_nomtab, cb_tabprim, cb_sqlselect, cb_descaselect, cb_sqlkey) VALUES ('BSPROFIL', 'trcval', 'N', 'trv_valbus', 'Valore', 'trv_codice')", PRC)
        Dim ds As DataSet = Nothing
        amb.oLB.LeggiTabellaSemplice("PROVA", "PROFIL", ds)
        ' Rows come back ordered by key, so Rows(0) is "Due" and Rows(1) is "L'uno".
        Dim dtt As DataTable = ds.Tables("PROFIL")
        dtt.Rows(0).Delete()
        dtt.Rows(1)("prf_nome") = "Primo bis"
        Assert.True(amb.oLB.ScriviTabellaSemplice("PROVA", "PROFIL", dtt, "BSPROFIL", "BSPROFIL", "Profili"))
        ' Only the updated row remains, in the process database.
        Assert.Equal("L'uno|Primo bis", Righe(amb.Leggi("SELECT * FROM profil", PRC)))
        ' Without a primary STRUCTLOG entry the record is read by the dalconf keys; the secondary
        ' entry reads every trcval row of the key, the apostrophe included.
        Assert.Equal("PROFIL|S|A|DELETE: Profili ('Due')|'Due'|prf_codice = Due§prf_nome = Secondo§|0;" &
                     "trcval|N|A|DELETE: Profili ('Due')|'Due'|Valore = C§|1;" &
                     "PROFIL|S|M|UPDATE: Profili ('L''uno')|'L''uno'|prf_codice = L'uno§prf_nome = Primo§|0;" &
                     "trcval|N|M|UPDATE: Profili ('L''uno')|'L''uno'|Valore = A§|3;" &
                     "trcval|N|M|UPDATE: Profili ('L''uno')|'L''uno'|Valore = B§|3",
                     Righe(amb.Leggi("SELECT al_nomtab, al_tabprim, al_tipoop, al_desogglog, al_key, al_dati, al_progrpadr FROM actlog ORDER BY al_progr", PRC)))
        ' Nothing was logged in the company database.
        Assert.Equal(0, amb.Leggi("SELECT * FROM actlog").Rows.Count)
    End Sub

    <Fact>
    Public Sub ScriviActLog_AccesoESpentoDalSetting()
        Dim amb As New Ambiente
        ' Each call writes one log attempt, then returns the running total of company actlog rows,
        ' so an unchanged count means nothing was written.
        Dim fScrivi As Func(Of String, Integer) =
            Function(strTipoogg)
                amb.oLB.ScriviActLog("PROVA", "BSANAGRA", "BSANAGRA", "ANAGRA", "'PROVA',101", "M", strTipoogg, "x", False)
                Return amb.Leggi("SELECT * FROM actlog").Rows.Count
            End Function
        ' With no setting, the application's flags for data (D) and other (E) objects decide.
        Assert.Equal(0, fScrivi("D"))
        amb.oApp.ScriviActlogD = True
        Assert.Equal(1, fScrivi("D"))
        ' The count stays at 1, so the data flag does not log "E" objects.
        Assert.Equal(1, fScrivi("E"))
        ' The program's own setting overrides them.
        Setting(amb, "BSANAGRA", "0")
        ' The setting "0" stops data objects despite the flag, and the count stays at 1.
        Assert.Equal(1, fScrivi("D"))
        ' Only one regprop row exists, so the unfiltered UPDATE switches just this program to
        ' "-1".
        amb.Esegui("UPDATE regprop SET rp_valprop = '-1'", PRC)
        Assert.Equal(2, fScrivi("E"))
    End Sub

End Class
