' Writes an audit trail into actlog for one change to an object: a primary row describing the
' changed record and, for each related table configured in STRUCTLOG, secondary rows linked to it.
' It first decides from a program option or application flags whether logging is on at all. Next
' it finds the key fields, from STRUCTLOG or from the dalconf fallback, and splits strSqlwhere
' into values matched to those fields by position. It reads the current record and turns it into a
' "label = value§" string, then inserts the primary row and reads back the highest al_progr as the
' parent number. Each secondary query then yields one linked row per matching record. fLocale
' selects DBPRC or DBAZI for the record reads and the inserts, and an open transaction's
' connection is passed whenever IsInTrans is set, except for the local record reads.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP

Partial Public Class CLDLBBASE
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Returns True both when logging is switched off and when every row was written; failures only
    ''' surface as a thrown NTSException. strSqlwhere is not a WHERE clause but a comma-separated
    ''' list of key values in key-field order, and it is stored verbatim in al_key.
    ''' </summary>
    Public Overridable Function ScriviActLog(ByVal strDitta As String, ByVal strNomprog As String, ByVal strNomogglog As String, ByVal strNomtab As String, _
                                                    ByVal strSqlwhere As String, ByVal strTipoop As String, ByVal strTipoogg As String, _
                                                    ByVal strDesogglog As String, ByVal fLocale As Boolean) As Boolean
        Dim nKey As Integer, nProgr As Integer = 0, nXProgr As Integer = 0, strKeyLog As String = "", j As Integer
        Dim nIndexCampiKey As Integer = 0, i As Integer, ScrKey As String
        Dim xArCodici() As String = Nothing, xArWhere() As String = Nothing, xArDescr() As String = Nothing
        Dim QKeyLog As String = "", strWhereApp As String
        Dim dtbAppo As New DataTable, dtbForeignDb As New DataTable, nCampoForeign As Integer
        Dim dRowAppo As DataRow, Y As Integer = 0
        Dim dRowDalconf() As DataRow = Nothing, nPosApice As Integer
        Dim fScriviActlog As Boolean = False
        ' The column order here must match the VALUES order of both INSERT statements below;
        ' al_progrpadr is 0 for the primary row and the primary's al_progr for secondary rows.
        Dim strCampiActLog As String = "codditt, al_nomogglog, al_nomtab, al_tipoogglog, al_tabprim, al_desogglog, al_data, al_opnome, al_nomprog, al_tipoop, al_key, al_dati, al_progrpadr"

        Try
            ' An explicit per-program option overrides everything. A single space means no option
            ' is set, so the choice falls to the application flags by object type. Any other value
            ' goes through CBool: "0" disables, "1" enables, and text that is neither numeric nor
            ' True/False throws and is rethrown below.
            Dim strOptScriviActlog As String = GetSettingBus(strNomprog, "OPZIONI", ".", "ScriviActlog", "0", " ", " ")
            If strOptScriviActlog = " " Then
                If strTipoogg.ToUpper = "D" Then
                    fScriviActlog = oApp.ScriviActlogD
                ElseIf strNomprog = "BS__MENU" And strNomogglog.ToUpper.IndexOf("BS__MENU") > -1 And strDitta = "." And fLocale Then
                    fScriviActlog = True
                Else
                    fScriviActlog = oApp.ScriviActlogE
                End If
            Else
                fScriviActlog = CBool(strOptScriviActlog)
            End If

            If fScriviActlog = False Then Return True

            ' TABLINGP is looked up in STRUCTLOG and dalconf, and recorded in al_nomtab, under the
            ' name TABLING.
            If strNomtab = "TABLINGP" Then
                strNomtab = "TABLING"
            End If

            strKeyLog = ""

            ' An empty table name is matched as a single space, the same value written to
            ' al_nomtab below; only primary entries (cb_tabprim 'S') are read here.
            QKeyLog = "SELECT * FROM STRUCTLOG WHERE cb_nomogglog = " & CStrSQL(strNomogglog) & " AND cb_nomtab = " _
                      & CStrSQL(IIf(strNomtab = "", " ", strNomtab)) & " AND cb_tabprim = 'S'"


            dtbForeignDb = oCldBase.OpenRecordset(QKeyLog, DBTIPO.DBPRC)

            ' For object type E the primary record is never read, so the primary row's al_dati
            ' stays empty; secondary rows are still processed below.
            If strTipoogg.ToUpper = "E" Then
                dtbForeignDb.Clear()
            ElseIf dtbForeignDb.Rows.Count = 0 And strSqlwhere <> "" Then
                If strNomtab.Trim <> "" Then
                    QKeyLog = "dl_nome = '" & strNomtab & "'"
                    ' A seven-character TABxxxx table also matches the generic TAB entry. Sorting
                    ' dl_nome descending puts the table's own entry first, because a longer name
                    ' sharing the prefix sorts higher, so row 0 is the most specific match.
                    If strNomtab.Substring(0, 3).ToUpper = "TAB" And strNomtab.Length = 7 Then
                        QKeyLog = QKeyLog & " OR dl_nome = 'TAB'"
                    End If

                    dRowDalconf = oApp.DbAp.dttDalconf.Select(QKeyLog, "dl_nome DESC")
                    If dRowDalconf.Length > 0 Then

                        'Inserisco per prima la ditta selezionata nell'array xArCodici
                        If NTSCStr(dRowDalconf(0).Item("dl_perditta")) = "S" Then
                            ' With per-company tables codditt becomes the first key, so the first
                            ' value in strSqlwhere must then be the company code.
                            xArCodici = ("codditt;" & NTSCStr(dRowDalconf(0).Item("dl_campichiave"))).Split(";")
                        Else
                            xArCodici = (NTSCStr(dRowDalconf(0).Item("dl_campichiave"))).Split(";")
                        End If

                        For nIndexCampiKey = 0 To xArCodici.Length - 1
                            ' The generic tb_cod key takes the table's suffix, e.g. table TABABCD
                            ' turns tb_cod into tb_codabcd.
                            If xArCodici(nIndexCampiKey) = "tb_cod" Then
                                xArCodici(nIndexCampiKey) &= strNomtab.Substring(3).ToLower
                            End If
                        Next

                        nKey = 0
                        j = 1
                        ' xArWhere(k) holds the value for key field xArCodici(k); there is room
                        ' for 40 values, indices 0 to 39.
                        ReDim xArWhere(39)

                        ' The counter i only caps the number of passes; j is the real cursor.
                        ' Trace for 'AB''C',12: the quote at 1 finds a quote at 4, the pair at 4-5
                        ' is doubled so the search moves to 7, giving value 'AB''C'; j becomes 9,
                        ' the next value is 12, and j=11 ends the loop.
                        For i = 1 To Len(strSqlwhere)
                            If Mid(strSqlwhere, j, 1) = "" Then
                                Exit For
                            ElseIf Mid(strSqlwhere, j, 1) = "'" Then
                                nPosApice = InStr(j + 1, strSqlwhere, "'")
                                Do
                                    ScrKey = Mid(strSqlwhere, j, nPosApice - (j - 1))
                                    ScrKey = Mid(strSqlwhere, nPosApice, 2)
                                    If Mid(strSqlwhere, nPosApice, 2) <> "''" Then Exit Do
                                    nPosApice = InStr(nPosApice + 2, strSqlwhere, "'")
                                Loop
                                xArWhere(nKey) = Mid(strSqlwhere, j, nPosApice - (j - 1))
                                ' Skips the closing quote and exactly one following comma, so a
                                ' space after that comma would become part of the next value.
                                j = nPosApice + 2
                            Else
                                If InStr(j, strSqlwhere, ",") <> 0 Then
                                    xArWhere(nKey) = Mid(strSqlwhere, j, InStr(j, strSqlwhere, ",") - j)
                                    j = InStr(j, strSqlwhere, ",") + 1
                                Else
                                    xArWhere(nKey) = Mid(strSqlwhere, j)
                                    ' Moves j past the end of the string so the next pass finds an
                                    ' empty character and exits.
                                    j = j + Len(xArWhere(nKey))
                                End If
                            End If
                            nKey += 1
                        Next i
                    End If

                    ' A blank row is added so the block below still runs. Its empty cb_sqlselect
                    ' sends it to the SELECT TOP 1 * branch using the dalconf keys; if no dalconf
                    ' entry matched, xArCodici is still Nothing and no record is read.
                    dtbForeignDb.Rows.Add(dtbForeignDb.NewRow)

                End If
            End If


            ' Only the first primary STRUCTLOG entry is used, even if several match.
            If dtbForeignDb.Rows.Count > 0 Then
                dRowAppo = dtbForeignDb.Rows(0)
                If NTSCStr(dRowAppo.Item("cb_sqlselect")).Trim <> "" Then
                    ' All three configuration fields are needed. If one is blank, xArCodici is
                    ' still Nothing at this point, so no record is read.
                    If NTSCStr(dRowAppo.Item("cb_sqlselect")) <> "" And NTSCStr(dRowAppo.Item("cb_descaselect")) <> "" And _
                       NTSCStr(dRowAppo.Item("cb_sqlkey")) <> "" Then

                        ' cb_sqlkey names the key columns in the same order as the values in
                        ' strSqlwhere.
                        xArCodici = NTSCStr(dRowAppo.Item("cb_sqlkey")).Split(",")
                        nKey = 0
                        j = 1
                        ReDim xArWhere(39)

                        For i = 1 To Len(strSqlwhere)
                            If Mid(strSqlwhere, j, 1) = "" Then
                                Exit For
                            ElseIf Mid(strSqlwhere, j, 1) = "'" Then
                                nPosApice = InStr(j + 1, strSqlwhere, "'")
                                Do
                                    strWhereApp = Mid(strSqlwhere, j, nPosApice - (j - 1))
                                    strWhereApp = Mid(strSqlwhere, nPosApice, 2)
                                    If Mid(strSqlwhere, nPosApice, 2) <> "''" Then Exit Do
                                    nPosApice = InStr(nPosApice + 2, strSqlwhere, "'")
                                Loop
                                xArWhere(nKey) = Mid(strSqlwhere, j, nPosApice - (j - 1))
                                j = nPosApice + 2
                            Else
                                If InStr(j, strSqlwhere, ",") <> 0 Then
                                    xArWhere(nKey) = Mid(strSqlwhere, j, InStr(j, strSqlwhere, ",") - j)
                                    j = InStr(j, strSqlwhere, ",") + 1
                                Else
                                    xArWhere(nKey) = Mid(strSqlwhere, j)
                                    j = j + Len(xArWhere(nKey))
                                End If
                            End If
                            nKey += 1
                        Next i


                        ' cb_descaselect labels the selected columns by position, so it needs at
                        ' least as many entries as cb_sqlselect returns columns.
                        xArDescr = NTSCStr(dRowAppo.Item("cb_descaselect")).Split(",")
                    End If

                    If Not xArCodici Is Nothing Then
                        If xArCodici.Length > 0 Then
                            ' Example: cb_sqlkey "k1,k2" with strSqlwhere "'A',7" gives ... WHERE
                            ' k1 = 'A' AND k2 = 7; values are pasted exactly as parsed, quotes
                            ' included.
                            QKeyLog = "SELECT TOP 1 " & NTSCStr(dRowAppo.Item("cb_sqlselect")) & " FROM " & dRowAppo.Item("cb_nomtab").ToString & " WHERE "
                            For nIndexCampiKey = 0 To xArCodici.Length - 1
                                If xArCodici(nIndexCampiKey) <> "" Then
                                    ' A key with no value in strSqlwhere leaves the record unknown:
                                    ' nothing is read.
                                    If xArWhere(nIndexCampiKey) = "" Then QKeyLog = "" : Exit For
                                    QKeyLog = QKeyLog & IIf(nIndexCampiKey <> 0, " AND ", "").ToString & xArCodici(nIndexCampiKey).ToString & " = " & xArWhere(nIndexCampiKey).ToString
                                End If
                            Next
                        Else
                            QKeyLog = ""
                        End If
                    Else
                        QKeyLog = ""
                    End If
                Else
                    If Not xArCodici Is Nothing Then
                        If xArCodici.Length > 0 Then
                            ' The dalconf fallback reads every column of strNomtab itself rather
                            ' than a configured select list.
                            QKeyLog = "SELECT TOP 1 * FROM " & strNomtab & " WHERE "
                            For nIndexCampiKey = 0 To xArCodici.Length - 1
                                If xArCodici(nIndexCampiKey) <> "" Then
                                    ' A key with no value in strSqlwhere leaves the record unknown:
                                    ' nothing is read.
                                    If xArWhere(nIndexCampiKey) = "" Then QKeyLog = "" : Exit For
                                    QKeyLog = QKeyLog & IIf(nIndexCampiKey <> 0, " AND ", "").ToString & xArCodici(nIndexCampiKey).ToString & " = " & xArWhere(nIndexCampiKey).ToString
                                End If
                            Next
                        Else
                            QKeyLog = ""
                        End If
                    Else
                        QKeyLog = ""
                    End If
                End If

                dRowAppo = Nothing
                ' Emptied so the same variable can receive the record read; the STRUCTLOG row is
                ' no longer needed.
                dtbForeignDb.Clear()

                If QKeyLog <> "" Then
                    ' A local call reads from DBPRC; otherwise DBAZI is read, through the
                    ' transaction's connection when one is open.
                    If Not fLocale Then
                        If oCldBase.IsInTrans = True Then
                            dtbForeignDb = oCldBase.OpenRecordset(QKeyLog, DBTIPO.DBAZI, oCldBase.traDb.Connection)
                        Else
                            dtbForeignDb = oCldBase.OpenRecordset(QKeyLog, DBTIPO.DBAZI)
                        End If
                    Else
                        dtbForeignDb = oCldBase.OpenRecordset(QKeyLog, DBTIPO.DBPRC)
                    End If

                    ' Builds the primary data string from the first row only. E.g. labels
                    ' "Code,Qty" with values ABC and 5 give "Code = ABC§Qty = 5§".
                    If dtbForeignDb.Rows.Count > 0 Then
                        For nCampoForeign = 0 To dtbForeignDb.Columns.Count - 1
                            If xArDescr Is Nothing Then
                                ' In the dalconf fallback there are no labels, so the real column
                                ' names are used.
                                strKeyLog &= dtbForeignDb.Columns(nCampoForeign).ColumnName & " = " & NTSCStr(dtbForeignDb.Rows(0).Item(nCampoForeign)) & "§"
                            ElseIf dtbForeignDb.Rows(0).Item(nCampoForeign) Is Nothing Then
                                strKeyLog &= xArDescr(nCampoForeign).Trim & " = ''§"
                            ElseIf dtbForeignDb.Rows(0).Item(nCampoForeign).ToString = "" Then 'è campo stringa
                                strKeyLog &= xArDescr(nCampoForeign).Trim & " = '" & dtbForeignDb.Rows(0).Item(nCampoForeign).ToString & "'§"
                            Else
                                strKeyLog &= xArDescr(nCampoForeign).Trim & " = " & dtbForeignDb.Rows(0).Item(nCampoForeign).ToString & "§"
                            End If
                        Next
                    End If
                    dtbForeignDb.Clear()
                Else
                    dtbForeignDb.Clear()
                End If

            End If


            'INSERISCO ELEMENTO PRIMARIO NEL TRACCIATO
            QKeyLog = "INSERT INTO actlog (" & strCampiActLog & " ) VALUES (" & CStrSQL(strDitta) & ", " & _
                    CStrSQL(strNomogglog) & ", " & CStrSQL(IIf(strNomtab = "", " ", strNomtab).ToString) & ", " & _
                    CStrSQL(strTipoogg) & ", 'S', " & CStrSQL(strDesogglog) & ", " & _
                    CDataOraSQL(Now.ToString) & ", " & CStrSQL(oApp.User.Nome) & ", " & _
                    CStrSQL(strNomprog) & ", " & _
                    CStrSQL(strTipoop) & ", " & CStrSQL(strSqlwhere) & ", " & CStrSQL(strKeyLog) & ", 0)"

            ' The primary row carries al_tabprim 'S', parent 0, the current time and user name,
            ' raw strSqlwhere in al_key and the data string in al_dati. It goes to the same
            ' database as the read, on the transaction connection when one is open.
            If Not fLocale Then
                If oCldBase.IsInTrans Then
                    oCldBase.Execute(QKeyLog, DBTIPO.DBAZI, oCldBase.traDb.Connection)
                Else
                    oCldBase.Execute(QKeyLog, DBTIPO.DBAZI)
                End If
            Else
                If oCldBase.IsInTrans Then
                    oCldBase.Execute(QKeyLog, DBTIPO.DBPRC, oCldBase.traDb.Connection)
                Else
                    oCldBase.Execute(QKeyLog, DBTIPO.DBPRC)
                End If
            End If


            'RE-CUPERO CHIAVE AL OPERATIVO
            QKeyLog = "SELECT Max(al_progr) As Progr FROM actlog WHERE codditt = " & CStrSQL(strDitta)

            ' The highest al_progr for the company is taken as the number of the row just inserted
            ' and becomes al_progrpadr of every secondary row, so it must be read from the same
            ' database and connection as the insert.
            If Not fLocale Then
                ' ritorno un datatable con CHIAVE ELEMENTO PRIMARIO
                If oCldBase.IsInTrans Then
                    dtbForeignDb = oCldBase.OpenRecordset(QKeyLog, DBTIPO.DBAZI, oCldBase.traDb.Connection)
                Else
                    dtbForeignDb = oCldBase.OpenRecordset(QKeyLog, DBTIPO.DBAZI)
                End If
            Else
                If oCldBase.IsInTrans Then
                    dtbForeignDb = oCldBase.OpenRecordset(QKeyLog, DBTIPO.DBPRC, oCldBase.traDb.Connection)
                Else
                    dtbForeignDb = oCldBase.OpenRecordset(QKeyLog, DBTIPO.DBPRC)
                End If
            End If

            ' An aggregate query returns one row even when nothing matches, so Rows(0) is present.
            nProgr = NTSCInt(dtbForeignDb.Rows(0).Item("Progr"))
            dtbForeignDb.Clear()


            '' ORA NEL MAGICO DB APPLICATIVO CERCO TUTTI I SECONDARI
            QKeyLog = "SELECT * FROM STRUCTLOG WHERE cb_nomogglog = " & CStrSQL(strNomogglog) & _
                     " AND cb_tabprim = 'N'" & " AND not cb_sqlselect is null"
            ' Secondary entries match on object name only, for any table, and are always read from
            ' DBPRC.
            dtbForeignDb = oCldBase.OpenRecordset(QKeyLog, DBTIPO.DBPRC)


            ' Each entry starts with empty keys and data. xArDescr is not reset, but it is only
            ' used when xArCodici was set by the same entry.
            For nXProgr = 0 To dtbForeignDb.Rows.Count - 1
                ' per ciascuna elemento secondario...
                dRowAppo = dtbForeignDb.Rows(nXProgr)
                strKeyLog = ""
                xArCodici = Nothing

                If NTSCStr(dRowAppo.Item("cb_sqlselect")) <> "" And NTSCStr(dRowAppo.Item("cb_descaselect")) <> "" And _
                        NTSCStr(dRowAppo.Item("cb_sqlkey")) <> "" Then

                    xArCodici = NTSCStr(dRowAppo.Item("cb_sqlkey")).Split(",")
                    nKey = 0
                    j = 1
                    ReDim xArWhere(39)
                    For i = 1 To Len(strSqlwhere)
                        If Mid(strSqlwhere, j, 1) = "" Then
                            Exit For
                        ElseIf Mid(strSqlwhere, j, 1) = "'" Then
                            ' A doubled quote stays inside the value, as in the two parsers above.
                            nPosApice = InStr(j + 1, strSqlwhere, "'")
                            Do While Mid(strSqlwhere, nPosApice, 2) = "''"
                                nPosApice = InStr(nPosApice + 2, strSqlwhere, "'")
                            Loop
                            xArWhere(nKey) = Mid(strSqlwhere, j, nPosApice - (j - 1))
                            j = nPosApice + 2
                        Else
                            If InStr(j, strSqlwhere, ",") <> 0 Then
                                xArWhere(nKey) = Mid(strSqlwhere, j, InStr(j, strSqlwhere, ",") - j)
                                j = InStr(j, strSqlwhere, ",") + 1
                            Else
                                xArWhere(nKey) = Mid(strSqlwhere, j)
                                j = j + Len(xArWhere(nKey))
                            End If
                        End If
                        nKey += 1
                    Next i
                    xArDescr = NTSCStr(dRowAppo.Item("cb_descaselect")).Split(",")
                End If

                If Not xArCodici Is Nothing Then
                    ' No TOP 1 here: every matching related row produces its own secondary log
                    ' row.
                    QKeyLog = "SELECT " & NTSCStr(dRowAppo.Item("cb_sqlselect")) & " FROM " & dRowAppo.Item("cb_nomtab").ToString & " WHERE "
                    For nIndexCampiKey = 0 To xArCodici.Length - 1
                        ' Unlike the primary query, an empty value only drops its own condition;
                        ' keys still pair with values by position.
                        If xArWhere(nIndexCampiKey) <> "" Then
                            QKeyLog = QKeyLog & IIf(QKeyLog.EndsWith(" WHERE "), "", " AND ").ToString & xArCodici(nIndexCampiKey).ToString & " = " & xArWhere(nIndexCampiKey).ToString
                        End If
                    Next
                    ' With no key value at all, no secondary record is read.
                    If QKeyLog.EndsWith(" WHERE ") Then QKeyLog = ""
                Else
                    QKeyLog = ""
                End If

                If QKeyLog <> "" Then
                    If Not fLocale Then
                        If oCldBase.IsInTrans = True Then
                            dtbAppo = oCldBase.OpenRecordset(QKeyLog, DBTIPO.DBAZI, oCldBase.traDb.Connection)
                        Else
                            dtbAppo = oCldBase.OpenRecordset(QKeyLog, DBTIPO.DBAZI)
                        End If
                    Else
                        If oCldBase.IsInTrans = True Then
                            dtbAppo = oCldBase.OpenRecordset(QKeyLog, DBTIPO.DBPRC, oCldBase.traDb.Connection)
                        Else
                            dtbAppo = oCldBase.OpenRecordset(QKeyLog, DBTIPO.DBPRC)
                        End If
                    End If


                    For Y = 0 To dtbAppo.Rows.Count - 1
                        ' dRowAppo now points to the data row, which is why the insert below takes
                        ' cb_nomtab from dtbForeignDb.Rows(nXProgr).
                        dRowAppo = dtbAppo.Rows(Y)
                        strKeyLog = ""

                        ' There is no column-name fallback here, since only entries with
                        ' cb_descaselect ever reach a query.
                        For nCampoForeign = 0 To dtbAppo.Columns.Count - 1
                            If dtbAppo.Rows(Y).Item(nCampoForeign) Is Nothing Then 'è campo stringa
                                strKeyLog &= xArDescr(nCampoForeign).Trim & " = ''§"
                            ElseIf dtbAppo.Rows(Y).Item(nCampoForeign).ToString = "" Then 'è campo stringa
                                strKeyLog &= xArDescr(nCampoForeign).Trim & " = '" & dtbAppo.Rows(Y).Item(nCampoForeign).ToString & "'§"
                            Else
                                strKeyLog &= xArDescr(nCampoForeign).Trim & " = " & dtbAppo.Rows(Y).Item(nCampoForeign).ToString & "§"
                            End If
                        Next

                        'INSERISCO RECORD SECONDARIO NEL TRACCIATO
                        QKeyLog = "INSERT INTO actlog (" & strCampiActLog & " ) VALUES (" & CStrSQL(strDitta) & _
                                  ", " & CStrSQL(strNomogglog) & ", " & _
                                  CStrSQL(NTSCStr(dtbForeignDb.Rows(nXProgr).Item("cb_nomtab"))) & ", " & _
                                  CStrSQL(strTipoogg) & ", 'N', " & CStrSQL(strDesogglog) & ", " & CDataOraSQL(Now.ToString) & ", " & _
                                  CStrSQL(oApp.User.Nome) & ", " & CStrSQL(strNomprog) & ", " & _
                                  CStrSQL(strTipoop) & ", " & CStrSQL(strSqlwhere) & ", " & _
                                  CStrSQL(strKeyLog) & ", " & nProgr & ")"

                        ' Each secondary row goes to the same database as the primary, on the
                        ' transaction connection when one is open.
                        If Not fLocale Then
                            If oCldBase.IsInTrans = True Then
                                oCldBase.Execute(QKeyLog, DBTIPO.DBAZI, oCldBase.traDb.Connection)
                            Else
                                oCldBase.Execute(QKeyLog, DBTIPO.DBAZI)
                            End If
                        Else
                            If oCldBase.IsInTrans = True Then
                                oCldBase.Execute(QKeyLog, DBTIPO.DBPRC, oCldBase.traDb.Connection)
                            Else
                                oCldBase.Execute(QKeyLog, DBTIPO.DBPRC)
                            End If
                        End If

                        dRowAppo = Nothing
                    Next Y
                    dtbAppo.Clear()
                End If 'If QKeyLog <> "" Then 
                dRowAppo = Nothing
            Next nXProgr
            dtbForeignDb.Clear()

            Return True

        Catch ex As Exception
            ' Any failure, including the CBool conversion above, is rethrown as NTSException with
            ' the last built SQL text passed to GestError; rows already inserted are not removed
            ' here.
            Throw New NTSException(GestError(ex, Me, QKeyLog, oApp.InfoError, "", False))
        End Try
    End Function

End Class
