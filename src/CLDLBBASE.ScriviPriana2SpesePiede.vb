' Generates analytical-accounting journal lines in PRIANA2 from the footer expenses of one
' warehouse document in testmag: accessory, collection and packaging charges, and stamps. For each
' expense, the main function takes a TABCOVE code from the sales or purchase parameter row. When
' the option is on, it may shift that code by the party's additional counterpart code through
' ScriviPriana2DaTestmag_CoveAggControp. It stages one ttkeys row per qualifying expense under the
' caller's instance id, then reserves a block of PX progressive numbers in tabnuma. It writes two
' PRIANA2 lines per staged row, one on each counterpart account, with opposite debit/credit and
' sign. All statements run on the caller's connection, and any error is rethrown as an
' NTSException carrying the last SQL text built.
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports System.Data.OleDb
Imports SytaVan.CLD__BASE

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

#Region "Variables"
#End Region

    ''' <summary>
    ''' Returns True once processing ends, whether or not any line was written. lIITtkeys keys this
    ''' call's scratch rows in ttkeys, and nEscomp is copied unchanged into pa2_escomp. The document
    ''' is identified by strDitta, strTipork, nAnno, strSerie and lNumdoc, and must match a testmag
    ''' row for anything to be staged.
    ''' </summary>
    Public Overridable Function ScriviPriana2DaTestmag_SpesePiede(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dbConn As DbConnection, ByVal lIITtkeys As Integer, ByVal nEscomp As Integer) As Boolean

        Dim strSQL As String = ""
        ' Lowest ke_progr among this call's staged ttkeys rows, used to rebase them onto the
        ' reserved PX numbers.
        Dim lProgrMIN As Integer = 0
        ' Running total of ttkeys rows inserted across the expense loop; it sizes the PX block and
        ' gates the PRIANA2 writes.
        Dim lRecs As Integer = 0
        Dim oRs As New DataTable
        Dim oRsTemp As New DataTable
        ' First number of the PX block, as returned by LegNuma.
        Dim lNumupgrprog As Integer = 0
        Dim IsVendita As Boolean = False
        Dim nConto As Integer = 0
        Dim nIndexCod As Integer = 0
        Dim bUsaAggContropAnagra As Boolean = False
        Dim dsTABCOVE As New DataSet
        ' Additional counterpart code from the document party's anagra record; it stays 0 when the
        ' option is off or no record matches, which leaves every cove code unchanged.
        Dim lAggControp As Integer = 0

        Try
            'Modifica : il codice cove aggiuntivo per alcune ditte va sommato al codice cove principale
            bUsaAggContropAnagra = CType(GetSettingBus("BSVEPNFA", "OPZIONI", _
                          ".", _
                           "UsaAggContropAnagra ", "0", " ", "0"), Boolean)

            ' The TABCOVE dataset is loaded only under this flag, and
            ' ScriviPriana2DaTestmag_CoveAggControp is called only under the same flag.
            If bUsaAggContropAnagra = True Then
                'Eseguo la lettura della TABCOVE
                Call LeggiTabellaSemplice(strDitta, "TABCOVE", dsTABCOVE)
                ' The party is found through testmag's tm_conto, and only the first returned row
                ' is used.
                strSQL = "SELECT an_agcontrop " & _
                            " FROM anagra " & _
                            "INNER JOIN testmag ON anagra.codditt = testmag.codditt AND anagra.an_conto = testmag.tm_conto " & _
                           "WHERE testmag.codditt = " & CStrSQL(strDitta) & _
                             " AND tm_tipork = " & CStrSQL(strTipork) & _
                             " AND tm_anno = " & nAnno & _
                             " AND tm_serie = " & CStrSQL(strSerie) & _
                             " AND tm_numdoc = " & lNumdoc
                oRs = oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, dbConn)
                ' If the join finds no party, lAggControp stays 0.
                If oRs.Rows.Count > 0 Then lAggControp = NTSCInt(oRs.Rows(0)("an_agcontrop"))
                oRs.Clear()
            End If

            ' Document types B and Z are treated as sales and read tabpeve; every other type is
            ' treated as a purchase and reads tabpeac. Only the parameter row with code 1 is used.
            If strTipork = "B" Or strTipork = "Z" Then
                IsVendita = True
                strSQL = "SELECT * FROM tabpeve WHERE tb_codpeve = 1"
            Else
                IsVendita = False
                strSQL = "SELECT * FROM tabpeac WHERE tb_codpeac = 1"
            End If
            ' The loop reads oRs.Rows(0) without checking the count, so a missing parameter row
            ' raises an exception that is rethrown below as NTSException.
            oRs = oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, dbConn)

            ' Clearing this instance's ttkeys rows first keeps leftovers under the same lIITtkeys
            ' from entering MIN(ke_progr) or being copied into PRIANA2.
            strSQL = "DELETE FROM ttkeys" & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                       " AND instid = " & lIITtkeys
            Call oCldBase.Execute(strSQL, DBTIPO.DBAZI, dbConn)

            ' Indexes 0, 1, 2 and 7 map to accessory, collection, packaging and stamp charges; 3
            ' to 6 have no column here and jump straight to the next iteration.
            For nIndexCod = 0 To 7
                Select Case nIndexCod
                    Case 0   'SPESE ACCESSORIE
                        If IsVendita Then
                            nConto = NTSCInt(oRs.Rows(0)("tb_contrriac"))
                        Else
                            nConto = NTSCInt(oRs.Rows(0)("tb_acontrriac"))
                        End If
                    Case 1   'SPESE INCASSO
                        If IsVendita Then
                            nConto = NTSCInt(oRs.Rows(0)("tb_contrriin"))
                        Else
                            nConto = NTSCInt(oRs.Rows(0)("tb_acontrriin"))
                        End If
                    Case 2   'SPESE IMBALLO
                        If IsVendita Then
                            nConto = NTSCInt(oRs.Rows(0)("tb_contrimba"))
                        Else
                            nConto = NTSCInt(oRs.Rows(0)("tb_acontrimba"))
                        End If
                    Case 3, 4, 5, 6
                        GoTo ProssimoCove
                    Case 7    'BOLLI
                        If IsVendita Then
                            nConto = NTSCInt(oRs.Rows(0)("tb_contrribo"))
                        Else
                            nConto = NTSCInt(oRs.Rows(0)("tb_acontrribo"))
                        End If
                End Select

                ' Example: cove 10 with additional code 100 becomes 110 only if the loaded TABCOVE
                ' holds code 110; otherwise 10 is kept.
                If bUsaAggContropAnagra = True Then nConto = ScriviPriana2DaTestmag_CoveAggControp(dsTABCOVE, nConto, lAggControp)

                'Leggo la TABCOVE per recuperare i controp del cove
                strSQL = "SELECT tb_concove, tb_concova, tb_concovag, isnull(an_flci, ' ') as xx_flci " & _
                          " FROM tabcove LEFT JOIN anagra ON tabcove.codditt = anagra.codditt AND tabcove.tb_concove = anagra.an_conto " & _
                         " WHERE tabcove.codditt = " & CStrSQL(strDitta) & _
                           " AND tb_codcove = " & nConto
                ' An unknown cove code returns no rows, and that expense is skipped without error.
                oRsTemp = oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, dbConn)

                If oRsTemp.Rows.Count > 0 Then
                    ' A line is staged when the cove has no tb_concove but does have tb_concova,
                    ' or when the anagra record linked to tb_concove has a non-blank an_flci
                    ' (isnull yields a blank when there is no match).
                    If (NTSCInt(oRsTemp.Rows(0)("tb_concove")) = 0 And Not NTSCInt(oRsTemp.Rows(0)("tb_concova")) = 0) Or Not NTSCStr(oRsTemp.Rows(0)("xx_flci")).Trim = "" Then

                        'Scrittura delle linee di prima nota su ttkeys
                        strSQL = "INSERT INTO ttkeys " & _
                                "(instid, codditt, ke_tipork, ke_anno, ke_serie, ke_numdoc, ke_riga, " & _
                                " ke_vers, ke_lead, ke_conto, ke_coddest, ke_datreg, ke_olprogr, ke_numrata, ke_importo) " & _
                                " SELECT " & _
                                lIITtkeys & ", testmag.codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, 0, " & _
                                " 0, tb_codcacadd, " & _
                                NTSCInt(oRsTemp.Rows(0)("tb_concovag")) & ", " & NTSCInt(oRsTemp.Rows(0)("tb_concova")) & ", " & _
                                " tm_datdoc, tm_codcli, tabmaga.tb_codstab, "

                        ' The amount column chosen here must match the non-zero filter chosen
                        ' below for the same index.
                        Select Case nIndexCod
                            Case 0   'spese accessorie
                                strSQL = strSQL & " tm_speacc "
                            Case 1   'spese incasso
                                strSQL = strSQL & " tm_speinc "
                            Case 2   'spese imballo
                                strSQL = strSQL & " tm_speimb "
                            Case 7
                                strSQL = strSQL & " tm_bolli "
                        End Select

                        ' The inner joins require the document's warehouse, its tipobf and that
                        ' tipobf's analytical causal to exist; a missing one, a zero tb_codcacadd
                        ' or a zero amount yields no staged row.
                        strSQL = strSQL & _
                                " FROM ((testmag INNER JOIN tabmaga ON testmag.codditt = tabmaga.codditt AND testmag.tm_magaz = tabmaga.tb_codmaga) " & _
                                " INNER JOIN tabtpbf ON testmag.codditt = tabtpbf.codditt AND testmag.tm_tipobf = tabtpbf.tb_codtpbf) " & _
                                " INNER JOIN tabcaca ON tabtpbf.tb_codcacadd = tabcaca.tb_codcaca " & _
                                 " WHERE testmag.codditt = " & CStrSQL(strDitta) & _
                                   " AND tm_tipork = " & CStrSQL(strTipork) & _
                                   " AND tm_anno = " & nAnno & _
                                   " AND tm_serie = " & CStrSQL(strSerie) & _
                                   " AND tm_numdoc = " & lNumdoc & _
                                   " AND tb_codcacadd <> 0"

                        Select Case nIndexCod
                            Case 0   'spese accessorie
                                strSQL = strSQL & " AND tm_speacc <> 0"
                            Case 1   'spese incasso
                                strSQL = strSQL & " AND tm_speinc <> 0"
                            Case 2   'spese imballo
                                strSQL = strSQL & " AND tm_speimb <> 0"
                            Case 7
                                strSQL = strSQL & " AND tm_bolli <> 0"
                        End Select

                        oRsTemp.Clear()
                        ' Adds the affected row count returned by Execute, so lRecs reflects only
                        ' rows actually staged.
                        lRecs += oCldBase.Execute(strSQL, DBTIPO.DBAZI, dbConn)
                    End If
                End If

ProssimoCove:
            Next

            oRs.Clear()
            ' With nothing staged, neither the PX counter nor PRIANA2 is touched.
            If Not lRecs = 0 Then
                'Leggo il min del numprogr della PriAna di testata sulle ttkeys
                strSQL = "SELECT min(ke_progr) as progr" & _
                          " FROM ttkeys" & _
                          " WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND instid = " & lIITtkeys
                oRs = oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, dbConn)
                ' Rows for this instance exist because lRecs is non-zero, so the MIN here refers
                ' to staged rows.
                lProgrMIN = NTSCInt(oRs.Rows(0)("progr"))
                oRs.Clear()

                'Aggiornamento della TABNUMA
                lNumupgrprog = LegNuma(strDitta, "PX", " ", 0, True, dbConn)
                strSQL = "UPDATE tabnuma SET tb_numprog = " & lNumupgrprog + lRecs & _
                          " WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND tb_numtipo = 'PX'"
                Call oCldBase.Execute(strSQL, DBTIPO.DBAZI, dbConn)

                'Scrittura delle linee di prima nota di analitica su PriAna
                strSQL = "INSERT INTO PRIANA2 " & _
                        "(codditt, pa2_progr, pa2_rigarg, pa2_escomp, pa2_conto, pa2_codcena, " & _
                        " pa2_codcfam, pa2_commeca, pa2_subcommeca, pa2_coddivi, pa2_codstab, pa2_unmis, pa2_quant, pa2_quantda, " & _
                        " pa2_darave, pa2_importo, pa2_importoda, pa2_idrigacontrop, pa2_origine, " & _
                        " pa2_mmtipork, pa2_mmanno, pa2_mmserie, pa2_mmnumdoc, pa2_mmriga, pa2_datdoc, pa2_numdoc, " & _
                        " pa2_alfdoc, pa2_datreg, pa2_numreg, pa2_riga, pa2_datini, pa2_datfin, " & _
                        " pa2_integr, pa2_contocg, pa2_codcaca, pa2_lcerigaa, " & _
                        " pa2_codart, pa2_fase, pa2_codcli, pa2_ultagg, pa2_opnome, pa2_mmtiporkt) " & _
                        "SELECT testmag.codditt, ke_progr - " & lProgrMIN & " + " & lNumupgrprog & ", " & _
                                IIf(IsVendita, 2, 1).ToString & " , " & nEscomp & ", ac_conto, " & _
                               " CASE WHEN ac_richcena = 'N' THEN 0 ELSE tm_codcena END, " & _
                               " CASE WHEN ac_richcfam = 'N' THEN ' ' ELSE tm_codcfam END, " & _
                               " CASE WHEN ac_richcomm = 'N' THEN 0 ELSE tm_commeca END, " & _
                               " CASE WHEN ac_richcomm = 'N' THEN ' ' ELSE tm_subcommeca END, " & _
                               " CASE WHEN ac_richdivi = 'N' THEN 0 ELSE tm_coddivi END, " & _
                               " CASE WHEN ac_richstab = 'N' THEN 0 ELSE ke_numrata END, " & _
                               " ' ', 0, " & _
                               " 0, " & IIf(IsVendita, "'A'", "'D'").ToString & ", " & _
                               " ke_importo * " & IIf(IsVendita, "-1", "1").ToString & ", " & _
                               " ke_importo, " & IIf(IsVendita, 1, 2).ToString & ", 'M', " & _
                               " tm_tipork, tm_anno, tm_serie, tm_numdoc, 0, " & _
                               " ke_datreg, tm_numdoc, tm_serie, ke_datreg, 0, 0, " & _
                               " ke_datreg, ke_datreg, 'N', 0, ke_lead, 0, ' ', 0, " & _
                               " CASE WHEN ac_richcli = 'N' THEN 0 ELSE ke_olprogr END, " & _
                               " tm_ultagg, " & CStrSQL(oApp.User.Nome) & ", " & _
                               " CASE WHEN tm_tipork = 'T' OR tm_tipork = 'U' THEN 'T' ELSE null END " & _
                                   " FROM ((testmag INNER JOIN ttkeys ON testmag.codditt = ttkeys.codditt " & _
                                           " AND testmag.tm_tipork = ttkeys.ke_tipork AND testmag.tm_anno = ttkeys.ke_anno " & _
                                           " AND testmag.tm_serie = ttkeys.ke_serie AND testmag.tm_numdoc = ttkeys.ke_numdoc) " & _
                                           " INNER JOIN anagca ON ttkeys.codditt = anagca.codditt AND ttkeys.ke_coddest = anagca.ac_conto) " & _
                                  " WHERE ttkeys.codditt = " & CStrSQL(strDitta) & " AND ttkeys.instid = " & lIITtkeys
                ' Because of the inner join on anagca, a staged row whose account has no anagca
                ' record produces no line on this side, yet its progressive number stays reserved.
                ' Each dimension is zeroed or blanked when the account is flagged 'N' for it.
                Call oCldBase.Execute(strSQL, DBTIPO.DBAZI, dbConn)

                ' The mirror line goes on the ke_conto account with the same pa2_progr. Row
                ' number, debit/credit, sign and pa2_idrigacontrop are swapped, so each line's
                ' pa2_idrigacontrop equals the other line's pa2_rigarg.
                strSQL = "INSERT INTO PRIANA2 " & _
                        "(codditt, pa2_progr, pa2_rigarg, pa2_escomp, pa2_conto, pa2_codcena, " & _
                        " pa2_codcfam, pa2_commeca, pa2_subcommeca, pa2_coddivi, pa2_codstab, pa2_unmis, pa2_quant, pa2_quantda, " & _
                        " pa2_darave, pa2_importo, pa2_importoda, pa2_idrigacontrop, pa2_origine, " & _
                        " pa2_mmtipork, pa2_mmanno, pa2_mmserie, pa2_mmnumdoc, pa2_mmriga, pa2_datdoc, pa2_numdoc, " & _
                        " pa2_alfdoc, pa2_datreg, pa2_numreg, pa2_riga, pa2_datini, pa2_datfin, " & _
                        " pa2_integr, pa2_contocg, pa2_codcaca, pa2_lcerigaa, " & _
                        " pa2_codart, pa2_fase, pa2_codcli, pa2_ultagg, pa2_opnome, pa2_mmtiporkt) " & _
                        "SELECT testmag.codditt, ke_progr - " & lProgrMIN & " + " & lNumupgrprog & ", " & _
                                IIf(IsVendita, 1, 2).ToString & " , " & nEscomp & ", ac_conto, " & _
                               " CASE WHEN ac_richcena = 'N' THEN 0 ELSE tm_codcena END, " & _
                               " CASE WHEN ac_richcfam = 'N' THEN ' ' ELSE tm_codcfam END, " & _
                               " CASE WHEN ac_richcomm = 'N' THEN 0 ELSE tm_commeca END, " & _
                               " CASE WHEN ac_richcomm = 'N' THEN ' ' ELSE tm_subcommeca END, " & _
                               " CASE WHEN ac_richdivi = 'N' THEN 0 ELSE tm_coddivi END, " & _
                               " CASE WHEN ac_richstab = 'N' THEN 0 ELSE ke_numrata END, " & _
                               " ' ', 0, " & _
                               " 0, " & IIf(IsVendita, "'D'", "'A'").ToString & ", " & _
                               " ke_importo * " & IIf(IsVendita, "1", "-1").ToString & ", " & _
                               " ke_importo, " & IIf(IsVendita, 2, 1).ToString & ", 'M', " & _
                               " tm_tipork, tm_anno, tm_serie, tm_numdoc, 0, " & _
                               " ke_datreg, tm_numdoc, tm_serie, ke_datreg, 0, 0, " & _
                               " ke_datreg, ke_datreg, 'N', 0, ke_lead, 0, ' ', 0, " & _
                               " CASE WHEN ac_richcli = 'N' THEN 0 ELSE ke_olprogr END, " & _
                               " tm_ultagg, " & CStrSQL(oApp.User.Nome) & ", " & _
                               " CASE WHEN tm_tipork = 'T' OR tm_tipork = 'U' THEN 'T' ELSE null END " & _
                                   " FROM ((testmag INNER JOIN ttkeys ON testmag.codditt = ttkeys.codditt " & _
                                           " AND testmag.tm_tipork = ttkeys.ke_tipork AND testmag.tm_anno = ttkeys.ke_anno " & _
                                           " AND testmag.tm_serie = ttkeys.ke_serie AND testmag.tm_numdoc = ttkeys.ke_numdoc) " & _
                                           " INNER JOIN anagca ON ttkeys.codditt = anagca.codditt AND ttkeys.ke_conto = anagca.ac_conto) " & _
                                  " WHERE ttkeys.codditt = " & CStrSQL(strDitta) & " AND ttkeys.instid = " & lIITtkeys
                Call oCldBase.Execute(strSQL, DBTIPO.DBAZI, dbConn)
            End If
            ' Also reached when no expense qualified.
            Return True

        Catch ex As Exception
            ' strSQL still holds the last statement built, which is passed along for error
            ' reporting.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        Finally
            ' Both tables are emptied whether the function succeeds or fails.
            oRs.Clear()
            oRsTemp.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Returns nCodcove + nAggControp when that sum exists as tb_codcove in the loaded TABCOVE
    ''' table; otherwise it returns nCodcove unchanged. A zero offset, a zero base code or an empty
    ''' table also returns nCodcove. The dataset must contain a table named TABCOVE.
    ''' </summary>
    Public Overridable Function ScriviPriana2DaTestmag_CoveAggControp(ByRef dsCove As DataSet, ByVal nCodcove As Integer, ByVal nAggControp As Integer) As Integer
        Try


            If nAggControp = 0 Then
                'Non aggiungo alcuna gestione : ritorna il principale
                Return nCodcove
            ElseIf nCodcove = 0 Then
                Return nCodcove
            ElseIf dsCove.Tables("TABCOVE").Rows.Count = 0 Then
                'Non aggiungo niente
                Return nCodcove
            Else
                ' DataTable.Select filters the in-memory rows, so checking each expense needs no
                ' database call.
                If dsCove.Tables("TABCOVE").Select("tb_codcove = " & (nAggControp + nCodcove)).Length > 0 Then
                    'Il nuovo codice esiste e lo associo al nuovo codice aggiunto
                    Return nAggControp + nCodcove
                Else
                    'Il codice non esiste aggiungo niente
                    Return nCodcove
                End If
            End If

        Catch ex As Exception
            ' No SQL is involved here, so an empty string goes to the error handler.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

End Class
