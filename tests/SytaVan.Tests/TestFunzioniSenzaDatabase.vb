''' <summary>
''' Exercises helpers of the library object that work on in-memory tables and plain values: the
''' version check in Init, SQL text built from a DataTable row, where-filter translation, document
''' type names, cove code shifting, company list quoting, decimals and the GMT clock. Each test
''' builds its own Ambiente, so the DTTNvarchar rows and decimal settings it changes stay in that
''' test.
''' </summary>
Public Class TestFunzioniSenzaDatabase

    <Fact>
    Public Sub Init_ControllaLaVersioneDelDatabaseAzienda()
        Dim amb As New Ambiente("21.04")
        Dim oLB As New CLDLBBASE
        ' SetDbVersionNeeded keeps the higher of the requirements it is given, so 21.3 followed by
        ' 20.9 leaves 21.3.
        oLB.SetDbVersionNeeded(21, 3)
        oLB.SetDbVersionNeeded(20, 9)
        Assert.Equal(21, oLB.DbVersionNeededMajor)
        Assert.Equal(3, oLB.DbVersionNeededMinor)
        ' The Ambiente reports version 21.04, which meets 21.3; once the need is raised to 21.5,
        ' Init throws and the message shows the version as "21.05".
        oLB.Init(amb.oApp, amb.oCldBase)
        oLB.SetDbVersionNeeded(21, 5)
        Dim ex As NTSException = Assert.Throws(Of NTSException)(Sub() oLB.Init(amb.oApp, amb.oCldBase))
        Assert.Contains("21.05", ex.Message)
        ' With no server configured there is no check.
        amb.oApp.Db.ServerDB = " "
        oLB.Init(amb.oApp, amb.oCldBase)
    End Sub

    ''' <summary>
    ''' The row holds each column kind the query builders must handle: a ts byte array, a column
    ''' with an NTSDefault of NEWID(), an autoincrement counter, and an xx_ column outside the tb_
    ''' prefix.
    ''' </summary>
    Private Function TabellaDiProva() As DataTable
        Dim dtt As New DataTable("TABPROV")
        dtt.Columns.Add("codditt", GetType(String))
        dtt.Columns.Add("tb_codprov", GetType(Integer))
        dtt.Columns.Add("tb_desprov", GetType(String))
        dtt.Columns.Add("tb_datprov", GetType(Date))
        dtt.Columns.Add("ts", GetType(Byte()))
        dtt.Columns.Add("tb_guid", GetType(String)).ExtendedProperties("NTSDefault") = "NEWID()"
        dtt.Columns.Add("tb_progr", GetType(Integer)).AutoIncrement = True
        dtt.Columns.Add("xx_altro", GetType(String))
        dtt.Rows.Add("PROVA", 7, "L'uno", New Date(2026, 3, 4), Nothing, "g", Nothing, "x")
        Return dtt
    End Function

    <Fact>
    Public Sub GetQueryInsertEUpdate_SaltanoTsContatoreEDefault()
        Dim amb As New Ambiente
        Dim dtt As DataTable = TabellaDiProva()
        Dim dtr As DataRow = dtt.Rows(0)
        ' Only codditt and tb_ columns are listed; ts, tb_guid and tb_progr are skipped. The third
        ' argument drops one more column, and the update leaves that same column out of its SET
        ' list.
        Assert.Equal(" ( codditt, tb_codprov, tb_desprov, tb_datprov ) ", amb.oLB.GetQueryInsertField(dtt, "tb_"))
        Assert.Equal(" ( codditt, tb_desprov, tb_datprov ) ", amb.oLB.GetQueryInsertField(dtt, "tb_", "tb_codprov"))
        ' Text values are quoted with apostrophes doubled, and dates are written as yyyy-MM-dd
        ' HH:mm:ss.
        Assert.Equal(" ( 'PROVA', 7, 'L''uno', '2026-03-04 00:00:00' ) ", amb.oLB.GetQueryInsertValue(dtt, dtr, "tb_"))
        Assert.Equal("codditt = 'PROVA', tb_desprov = 'L''uno', tb_datprov = '2026-03-04 00:00:00'", amb.oLB.GetQueryUpdate(dtt, dtr, "tb_", "tb_codprov").Trim)
        ' An alias prefix is written as the physical one; the alias table renames or drops a column.
        Assert.Equal(" ( codditt, tb_altro ) ", amb.oLB.GetQueryInsertField(dtt, "tb_", "", "xx_"))
        ' The alias table maps a DataTable column to a database column, so xx_altro is written as
        ' tb_vero.
        Dim dttAlias As New DataTable
        dttAlias.Columns.Add("datatable", GetType(String))
        dttAlias.Columns.Add("database", GetType(String))
        dttAlias.Rows.Add("xx_altro", "tb_vero")
        Assert.Equal(" ( codditt, tb_vero ) ", amb.oLB.GetQueryInsertField(dtt, "tb_", "", "xx_", dttAlias))
        ' A column listed as nvarchar gets the N prefix.
        amb.oApp.DTTNvarchar.Rows.Add("TABPROV", "tb_desprov")
        Assert.Contains("N'L''uno'", amb.oLB.GetQueryInsertValue(dtt, dtr, "tb_"))
        ' A view's column is looked up under the physical name it is written to.
        amb.oApp.DTTNvarchar.Rows.Add("TABPROV", "tb_vero")
        Assert.Equal(" ( 'PROVA', N'x' ) ", amb.oLB.GetQueryInsertValue(dtt, dtr, "tb_", "", "xx_", dttAlias))
        Assert.Equal("codditt = 'PROVA', tb_vero = N'x'", amb.oLB.GetQueryUpdate(dtt, dtr, "tb_", "", "xx_", dttAlias).Trim)
        Assert.False(amb.oLB.EsclusioneDefault("getdate()"))
    End Sub

    <Fact>
    Public Sub TraduciWhere_SeparatoriEAlternative()
        Dim amb As New Ambiente
        Dim strSql As String = "SELECT * FROM artico WHERE codditt = 'PROVA'"
        ' A | separates alternatives for one column, joined with OR and repeating the column; a §
        ' separates conditions joined with AND, except inside quotes. Each group is appended to
        ' the existing WHERE with AND.
        Assert.True(amb.oLB.TraduciWhere("ar_codart| = 'A'| = 'B'§ar_descr = 'x§y'", strSql))
        Assert.Equal("SELECT * FROM artico WHERE codditt = 'PROVA' AND (ar_codart = 'A' OR ar_codart  = 'B' ) AND (ar_descr = 'x§y')", strSql)
        Dim strVuota As String = "invariata"
        ' An empty filter returns True and leaves the SQL untouched.
        Assert.True(amb.oLB.TraduciWhere("", strVuota))
        Assert.Equal("invariata", strVuota)
    End Sub

    <Fact>
    Public Sub TraduciTiporkEDecodificaDocumento()
        Dim amb As New Ambiente
        Assert.Equal("DDT emesso", amb.oLB.TraduciTipork("B"))
        Assert.Equal("Nota di prelievo", amb.oLB.TraduciTipork("W"))
        ' For an unknown code TraduciTipork returns the code itself, while DecodificaDocumento
        ' returns an empty string.
        Assert.Equal("?", amb.oLB.TraduciTipork("?"))
        Assert.Equal("Fattura Differita Emessa", amb.oLB.DecodificaDocumento("D"))
        Assert.Equal("Scarico a Produzione", amb.oLB.DecodificaDocumento("U"))
        Assert.Equal("", amb.oLB.DecodificaDocumento("Q"))
    End Sub

    <Fact>
    Public Sub CoveAggControp_SpostaSoloSuCodiciEsistenti()
        Dim amb As New Ambiente
        Dim ds As New DataSet
        ds.Tables.Add("TABCOVE").Columns.Add("tb_codcove", GetType(Integer))
        ' A cove moves by the offset only when the target code exists in TABCOVE: 3 stays 3 until
        ' row 23 is added, then becomes 23; 4 stays because there is no 24; a cove or offset of 0
        ' leaves the code unchanged. Without TABCOVE the method throws.
        Assert.Equal(3, amb.oLB.ScriviPriana2DaTestmag_CoveAggControp(ds, 3, 20))
        ds.Tables("TABCOVE").Rows.Add(23)
        Assert.Equal(23, amb.oLB.ScriviPriana2DaTestmag_CoveAggControp(ds, 3, 20))
        Assert.Equal(4, amb.oLB.ScriviPriana2DaTestmag_CoveAggControp(ds, 4, 20))
        Assert.Equal(0, amb.oLB.ScriviPriana2DaTestmag_CoveAggControp(ds, 0, 23))
        Assert.Equal(3, amb.oLB.ScriviPriana2DaTestmag_CoveAggControp(ds, 3, 0))
        Assert.Throws(Of NTSException)(Function() amb.oLB.ScriviPriana2DaTestmag_CoveAggControp(New DataSet, 3, 20))
    End Sub

    <Fact>
    Public Sub CorreggiFiltroDitteGruppo_ListaTraApici()
        Dim amb As New Ambiente
        ' Blanks are trimmed and each code is quoted once; an empty list falls back to the first
        ' argument.
        Assert.Equal("'A1', 'B2', 'C3'", amb.oLB.CorreggiFiltroDitteGruppoPerQuery("X", "A1, 'B2',C3"))
        Assert.Equal("'X'", amb.oLB.CorreggiFiltroDitteGruppoPerQuery("X", ""))
    End Sub

    <Fact>
    Public Sub DataGMTETrovaNdecSuPrzUn()
        Dim amb As New Ambiente
        amb.oApp.NDecPrzUn = 4
        amb.oApp.NDecPrzUnVal = 6
        ' Argument 0 takes NDecPrzUn and 2 takes NDecPrzUnVal; DataGMT must be within a minute of
        ' UtcNow.
        Assert.Equal(4, amb.oLB.TrovaNdecSuPrzUn(0))
        Assert.Equal(6, amb.oLB.TrovaNdecSuPrzUn(2))
        Assert.True(Math.Abs((amb.oLB.DataGMT() - Date.UtcNow).TotalMinutes) < 1)
    End Sub

End Class
