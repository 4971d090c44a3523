' Posts cost-accounting rows into PRIANA2 for one warehouse document, using ttkeys as a staging
' table keyed by company and lIITtkeys. Each phase first clears this instance's ttkeys rows, fills
' them from the document's movmag lines, reserves a block of 'PX' numbers in tabnuma, and then
' inserts PRIANA2 rows by joining back to ttkeys. The first phase works from lavcent lines and
' writes paired rows plus a call to bussp_aggpria2comp; the second phase writes single quantity
' rows from movmag. Both phases share dbConn, and strSQL always holds the statement being run, so
' the error handler can report it.
Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

    ''' <summary>
    ''' Posts cost-accounting rows (PRIANA2) for one document. Processing and labour entries are
    ''' posted first unless bRiscriviSoloScarichieQtaProd is True. Production and scrap quantity
    ''' rows are always posted after them. It returns True on success; any failure is rethrown as
    ''' SOLNONEXException.
    ''' </summary>
    Public Overridable Function ScriviPriana2DaTestmag_Lavorazioni( _
        ByVal strDitta As String, _
        ByVal strTipork As String, _
        ByVal nAnno As Integer, _
        ByVal strSerie As String, _
        ByVal lNumdoc As Integer, _
        ByRef dbConn As System.Data.Common.DbConnection, _
        ByVal lIITtkeys As Integer, _
        ByVal nEscomp As Integer, _
        ByVal bRiscriviSoloScarichieQtaProd As Boolean, _
        ByVal bEscludiLavorazTerziste As Boolean) As Boolean
        ' Starts empty so that the Catch block always has a string to pass to GestError, even if
        ' the failure comes before any statement is built.
        Dim strSQL As String = ""
        Dim dtParametri As DataTable
        ' Holds the lowest ke_progr staged in the current phase; subtracting it turns staged keys
        ' into offsets from the reserved number block.
        Dim lMinLCEProgr As Integer = 0
        Dim lNumrec As Integer = 0
        Dim lPa2Max As Integer = 0

        ' Created up front so the Finally block can call Clear without a null check on every path.
        dtParametri = New DataTable()
        Try

            ' The Then branch is empty on purpose, so a True flag skips the whole lavcent phase
            ' and runs only the quantity phase below.
            If bRiscriviSoloScarichieQtaProd = True Then
            Else
                strSQL = "DELETE FROM ttkeys" & _
                    " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND instid = " & lIITtkeys
                ' Removes any rows left under this instid, so min(ke_progr) and the later joins on
                ' ttkeys see only the rows staged by this call.
                oCldBase.Execute(strSQL, , dbConn)

                ' Stages one key per lavcent line and reuses ttkeys columns: ke_vers holds
                ' lce_rigaa, ke_lead the causal's tb_codcacalv, ke_conto and ke_coddest the two
                ' accounts, ke_datreg tm_datdoc, ke_olprogr tm_codcli and ke_numrata the warehouse
                ' tb_codstab. When tabmaga.tb_flclavo is 'F' or 'X', the accounts and ke_tipo 'T'
                ' come from the movmag counterpart (tabcoveT, mm_contocontr); otherwise they come
                ' from the lavcent counterpart with ke_tipo 'I'. Lines with all four lavcent
                ' values at zero are not staged.
                strSQL = "INSERT INTO ttkeys (instid, codditt, ke_tipork, ke_anno, ke_serie, ke_numdoc, ke_riga, " & _
                    " ke_vers, ke_lead, ke_conto, ke_coddest, ke_tipo, ke_datreg, ke_olprogr, ke_numrata) " & _
                    " SELECT " & lIITtkeys & ", movmag.codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, " & _
                    " lce_rigaa, tb_codcacalv, " & _
                    " CASE WHEN tabmaga.tb_flclavo = 'F' OR tabmaga.tb_flclavo = 'X' THEN tabcoveT.tb_concovag ELSE tabcove.tb_concovag END, " & _
                    " CASE WHEN tabmaga.tb_flclavo = 'F' OR tabmaga.tb_flclavo = 'X' THEN mm_contocontr ELSE lce_contocontr END, " & _
                    " CASE WHEN tabmaga.tb_flclavo = 'F' OR tabmaga.tb_flclavo = 'X' THEN 'T' ELSE 'I' END, tm_datdoc, tm_codcli, tabmaga.tb_codstab " & _
                    " FROM ((((((((" & oCldBase.strJoinTestmagMovmag & ") " & _
                    " INNER JOIN lavcent ON movmag.codditt = lavcent.codditt AND movmag.mm_tipork = lavcent.lce_tipork " & _
                    " AND movmag.mm_anno = lavcent.lce_anno AND movmag.mm_serie = lavcent.lce_serie " & _
                    " AND movmag.mm_numdoc = lavcent.lce_numdoc AND movmag.mm_riga = lavcent.lce_riga) " & _
                    " INNER JOIN tabcaum ON movmag.mm_causale = tabcaum.tb_codcaum) " & _
                    " INNER JOIN tabcaca ON tabcaum.tb_codcacalv = tabcaca.tb_codcaca) " & _
                    " INNER JOIN tabcove ON lavcent.codditt = tabcove.codditt" & _
                    " AND lavcent.lce_controp = tabcove.tb_codcove) " & _
                    " INNER JOIN tabcove as tabcoveT ON movmag.codditt = tabcoveT.codditt" & _
                    " AND movmag.mm_controp = tabcoveT.tb_codcove) " & _
                    " LEFT JOIN anagra ON tabcove.codditt = anagra.codditt" & _
                    " AND tabcove.tb_concove = anagra.an_conto) " & _
                    " INNER JOIN tabmaga ON testmag.codditt = tabmaga.codditt" & _
                    " AND testmag.tm_magimp = tabmaga.tb_codmaga) " & _
                    " WHERE movmag.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND mm_tipork = " & CLN__STD.CStrSQL(strTipork) & _
                    " AND mm_anno = " & nAnno & _
                    " AND mm_serie = " & CLN__STD.CStrSQL(strSerie) & _
                    " AND mm_numdoc = " & lNumdoc & _
                    " AND tb_codcacalv <> 0" & _
                    " AND ((CASE WHEN tabmaga.tb_flclavo = 'F' OR tabmaga.tb_flclavo = 'X' THEN tabcoveT.tb_concove ELSE tabcove.tb_concove END = 0 " & _
                    " AND CASE WHEN tabmaga.tb_flclavo = 'F' OR tabmaga.tb_flclavo = 'X' THEN tabcoveT.tb_concova ELSE tabcove.tb_concova END <> 0) OR an_flci <> ' ') " & _
                    " AND (lce_valore <> 0 OR lce_valmo <> 0 OR lce_qtaes <> 0 OR lce_qtascart <> 0)"
                ' Appends another condition to the WHERE clause, so the 'F' and 'X' warehouse
                ' lines are dropped from staging entirely.
                If bEscludiLavorazTerziste = True Then strSQL += " AND NOT (tabmaga.tb_flclavo = 'F' OR tabmaga.tb_flclavo = 'X')"

                ' The value returned by Execute is taken as the number of staged rows, and it
                ' sizes the number block reserved below.
                lNumrec = oCldBase.Execute(strSQL, , dbConn)

                ' With nothing staged, the 'PX' counter is left untouched and no PRIANA2 rows are
                ' written.
                If lNumrec > 0 Then
                    strSQL = "SELECT min(ke_progr) as progr FROM ttkeys" & _
                        " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                        " AND instid = " & lIITtkeys
                    dtParametri = oCldBase.OpenRecordset(strSQL, , dbConn)
                    ' Safe to read Rows(0) here because at least one row was staged, so MIN
                    ' returns a value.
                    lMinLCEProgr = CLN__STD.NTSCInt(dtParametri.Rows(0).Item("progr"))
                    dtParametri.Clear()

                    'scrivo il prossimo numero disponibile
                    lPa2Max = LegNuma(strDitta, "PX", " ", 0, True, dbConn)

                    ' Reserves lNumrec numbers that start at the value LegNuma returned. For
                    ' example, with lPa2Max 500 and 3 staged rows, tb_numprog becomes 503 and this
                    ' call uses 500 to 502.
                    strSQL = "UPDATE tabnuma SET tb_numprog = " & lPa2Max + lNumrec & _
                        " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                        " AND tb_numtipo = 'PX'"
                    oCldBase.Execute(strSQL, , dbConn)

                    ' Writes the first row of each pair (pa2_rigarg 1, 'D') on the ke_coddest
                    ' account. pa2_progr maps ke_progr onto the reserved block: with min 41 and
                    ' lPa2Max 500, keys 41, 42 and 43 become 500, 501 and 502, provided the staged
                    ' ke_progr values are consecutive. The amount is lce_valore + lce_valmo (100 +
                    ' 20 gives 120). pa2_idrigacontrop 2 points at the partner row. Each analytic
                    ' field is zeroed or blanked when the anagca flag is 'N'; otherwise it comes
                    ' from lavcent for ke_tipo 'I' and from movmag for other types.
                    strSQL = "INSERT INTO PRIANA2 (codditt, pa2_progr, pa2_rigarg, pa2_escomp, pa2_conto, pa2_codcena, " & _
                        " pa2_codcfam, pa2_commeca, pa2_subcommeca, pa2_idwbs, pa2_coddivi, pa2_codstab, pa2_unmis, pa2_quant, pa2_quantda, " & _
                        " pa2_darave, pa2_importo, pa2_importoda, pa2_idrigacontrop, pa2_origine, " & _
                        " pa2_mmtipork, pa2_mmanno, pa2_mmserie, pa2_mmnumdoc, pa2_mmriga, pa2_datdoc, pa2_numdoc, " & _
                        " pa2_alfdoc, pa2_datreg, pa2_numreg, pa2_riga, pa2_datini, pa2_datfin, " & _
                        " pa2_integr, pa2_contocg, pa2_codcaca, pa2_lcerigaa, " & _
                        " pa2_codart, pa2_fase, pa2_codcli, pa2_ultagg, pa2_opnome, pa2_mmtiporkt) " & _
                        "SELECT lavcent.codditt, ke_progr - " & lMinLCEProgr & " + " & lPa2Max & ", " & _
                        " 1, " & nEscomp & ", ac_conto, " & _
                        " CASE WHEN ac_richcena = 'N' THEN 0 ELSE CASE WHEN ke_tipo = 'I' THEN lce_codcena ELSE mm_codcena END END, " & _
                        " CASE WHEN ac_richcfam = 'N' THEN ' ' ELSE CASE WHEN ke_tipo = 'I' THEN lce_codcfam ELSE mm_codcfam END END, " & _
                        " CASE WHEN ac_richcomm = 'N' THEN 0 ELSE CASE WHEN ke_tipo = 'I' THEN lce_commeca ELSE mm_commeca END END, " & _
                        " CASE WHEN ac_richcomm = 'N' THEN ' ' ELSE CASE WHEN ke_tipo = 'I' THEN lce_subcommeca ELSE mm_subcommeca END END, " & _
                        " CASE WHEN ac_richcomm = 'N' THEN 0 ELSE CASE WHEN ke_tipo = 'I' THEN lce_pmtaskid ELSE mm_pmtaskid END END, " & _
                        " CASE WHEN ac_richdivi = 'N' THEN 0 ELSE movmag.mm_coddivi END, " & _
                        " CASE WHEN ac_richstab = 'N' THEN 0 ELSE ke_numrata END, " & _
                        " CASE WHEN tb_dqta = 'S' THEN ac_unmis ELSE ' ' END, " & _
                        " CASE WHEN tb_dqta = 'S' THEN lce_tempatte + lce_tempese ELSE 0 END, " & _
                        " CASE WHEN tb_dqta = 'S' THEN lce_tempatte + lce_tempese ELSE 0 END, " & _
                        " 'D', lce_valore + lce_valmo, lce_valore + lce_valmo, 2, 'M', " & _
                        " movmag.mm_tipork, movmag.mm_anno, movmag.mm_serie, movmag.mm_numdoc, movmag.mm_riga, " & _
                        " ke_datreg, movmag.mm_numdoc, movmag.mm_serie, ke_datreg, 0, 0, " & _
                        " movmag.mm_datini, movmag.mm_datfin, 'N', 0, ke_lead, lce_rigaa, " & _
                        " CASE WHEN ac_richarti = 'N' THEN ' ' ELSE movmag.mm_codart END, " & _
                        " CASE WHEN ac_richarti = 'N' THEN 0 ELSE movmag.mm_fase END, " & _
                        " CASE WHEN ac_richcli = 'N' THEN 0 ELSE ke_olprogr END, " & _
                        " movmag.mm_ultagg, " & CLN__STD.CStrSQL(oApp.User.Nome) & ", 'T' " & _
                        " FROM (((lavcent INNER JOIN ttkeys ON lavcent.codditt = ttkeys.codditt " & _
                        " AND lavcent.lce_tipork = ttkeys.ke_tipork AND lavcent.lce_anno = ttkeys.ke_anno " & _
                        " AND lavcent.lce_serie = ttkeys.ke_serie AND lavcent.lce_numdoc = ttkeys.ke_numdoc " & _
                        " AND lavcent.lce_riga = ttkeys.ke_riga AND lavcent.lce_rigaa = ttkeys.ke_vers) " & _
                        " INNER JOIN anagca ON ttkeys.codditt = anagca.codditt AND ttkeys.ke_coddest = anagca.ac_conto) " & _
                        " INNER JOIN tabcaca ON ttkeys.ke_lead = tabcaca.tb_codcaca) " & _
                        " INNER JOIN movmag ON movmag.codditt = lavcent.codditt AND movmag.mm_tipork = lavcent.lce_tipork " & _
                        " AND movmag.mm_anno = lavcent.lce_anno AND movmag.mm_serie = lavcent.lce_serie " & _
                        " AND movmag.mm_numdoc = lavcent.lce_numdoc AND movmag.mm_riga = lavcent.lce_riga " & _
                        " WHERE ttkeys.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                        " AND ttkeys.instid = " & lIITtkeys
                    oCldBase.Execute(strSQL, , dbConn)

                    ' Writes the partner row with the same pa2_progr (pa2_rigarg 2, 'A') on the
                    ' ke_conto account, pointing back to row 1. pa2_importo and pa2_quant are
                    ' negated while the "da" columns stay positive, so 120 becomes -120 with
                    ' pa2_importoda 120. The quantity depends on tb_aqta rather than tb_dqta.
                    strSQL = "INSERT INTO PRIANA2 (codditt, pa2_progr, pa2_rigarg, pa2_escomp, pa2_conto, pa2_codcena, " & _
                        " pa2_codcfam, pa2_commeca, pa2_subcommeca, pa2_idwbs, pa2_coddivi, pa2_codstab, pa2_unmis, pa2_quant, pa2_quantda, " & _
                        " pa2_darave, pa2_importo, pa2_importoda, pa2_idrigacontrop, pa2_origine, " & _
                        " pa2_mmtipork, pa2_mmanno, pa2_mmserie, pa2_mmnumdoc, pa2_mmriga, pa2_datdoc, pa2_numdoc, " & _
                        " pa2_alfdoc, pa2_datreg, pa2_numreg, pa2_riga, pa2_datini, pa2_datfin, " & _
                        " pa2_integr, pa2_contocg, pa2_codcaca, pa2_lcerigaa, " & _
                        " pa2_codart, pa2_fase, pa2_codcli, pa2_ultagg, pa2_opnome, pa2_mmtiporkt) " & _
                        "SELECT lavcent.codditt, ke_progr - " & lMinLCEProgr & " + " & lPa2Max & ", " & _
                        " 2, " & nEscomp & ", ac_conto, " & _
                        " CASE WHEN ac_richcena = 'N' THEN 0 ELSE CASE WHEN ke_tipo = 'I' THEN lce_codcena ELSE mm_codcena END END, " & _
                        " CASE WHEN ac_richcfam = 'N' THEN ' ' ELSE CASE WHEN ke_tipo = 'I' THEN lce_codcfam ELSE mm_codcfam END END, " & _
                        " CASE WHEN ac_richcomm = 'N' THEN 0 ELSE CASE WHEN ke_tipo = 'I' THEN lce_commeca ELSE mm_commeca END END, " & _
                        " CASE WHEN ac_richcomm = 'N' THEN ' ' ELSE CASE WHEN ke_tipo = 'I' THEN lce_subcommeca ELSE mm_subcommeca END END, " & _
                        " CASE WHEN ac_richcomm = 'N' THEN 0 ELSE CASE WHEN ke_tipo = 'I' THEN lce_pmtaskid ELSE mm_pmtaskid END END, " & _
                        " CASE WHEN ac_richdivi = 'N' THEN 0 ELSE movmag.mm_coddivi END, " & _
                        " CASE WHEN ac_richstab = 'N' THEN 0 ELSE ke_numrata END, " & _
                        " CASE WHEN tb_aqta = 'S' THEN ac_unmis ELSE ' ' END, " & _
                        " CASE WHEN tb_aqta = 'S' THEN (lce_tempatte + lce_tempese) * -1 ELSE 0 END, " & _
                        " CASE WHEN tb_aqta = 'S' THEN lce_tempatte + lce_tempese ELSE 0 END, " & _
                        " 'A', (lce_valore + lce_valmo) * -1, (lce_valore + lce_valmo), 1, 'M', " & _
                        " movmag.mm_tipork, movmag.mm_anno, movmag.mm_serie, movmag.mm_numdoc, movmag.mm_riga, " & _
                        " ke_datreg, movmag.mm_numdoc, movmag.mm_serie, ke_datreg, 0, 0, " & _
                        " movmag.mm_datini, movmag.mm_datfin, 'N', 0, ke_lead, lce_rigaa, " & _
                        " CASE WHEN ac_richarti = 'N' THEN ' ' ELSE movmag.mm_codart END, " & _
                        " CASE WHEN ac_richarti = 'N' THEN 0 ELSE movmag.mm_fase END, " & _
                        " CASE WHEN ac_richcli = 'N' THEN 0 ELSE ke_olprogr END, " & _
                        " movmag.mm_ultagg, " & CLN__STD.CStrSQL(oApp.User.Nome) & ", 'T' " & _
                        " FROM (((lavcent INNER JOIN ttkeys ON lavcent.codditt = ttkeys.codditt " & _
                        " AND lavcent.lce_tipork = ttkeys.ke_tipork AND lavcent.lce_anno = ttkeys.ke_anno " & _
                        " AND lavcent.lce_serie = ttkeys.ke_serie AND lavcent.lce_numdoc = ttkeys.ke_numdoc " & _
                        " AND lavcent.lce_riga = ttkeys.ke_riga AND lavcent.lce_rigaa = ttkeys.ke_vers) " & _
                        " INNER JOIN anagca ON ttkeys.codditt = anagca.codditt AND ttkeys.ke_conto = anagca.ac_conto) " & _
                        " INNER JOIN tabcaca ON ttkeys.ke_lead = tabcaca.tb_codcaca) " & _
                        " INNER JOIN movmag ON movmag.codditt = lavcent.codditt AND movmag.mm_tipork = lavcent.lce_tipork " & _
                        " AND movmag.mm_anno = lavcent.lce_anno AND movmag.mm_serie = lavcent.lce_serie " & _
                        " AND movmag.mm_numdoc  = lavcent.lce_numdoc AND movmag.mm_riga = lavcent.lce_riga " & _
                        " WHERE ttkeys.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                        " AND ttkeys.instid = " & lIITtkeys
                    ' Both inserts must run before the procedure call, because the call covers the
                    ' whole reserved range.
                    oCldBase.Execute(strSQL, , dbConn)

                    ' Passes the company, the first and last numbers used (500 and 502 in the
                    ' example above) and TrovaNdec(0) to the stored procedure bussp_aggpria2comp.
                    strSQL = "bussp_aggpria2comp " & _
                        CLN__STD.CStrSQL(strDitta) & ", " & _
                        lPa2Max.ToString & ", " & (lPa2Max + lNumrec - 1).ToString & ", " & TrovaNdec(0)
                    oCldBase.Execute(strSQL, , dbConn)
                End If
            End If

            'Qta PA2 Produzione/scarto
            '-------------------------
            strSQL = "DELETE FROM ttkeys" & _
                " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND instid = " & lIITtkeys
            oCldBase.Execute(strSQL, , dbConn)

            ' Reads the causal used as ke_lead for quantity rows. If tabpecx has no row for the
            ' company, Rows(0) throws and the error is rethrown through the Catch block.
            strSQL = "SELECT tb_cauqtapro FROM tabpecx WHERE codditt = " & CLN__STD.CStrSQL(strDitta)
            dtParametri = oCldBase.OpenRecordset(strSQL, , dbConn)

            ' Stages one key per movmag line with a nonzero quantity. ke_vers and ke_conto are 0,
            ' ke_lead is the tabpecx causal, and ke_coddest is tabcove.tb_concova2. The warehouse
            ' join here uses the line's mm_magaz, while the first phase used the header's
            ' tm_magimp. Lines need a causal with nonzero tb_codcacalv and a non-blank tb_testci.
            strSQL = "INSERT INTO ttkeys (instid, codditt, ke_tipork, ke_anno, ke_serie, ke_numdoc, ke_riga, " + _
                " ke_vers, ke_lead, ke_conto, ke_coddest, ke_datreg, ke_olprogr, ke_numrata) " & _
                " SELECT " & lIITtkeys & ", movmag.codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, " + _
                " 0, " & _
                CLN__STD.NTSCInt(dtParametri.Rows(0).Item("tb_cauqtapro")) & ", 0, tabcove.tb_concova2, " + _
                " tm_datdoc, tm_codcli, tabmaga.tb_codstab " & _
                " FROM (((((" & oCldBase.strJoinTestmagMovmag & ") " & _
                " INNER JOIN tabcaum ON movmag.mm_causale = tabcaum.tb_codcaum) " & _
                " INNER JOIN tabmaga ON movmag.codditt = tabmaga.codditt" & _
                " AND movmag.mm_magaz = tabmaga.tb_codmaga) " & _
                " INNER JOIN tabcove ON movmag.codditt = tabcove.codditt" & _
                " AND movmag.mm_controp = tabcove.tb_codcove) " & _
                " LEFT JOIN anagra ON tabcove.codditt = anagra.codditt" & _
                " AND tabcove.tb_concove = anagra.an_conto) " & _
                " WHERE movmag.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND mm_tipork = " & CLN__STD.CStrSQL(strTipork) & _
                " AND mm_anno = " & nAnno & _
                " AND mm_serie = " & CLN__STD.CStrSQL(strSerie) & _
                " AND mm_numdoc = " & lNumdoc & _
                " AND ((tb_concove = 0 AND tb_concova2 <> 0) OR an_flci <> ' ') " & _
                " AND tb_codcacalv <> 0 " & _
                " AND tb_testci <> ' ' " & _
                " AND mm_quant <> 0"

            ' The row count again sizes the number reservation, exactly as in the first phase.
            lNumrec = oCldBase.Execute(strSQL, , dbConn)
            ' The tabpecx value has already been concatenated into the statement, so the table can
            ' be reused for the MIN query.
            dtParametri.Clear()

            ' Follows the same numbering steps as the first phase, but with fresh lMinLCEProgr and
            ' lPa2Max values for this phase's keys.
            If lNumrec > 0 Then

                strSQL = "SELECT min(ke_progr) as progr FROM ttkeys" & _
                    " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND instid = " & lIITtkeys
                dtParametri = oCldBase.OpenRecordset(strSQL, , dbConn)
                lMinLCEProgr = CLN__STD.NTSCInt(dtParametri.Rows(0).Item("progr"))
                dtParametri.Clear()

                'scrivo il prossimo numero disponibile
                lPa2Max = LegNuma(strDitta, "PX", " ", 0, True, dbConn)

                strSQL = "UPDATE tabnuma SET tb_numprog = " & lPa2Max + lNumrec & _
                    " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND tb_numtipo = 'PX'"
                oCldBase.Execute(strSQL, , dbConn)

                ' Writes one unpaired 'D' row per key on the ke_coddest account: importo and
                ' pa2_idrigacontrop are 0, and the quantity is mm_quant in its own unit. Unlike
                ' the first phase, mm_codart and mm_fase are copied without checking ac_richarti,
                ' and the analytic fields come only from movmag. No stored procedure runs for
                ' these rows.
                strSQL = "INSERT INTO PRIANA2 (codditt, pa2_progr, pa2_rigarg, pa2_escomp, pa2_conto, pa2_codcena, " & _
                    " pa2_codcfam, pa2_commeca, pa2_subcommeca, pa2_idwbs, pa2_coddivi, pa2_codstab, pa2_unmis, pa2_quant, pa2_quantda, " & _
                    " pa2_darave, pa2_importo, pa2_importoda, pa2_idrigacontrop, pa2_origine, " & _
                    " pa2_mmtipork, pa2_mmanno, pa2_mmserie, pa2_mmnumdoc, pa2_mmriga, pa2_datdoc, pa2_numdoc, " & _
                    " pa2_alfdoc, pa2_datreg, pa2_numreg, pa2_riga, pa2_datini, pa2_datfin, " & _
                    " pa2_integr, pa2_contocg, pa2_codcaca, pa2_lcerigaa, " & _
                    " pa2_codart, pa2_fase, pa2_codcli, pa2_ultagg, pa2_opnome, pa2_mmtiporkt) " & _
                    "SELECT movmag.codditt, ke_progr - " & lMinLCEProgr & " + " & lPa2Max & ", " & _
                    " 1, " & nEscomp & ", ac_conto, " & _
                    " CASE WHEN ac_richcena = 'N' THEN 0 ELSE mm_codcena END, " & _
                    " CASE WHEN ac_richcfam = 'N' THEN ' ' ELSE mm_codcfam END, " & _
                    " CASE WHEN ac_richcomm = 'N' THEN 0 ELSE mm_commeca END, " & _
                    " CASE WHEN ac_richcomm = 'N' THEN ' ' ELSE mm_subcommeca END, " & _
                    " CASE WHEN ac_richcomm = 'N' THEN 0 ELSE mm_pmtaskid END, " & _
                    " CASE WHEN ac_richdivi = 'N' THEN 0 ELSE mm_coddivi END, " & _
                    " CASE WHEN ac_richstab = 'N' THEN 0 ELSE ke_numrata END, " & _
                    " mm_unmis, mm_quant, mm_quant, 'D', 0, 0, 0, 'M', " & _
                    " mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, " & _
                    " ke_datreg, mm_numdoc, mm_serie, ke_datreg, 0, 0, " & _
                    " mm_datini, mm_datfin, 'N', 0, ke_lead, 0, " & _
                    " mm_codart, mm_fase," & _
                    " CASE WHEN ac_richcli = 'N' THEN 0 ELSE ke_olprogr END, " & _
                    " movmag.mm_ultagg, " & CLN__STD.CStrSQL(oApp.User.Nome) & ", 'T' " & _
                    " FROM ((movmag INNER JOIN ttkeys ON movmag.codditt = ttkeys.codditt " & _
                    " AND movmag.mm_tipork = ttkeys.ke_tipork AND movmag.mm_anno = ttkeys.ke_anno " & _
                    " AND movmag.mm_serie = ttkeys.ke_serie AND movmag.mm_numdoc = ttkeys.ke_numdoc " & _
                    " AND movmag.mm_riga = ttkeys.ke_riga) " & _
                    " INNER JOIN anagca ON ttkeys.codditt = anagca.codditt AND ttkeys.ke_coddest = anagca.ac_conto) " & _
                    " WHERE ttkeys.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND ttkeys.instid = " & lIITtkeys
                oCldBase.Execute(strSQL, , dbConn)
            End If

            ' Every failure leaves through the Catch block, so the function never returns False.
            Return True
        Catch ex As Exception
            ' Wraps the original exception together with the last statement built in strSQL, so
            ' the message shows which step failed.
            Throw New SOLNONEXException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        Finally
            ' Runs on success and failure alike; dtParametri is never Nothing because it was
            ' created before the Try block.
            dtParametri.Clear()
        End Try
    End Function

End Class
