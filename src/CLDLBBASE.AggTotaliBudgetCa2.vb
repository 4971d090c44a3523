' Recomputes the total rows of one budget layout in the cabudget table from the layout rows stored
' in caschebud, once for the budget columns (bu_val, bu_qta) and once for the actual columns
' (bu_valcon, bu_qtacon). A first pass walks the layout rows in display order and collects detail
' row numbers until it meets a row marked T or S. It then sums the collected rows per dimension,
' month and year, and writes those sums onto the marker row. A second pass rewrites every S-marked
' row with the sum of all detail rows in its own pb_codscbg group, so it must run after the first
' pass. Every read and write is a SQL string run through oCldBase, and any failure is rethrown as
' NTSException carrying the last statement built.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP

Partial Public Class CLDLBBASE
	Inherits MarshalByRefObject
	
    ''' <summary>
    ''' The key made of strTipork, nCodgrua, nEscompg, nRev, nCodtcdc and strCoddica selects one
    ''' budget layout and is repeated in every query and update below. When strFiltroBudget is not
    ''' empty, it narrows every sum to one value of the dimension chosen by strTipork. Returns True
    ''' when all passes finish; otherwise it throws.
    ''' </summary>
    Public Overridable Function AggTotaliBudgetCa2(ByVal strDitta As String, ByVal strTipork As String, ByVal nCodgrua As Integer, ByVal nEscompg As Integer, ByVal nRev As Integer, ByVal nCodtcdc As Integer, ByVal strCoddica As String, ByVal strFiltroBudget As String) As Boolean
		' Declared outside Try so the Catch can pass along the statement that was being built or
		' run when the error occurred.
		Dim strSQL As String = ""
        ' Holds a comma-separated list of pb_riga values, each ending with ", ", collected since
        ' the last budget marker (strRighe) or actual marker (strRigheCosti). The two lists are
        ' separate because pb_tipovoc and pb_tipoconsu are checked independently, so one row can
        ' be a marker for one column kind and a detail row for the other.
        Dim strRighe As String = ""
        Dim strRigheCosti As String = ""
        ' rsRighe holds the layout rows for each of the three passes in turn; rsTotali holds the
        ' grouped sums for one marker row at a time.
        Dim rsRighe As New DataTable
        Dim rsTotali As New DataTable
		Dim rowRiga As DataRow
		Dim rowTotale As DataRow
        Dim rowTotVoc As DataRow
        Dim rowTotConsu As DataRow
		
		Try
			
            ''Valore budget
            strSQL = "SELECT pb_riga, pb_tipovoc, pb_tipoconsu, pb_darave " & _
                     " FROM caschebud INNER JOIN tabscbg ON caschebud.pb_codscbg = tabscbg.tb_codscbg " & _
                     " WHERE pb_tipork = " & CStrSQL(strTipork) & _
                     " AND pb_codgrua = " & nCodgrua & _
                     " AND pb_escompg = " & nEscompg & _
                     " AND pb_rev = " & nRev & _
                     " AND pb_codtcdc = " & nCodtcdc & _
                     " AND pb_coddica = " & CStrSQL(strCoddica) & _
                     " ORDER BY tb_ordin, pb_ordin, pb_riga"

            ' Rows are ordered by tb_ordin from tabscbg, then pb_ordin, then pb_riga. The running
            ' totals depend on this order, because each marker row sums only the detail rows met
            ' since the previous marker.
            rsRighe = oCldBase.OpenRecordset(strSQL)

            ' rowRiga stays the current marker row while its sums are written, so the updates
            ' below take pb_riga and pb_darave from it.
            For Each rowRiga In rsRighe.Rows
                ' Any pb_tipovoc other than T or S counts as a detail row. Marker rows are never
                ' added to the list, so in this pass a total never includes another total.
                If NTSCStr(rowRiga("pb_tipovoc")) <> "T" And NTSCStr(rowRiga("pb_tipovoc")) <> "S" Then
                    ' Example: with layout rows 1 and 2 as details and row 3 marked T, strRighe is
                    ' "1, 2, " when row 3 is reached.
                    strRighe = strRighe & rowRiga("pb_riga").ToString & ", "
                Else

                    ' When a marker row arrives with an empty list, as happens with two markers in
                    ' a row, nothing is written for it. Detail rows after the last marker stay
                    ' collected and are never summed.
                    If Not strRighe.Trim = "" Then
                        ' Each detail row's value is negated when its own pb_darave is A, while
                        ' quantities are summed without sign. The LEFT JOIN leaves pb_darave null
                        ' for cabudget rows with no layout match; null compared with 'A' falls to
                        ' the ELSE branch, so those rows count as positive. Substring drops the
                        ' trailing ", ", turning "1, 2, " into "1, 2".
                        strSQL = "SELECT SUM(CASE WHEN pb_darave = 'A' THEN -1 * bu_val ELSE bu_val END) as bu_val, SUM(bu_qta) as bu_qta, " & _
                                 " bu_codcena, bu_codcfam, bu_commeca, bu_coddivi, bu_codstab, " & _
                                 " bu_codart, bu_fase, bu_codcli, codditt, bu_coddica, bu_coddicv, bu_codgrua, bu_mese, bu_anno " & _
                                 " FROM cabudget LEFT JOIN caschebud ON pb_tipork = bu_tipork AND pb_codgrua = bu_codgrua AND pb_riga = bu_riga " & _
                                 " AND pb_escompg = bu_escompg AND pb_rev = bu_rev AND pb_codtcdc = bu_codtcdc AND pb_coddica = bu_coddica " & _
                                 " WHERE bu_riga IN (" & strRighe.Substring(0, strRighe.Length - 2) & ")" & _
                                 " AND bu_tipork = " & CStrSQL(strTipork) & _
                                 " AND bu_codgrua = " & nCodgrua & _
                                 " AND bu_escompg = " & nEscompg & _
                                 " AND bu_rev = " & nRev & _
                                 " AND bu_codtcdc = " & nCodtcdc & _
                                 " AND bu_coddica = " & CStrSQL(strCoddica)

                        ' The filter column depends on strTipork. E, C, D, S and K compare a
                        ' numeric column with the filter passed through NTSCInt, while L, A, Y and
                        ' Z compare a text column. Any other strTipork adds no filter even when
                        ' strFiltroBudget is set.
                        If strFiltroBudget <> "" Then
                            Select Case strTipork
                                Case "E"
                                    strSQL = strSQL & " AND bu_codcena = " & NTSCInt(strFiltroBudget).ToString
                                Case "L"
                                    strSQL = strSQL & " AND bu_codcfam = " & CStrSQL(strFiltroBudget)
                                Case "C"
                                    strSQL = strSQL & " AND bu_commeca = " & NTSCInt(strFiltroBudget).ToString
                                Case "D"
                                    strSQL = strSQL & " AND bu_coddivi = " & NTSCInt(strFiltroBudget).ToString
                                Case "S"
                                    strSQL = strSQL & " AND bu_codstab = " & NTSCInt(strFiltroBudget).ToString
                                Case "A"
                                    strSQL = strSQL & " AND bu_codart = " & CStrSQL(strFiltroBudget)
                                Case "K"
                                    strSQL = strSQL & " AND bu_codcli = " & NTSCInt(strFiltroBudget).ToString
                                Case "Y"
                                    strSQL = strSQL & " AND codditt = " & CStrSQL(strFiltroBudget)
                                Case "Z"
                                    strSQL = strSQL & " AND bu_coddicv = " & CStrSQL(strFiltroBudget)
                            End Select
                        End If

                        ' Grouping on every dimension plus month and year gives one sum per
                        ' distinct combination, and these are exactly the columns the UPDATE below
                        ' uses to find the marker line's row.
                        strSQL = strSQL & " GROUP BY bu_codcena, bu_codcfam, bu_commeca, bu_coddivi, bu_codstab, " & _
                                          " bu_codart, bu_fase, bu_codcli, codditt, bu_coddica, bu_coddicv, bu_codgrua, bu_mese, bu_anno "

                        rsTotali = oCldBase.OpenRecordset(strSQL)

                        ' Each group updates the cabudget row with the same dimensions, month and
                        ' year but the marker row's pb_riga. If no such row exists, the UPDATE
                        ' matches nothing and no row is created.
                        For Each rowTotale In rsTotali.Rows

                            ' The sum is negated again when the marker row's pb_darave is A.
                            ' Example: a detail of 100 whose pb_darave is not A and a detail of 30
                            ' whose pb_darave is A sum to 70. A marker whose pb_darave is not A
                            ' then stores 70, and a marker with A stores -70. bu_qta is stored
                            ' unchanged either way.
                            strSQL = "UPDATE cabudget SET bu_val = CASE WHEN " & CStrSQL(rowRiga("pb_darave")) & " = 'A' THEN -1 * " & CDblSQL(NTSCDec(rowTotale("bu_val"))) & " ELSE " & CDblSQL(NTSCDec(rowTotale("bu_val"))) & " END, bu_qta = " & CDblSQL(NTSCDec(rowTotale("bu_qta"))) & _
                                     " WHERE bu_codcena = " & rowTotale("bu_codcena").ToString & _
                                     " AND bu_codcfam = " & CStrSQL(rowTotale("bu_codcfam")) & _
                                     " AND bu_commeca = " & rowTotale("bu_commeca").ToString & _
                                     " AND bu_coddivi = " & rowTotale("bu_coddivi").ToString & _
                                     " AND bu_codstab = " & rowTotale("bu_codstab").ToString & _
                                     " AND bu_codart = " & CStrSQL(rowTotale("bu_codart")) & _
                                     " AND bu_fase = " & rowTotale("bu_fase").ToString & _
                                     " AND bu_codcli = " & rowTotale("bu_codcli").ToString & _
                                     " AND codditt = " & CStrSQL(rowTotale("codditt")) & _
                                     " AND bu_coddica = " & CStrSQL(rowTotale("bu_coddica")) & _
                                     " AND bu_coddicv = " & CStrSQL(rowTotale("bu_coddicv")) & _
                                     " AND bu_codgrua = " & rowTotale("bu_codgrua").ToString & _
                                     " AND bu_tipork = " & CStrSQL(strTipork) & " AND bu_escompg = " & nEscompg & " AND bu_rev = " & nRev & " AND bu_codtcdc = " & nCodtcdc & _
                                     " AND bu_riga = " & rowRiga("pb_riga").ToString & _
                                     " AND bu_mese = " & rowTotale("bu_mese").ToString & _
                                     " AND bu_anno = " & rowTotale("bu_anno").ToString

                            oCldBase.Execute(strSQL)

                        Next

                        ' Empties the grouped sums before rsTotali is reused for the next marker
                        ' row.
                        rsTotali.Clear()

                        ' Resets the list so the next marker sums only the detail rows that follow
                        ' this one.
                        strRighe = ""

                    End If

                
                End If

                ' Same accumulation for the actual columns, driven by pb_tipoconsu instead of
                ' pb_tipovoc and kept in its own list, so budget and actual totals can break at
                ' different rows.
                If NTSCStr(rowRiga("pb_tipoconsu")) <> "T" And NTSCStr(rowRiga("pb_tipoconsu")) <> "S" Then
                    strRigheCosti = strRigheCosti & rowRiga("pb_riga").ToString & ", "
                Else

                    ' As with budget rows, a marker met with an empty list writes nothing and
                    ' leaves the list as it is.
                    If Not strRigheCosti.Trim = "" Then
                        ' Mirrors the budget query but sums bu_valcon and bu_qtacon, with the same
                        ' sign rule on each detail row's pb_darave and the same removal of the
                        ' trailing ", ".
                        strSQL = "SELECT SUM(CASE WHEN pb_darave = 'A' THEN -1 * bu_valcon ELSE bu_valcon END) as bu_valcon, SUM(bu_qtacon) as bu_qtacon, " & _
                                 " bu_codcena, bu_codcfam, bu_commeca, bu_coddivi, bu_codstab, " & _
                                 " bu_codart, bu_fase, bu_codcli, codditt, bu_coddica, bu_coddicv, bu_codgrua, bu_mese, bu_anno " & _
                                 " FROM cabudget LEFT JOIN caschebud ON pb_tipork = bu_tipork AND pb_codgrua = bu_codgrua AND pb_riga = bu_riga " & _
                                 " AND pb_escompg = bu_escompg AND pb_rev = bu_rev AND pb_codtcdc = bu_codtcdc AND pb_coddica = bu_coddica " & _
                                 " WHERE bu_riga IN (" & strRigheCosti.Substring(0, strRigheCosti.Length - 2) & ")" & _
                                 " AND bu_tipork = " & CStrSQL(strTipork) & _
                                 " AND bu_codgrua = " & nCodgrua & _
                                 " AND bu_escompg = " & nEscompg & _
                                 " AND bu_rev = " & nRev & _
                                 " AND bu_codtcdc = " & nCodtcdc & _
                                 " AND bu_coddica = " & CStrSQL(strCoddica)

                        ' Same choice of filter column by strTipork as for the budget sums, so
                        ' both column kinds cover the same slice.
                        If strFiltroBudget <> "" Then
                            Select Case strTipork
                                Case "E"
                                    strSQL = strSQL & " AND bu_codcena = " & NTSCInt(strFiltroBudget).ToString
                                Case "L"
                                    strSQL = strSQL & " AND bu_codcfam = " & CStrSQL(strFiltroBudget)
                                Case "C"
                                    strSQL = strSQL & " AND bu_commeca = " & NTSCInt(strFiltroBudget).ToString
                                Case "D"
                                    strSQL = strSQL & " AND bu_coddivi = " & NTSCInt(strFiltroBudget).ToString
                                Case "S"
                                    strSQL = strSQL & " AND bu_codstab = " & NTSCInt(strFiltroBudget).ToString
                                Case "A"
                                    strSQL = strSQL & " AND bu_codart = " & CStrSQL(strFiltroBudget)
                                Case "K"
                                    strSQL = strSQL & " AND bu_codcli = " & NTSCInt(strFiltroBudget).ToString
                                Case "Y"
                                    strSQL = strSQL & " AND codditt = " & CStrSQL(strFiltroBudget)
                                Case "Z"
                                    strSQL = strSQL & " AND bu_coddicv = " & CStrSQL(strFiltroBudget)
                            End Select
                        End If

                        ' Groups on the same columns as the budget query, matching the WHERE of
                        ' the update below.
                        strSQL = strSQL & " GROUP BY bu_codcena, bu_codcfam, bu_commeca, bu_coddivi, bu_codstab, " & _
                                          " bu_codart, bu_fase, bu_codcli, codditt, bu_coddica, bu_coddicv, bu_codgrua, bu_mese, bu_anno "

                        rsTotali = oCldBase.OpenRecordset(strSQL)

                        For Each rowTotale In rsTotali.Rows

                            ' Writes the actual sums onto the marker row. As in the budget update,
                            ' the value is negated once more when the marker's pb_darave is A, and
                            ' bu_qtacon is left unsigned.
                            strSQL = "UPDATE cabudget SET bu_valcon = CASE WHEN " & CStrSQL(rowRiga("pb_darave")) & " = 'A' THEN -1 * " & CDblSQL(NTSCDec(rowTotale("bu_valcon"))) & " ELSE " & CDblSQL(NTSCDec(rowTotale("bu_valcon"))) & " END, bu_qtacon = " & CDblSQL(NTSCDec(rowTotale("bu_qtacon"))) & _
                                     " WHERE bu_codcena = " & rowTotale("bu_codcena").ToString & _
                                     " AND bu_codcfam = " & CStrSQL(rowTotale("bu_codcfam")) & _
                                     " AND bu_commeca = " & rowTotale("bu_commeca").ToString & _
                                     " AND bu_coddivi = " & rowTotale("bu_coddivi").ToString & _
                                     " AND bu_codstab = " & rowTotale("bu_codstab").ToString & _
                                     " AND bu_codart = " & CStrSQL(rowTotale("bu_codart")) & _
                                     " AND bu_fase = " & rowTotale("bu_fase").ToString & _
                                     " AND bu_codcli = " & rowTotale("bu_codcli").ToString & _
                                     " AND codditt = " & CStrSQL(rowTotale("codditt")) & _
                                     " AND bu_coddica = " & CStrSQL(rowTotale("bu_coddica")) & _
                                     " AND bu_coddicv = " & CStrSQL(rowTotale("bu_coddicv")) & _
                                     " AND bu_codgrua = " & rowTotale("bu_codgrua").ToString & _
                                     " AND bu_tipork = " & CStrSQL(strTipork) & " AND bu_escompg = " & nEscompg & " AND bu_rev = " & nRev & " AND bu_codtcdc = " & nCodtcdc & _
                                     " AND bu_riga = " & rowRiga("pb_riga").ToString & _
                                     " AND bu_mese = " & rowTotale("bu_mese").ToString & _
                                     " AND bu_anno = " & rowTotale("bu_anno").ToString

                            oCldBase.Execute(strSQL)

                        Next

                        rsTotali.Clear()

                        ' Starts a new list of actual detail rows for the next marker.
                        strRigheCosti = ""

                    End If


                End If

            Next

            ' Clears the layout rows before rsRighe is refilled with the S rows for the second
            ' pass.
            rsRighe.Clear()

            ' Second pass for the budget columns. Only S rows are read here, so T rows keep the
            ' running sums written above, while S rows have theirs replaced.
            strSQL = "SELECT pb_codscbg, pb_riga, pb_darave " & _
                         " FROM caschebud " & _
                         " WHERE pb_tipork = " & CStrSQL(strTipork) & _
                         " AND pb_codgrua = " & nCodgrua & _
                         " AND pb_escompg = " & nEscompg & _
                         " AND pb_rev = " & nRev & _
                         " AND pb_codtcdc = " & nCodtcdc & _
                         " AND pb_coddica = " & CStrSQL(strCoddica) & _
                         " AND pb_tipovoc = 'S'" & _
                         " ORDER BY pb_codscbg, pb_riga"

            rsRighe = oCldBase.OpenRecordset(strSQL)

            ' For each S row, all budget detail rows of the same pb_codscbg are summed, wherever
            ' they sit in the display order and whatever markers lie between them.
            For Each rowTotVoc In rsRighe.Rows

                ' Here the join is filtered on pb_tipovoc, so only cabudget rows with a layout
                ' match that is neither T nor S are included. Unmatched rows have a null
                ' pb_tipovoc, fail the comparison and are left out, unlike in the first pass.
                ' Example: with details 1, 2 and 4 in one group, row 3 marked T and row 5 marked
                ' S, row 5 gets the sum of 1, 2 and 4. This overwrites the first-pass value, which
                ' covered row 4 only.
                strSQL = "SELECT SUM(CASE WHEN pb_darave = 'A' THEN -1 * bu_val ELSE bu_val END) as bu_val, SUM(bu_qta) as bu_qta, " & _
                                      " bu_codcena, bu_codcfam, bu_commeca, bu_coddivi, bu_codstab, " & _
                                      " bu_codart, bu_fase, bu_codcli, codditt, bu_coddica, bu_coddicv, bu_codgrua, bu_mese, bu_anno " & _
                                      " FROM cabudget LEFT JOIN caschebud ON pb_tipork = bu_tipork AND pb_codgrua = bu_codgrua AND pb_riga = bu_riga " & _
                                      " AND pb_escompg = bu_escompg AND pb_rev = bu_rev AND pb_codtcdc = bu_codtcdc AND pb_coddica = bu_coddica " & _
                                      " WHERE pb_tipovoc <> 'S' AND pb_tipovoc <> 'T'" & _
                                      " AND bu_tipork = " & CStrSQL(strTipork) & _
                                      " AND bu_codgrua = " & nCodgrua & _
                                      " AND bu_escompg = " & nEscompg & _
                                      " AND bu_rev = " & nRev & _
                                      " AND bu_codtcdc = " & nCodtcdc & _
                                      " AND bu_coddica = " & CStrSQL(strCoddica) & _
                                      " AND pb_codscbg = " & NTSCInt(rowTotVoc("pb_codscbg")).ToString

                ' Filters on the same dimension as in the first pass, so S totals cover the same
                ' slice of the budget.
                If strFiltroBudget <> "" Then
                    Select Case strTipork
                        Case "E"
                            strSQL = strSQL & " AND bu_codcena = " & NTSCInt(strFiltroBudget).ToString
                        Case "L"
                            strSQL = strSQL & " AND bu_codcfam = " & CStrSQL(strFiltroBudget)
                        Case "C"
                            strSQL = strSQL & " AND bu_commeca = " & NTSCInt(strFiltroBudget).ToString
                        Case "D"
                            strSQL = strSQL & " AND bu_coddivi = " & NTSCInt(strFiltroBudget).ToString
                        Case "S"
                            strSQL = strSQL & " AND bu_codstab = " & NTSCInt(strFiltroBudget).ToString
                        Case "A"
                            strSQL = strSQL & " AND bu_codart = " & CStrSQL(strFiltroBudget)
                        Case "K"
                            strSQL = strSQL & " AND bu_codcli = " & NTSCInt(strFiltroBudget).ToString
                        Case "Y"
                            strSQL = strSQL & " AND codditt = " & CStrSQL(strFiltroBudget)
                        Case "Z"
                            strSQL = strSQL & " AND bu_coddicv = " & CStrSQL(strFiltroBudget)
                    End Select
                End If

                strSQL = strSQL & " GROUP BY bu_codcena, bu_codcfam, bu_commeca, bu_coddivi, bu_codstab, " & _
                                 " bu_codart, bu_fase, bu_codcli, codditt, bu_coddica, bu_coddicv, bu_codgrua, bu_mese, bu_anno "

                ' One set of grouped sums per S row; every group that is found is written back
                ' onto that S row.
                rsTotali = oCldBase.OpenRecordset(strSQL)

                For Each rowTotale In rsTotali.Rows

                    ' The sign follows the S row's own pb_darave, as in the first pass, and bu_qta
                    ' is written without sign.
                    strSQL = "UPDATE cabudget SET bu_val = CASE WHEN " & CStrSQL(rowTotVoc("pb_darave")) & " = 'A' THEN -1 * " & CDblSQL(NTSCDec(rowTotale("bu_val"))) & " ELSE " & CDblSQL(NTSCDec(rowTotale("bu_val"))) & " END, bu_qta = " & CDblSQL(NTSCDec(rowTotale("bu_qta"))) & _
                            " WHERE bu_codcena = " & rowTotale("bu_codcena").ToString & _
                            " AND bu_codcfam = " & CStrSQL(rowTotale("bu_codcfam")) & _
                            " AND bu_commeca = " & rowTotale("bu_commeca").ToString & _
                            " AND bu_coddivi = " & rowTotale("bu_coddivi").ToString & _
                            " AND bu_codstab = " & rowTotale("bu_codstab").ToString & _
                            " AND bu_codart = " & CStrSQL(rowTotale("bu_codart")) & _
                            " AND bu_fase = " & rowTotale("bu_fase").ToString & _
                            " AND bu_codcli = " & rowTotale("bu_codcli").ToString & _
                            " AND codditt = " & CStrSQL(rowTotale("codditt")) & _
                            " AND bu_coddica = " & CStrSQL(rowTotale("bu_coddica")) & _
                            " AND bu_coddicv = " & CStrSQL(rowTotale("bu_coddicv")) & _
                            " AND bu_codgrua = " & rowTotale("bu_codgrua").ToString & _
                            " AND bu_tipork = " & CStrSQL(strTipork) & " AND bu_escompg = " & nEscompg & " AND bu_rev = " & nRev & " AND bu_codtcdc = " & nCodtcdc & _
                            " AND bu_riga = " & rowTotVoc("pb_riga").ToString & _
                            " AND bu_mese = " & rowTotale("bu_mese").ToString & _
                            " AND bu_anno = " & rowTotale("bu_anno").ToString

                    oCldBase.Execute(strSQL)

                Next

                ' Empties the sums before the next S row.
                rsTotali.Clear()

            Next

            ' Clears the budget S rows before the actual S rows are read.
            rsRighe.Clear()

            ' Second pass for the actual columns, selecting rows whose pb_tipoconsu is S. A row
            ' marked S only in pb_tipovoc is not picked up here.
            strSQL = "SELECT pb_codscbg, pb_riga, pb_darave " & _
                          " FROM caschebud " & _
                          " WHERE pb_tipork = " & CStrSQL(strTipork) & _
                          " AND pb_codgrua = " & nCodgrua & _
                          " AND pb_escompg = " & nEscompg & _
                          " AND pb_rev = " & nRev & _
                          " AND pb_codtcdc = " & nCodtcdc & _
                          " AND pb_coddica = " & CStrSQL(strCoddica) & _
                          " AND pb_tipoconsu = 'S'" & _
                          " ORDER BY pb_codscbg, pb_riga"

            rsRighe = oCldBase.OpenRecordset(strSQL)

            ' Works like the budget S loop but reads and writes the actual columns.
            For Each rowTotConsu In rsRighe.Rows

                ' Sums bu_valcon and bu_qtacon over every actual detail row of the same
                ' pb_codscbg, where a detail row is one whose pb_tipoconsu is neither S nor T.
                ' Unmatched cabudget rows are again left out by that comparison.
                strSQL = "SELECT SUM(CASE WHEN pb_darave = 'A' THEN -1 * bu_valcon ELSE bu_valcon END) as bu_valcon, SUM(bu_qtacon) as bu_qtacon, " & _
                                      " bu_codcena, bu_codcfam, bu_commeca, bu_coddivi, bu_codstab, " & _
                                      " bu_codart, bu_fase, bu_codcli, codditt, bu_coddica, bu_coddicv, bu_codgrua, bu_mese, bu_anno " & _
                                      " FROM cabudget LEFT JOIN caschebud ON pb_tipork = bu_tipork AND pb_codgrua = bu_codgrua AND pb_riga = bu_riga " & _
                                      " AND pb_escompg = bu_escompg AND pb_rev = bu_rev AND pb_codtcdc = bu_codtcdc AND pb_coddica = bu_coddica " & _
                                      " WHERE pb_tipoconsu <> 'S' AND pb_tipoconsu <> 'T'" & _
                                      " AND bu_tipork = " & CStrSQL(strTipork) & _
                                      " AND bu_codgrua = " & nCodgrua & _
                                      " AND bu_escompg = " & nEscompg & _
                                      " AND bu_rev = " & nRev & _
                                      " AND bu_codtcdc = " & nCodtcdc & _
                                      " AND bu_coddica = " & CStrSQL(strCoddica) & _
                                      " AND pb_codscbg = " & NTSCInt(rowTotConsu("pb_codscbg")).ToString

                ' Same dimension filter as in the other three places, keyed by strTipork.
                If strFiltroBudget <> "" Then
                    Select Case strTipork
                        Case "E"
                            strSQL = strSQL & " AND bu_codcena = " & NTSCInt(strFiltroBudget).ToString
                        Case "L"
                            strSQL = strSQL & " AND bu_codcfam = " & CStrSQL(strFiltroBudget)
                        Case "C"
                            strSQL = strSQL & " AND bu_commeca = " & NTSCInt(strFiltroBudget).ToString
                        Case "D"
                            strSQL = strSQL & " AND bu_coddivi = " & NTSCInt(strFiltroBudget).ToString
                        Case "S"
                            strSQL = strSQL & " AND bu_codstab = " & NTSCInt(strFiltroBudget).ToString
                        Case "A"
                            strSQL = strSQL & " AND bu_codart = " & CStrSQL(strFiltroBudget)
                        Case "K"
                            strSQL = strSQL & " AND bu_codcli = " & NTSCInt(strFiltroBudget).ToString
                        Case "Y"
                            strSQL = strSQL & " AND codditt = " & CStrSQL(strFiltroBudget)
                        Case "Z"
                            strSQL = strSQL & " AND bu_coddicv = " & CStrSQL(strFiltroBudget)
                    End Select
                End If

                strSQL = strSQL & " GROUP BY bu_codcena, bu_codcfam, bu_commeca, bu_coddivi, bu_codstab, " & _
                                 " bu_codart, bu_fase, bu_codcli, codditt, bu_coddica, bu_coddicv, bu_codgrua, bu_mese, bu_anno "

                rsTotali = oCldBase.OpenRecordset(strSQL)

                For Each rowTotale In rsTotali.Rows

                    ' Overwrites the actual value of the S row, negated when that row's pb_darave
                    ' is A, with bu_qtacon stored unsigned.
                    strSQL = "UPDATE cabudget SET bu_valcon = CASE WHEN " & CStrSQL(rowTotConsu("pb_darave")) & " = 'A' THEN -1 * " & CDblSQL(NTSCDec(rowTotale("bu_valcon"))) & " ELSE " & CDblSQL(NTSCDec(rowTotale("bu_valcon"))) & " END, bu_qtacon = " & CDblSQL(NTSCDec(rowTotale("bu_qtacon"))) & _
                            " WHERE bu_codcena = " & rowTotale("bu_codcena").ToString & _
                            " AND bu_codcfam = " & CStrSQL(rowTotale("bu_codcfam")) & _
                            " AND bu_commeca = " & rowTotale("bu_commeca").ToString & _
                            " AND bu_coddivi = " & rowTotale("bu_coddivi").ToString & _
                            " AND bu_codstab = " & rowTotale("bu_codstab").ToString & _
                            " AND bu_codart = " & CStrSQL(rowTotale("bu_codart")) & _
                            " AND bu_fase = " & rowTotale("bu_fase").ToString & _
                            " AND bu_codcli = " & rowTotale("bu_codcli").ToString & _
                            " AND codditt = " & CStrSQL(rowTotale("codditt")) & _
                            " AND bu_coddica = " & CStrSQL(rowTotale("bu_coddica")) & _
                            " AND bu_coddicv = " & CStrSQL(rowTotale("bu_coddicv")) & _
                            " AND bu_codgrua = " & rowTotale("bu_codgrua").ToString & _
                            " AND bu_tipork = " & CStrSQL(strTipork) & " AND bu_escompg = " & nEscompg & " AND bu_rev = " & nRev & " AND bu_codtcdc = " & nCodtcdc & _
                            " AND bu_riga = " & rowTotConsu("pb_riga").ToString & _
                            " AND bu_mese = " & rowTotale("bu_mese").ToString & _
                            " AND bu_anno = " & rowTotale("bu_anno").ToString

                    oCldBase.Execute(strSQL)

                Next

                ' Empties the sums before the next actual S row.
                rsTotali.Clear()

            Next

            rsRighe.Clear()

            ' Reached only when all four loops finish without an exception; the method has no path
            ' that returns False.
            Return True

        Catch ex As Exception

            ' GestError receives the exception, this instance, the last SQL string built and
            ' oApp.InfoError. Its result is passed to a new NTSException, which is thrown to the
            ' caller.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))

        End Try
		
    End Function
	
End Class
