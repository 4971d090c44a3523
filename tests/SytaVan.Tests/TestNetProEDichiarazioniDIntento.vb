Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Tests of the scheduler exchange (orders, phases and components written to the scheduler's tables
''' and announced over a socket), of declarations of intent and their plafond data, and of two
''' company-option checks; each test builds its own Ambiente and seeds only the rows it needs.
''' </summary>
Public Class TestNetProEDichiarazioniDIntento

    ''' <summary>A caller's DataSet table: column types from the first row (String where it is Nothing).</summary>
    Private Shared Function Tab(ds As DataSet, strNome As String, strColonne As String, ParamArray righe As Object()()) As DataTable
        ' DataSet.Tables.Add throws if the DataSet already holds a table of this name, so each
        ' name may be used once per DataSet.
        Dim dtt As DataTable = ds.Tables.Add(strNome)
        Dim arrCol() As String = strColonne.Split(" "c)
        For i As Integer = 0 To arrCol.Length - 1
            ' Each column type comes from the first row's value at the same position: 2026 gives
            ' Integer, 10D gives Decimal, a Date stays Date; with no rows, or Nothing in the first
            ' row, the column is String.
            dtt.Columns.Add(arrCol(i), If(righe.Length > 0 AndAlso righe(0)(i) IsNot Nothing, righe(0)(i).GetType, GetType(String)))
        Next
        For Each riga As Object() In righe
            ' Values go in by position, so every row must follow the order of strColonne; the rows
            ' are left in the Added state, as nothing here accepts changes.
            dtt.Rows.Add(riga)
        Next
        Return dtt
    End Function

    Private Shared Function Testa(strTipork As String, strSerie As String, lNumdoc As Integer) As DataSet
        Dim ds As New DataSet
        ' Only the type, series and number vary: the year is always 2026 and the account 1001,
        ' which the scheduler tests expect back as the counterpart.
        Tab(ds, "TESTA", "codditt et_tipork et_anno et_serie et_numdoc et_conto et_ultagg",
            {"PROVA", strTipork, 2026, strSerie, lNumdoc, 1001, New Date(2026, 5, 4)})
        Return ds
    End Function

    ''' <summary>Process-database settings under Opzioni/./. (independent of user, company and document type).</summary>
    Private Shared Sub Imposta(amb As Ambiente, ParamArray arrNomeValore As String())
        ' The directory row marks the Opzioni/./. key as not depending on user, company or
        ' document type, which is why the property rows below carry blank ids.
        amb.Esegui("INSERT INTO regdir (rd_liv1, rd_liv2, rd_liv3, rd_diput, rd_dipaz, rd_diptdoc) VALUES ('Opzioni', '.', '.', 'N', 'N', 'N')", CLE__APP.DBTIPO.DBPRC)
        ' Arguments are read as name/value pairs, two at a time; an odd count would index past the
        ' end of the array.
        For i As Integer = 0 To arrNomeValore.Length - 1 Step 2
            amb.Esegui("INSERT INTO regprop (rp_liv1, rp_liv2, rp_liv3, rp_idut, rp_idaz, rp_idtdoc, rp_nomprop, rp_valprop) VALUES ('Opzioni', '.', '.', ' ', ' ', ' ', '" & arrNomeValore(i) & "', '" & arrNomeValore(i + 1) & "')", CLE__APP.DBTIPO.DBPRC)
        Next
    End Sub

    ''' <summary>What one connection to the listener sent, or Nothing when none came within the wait.</summary>
    Private Shared Function Ricevuto(lsn As TcpListener, Optional nAttesaMs As Integer = 5000) As String
        ' Poll takes microseconds, so the wait in milliseconds is multiplied by 1000; on a
        ' listening socket a readable state means a connection is waiting to be accepted, and
        ' without one the method returns Nothing instead of blocking in AcceptTcpClient.
        If Not lsn.Server.Poll(nAttesaMs * 1000, SelectMode.SelectRead) Then Return Nothing
        Using cli As TcpClient = lsn.AcceptTcpClient()
            ' ReadToEnd returns only when the sender closes the connection; the receive timeout
            ' makes a sender that never closes fail the read after five seconds instead of hanging
            ' the test.
            cli.ReceiveTimeout = 5000
            Using rd As New StreamReader(cli.GetStream())
                Return rd.ReadToEnd()
            End Using
        End Using
    End Function

    Private Shared Function Ascolta(Optional nPorta As Integer = 0) As TcpListener
        ' Port 0 lets the system pick a free port; callers read the chosen port back from
        ' LocalEndpoint to put it in the socket setting.
        Dim lsn As New TcpListener(IPAddress.Loopback, nPorta)
        lsn.Start()
        Return lsn
    End Function

    Private Shared Function Righe(dtt As DataTable, ParamArray arrCol As String()) As String
        Dim lst As New List(Of String)
        For Each dtr As DataRow In dtt.Rows
            ' Columns of one row are joined with "|" and rows with " ; ", in table order: two rows
            ' with values a,b and c,d give "a|b ; c|d"; a DBNull becomes an empty field.
            lst.Add(String.Join("|", arrCol.Select(Function(c) dtr(c).ToString)))
        Next
        Return String.Join(" ; ", lst)
    End Function

    <Fact>
    Public Sub SalvaOrdineAggNetPro_OrdineDiProduzioneDalDataset()
        Dim amb As New Ambiente
        Dim lsn As TcpListener = Ascolta()
        ' The address setting carries the listener's port; no MESUSER is set, so the logon
        ' asserted at the end shows the user name sent by default.
        Imposta(amb, "MESSOCKET_PROVA", "127.0.0.1:" & CType(lsn.LocalEndpoint, IPEndPoint).Port, "MESPWD_PROVA", "segreta")
        Dim ds As DataSet = Testa("H", "A", 7)
        Tab(ds, "CORPO", "ec_tipork ec_anno ec_serie ec_numdoc ec_riga ec_netpid ec_netpstatus ec_flevas ec_descr xxo_fase ec_fase ec_codart ec_magaz ec_commeca ec_quant ec_quaeva ec_dtrichini ec_datcons ec_dtpianini",
            {"H", 2026, "A", 7, 1, "", "", "", "Telaio", "", 0, "TEL", 1, 55, 10D, 0D, New Date(2026, 5, 10), New Date(2026, 5, 20), New Date(2026, 5, 11)},
            {"H", 2026, "A", 7, 2, "H26A0000000070002", "REL", "S", "Ruota", "Verniciatura", 2, "RUO", 1, 55, 4D, 4D, New Date(2026, 5, 10), New Date(2026, 5, 20), New Date(2026, 5, 11)})
        Tab(ds, "CORPOIMP", "ec_tiporkor ec_annoor ec_serieor ec_numordor ec_rigaor ec_netpid ec_codart ec_fase ec_magaz ec_riga ec_quant ec_quaeva ec_dtpianfin",
            {"H", 2026, "A", 7, 1, "", "ACC", 0, 2, 1, 20D, 0D, New Date(2026, 5, 15)},
            {"H", 2026, "A", 7, 1, "Y26A0000000070002", "VIT", 3, 2, 2, 40D, 5D, New Date(2026, 5, 15)})
        Tab(ds, "ATTIVIT", "at_tipork at_anno at_serie at_numord at_riga at_fase at_netpid xx_codlavo at_qtapr at_qtaes at_tempattpr at_tempesepr at_dtpianini at_dtrichini at_dtpianfin",
            {"H", 2026, "A", 7, 1, 10, "", "Taglio", 10D, 0D, 1.5D, 3D, New Date(2026, 5, 11), New Date(2026, 5, 12), New Date(2026, 5, 16)},
            {"H", 2026, "A", 7, 1, 20, "", "Saldatura", 10D, 0D, 0.5D, 2D, New Date(2026, 5, 13), New Date(2026, 5, 14), New Date(2026, 5, 18)})
        ' Phase 10 has two resource assignments (centres 5 and 6) and phase 20 none, to show which
        ' centre is chosen.
        Tab(ds, "ASSRIS", "as_tipork as_anno as_serie as_numord as_riga as_fase as_codcent",
            {"H", 2026, "A", 7, 1, 10, 5}, {"H", 2026, "A", 7, 1, 10, 6})
        Dim dbConn As DbConnection = Nothing

        ' "NETPRO" names the scheduler database that the queries below read; an empty name means
        ' no scheduler database, as the next test shows.
        Assert.True(amb.oLB.SalvaOrdineAggNetPro(ds, "N", "NETPRO", "", dbConn))

        ' The new line, its phases and its components are stamped with the line's scheduler id.
        Assert.Equal("H26A0000000070001|REL", Righe(ds.Tables("CORPO"), "ec_netpid", "ec_netpstatus").Split(" "c)(0))
        Assert.Equal("H26A0000000070001 ; H26A0000000070001", Righe(ds.Tables("ATTIVIT"), "at_netpid"))
        Assert.Equal("H26A0000000070001 ; Y26A0000000070002", Righe(ds.Tables("CORPOIMP"), "ec_netpid"))
        ' Tab leaves its rows Added, so an Unchanged row shows that the save accepted the changes
        ' on the caller's DataSet.
        Assert.Equal(DataRowState.Unchanged, ds.Tables("CORPO").Rows(0).RowState)
        ' A fully evaded line goes as DEL/COM, with its phase inside the code and the description.
        Assert.Equal("H26A0000000070001|INS|Telaio|TEL|H26A0000000070001|1|55|1001|REL|MAKE|10|0 ; " &
                     "H26A0000000070002|DEL|Ruota/Verniciatura|RUO.2|H26A0000000070002|1|55|1001|COM|MAKE|4|4",
                     Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxorders ORDER BY forder"), "forder", "faction", "fdescr", "fpnumb", "fextorder", "fstorage", "fcusord", "fcntpart", "fstatus", "ftype", "frqqty", "fdoneqty"))
        ' One job per phase; the first resource assignment gives the centre, none gives 0.
        Assert.Equal("H26A0000000070001|INS|10|Taglio|5|1.5|3 ; H26A0000000070001|INS|20|Saldatura|0|0.5|2",
                     Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxjobs ORDER BY foperatn"), "forder", "faction", "foperatn", "fdescr", "fasswrkcnt", "fmacsettime", "fmacwrktime"))
        ' A job is planned from the phase's planned start to its planned end.
        Assert.Equal({New Date(2026, 5, 11), New Date(2026, 5, 16), New Date(2026, 5, 13), New Date(2026, 5, 18)},
                     amb.Leggi("SELECT fplstdate, fplduedate FROM NETPRO.DBO.fxjobs ORDER BY foperatn").Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray.Select(Function(v) NTSCDate(v))))
        ' Demands carry operation 0 for both components, the component's phase after a dot only
        ' where it is not 0 (VIT.3), its storage, and its line number as sequence.
        Assert.Equal("H26A0000000070001|INS|0|ACC|2|1|20 ; Y26A0000000070002|INS|0|VIT.3|2|2|40",
                     Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxdemands ORDER BY fsequence"), "forder", "faction", "foperatn", "fpnumb", "fstorage", "fsequence", "frqqty"))
        Dim dttBatch As DataTable = amb.Leggi("SELECT * FROM NETPRO.DBO.fxbatches")
        Assert.Equal("ALGN|ORD|REL", Righe(dttBatch, "faction", "ftype", "fstatus"))
        Dim strBatch As String = dttBatch.Rows(0)("fbatch").ToString
        ' UNION drops duplicates, so a single row means orders, jobs and demands all share one
        ' batch id.
        Assert.Equal(1, amb.Leggi("SELECT DISTINCT fbatch FROM NETPRO.DBO.fxorders UNION SELECT fbatch FROM NETPRO.DBO.fxjobs UNION SELECT fbatch FROM NETPRO.DBO.fxdemands").Rows.Count)
        Assert.Equal(strBatch, amb.Leggi("SELECT fbatch FROM NETPRO.DBO.fxorders").Rows(0)(0).ToString)
        ' The scheduler is told to import that batch.
        Assert.Equal("LOGON BUSINESS segreta" & vbLf & "IMPORD #BATCH=" & strBatch & vbLf, Ricevuto(lsn))
        ' The listener is stopped so the port is released for other tests.
        lsn.Stop()
    End Sub

    ''' <summary>A production order H 2026/A/9 known to the scheduler, with its picking orders Y,
    ''' activities and resources, touched by the stock documents T and U 2026/B/3.</summary>
    Private Shared Sub OrdineDiProduzioneMovimentato(amb As Ambiente)
        amb.Esegui("INSERT INTO testord (codditt, td_tipork, td_anno, td_serie, td_numord, td_datord) VALUES ('PROVA', 'H', 2026, 'A', 9, '2026-04-01 00:00:00'), ('PROVA', 'Y', 2026, 'A', 9, '2026-04-01 00:00:00')")
        amb.Esegui("INSERT INTO movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_descr, mo_codart, mo_fase, mo_commeca, mo_magaz, mo_quant, mo_quaeva, mo_flevas, mo_netpid, mo_tiporkor, mo_annoor, mo_serieor, mo_numordor, mo_rigaor) VALUES " &
                   "('PROVA', 'H', 2026, 'A', 9, 1, 'Telaio', 'TEL', 0, 0, 1, 10, 3, 'N', 'H26A0000000090001', ' ', 0, ' ', 0, 0), " &
                   "('PROVA', 'H', 2026, 'A', 9, 2, 'Ruota', 'RUO', 2, 0, 1, 4, 4, 'S', 'H26A0000000090002', ' ', 0, ' ', 0, 0), " &
                   "('PROVA', 'Y', 2026, 'A', 9, 1, 'Acciaio', 'ACC', 0, 0, 2, 20, 6, 'N', 'Y26A0000000090001', 'H', 2026, 'A', 9, 1), " &
                   "('PROVA', 'Y', 2026, 'A', 9, 2, 'Viti', 'VIT', 1, 0, 2, 40, 12, 'N', 'Y26A0000000090002', 'H', 2026, 'A', 9, 1)")
        ' The phase description used after the slash for RUO phase 2 comes from this row.
        amb.Esegui("INSERT INTO artfasi (codditt, af_codart, af_fase, af_descr) VALUES ('PROVA', 'RUO', 2, 'Verniciatura')")
        amb.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_ortipo, mm_oranno, mm_orserie, mm_ornum, mm_orriga) VALUES ('PROVA', 'T', 2026, 'B', 3, 1, 'TEL', 'H', 2026, 'A', 9, 1), ('PROVA', 'T', 2026, 'B', 3, 2, 'RUO', 'H', 2026, 'A', 9, 2), " &
                   "('PROVA', 'U', 2026, 'B', 3, 1, 'ACC', 'Y', 2026, 'A', 9, 1), ('PROVA', 'U', 2026, 'B', 3, 2, 'VIT', 'Y', 2026, 'A', 9, 2)")
        ' Phase 20 has an empty scheduler id, so it is never sent; phase 10 takes its description
        ' from tablavo through code TG.
        amb.Esegui("INSERT INTO attivit (codditt, at_tipork, at_anno, at_serie, at_numord, at_riga, at_fase, at_codlavo, at_netpid, at_qtapr, at_qtaes) VALUES " &
                   "('PROVA', 'H', 2026, 'A', 9, 1, 10, 'TG', 'H26A0000000090001', 10, 3), ('PROVA', 'H', 2026, 'A', 9, 1, 20, 'SL', '', 10, 0)")
        amb.Esegui("INSERT INTO tablavo (codditt, tb_codlavo, tb_deslavo) VALUES ('PROVA', 'TG', 'Taglio'), ('PROVA', 'SL', 'Saldatura')")
        amb.Esegui("INSERT INTO assris (codditt, as_tipork, as_anno, as_serie, as_numord, as_riga, as_fase, as_codcent) VALUES ('PROVA', 'H', 2026, 'A', 9, 1, 10, 7)")
    End Sub

    <Fact>
    Public Sub SalvaOrdineAggNetPro_DaiMovimentiETipiEsclusi()
        Dim amb As New Ambiente
        OrdineDiProduzioneMovimentato(amb)
        Dim dbConn As DbConnection = Nothing
        ' Without a scheduler database, or for an excluded type, nothing is written.
        Assert.True(amb.oLB.SalvaOrdineAggNetPro(Testa("T", "B", 3), "N", "", "", dbConn))
        ' Type V is outside the types handled, so nothing is written though the database name is
        ' given.
        Assert.True(amb.oLB.SalvaOrdineAggNetPro(Testa("V", "B", 3), "N", "NETPRO", "", dbConn))
        ' A stock document that touches no scheduled order writes nothing either.
        Assert.True(amb.oLB.SalvaOrdineAggNetPro(Testa("T", "B", 4), "N", "NETPRO", "", dbConn))
        ' None of the three calls above wrote a batch.
        Assert.Equal(0, amb.Leggi("SELECT * FROM NETPRO.DBO.fxbatches").Rows.Count)

        ' The stock document T/U 2026/B/3 resends the orders it touches as updates; a phase with
        ' no scheduler id is left out.
        Assert.True(amb.oLB.SalvaOrdineAggNetPro(Testa("T", "B", 3), "N", "NETPRO", "", dbConn))
        Assert.Equal("H26A0000000090001|UPD|Telaio|TEL|REL ; H26A0000000090002|DEL|Ruota/Verniciatura|RUO.2|COM",
                     Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxorders ORDER BY forder"), "forder", "faction", "fdescr", "fpnumb", "fstatus"))
        Assert.Equal("H26A0000000090001|10|Taglio|7", Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxjobs"), "forder", "foperatn", "fdescr", "fasswrkcnt"))
        Assert.Equal("Y26A0000000090001|UPD|ACC|1|20|6 ; Y26A0000000090002|UPD|VIT.1|2|40|12",
                     Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxdemands ORDER BY fsequence"), "forder", "faction", "fpnumb", "fsequence", "frqqty", "fusedqty"))

        ' Deleted document rows name the order lines to resend: line 1 with its components and phase.
        amb.Esegui("DELETE FROM NETPRO.DBO.fxorders; DELETE FROM NETPRO.DBO.fxjobs; DELETE FROM NETPRO.DBO.fxdemands")
        Dim ds As DataSet = Testa("T", "B", 3)
        Tab(ds, "CORPO_DEL", "mm_ortipo mm_oranno mm_orserie mm_ornum mm_orriga", {"H", 2026, "A", 9, 1})
        Assert.True(amb.oLB.SalvaOrdineAggNetPro(ds, "N", "NETPRO", "", dbConn))
        Assert.Equal("H26A0000000090001", Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxorders"), "forder"))
        Assert.Equal("H26A0000000090001|10", Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxjobs"), "forder", "foperatn"))
        Assert.Equal("Y26A0000000090001 ; Y26A0000000090002", Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxdemands ORDER BY forder"), "forder"))
        ' Two batches: the one from the earlier call and this one.
        Assert.Equal(2, amb.Leggi("SELECT * FROM NETPRO.DBO.fxbatches").Rows.Count)

        ' A customer order sends each line with one demand for the item itself, operation 0.
        ds = Testa("R", "A", 8)
        Tab(ds, "CORPO", "ec_tipork ec_anno ec_serie ec_numdoc ec_riga ec_netpid ec_netpstatus ec_flevas ec_descr xxo_fase ec_fase ec_codart ec_magaz ec_commeca ec_quant ec_quaeva ec_dtrichini ec_datcons ec_dtpianini",
            {"R", 2026, "A", 8, 1, "", "", "N", "Bicicletta", "", 0, "BIC", 1, 0, 2D, 0D, New Date(2026, 5, 10), New Date(2026, 6, 1), New Date(2026, 5, 11)},
            {"R", 2026, "A", 8, 2, "", "", "N", "Bullone", "Zincatura", 3, "BUL", 1, 0, 50D, 10D, New Date(2026, 5, 10), New Date(2026, 6, 1), New Date(2026, 5, 11)})
        Assert.True(amb.oLB.SalvaOrdineAggNetPro(ds, "N", "NETPRO", "", dbConn))
        Assert.Equal("R26A0000000080001|INS|BIC|SELL ; R26A0000000080002|INS|BUL.3|SELL",
                     Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxorders WHERE forder LIKE 'R%' ORDER BY forder"), "forder", "faction", "fpnumb", "ftype"))
        ' Each line's single demand has operation 0 and the item itself as part, with the phase
        ' after a dot when not 0, the line number as sequence and the evaded quantity as used.
        Assert.Equal("R26A0000000080001|0|BIC|1|2|0 ; R26A0000000080002|0|BUL.3|2|50|10",
                     Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxdemands WHERE forder LIKE 'R%' ORDER BY forder"), "forder", "foperatn", "fpnumb", "fsequence", "frqqty", "fusedqty"))
    End Sub

    <Fact>
    Public Sub DeleteDocAggNetPro_OrdineDiProduzioneIntero()
        Dim amb As New Ambiente
        OrdineDiProduzioneMovimentato(amb)
        amb.Esegui("INSERT INTO movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_codart, mo_fase, mo_netpid) VALUES ('PROVA', 'H', 2026, 'A', 9, 3, 'SEL', 0, '')")
        Dim ds As DataSet = Testa("H", "A", 9)
        Tab(ds, "CORPO", "ec_riga ec_flevas", {1, "C"}, {2, "N"}, {3, "N"})
        Dim dbConn As DbConnection = Nothing

        Assert.True(amb.oLB.DeleteDocAggNetPro(ds, "D", "NETPRO", dbConn))

        ' Each line known to the scheduler once; the picking orders and phases once for the document.
        Assert.Equal("H26A0000000090001|DEL ; H26A0000000090002|DEL", Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxorders ORDER BY forder"), "forder", "faction"))
        Assert.Equal("Y26A0000000090001|0|ACC|1|DEL ; Y26A0000000090002|0|VIT.1|2|DEL",
                     Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxdemands ORDER BY forder"), "forder", "foperatn", "fpnumb", "fsequence", "faction"))
        Assert.Equal("H26A0000000090001|10|DEL", Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxjobs"), "forder", "foperatn", "faction"))
        Assert.Equal("ALGN|ORD|REL", Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxbatches"), "faction", "ftype", "fstatus"))
        ' fxbatches is in the UNION too, so the single row means every row written belongs to the
        ' one batch recorded.
        Assert.Equal(1, amb.Leggi("SELECT fbatch FROM NETPRO.DBO.fxorders UNION SELECT fbatch FROM NETPRO.DBO.fxdemands UNION SELECT fbatch FROM NETPRO.DBO.fxjobs UNION SELECT fbatch FROM NETPRO.DBO.fxbatches").Rows.Count)
        ' No company row changes.
        Assert.Equal(4, amb.Leggi("SELECT * FROM movord WHERE mo_netpid <> ''").Rows.Count)
    End Sub

    <Fact>
    Public Sub DeleteDocAggNetPro_RigheTenuteETipiEsclusi()
        Dim amb As New Ambiente
        amb.Esegui("INSERT INTO movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_codart, mo_fase, mo_netpid) VALUES " &
                   "('PROVA', 'R', 2026, 'A', 8, 1, 'TEL', 0, 'R26A0000000080001'), ('PROVA', 'R', 2026, 'A', 8, 2, 'BUL', 3, 'R26A0000000080002'), " &
                   "('PROVA', 'R', 2026, 'A', 8, 3, 'DAD', 0, 'R26A0000000080003')")
        Dim ds As DataSet = Testa("R", "A", 8)
        Tab(ds, "CORPO", "ec_riga ec_flevas", {1, "N"}, {2, ""}, {3, "C"})
        Dim dbConn As DbConnection = Nothing
        ' An empty scheduler database name: the call returns True and writes nothing.
        Assert.True(amb.oLB.DeleteDocAggNetPro(ds, "D", "", dbConn))
        ' Type Q is not handled: True and nothing written.
        Assert.True(amb.oLB.DeleteDocAggNetPro(Testa("Q", "A", 8), "D", "NETPRO", dbConn))
        Assert.Equal(0, amb.Leggi("SELECT * FROM NETPRO.DBO.fxbatches").Rows.Count)

        ' Outside whole-document deletion, lines marked 'C' stay; the others go with their phase in the code.
        Assert.True(amb.oLB.DeleteDocAggNetPro(ds, "M", "NETPRO", dbConn))
        Assert.Equal("R26A0000000080001 ; R26A0000000080002", Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxorders ORDER BY forder"), "forder"))
        Assert.Equal("R26A0000000080001|TEL|1 ; R26A0000000080002|BUL.3|2",
                     Righe(amb.Leggi("SELECT * FROM NETPRO.DBO.fxdemands ORDER BY forder"), "forder", "fpnumb", "fsequence"))
        ' Customer order lines have no phases, so no job is written.
        Assert.Equal(0, amb.Leggi("SELECT * FROM NETPRO.DBO.fxjobs").Rows.Count)
    End Sub

    <Fact>
    Public Sub GetStatusEXEOrdineNetpro_SoloLaRigaPrelevata()
        Dim amb As New Ambiente
        amb.Esegui("INSERT INTO movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_netpid, mo_netpstatus) VALUES " &
                   "('PROVA', 'Y', 2026, 'A', 9, 1, 'Y26A0000000090001', 'EXE'), ('PROVA', 'Y', 2026, 'A', 9, 2, 'Y26A0000000090002', 'REL')")
        Assert.True(amb.oLB.GetStatusEXEOrdineNetpro("PROVA", "Y", 2026, "A", 9, 1))
        Assert.False(amb.oLB.GetStatusEXEOrdineNetpro("PROVA", "Y", 2026, "A", 9, 2))
        Assert.False(amb.oLB.GetStatusEXEOrdineNetpro("PROVA", "Y", 2026, "A", 9, 3))
        Assert.False(amb.oLB.GetStatusEXEOrdineNetpro("ALTRA", "Y", 2026, "A", 9, 1))
    End Sub

    <Fact>
    Public Sub NetProCallSocket_ImportaIlBatch()
        Dim amb As New Ambiente
        Dim lsn As TcpListener = Ascolta()
        Imposta(amb, "MESSOCKET_PROVA", "127.0.0.1:" & CType(lsn.LocalEndpoint, IPEndPoint).Port, "MESUSER_PROVA", "mes", "MESPWD_PROVA", "pw")
        ' Batch type ORD turns into the IMPORD command and ART, below, into IMPORT; the user comes
        ' from MESUSER.
        Assert.True(amb.oLB.NetProCallSocket("PROVA", "ORD", "1234"))
        Assert.Equal("LOGON mes pw" & vbLf & "IMPORD #BATCH=1234" & vbLf, Ricevuto(lsn))
        Assert.True(amb.oLB.NetProCallSocket("PROVA", "ART", "1235"))
        Assert.Equal("LOGON mes pw" & vbLf & "IMPORT #BATCH=1235" & vbLf, Ricevuto(lsn))
        lsn.Stop()
    End Sub

    <Fact>
    Public Sub NetProCallSocket_SenzaImpostazioneOServizio()
        Dim amb As New Ambiente
        Dim lsn As TcpListener = Ascolta()
        Dim nPorta As Integer = CType(lsn.LocalEndpoint, IPEndPoint).Port
        ' A listener is opened and closed at once to get a port on which nothing listens.
        Dim lsnChiuso As TcpListener = Ascolta()
        Dim nPortaChiusa As Integer = CType(lsnChiuso.LocalEndpoint, IPEndPoint).Port
        lsnChiuso.Stop()
        ' PROVA has no socket setting at all, SENZAUT has a blank user, and SPENTA points to the
        ' closed port.
        Imposta(amb, "MESSOCKET_SENZAUT", "127.0.0.1:" & nPorta, "MESUSER_SENZAUT", " ", "MESSOCKET_SPENTA", "127.0.0.1:" & nPortaChiusa)
        ' No setting for the company, a blank user, or no service listening: nothing arrives, still True.
        Assert.True(amb.oLB.NetProCallSocket("PROVA", "ORD", "1"))
        Assert.True(amb.oLB.NetProCallSocket("SENZAUT", "ORD", "2"))
        ' The connection to the closed port fails, yet the result stays True.
        Assert.True(amb.oLB.NetProCallSocket("SPENTA", "ORD", "3"))
        ' A short wait is enough, as none of the three calls should connect to the live listener.
        Assert.Null(Ricevuto(lsn, 300))
        lsn.Stop()
    End Sub

    <Fact>
    Public Sub NetProCallSocket_PortaPredefinita2157()
        Dim amb As New Ambiente
        Dim lsn As TcpListener = Ascolta(2157)
        ' The address has no port, so the call must connect to 2157, where the listener waits.
        Imposta(amb, "MESSOCKET_PROVA", "127.0.0.1")
        Assert.True(amb.oLB.NetProCallSocket("PROVA", "ORD", "77"))
        ' Only the end of the message is checked, as the logon carries the default user and no
        ' password setting.
        Assert.EndsWith("IMPORD #BATCH=77" & vbLf, Ricevuto(lsn))
        lsn.Stop()
    End Sub

    ''' <summary>Accounts 1001 (declarations) and 1002 (none), with three declarations of 1001.</summary>
    Private Shared Sub Dichiarazioni(amb As Ambiente)
        ' Account 1001 has only an_numdicp filled, 1003 only an_numdic, and 1002 a blank and a
        ' NULL, to cover each case of the check below.
        amb.Esegui("INSERT INTO anagra (codditt, an_conto, an_descr1, an_tipo, an_numdic, an_numdicp) VALUES ('PROVA', 1001, 'Rossi', 'C', '', '12'), ('PROVA', 1002, 'Bianchi', 'C', ' ', NULL), ('PROVA', 1003, 'Verdi', 'F', '7', NULL)")
        ' Declaration 2025/1 is closed; 2026/2 (type 2) and 2026/5 (type 3) are open, and 5 starts
        ' in the second half of the year.
        amb.Esegui("INSERT INTO dichint (codditt, di_tipo, di_anno, di_numero, di_conto, di_tipodich, di_datainval, di_datascad, di_chiusa) VALUES ('PROVA', 'C', 2025, 1, 1001, '1', '2025-01-01 00:00:00', '2025-12-31 00:00:00', 'S'), " &
                   "('PROVA', 'C', 2026, 2, 1001, '2', '2026-01-01 00:00:00', '2026-12-31 00:00:00', 'N'), " &
                   "('PROVA', 'C', 2026, 5, 1001, '3', '2026-07-01 00:00:00', '2026-12-31 00:00:00', 'N')")
    End Sub

    <Fact>
    Public Sub DichiarazioniDIntento_SoggettoElencoEPlafond()
        Dim amb As New Ambiente
        Dichiarazioni(amb)
        amb.Esegui("INSERT INTO moviva (codditt, mi_datreg, mi_numreg, mi_riga) VALUES ('PROVA', '2026-03-01 00:00:00', 40, 1), ('PROVA', '2026-03-01 00:00:00', 40, 2), ('PROVA', '2026-04-01 00:00:00', 41, 1)")
        amb.Esegui("INSERT INTO tabciva (tb_codciva, tb_tipiva) VALUES (30, '3'), (22, '1')")
        amb.Esegui("INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_contocf, pn_codiva, pn_causale, pn_csriga, pn_dianno, pn_dinumero) VALUES ('PROVA', '2026-03-01 00:00:00', 40, 1, 1001, 30, 0, 0, 2026, 2), ('PROVA', '2026-03-01 00:00:00', 40, 2, 1001, 22, 0, 0, 2026, 2), " &
                   "('PROVA', '2026-04-01 00:00:00', 41, 1, 1001, 30, 0, 0, 2026, 2)")
        amb.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_flfatt, tm_flcont, tm_tiporkfat, tm_annfat, tm_alffat, tm_numfat) VALUES ('PROVA', 'B', 2026, 'A', 10, 1001, 'N', 'N', ' ', 0, ' ', 0), ('PROVA', 'B', 2026, 'A', 11, 1001, 'N', 'N', 'D', 2026, 'A', 20), " &
                   "('PROVA', 'B', 2026, 'A', 12, 1001, 'N', 'N', 'D', 2026, 'A', 21), ('PROVA', 'U', 2026, 'A', 13, 1001, 'N', 'N', ' ', 0, ' ', 0), " &
                   "('PROVA', 'D', 2026, 'A', 20, 1001, 'S', 'S', ' ', 0, ' ', 0), ('PROVA', 'D', 2026, 'A', 21, 1001, 'S', 'N', ' ', 0, ' ', 0)")
        amb.Esegui("INSERT INTO testmagc (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_dianno, tm_dinumero) VALUES ('PROVA', 'B', 2026, 'A', 10, 2026, 2), ('PROVA', 'B', 2026, 'A', 11, 2026, 2), ('PROVA', 'B', 2026, 'A', 12, 2026, 2), ('PROVA', 'U', 2026, 'A', 13, 2026, 2)")

        ' 1001 and 1003 count as having declarations, 1002 does not, and an unknown account gives
        ' False.
        Assert.True(amb.oLB.IsSoggettoconDichiarazioni("PROVA", 1001))
        Assert.True(amb.oLB.IsSoggettoconDichiarazioni("PROVA", 1003))
        Assert.False(amb.oLB.IsSoggettoconDichiarazioni("PROVA", 1002))
        Assert.False(amb.oLB.IsSoggettoconDichiarazioni("PROVA", 9999))

        Dim dsHldi As DataSet = Nothing
        ' With closed declarations included, all three come back, newest year and number first,
        ' with the account description joined in.
        Assert.True(amb.oLB.GetDichint("PROVA", 1001, "T", True, False, False, "", dsHldi))
        Assert.Equal("2026|5|Rossi ; 2026|2|Rossi ; 2025|1|Rossi", Righe(dsHldi.Tables("DICHINT"), "di_anno", "di_numero", "xx_descr1"))

        Dim ds As DataSet = Nothing
        Dim bNoPlafond As Boolean = True
        ' bNoPlafond starts True, so the False that follows shows the method sets it for a type-2
        ' declaration.
        Assert.True(amb.oLB.LeggiDatiPlafondDich("PROVA", "C", 2026, 2, True, bNoPlafond, ds))
        Assert.False(bNoPlafond)
        Assert.Equal("2", Righe(ds.Tables("DICHINT"), "di_tipodich"))
        ' Journal rows of the declaration on VAT codes of type 3 only.
        Assert.Equal("40|1 ; 41|1", Righe(New DataView(ds.Tables("PRINOT"), "", "pn_numreg", DataViewRowState.CurrentRows).ToTable, "pn_numreg", "pn_riga"))
        ' Stock documents not yet invoiced, or whose invoice is not posted; never type U.
        Assert.Equal("10 ; 12", Righe(New DataView(ds.Tables("TESTMAG"), "", "tm_numdoc", DataViewRowState.CurrentRows).ToTable, "tm_numdoc"))
    End Sub

    <Fact>
    Public Sub DichiarazioniDIntento_FiltriESenzaPlafond()
        Dim amb As New Ambiente
        Dichiarazioni(amb)
        Dim dsHldi As DataSet = Nothing
        ' Without closed declarations, 2025/1 drops out.
        amb.oLB.GetDichint("PROVA", 1001, "T", False, False, False, "", dsHldi)
        Assert.Equal("5 ; 2", Righe(dsHldi.Tables("DICHINT"), "di_numero"))
        ' "2" keeps only declarations of that type in place of "T".
        amb.oLB.GetDichint("PROVA", 1001, "2", True, False, False, "", dsHldi)
        Assert.Equal("2", Righe(dsHldi.Tables("DICHINT"), "di_numero"))
        ' Valid on a date: both bounds inclusive.
        amb.oLB.GetDichint("PROVA", 1001, "T", True, False, True, "30/06/2026", dsHldi)
        Assert.Equal("2", Righe(dsHldi.Tables("DICHINT"), "di_numero"))
        amb.oLB.GetDichint("PROVA", 1001, "T", True, False, True, "15/07/2026", dsHldi)
        Assert.Equal("5 ; 2", Righe(dsHldi.Tables("DICHINT"), "di_numero"))
        ' An account without declarations still gives True, with an empty DICHINT table.
        Assert.True(amb.oLB.GetDichint("PROVA", 1002, "T", True, False, False, "", dsHldi))
        Assert.Equal(0, dsHldi.Tables("DICHINT").Rows.Count)

        ' A declaration of type 3, or none: no plafond, and only the DICHINT table.
        Dim ds As DataSet = Nothing
        Dim bNoPlafond As Boolean = False
        Assert.True(amb.oLB.LeggiDatiPlafondDich("PROVA", "C", 2026, 5, True, bNoPlafond, ds))
        Assert.True(bNoPlafond)
        Assert.Equal(1, ds.Tables.Count)
        bNoPlafond = False
        ' Type F 2026/2 does not exist, so the table is empty and there is no plafond.
        Assert.True(amb.oLB.LeggiDatiPlafondDich("PROVA", "F", 2026, 2, True, bNoPlafond, ds))
        Assert.True(bNoPlafond)
        Assert.Equal(0, ds.Tables("DICHINT").Rows.Count)
        ' Without the stock-document link, no TESTMAG table.
        Assert.True(amb.oLB.LeggiDatiPlafondDich("PROVA", "C", 2026, 2, False, bNoPlafond, ds))
        Assert.False(bNoPlafond)
        Assert.True(ds.Tables.Contains("PRINOT"))
        Assert.False(ds.Tables.Contains("TESTMAG"))
    End Sub

    <Fact>
    Public Sub CollegaMGDI_SoloNDisattiva()
        Dim amb As New Ambiente
        amb.Esegui("INSERT INTO anaditac (codditt, ac_mgdi) VALUES ('PROVA', 'N'), ('ALTRA', 'S'), ('TERZA', NULL)")
        ' Only an explicit "N" turns the link off: "S" and NULL turn it on, and a company with no
        ' row gives False.
        Assert.False(amb.oLB.CollegaMGDI("PROVA"))
        Assert.True(amb.oLB.CollegaMGDI("ALTRA"))
        Assert.True(amb.oLB.CollegaMGDI("TERZA"))
        Assert.False(amb.oLB.CollegaMGDI("QUARTA"))
    End Sub

    <Fact>
    Public Sub CheckCoerenzaTaglieQtaTCO_SenzaChiaveSiFermaAlCancello()
        Dim amb As New Ambiente
        ' There is no activation key: the check stops at its gate. The company database lacks the
        ' size tables the check reads (artdefxtc, tabtagl, movmagtc, ...), so any query would raise.
        Assert.Equal(0, amb.oApp.ActKey.ModuliExtAcquistati)
        ' The non-empty starting text shows that the call clears strErr.
        Dim strErr As String = "precedente"
        Assert.True(amb.oLB.CheckCoerenzaTaglieQtaTCO("PROVA", strErr))
        Assert.Equal("", strErr)
    End Sub

End Class
