' Regenerates the analytic-accounting rows in PRIANA2 for a single warehouse document, identified
' by company, type, year, series and number. The method first stages one ttkeys row for each
' qualifying movmag line under the caller's instid. It then obtains a block of PX progressives
' from tabnuma and turns each staged key into a pair of PRIANA2 rows that share one progressive
' and carry opposite signs. Work rows and the SpesePiede rows are written by
' ScriviPriana2DaTestmag_Lavorazioni and ScriviPriana2DaTestmag_SpesePiede, which receive the same
' connection, instid and fiscal-year code. Every statement runs on the passed dbConn.
Option Strict Off
Option Explicit On

Imports System.Data.Common

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLN
Imports SytaVan.CLE__APP
Imports SytaVan.CLS__LOG
Imports SytaVan.CLE__LOG

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

#Region "Dichiarazioni"

#End Region

#Region "Movimenti di magazzino"

    ''' <summary>
    ''' Returns True even when nothing is written: on the early exit, when no fiscal year contains
    ''' strDatdoc, or when that year has tb_gestcadp = 'N'. It returns False only when one of the
    ''' two delegated writers returns False, and any exception is rethrown rather than returned. A
    ''' strTipork of 'T' is matched against movmag rows of type 'U', while the delegates still
    ''' receive 'T'.
    ''' </summary>
    Public Overridable Function ScriviPriana2DaTestmag(ByVal strDitta As String, _
                                                        ByVal strTipork As String, _
                                                        ByVal nAnno As Integer, _
                                                        ByVal strSerie As String, _
                                                        ByVal lNumdoc As Integer, _
                                                        ByVal strDatdoc As String, _
                                                        ByRef dbConn As DbConnection, _
                                                        ByVal lIITtkeys As Integer, _
                                                        ByVal bRiscriviSoloScarichieQtaProd As Boolean, _
                                                        ByVal bEscludiLavorazTerziste As Boolean, _
                                                        ByVal bEscludiSpesePiede As Boolean) As Boolean
        '********************************************************************
        'attivita
        '   riscrive la CONTABIL del MAGAZZINO
        'formali
        ' strDitta: codice della ditta
        ' strTipork: tipo RK da elaborare
        ' nAnno: anno
        ' strSerie: serie
        ' lNumdoc: numero documento
        ' strDatdoc: data documento
        ' dbConn: connessione
        ' lIITtkeys: chiave della tabella TTKEYS
        '   in ttkeys viene messo l'ID della tabella tmp_mm_cont non l'ID della movmag
        '   perché per ogni movmag viene messa 2 volte (Dare o Avere) non è quindi detto
        '   che per una movmag ci sia solo una chiave, ci può essere anche due chiavi. 
        ' bRiscriviSoloScarichieQtaProd: se passato a true riscrive le contabil solo per le quantità
        '   degli scarichi (o da magazzino) e non riscrive le contabil delle produzioni perché
        '   per esempio per le commesse le produzioni vengono scritte sulla sottoscorta.
        ' bEscludiLavorazTerziste: se passato a true non scrive in contabil le lavorazioni delle spese in terzista
        '   in quanto vengono spesate singolarmente con le fatture.
        'ritorna
        '   TRUE = riscrittura automatica riuscita
        '   FALSE = problemi, vedi la libreria dei LOG
        '********************************************************************

        Dim strSQL As String = ""
        ' Lowest ke_progr staged for this instid; subtracting it rebases the staged keys to zero
        ' before nPrimoProgrPX is added.
        Dim nProgrTtkey As Integer = 0
        ' Row count returned by the ttkeys INSERT; it sizes the PX block set in tabnuma and the
        ' range passed to bussp_aggpria2comp.
        Dim nNumRigaScritte As Integer = 0
        ' DataTable shared by the lookups; it is emptied in Finally on every exit path.
        Dim Rec As New DataTable
        ' First PX progressive returned by LegNuma; the PRIANA2 progressives for this document
        ' start here.
        Dim nPrimoProgrPX As Integer = 0
        ' Fiscal-year code read from tabesco, written as a literal into pa2_escomp and passed on
        ' to both delegated writers.
        Dim nEscomp As Integer = 0

        ' With bRiscriviSoloScarichieQtaProd set, only 'T' documents go on; every other type
        ' returns True at once without touching ttkeys. Failures below are wrapped together with
        ' the SQL held in strSQL at that moment.
        Try
            '***
            '*** condizioni di uscita
            '***
            If (bRiscriviSoloScarichieQtaProd And strTipork <> "T") Then
                ' se ho richiesto la riscrittura di SOLO gli scarichi e la produzione e il tipork non è
                ' una riga normale, esco senza fare nulla perché non c'è ne nulla da fare
                Return True
            End If

            '***
            '*** cancello la tabella TTKEYS per questo instid
            '***
            strSQL = "DELETE FROM ttkeys " & _
                            "WHERE codditt = " & CStrSQL(strDitta) & " AND " & _
                            "instid = " & lIITtkeys
            ' Removes keys left under this instid for the company, because both PRIANA2 inserts
            ' read every ttkeys row with this instid; leftover keys would turn into extra entries.
            oCldBase.Execute(strSQL, DBTIPO.DBAZI, dbConn)

            '***
            '*** in prima battuta cerco l'esercizio della data documento e verifico
            '*** che il gestcadp sia messo a qualche cosa di diverso da N.
            '***
            strSQL = "SELECT tb_codesco, tb_gestcadp FROM tabesco " & _
                        "WHERE codditt = " & CStrSQL(strDitta) & " AND " & _
                        "tb_dtineser <= " & CDataSQL(strDatdoc) & " AND " & _
                        "tb_dtfieser >= " & CDataSQL(strDatdoc)
            ' The fiscal year is the tabesco row whose start and end dates enclose the document
            ' date, both bounds inclusive; only the first returned row is read.
            Rec = oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, dbConn)
            If Rec.Rows.Count = 0 Then
                ' Non esiste l'esercizio, ESCO 
                ' non imposto alcun LOG perché già il test a monte
                ' dell'esistenza dell'esercizio fatto prima della chiamata della procedura
                ' di riscrittura dà un log 
                Return True
            End If
            ' Compares against the exact string 'N'; any other value, including blank, lets the
            ' rewrite go ahead.
            If Rec.Rows(0).Item("tb_gestcadp").ToString = "N" Then
                ' il parametro dell'esercizio per gestire o meno la contabilità analitica
                ' è messa a N, ESCO, non faccio nulla
                Return True
            End If
            '***
            '*** mi prendo il codice dell'esercizio che userò per ogni riga.
            '*** nel caso venga cambiato qualche cosa in questa fase devo andare a rivedere
            '*** l'SQL di INSERT che sto per eseguire perché dovrò prendere l'esercizio
            '*** come ritornato in questa riga
            '***
            nEscomp = NTSCInt(Rec.Rows(0).Item("tb_codesco"))
            ' Rows are emptied here; Rec is assigned again only if keys get staged.
            Rec.Clear()

            '***
            '*** Per ogni riga della movmag inserisco due righe sulla PRIANA2: una per il conto sulle movmag
            '*** e un'altra riga per il conto contropartita
            '***
            strSQL = "INSERT INTO ttkeys (instid, codditt, ke_tipork, ke_anno, ke_serie, " & _
                            "ke_numdoc, ke_riga, " & _
                            " ke_vers, " & _
                            "ke_lead, " & _
                            "ke_conto, " & _
                            "ke_coddest, " & _
                            "ke_datreg, " & _
                            "ke_olprogr, " & _
                            "ke_numrata) " & _
                " SELECT " & _
                            lIITtkeys & ", " & _
                            "movmag.codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, " & _
                            " CASE WHEN mm_tipork = 'U' THEN 1 " & _
                                "ELSE CASE WHEN tabcaum.tb_testci = 'D' OR tabcaum.tb_testci = 'E' THEN 1 " & _
                                    "ELSE CASE WHEN tabcaum.tb_testci = 'A' OR tabcaum.tb_testci = 'B' THEN -1 " & _
                                    "ELSE 0 " & _
                                    "END " & _
                                "END " & _
                            "END, " & _
                            "tb_codcacadd, " & _
                            " tabcove.tb_concovag, " & _
                            " CASE WHEN mm_magaz2 = km_magaz AND mm_magaz2 <> 0 AND (tabcaum.tb_testci = 'D' OR tabcaum.tb_testci = 'E') THEN tabcove.tb_concova2 ELSE mm_contocontr END, " & _
                            " tm_datdoc, tm_codcli, tabmaga.tb_codstab " & _
                                " FROM ((((((" & oCldBase.strJoinTestmagMovmag & ") " & _
                            " INNER JOIN keymag ON movmag.codditt = keymag.codditt AND movmag.mm_tipork = keymag.km_tipork " & _
                                " AND movmag.mm_anno = keymag.km_anno AND movmag.mm_serie = keymag.km_serie " & _
                                " AND movmag.mm_numdoc = keymag.km_numdoc AND movmag.mm_riga = keymag.km_riga) " & _
                            " INNER JOIN tabcaum ON keymag.km_causale = tabcaum.tb_codcaum) " & _
                            " INNER JOIN tabcaca ON tabcaum.tb_codcacadd = tabcaca.tb_codcaca) " & _
                            " INNER JOIN tabmaga ON keymag.codditt = tabmaga.codditt AND keymag.km_magaz = tabmaga.tb_codmaga) " & _
                            " INNER JOIN tabcove ON movmag.codditt = tabcove.codditt AND movmag.mm_controp = tabcove.tb_codcove) " & _
                            " LEFT JOIN anagra ON tabcove.codditt = anagra.codditt AND tabcove.tb_concove = anagra.an_conto " & _
                            " WHERE movmag.codditt = " & CStrSQL(strDitta) & " AND " & _
                                    "mm_tipork = " & CStrSQL(IIf(strTipork = "T", "U", strTipork).ToString) & " AND " & _
                                    "mm_anno = " & nAnno & " AND " & _
                                    "mm_serie = " & CStrSQL(strSerie) & " AND " & _
                                    "mm_numdoc = " & lNumdoc & " AND " & _
                                    "tb_codcacadd <> 0 " & _
                                    " AND tabcaum.tb_testci <> ' ' " & _
                                    " AND ((tb_concove = 0 AND tb_concova <> 0) OR " & _
                                        "an_flci <> ' ') " & _
                                    " AND (movmag.mm_quant <> 0 or mm_valore <> 0)"
            ' Execute returns the affected row count. A movmag line of the document becomes a key
            ' when its causal has a non-zero tb_codcacadd and a non-blank tb_testci, the tabcove
            ' account test passes, and quantity or value is non-zero. ke_vers is 1 for 'U' lines
            ' or testci D/E, -1 for A/B, otherwise 0. ke_conto takes tb_concovag. ke_coddest takes
            ' mm_contocontr, or tb_concova2 when mm_magaz2 equals km_magaz, is non-zero, and
            ' testci is D or E.
            nNumRigaScritte = oCldBase.Execute(strSQL, DBTIPO.DBAZI, dbConn)
            ' With no staged keys, the PX counter is not moved and no PRIANA2 rows are written,
            ' but Lavorazioni and SpesePiede still run below.
            If nNumRigaScritte > 0 Then ' ci sono righe da marchiare
                '***
                '*** leggo il primo progressivo inserito in ttkeys
                '***
                strSQL = "SELECT min(ke_progr) as progr FROM ttkeys " & _
                                "WHERE codditt = " & CStrSQL(strDitta) & " AND " & _
                                "instid = " & lIITtkeys
                Rec = oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, dbConn)
                ' MIN runs over a non-empty set here, so the single returned row holds a value.
                nProgrTtkey = NTSCInt(Rec.Rows(0).Item("progr"))
                Rec.Clear()

                '***
                '*** Prendo i numeri di protocollo disponibili per la contabilità analitica
                '***
                'ID di lavoro
                nPrimoProgrPX = LegNuma(strDitta, "PX", " ", 0, True, dbConn)
                ' Advances the counter by the number of keys. For example, if LegNuma returns 101
                ' and 3 keys were staged, tb_numprog becomes 104 and the entries map to 101, 102
                ' and 103 when the staged ke_progr values are consecutive.
                strSQL = "UPDATE tabnuma SET tb_numprog = " & _
                                nPrimoProgrPX + nNumRigaScritte & _
                            " WHERE codditt = " & CStrSQL(strDitta) & _
                                " AND tb_numtipo = 'PX'"
                oCldBase.Execute(strSQL, DBTIPO.DBAZI, dbConn)

                '***
                '*** 1 riga        conto sulle movmag, dare
                '***
                strSQL = "INSERT INTO PRIANA2 (codditt, pa2_progr, pa2_rigarg, pa2_escomp, pa2_conto, pa2_codcena, " & _
                            " pa2_codcfam, pa2_commeca, pa2_subcommeca, pa2_idwbs, pa2_coddivi, pa2_codstab, pa2_unmis, pa2_quant, pa2_quantda, " & _
                            " pa2_darave, pa2_importo, pa2_importoda, pa2_idrigacontrop, pa2_origine, " & _
                            " pa2_mmtipork, pa2_mmanno, pa2_mmserie, pa2_mmnumdoc, pa2_mmriga, pa2_datdoc, pa2_numdoc, " & _
                            " pa2_alfdoc, pa2_datreg, pa2_numreg, pa2_riga, pa2_datini, pa2_datfin, " & _
                            " pa2_integr, pa2_contocg, pa2_codcaca, pa2_lcerigaa, " & _
                            " pa2_codart, pa2_fase, pa2_codcli, pa2_ultagg, pa2_opnome, pa2_mmtiporkt) " & _
                 "SELECT movmag.codditt, ke_progr - " & nProgrTtkey & " + " & nPrimoProgrPX & ", " & _
                            " CASE WHEN ke_vers = 1 THEN 1 ELSE 2 END, " & nEscomp & ", ac_conto, " & _
                            " CASE WHEN ac_richcena = 'N' THEN 0 ELSE movmag.mm_codcena END, " & _
                            " CASE WHEN ac_richcfam = 'N' THEN ' ' ELSE movmag.mm_codcfam END, " & _
                            " CASE WHEN ac_richcomm = 'N' THEN 0 ELSE movmag.mm_commeca END, " & _
                            " CASE WHEN ac_richcomm = 'N' THEN ' ' ELSE movmag.mm_subcommeca END, " & _
                            " CASE WHEN ac_richcomm = 'N' THEN 0 ELSE movmag.mm_pmtaskid END, " & _
                            " CASE WHEN ac_richdivi = 'N' THEN 0 ELSE movmag.mm_coddivi END, " & _
                            " CASE WHEN ac_richstab = 'N' THEN 0 ELSE ke_numrata END, " & _
                            " CASE WHEN (tb_dqta = 'S' AND ke_vers = 1) OR (tb_aqta = 'S' AND ke_vers = -1) THEN movmag.mm_unmis ELSE ' ' END, " & _
                            " CASE WHEN (tb_dqta = 'S' AND ke_vers = 1) OR (tb_aqta = 'S' AND ke_vers = -1) THEN movmag.mm_quant * ke_vers ELSE 0 END, " & _
                            " CASE WHEN (tb_dqta = 'S' AND ke_vers = 1) OR (tb_aqta = 'S' AND ke_vers = -1) THEN movmag.mm_quant ELSE 0 END, " & _
                            " CASE WHEN ke_vers = 1 THEN 'D' ELSE 'A' END, " & _
                            " movmag.mm_valore * ke_vers, movmag.mm_valore, " & _
                            " CASE WHEN ke_vers = 1 THEN 2 ELSE 1 END, 'M', " & _
                            " movmag.mm_tipork, movmag.mm_anno, movmag.mm_serie, movmag.mm_numdoc, movmag.mm_riga, " & _
                            " ke_datreg, movmag.mm_numdoc, movmag.mm_serie, ke_datreg, 0, 0, " & _
                            " CASE WHEN movmag.mm_tipork = 'U' THEN mmT.mm_datini ELSE movmag.mm_datini END, " & _
                            " CASE WHEN movmag.mm_tipork = 'U' THEN mmT.mm_datfin ELSE movmag.mm_datfin END, " & _
                            " 'N', 0, ke_lead, 0, " & _
                            " CASE WHEN ac_richarti = 'N' THEN ' ' ELSE " & _
                                "CASE WHEN movmag.mm_tipork = 'U' THEN mmT.mm_codart ELSE movmag.mm_codart END END, " & _
                            " CASE WHEN ac_richarti = 'N' THEN 0 ELSE " & _
                                "CASE WHEN movmag.mm_tipork = 'U' THEN mmT.mm_fase ELSE movmag.mm_fase END END, " & _
                            " CASE WHEN ac_richcli = 'N' THEN 0 ELSE ke_olprogr END, " & _
                            " movmag.mm_ultagg, " & CStrSQL(oApp.User.Nome) & ", " & _
                            " CASE WHEN movmag.mm_tipork = 'T' OR movmag.mm_tipork = 'U' THEN 'T' ELSE null END " & _
                            " FROM (((movmag INNER JOIN ttkeys ON movmag.codditt = ttkeys.codditt " & _
                            " AND movmag.mm_tipork = ttkeys.ke_tipork AND movmag.mm_anno = ttkeys.ke_anno " & _
                            " AND movmag.mm_serie = ttkeys.ke_serie AND movmag.mm_numdoc = ttkeys.ke_numdoc " & _
                            " AND movmag.mm_riga = ttkeys.ke_riga) " & _
                            " INNER JOIN anagca ON ttkeys.codditt = anagca.codditt AND ttkeys.ke_coddest = anagca.ac_conto) " & _
                            " INNER JOIN tabcaca ON ttkeys.ke_lead = tabcaca.tb_codcaca) " & _
                            " LEFT JOIN movmag AS mmT ON movmag.codditt = mmT.codditt AND movmag.mm_prtipo = mmT.mm_tipork " & _
                            " AND movmag.mm_pranno = mmT.mm_anno AND movmag.mm_prserie = mmT.mm_serie " & _
                            " AND movmag.mm_prnum = mmT.mm_numdoc AND movmag.mm_prriga = mmT.mm_riga " & _
                            " WHERE ttkeys.codditt = " & CStrSQL(strDitta) & " AND ttkeys.instid = " & lIITtkeys
                ' Writes the first row of each pair against the anagca account in ke_coddest.
                ' pa2_progr = ke_progr - nProgrTtkey + nPrimoProgrPX, so staged 57, 58, 59 with
                ' nProgrTtkey 57 and nPrimoProgrPX 101 give 101, 102, 103. With ke_vers 1 the row
                ' is 'D', with rigarg 1, idrigacontrop 2 and importo +mm_valore. With -1 it is
                ' 'A', with rigarg 2, idrigacontrop 1 and importo -mm_valore. Each analytic
                ' dimension is kept only where the account's ac_rich flag is not 'N'. For 'U'
                ' lines, dates, article and phase come from the linked mmT line.
                oCldBase.Execute(strSQL, DBTIPO.DBAZI, dbConn)
                '***
                '*** 2 riga        conto di contropartita movmag, avere
                '***
                strSQL = "INSERT INTO PRIANA2 (codditt, pa2_progr, pa2_rigarg, pa2_escomp, pa2_conto, pa2_codcena, " & _
                            " pa2_codcfam, pa2_commeca, pa2_subcommeca, pa2_idwbs, pa2_coddivi, pa2_codstab, pa2_unmis, pa2_quant, pa2_quantda, " & _
                            " pa2_darave, pa2_importo, pa2_importoda, pa2_idrigacontrop, pa2_origine, " & _
                            " pa2_mmtipork, pa2_mmanno, pa2_mmserie, pa2_mmnumdoc, pa2_mmriga, pa2_datdoc, pa2_numdoc, " & _
                            " pa2_alfdoc, pa2_datreg, pa2_numreg, pa2_riga, pa2_datini, pa2_datfin, " & _
                            " pa2_integr, pa2_contocg, pa2_codcaca, pa2_lcerigaa, " & _
                            " pa2_codart, pa2_fase, pa2_codcli, pa2_ultagg, pa2_opnome, pa2_mmtiporkt) " & _
                 "SELECT movmag.codditt, ke_progr - " & nProgrTtkey & " + " & nPrimoProgrPX & ", " & _
                            " CASE WHEN ke_vers = -1 THEN 1 ELSE 2 END, " & nEscomp & ", ac_conto, " & _
                            " CASE WHEN ac_richcena = 'N' THEN 0 ELSE movmag.mm_codcena END, " & _
                            " CASE WHEN ac_richcfam = 'N' THEN ' ' ELSE movmag.mm_codcfam END, " & _
                            " CASE WHEN ac_richcomm = 'N' THEN 0 ELSE movmag.mm_commeca END, " & _
                            " CASE WHEN ac_richcomm = 'N' THEN ' ' ELSE movmag.mm_subcommeca END, " & _
                            " CASE WHEN ac_richcomm = 'N' THEN 0 ELSE movmag.mm_pmtaskid END, " & _
                            " CASE WHEN ac_richdivi = 'N' THEN 0 ELSE movmag.mm_coddivi END, " & _
                            " CASE WHEN ac_richstab = 'N' THEN 0 ELSE ke_numrata END, " & _
                            " CASE WHEN (tb_dqta = 'S' AND ke_vers * -1 = 1) OR (tb_aqta = 'S' AND ke_vers * -1 = -1) THEN movmag.mm_unmis ELSE ' ' END, " & _
                            " CASE WHEN (tb_dqta = 'S' AND ke_vers * -1 = 1) OR (tb_aqta = 'S' AND ke_vers * -1 = -1) THEN movmag.mm_quant * ke_vers * -1 ELSE 0 END, " & _
                            " CASE WHEN (tb_dqta = 'S' AND ke_vers * -1 = 1) OR (tb_aqta = 'S' AND ke_vers * -1 = -1) THEN movmag.mm_quant ELSE 0 END, " & _
                            " CASE WHEN ke_vers = -1 THEN 'D' ELSE 'A' END, " & _
                            " movmag.mm_valore * ke_vers * -1, movmag.mm_valore, " & _
                            " CASE WHEN ke_vers = -1 THEN 2 ELSE 1 END, 'M', " & _
                            " movmag.mm_tipork, movmag.mm_anno, movmag.mm_serie, movmag.mm_numdoc, movmag.mm_riga, " & _
                            " ke_datreg, movmag.mm_numdoc, movmag.mm_serie, ke_datreg, 0, 0, " & _
                            " CASE WHEN movmag.mm_tipork = 'U' THEN mmT.mm_datini ELSE movmag.mm_datini END, " & _
                            " CASE WHEN movmag.mm_tipork = 'U' THEN mmT.mm_datfin ELSE movmag.mm_datfin END, " & _
                            " 'N', 0, ke_lead, 0, " & _
                            " CASE WHEN ac_richarti = 'N' THEN ' ' ELSE movmag.mm_codart END, " & _
                            " CASE WHEN ac_richarti = 'N' THEN 0 ELSE movmag.mm_fase END, " & _
                            " CASE WHEN ac_richcli = 'N' THEN 0 ELSE ke_olprogr END, " & _
                            " movmag.mm_ultagg, " & CStrSQL(oApp.User.Nome) & ", " & _
                            " CASE WHEN movmag.mm_tipork = 'T' OR movmag.mm_tipork = 'U' THEN 'T' ELSE null END " & _
                            " FROM (((movmag INNER JOIN ttkeys ON movmag.codditt = ttkeys.codditt " & _
                            " AND movmag.mm_tipork = ttkeys.ke_tipork AND movmag.mm_anno = ttkeys.ke_anno " & _
                            " AND movmag.mm_serie = ttkeys.ke_serie AND movmag.mm_numdoc = ttkeys.ke_numdoc " & _
                            " AND movmag.mm_riga = ttkeys.ke_riga) " & _
                            " INNER JOIN anagca ON ttkeys.codditt = anagca.codditt AND ttkeys.ke_conto = anagca.ac_conto) " & _
                            " INNER JOIN tabcaca ON ttkeys.ke_lead = tabcaca.tb_codcaca) " & _
                            " LEFT JOIN movmag AS mmT ON movmag.codditt = mmT.codditt AND movmag.mm_prtipo = mmT.mm_tipork " & _
                            " AND movmag.mm_pranno = mmT.mm_anno AND movmag.mm_prserie = mmT.mm_serie " & _
                            " AND movmag.mm_prnum = mmT.mm_numdoc AND movmag.mm_prriga = mmT.mm_riga " & _
                            " WHERE ttkeys.codditt = " & CStrSQL(strDitta) & " AND ttkeys.instid = " & lIITtkeys
                ' Writes the mirror row for each key against the ke_conto account, using the
                ' negated ke_vers. It has the same pa2_progr, the opposite sign and D/A, and
                ' swapped rigarg and idrigacontrop. So with ke_vers 1 and mm_valore 250, the pair
                ' is D +250 on rigarg 1 and A -250 on rigarg 2. In both inserts, unit and quantity
                ' are filled only when tb_dqta = 'S' on a debit row or tb_aqta = 'S' on a credit
                ' row. Here, article and phase come from the line itself even for 'U'.
                oCldBase.Execute(strSQL, DBTIPO.DBAZI, dbConn)

                ' Passes the first and last progressive of the block written above, plus
                ' TrovaNdec(0), to bussp_aggpria2comp; for first 101 and 3 keys, the range is 101
                ' to 103.
                strSQL = "bussp_aggpria2comp " & CStrSQL(strDitta) & ", " & _
                            nPrimoProgrPX.ToString & ", " & (nPrimoProgrPX + nNumRigaScritte - 1).ToString & ", " & TrovaNdec(0)
                oCldBase.Execute(strSQL, DBTIPO.DBAZI, dbConn)

            End If

            ' Only 'T' documents also get their work rows; the original strTipork is passed, not
            ' the 'U' used in the movmag filter.
            If strTipork = "T" Then
                If Not ScriviPriana2DaTestmag_Lavorazioni(strDitta, strTipork, nAnno, strSerie, lNumdoc, _
                                                            dbConn, lIITtkeys, nEscomp, _
                                                            bRiscriviSoloScarichieQtaProd, _
                                                            bEscludiLavorazTerziste) Then
                    ' vuol dire che nella ScriviPriana2DaTestmag_Lavorazioni
                    ' è capitato qualche cosa di anomalo, ed ESCO
                    Return False
                End If
            End If

            ' SpesePiede rows are skipped both in the scarichi-only mode and when the caller sets
            ' bEscludiSpesePiede.
            If Not bRiscriviSoloScarichieQtaProd And Not bEscludiSpesePiede Then
                If Not ScriviPriana2DaTestmag_SpesePiede(strDitta, strTipork, nAnno, strSerie, lNumdoc, _
                                                            dbConn, lIITtkeys, nEscomp) Then
                    ' A False from SpesePiede is passed up; rows already written above are left in
                    ' place by this method.
                    Return False
                End If
            End If

            '***
            '*** fine
            '***
            Return True

        Catch Err As System.Exception

            ' The exception is not swallowed: GestError receives the current strSQL, and its
            ' result is rethrown as NTSException.
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))
        Finally
            ' Runs on every exit, including the early returns and the rethrow.
            Rec.Clear()
        End Try

    End Function

#End Region

End Class 'CLDLBBASE
