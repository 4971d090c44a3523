' Reads calendar entries for a company, a date range and a set of operators, and returns them as
' one DataTable. GetDataAgendaSTD builds two SQL queries with the same column layout: planned
' activities, and CRM activities with their opportunities. It joins them with UNION ALL and runs
' the result through oCldBase.OpenRecordset. It then gives each extra assigned operator of an
' activity its own copy of the row and splits the planned and executed times among all copies.
' RiquotaListaBusUser prepares the operator list that both queries insert into their IN clauses,
' and the RicalcolaCommessa overload forwards its arguments to another overload.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP

Partial Public Class CLDLBBASE
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Only the ByRef flags bDaeseguire, bEseguito and bAnnullato are read here; they are never
    ''' assigned. dttOut receives the table, which may contain more rows than the query returned
    ''' because of the per-operator copies. The function returns True on success and raises
    ''' NTSException on any failure.
    ''' </summary>
    Public Overridable Function GetDataAgendaSTD(ByVal strDitta As String, ByVal strDataStart As String, ByVal strDataEnd As String, ByVal strBusUser As String, ByVal bDaAgenda As Boolean, ByRef bDaeseguire As Boolean, ByRef bEseguito As Boolean, ByRef bAnnullato As Boolean, ByRef dttOut As DataTable) As Boolean

        Dim strSql As String = ""
        Dim strSqlCrm As String
        Dim strSqlAttivita As String = ""
        strSqlCrm = ""


        Try

            ' strBusUser is pasted verbatim into several IN (...) lists, so it must become a
            ' comma-separated list of SQL literals. A value without a leading quote is treated as
            ' a single name and quoted with CStrSQL. A value starting with a quote is parsed as a
            ' list and requoted item by item. An empty value is left empty.
            If strBusUser <> "" Then
                If Not strBusUser.StartsWith("'") Then
                    strBusUser = CStrSQL(strBusUser)
                Else
                    strBusUser = RiquotaListaBusUser(strBusUser)
                End If
            End If
            ' Activity branch. cap_status maps ap_flevas 'N' to 'D' and every other value to 'E'.
            ' The nine organig joins expose the main operator and eight extra operator slots as
            ' xx_operat..xx_operat8. The operator filter tests organig through organig4 only. When
            ' bDaeseguire or bEseguito is False, ap_flevas values 'C' or 'S' are excluded;
            ' bAnnullato is not used in this branch.
            strSqlAttivita = "SELECT attprevc.codditt, ap_codattp AS ca_codcrac, le_codlead, op_codchia, " _
                         & "  le_descr1, le_indir, le_cap, le_citta, le_prov, le_stato, le_telef, le_faxtlx, le_cell, le_email, " _
                         & "  ap_oggetto AS ca_oggetto, '' AS ca_opnomeinc, ap_codlead AS ca_codlead, " _
                         & "  ap_luogo AS ca_luogo, ap_oraprev AS ca_oraprev, ap_dataprev AS ca_dataprev, ISNULL(apd_quant,0) AS ca_temppr, " _
                         & "   ap_dataprev AS cap_dataes, ap_oraprev AS cap_oraes, ISNULL(apd_quant,0) AS cap_tempes, " _
                         & "  tabtaco.tb_color, " _
                         & "  CASE WHEN ap_flevas = 'N' THEN 'D' ELSE 'E' END AS cap_status, " _
                         & "  organig.og_coperat as xx_operat, organig1.og_coperat as xx_operat1, organig2.og_coperat as xx_operat2, " _
                         & "   organig3.og_coperat as xx_operat3, organig4.og_coperat as xx_operat4, organig5.og_coperat as xx_operat5, " _
                         & "   organig6.og_coperat as xx_operat6, organig7.og_coperat as xx_operat7, organig8.og_coperat as xx_operat8, " _
                         & "   ap_luogo, op_codart, ar_descr AS xx_codart, op_oggetto " _
                         & " FROM leads INNER JOIN attprevc ON leads.codditt = attprevc.codditt AND leads.le_codlead = attprevc.ap_codlead " _
                         & "  INNER JOIN nnchiam ON attprevc.codditt = nnchiam.codditt AND attprevc.ap_codchia = nnchiam.op_codchia " _
                         & "  LEFT JOIN organig ON organig.codditt = attprevc.codditt AND organig.og_progr = attprevc.ap_opinc " _
                         & "  LEFT JOIN organig as organig1 ON organig1.codditt = attprevc.codditt AND organig1.og_progr = attprevc.ap_opinc1 " _
                         & "  LEFT JOIN organig as organig2 ON organig2.codditt = attprevc.codditt AND organig2.og_progr = attprevc.ap_opinc2 " _
                         & "  LEFT JOIN organig as organig3 ON organig3.codditt = attprevc.codditt AND organig3.og_progr = attprevc.ap_opinc3 " _
                         & "  LEFT JOIN organig as organig4 ON organig4.codditt = attprevc.codditt AND organig4.og_progr = attprevc.ap_opinc4 " _
                         & "  LEFT JOIN organig as organig5 ON organig5.codditt = attprevc.codditt AND organig5.og_progr = attprevc.ap_opinc5 " _
                         & "  LEFT JOIN organig as organig6 ON organig6.codditt = attprevc.codditt AND organig6.og_progr = attprevc.ap_opinc6 " _
                         & "  LEFT JOIN organig as organig7 ON organig7.codditt = attprevc.codditt AND organig7.og_progr = attprevc.ap_opinc7 " _
                         & "  LEFT JOIN organig as organig8 ON organig8.codditt = attprevc.codditt AND organig8.og_progr = attprevc.ap_opinc8 " _
                         & "  INNER JOIN tabcope ON tabcope.codditt = organig.codditt AND tabcope.tb_codcope = organig.og_codcope " _
                         & "  INNER JOIN tabtaco ON attprevc.codditt = tabtaco.codditt AND attprevc.ap_codtaco = tabtaco.tb_codtaco " _
                         & "  LEFT JOIN tabtchi ON tabtchi.codditt = nnchiam.codditt AND op_codtchi = tb_codtchi  " _
                         & "  LEFT JOIN attprevcd ON attprevcd.apd_codattp = attprevc.ap_codattp AND attprevc.codditt = attprevcd.codditt  " _
                         & "  LEFT JOIN artico ON artico.codditt = leads.codditt AND op_codart = ar_codart " _
                         & " WHERE ISNULL(apd_tiporiga, 'O') = 'O'  " _
                         & "  AND tb_flcs = 'S'  " _
                         & "  AND tb_agenda = 'S'  " _
                         & "  AND ap_dataprev BETWEEN " & CDataSQL(strDataStart) & " AND " & CDataSQL(strDataEnd) _
                         & "  AND (organig.og_coperat IN (" & strBusUser & ")  " _
                         & "       OR organig1.og_coperat IN (" & strBusUser & ") " _
                         & "       OR organig2.og_coperat IN (" & strBusUser & ") " _
                         & "       OR organig3.og_coperat IN (" & strBusUser & ") " _
                         & "       OR organig4.og_coperat IN (" & strBusUser & ")) " _
                         & "  AND ap_confermato = 'S'" _
                         & IIf(Not bDaeseguire, " AND ap_flevas <> 'C'", "").ToString & IIf(Not bEseguito, " AND ap_flevas <> 'S'", "").ToString
            ' strSql holds this partial text so that an error raised before the final query is
            ' assembled still reports SQL to GestError.
            strSql = strSqlAttivita
            ' The company filter is appended inside the inner query, before the wrap below turns
            ' it into a derived table.
            If strDitta <> "" Then
                strSqlAttivita = strSqlAttivita & " AND attprevc.codditt = " & CStrSQL(strDitta)
            End If
            ' The outer SELECT joins attprevc again on code and company to add ap_note as ca_note,
            ' the last column. The CRM branch adds ca_note the same way, so both halves end with
            ' the same column.
            strSqlAttivita = "SELECT tmp.*, ap_note AS ca_note FROM (" & strSqlAttivita & ") AS tmp " _
                        & " LEFT JOIN attprevc ON ap_codattp = tmp.ca_codcrac AND tmp.codditt = attprevc.codditt "
            ' CRM branch. UNION ALL matches columns by position, so this list must keep the
            ' activity branch's order and count. op_codchia is 0 and xx_operat1..xx_operat8 are
            ' empty strings, so CRM rows never match the split filter used after loading. Only
            ' cap_opcrmincpr fills xx_operat.
            strSqlCrm = "SELECT cract.codditt, ca_codcrac, le_codlead, 0 AS op_codchia, " _
                       & "      le_descr1, le_indir, le_cap, le_citta, le_prov, le_stato, le_telef, le_faxtlx, le_cell, le_email, " _
                       & "      ca_oggetto, ca_opnomeinc, ca_codlead, " _
                       & "      ca_luogo, ca_oraprev, ca_dataprev, ca_temppr,  " _
                       & "      cap_dataes, cap_oraes, cap_tempes, " _
                       & "      tb_color, " _
                       & "      cap_status, " _
                       & "      cap_opcrmincpr as xx_operat, '' as xx_operat1, '' as xx_operat2, '' as xx_operat3, '' as xx_operat4, " _
                       & "       '' as xx_operat5, '' as xx_operat6, '' as xx_operat7, '' as xx_operat8, " _
                       & "       '' AS ap_luogo, '' AS op_codart, '' AS xx_codart, '' AS op_oggetto " _
                       & " FROM cract LEFT JOIN leads on cract.codditt = leads.codditt AND cract.ca_codlead = leads.le_codlead " _
                       & " INNER JOIN cractopp ON cract.codditt = cractopp.codditt AND cract.ca_codcrac = cractopp.cap_codcrac"
            ' acccrm must be joined exactly when the WHERE below references opcr_opnome, so keep
            ' these conditions in step with the WHERE block below. The quoted current user equals
            ' strBusUser only when the caller asks for that user alone.
            If Not bDaAgenda Then
                strSqlCrm = strSqlCrm _
                            & " INNER JOIN acccrm ON cractopp.codditt = acccrm.codditt AND cractopp.cap_opcrmincpr = acccrm.opcr_alopnome"
            ElseIf CStrSQL(oApp.User.Nome) <> strBusUser Then
                strSqlCrm = strSqlCrm _
                            & " INNER JOIN acccrm ON cractopp.codditt = acccrm.codditt AND cractopp.cap_opcrmincpr = acccrm.opcr_alopnome"
            End If

            ' Rows that are not executed (cap_status other than 'E') are filtered on their planned
            ' date ca_dataprev. Executed rows are filtered on their execution date cap_dataes.
            ' This way an activity done outside its planned window still appears on the day it was
            ' carried out.
            strSqlCrm = strSqlCrm _
                & " INNER JOIN tabtaco ON cract.codditt = tabtaco.codditt AND cract.ca_codtaco = tabtaco.tb_codtaco " _
                & " WHERE ((cap_status <> 'E' AND ca_dataprev BETWEEN " & CDataSQL(strDataStart) & " AND " & CDataSQL(strDataEnd) & ")" _
                & "     OR (cap_status = 'E' AND cap_dataes BETWEEN " & CDataSQL(strDataStart) & " AND " & CDataSQL(strDataEnd) & "))" _
                & "    AND tb_agenda = 'S'"
            ' In the two cases that join acccrm, a row is kept only if the current user has an
            ' acccrm entry for the assigned operator with opcr_crmvis = 'S'. In the remaining
            ' case, the agenda call for exactly the current user, only the operator list is
            ' applied.
            If Not bDaAgenda Then
                strSqlCrm = strSqlCrm & " AND cap_opcrmincpr IN (" & strBusUser & ") AND opcr_opnome = " & CStrSQL(oApp.User.Nome) & " AND opcr_crmvis = 'S'"
            ElseIf CStrSQL(oApp.User.Nome) <> strBusUser Then
                strSqlCrm = strSqlCrm & " AND opcr_opnome = " & CStrSQL(oApp.User.Nome) & " AND opcr_crmvis = 'S' " _
                          & " AND cap_opcrmincpr IN (" & strBusUser & ")"
            Else
                strSqlCrm = strSqlCrm & " AND cap_opcrmincpr IN (" & strBusUser & ")"
            End If
            ' The leading '.' keeps the IN list valid when all three flags are False. In that case
            ' only rows whose cap_status is literally '.' can match. Example: bDaeseguire True,
            ' bEseguito False, bAnnullato True gives IN ('.', 'D', 'A').
            strSqlCrm = strSqlCrm _
                     & " AND cap_status IN ('.'" & IIf(bDaeseguire, ", 'D'", "").ToString & IIf(bEseguito, ", 'E'", "").ToString & IIf(bAnnullato, ", 'A'", "").ToString & ")" _
                     & IIf(strDitta <> "", " AND cract.codditt = " & CStrSQL(strDitta), "").ToString
            ' Wrapped like the activity branch so that ca_note comes from cract and lands in the
            ' final column position.
            strSqlCrm = "SELECT tmp.*, ca_note FROM (" & strSqlCrm & ") AS tmp " _
                        & " LEFT JOIN cract ON tmp.ca_codcrac = cract.ca_codcrac AND tmp.codditt = cract.codditt "
            ' UNION ALL keeps duplicates; an entry found by both branches appears twice.
            strSql = strSqlAttivita & " UNION ALL " & strSqlCrm

            ' After this call dttOut holds the raw union; every row-copying step below works on
            ' this same table.
            dttOut = oCldBase.OpenRecordset(strSql, CLE__APP.DBTIPO.DBAZI, Nothing)

            Dim i As Integer = 1
            ' DataTable.Select returns an array fixed at call time. The copies added inside the
            ' loop are therefore not visited again, even though they keep their xx_operat1..8
            ' values.
            For Each dtr As DataRow In dttOut.Select("xx_operat1 <> '' OR xx_operat2 <> '' OR xx_operat3 <> '' OR xx_operat4 <> '' OR xx_operat5 <> '' OR xx_operat6 <> '' OR xx_operat7 <> '' OR xx_operat8 <> ''")


                ' The divisor counts the main operator plus every slot that gets its own row
                ' below. Example: with slots 1, 2 and 3 set, i = 4, so a ca_temppr of 120 becomes
                ' 30 on the original row and on each of its three copies.
                i = 1
                For nSlot As Integer = 1 To 8
                    If NTSCStr(dtr("xx_operat" & nSlot)).Trim <> "" Then i = i + 1
                Next

                ' The division happens before any copy is made, so the original row and every copy
                ' carry the already divided times.
                dtr("ca_temppr") = ArrDbl(NTSCDec(dtr("ca_temppr")) / i, TrovaNdec(0))
                dtr("cap_tempes") = ArrDbl(NTSCDec(dtr("cap_tempes")) / i, TrovaNdec(0))

                ' Each non-empty slot adds a new row with every column copied from dtr. Its
                ' xx_operat is then overwritten with that slot's operator, so each operator gets
                ' the activity under its own name. The original row keeps the main operator.
                If NTSCStr(dtr("xx_operat1")).Trim <> "" Then
                    dttOut.Rows.Add(dttOut.NewRow)
                    For Each dcoOLD As DataColumn In dttOut.Columns
                        dttOut.Rows(dttOut.Rows.Count - 1).Item(dcoOLD.ColumnName) = dtr(dcoOLD.ColumnName)
                    Next
                    dttOut.Rows(dttOut.Rows.Count - 1).Item("xx_operat") = dtr("xx_operat1")
                End If

                If NTSCStr(dtr("xx_operat2")).Trim <> "" Then
                    dttOut.Rows.Add(dttOut.NewRow)
                    For Each dcoOLD As DataColumn In dttOut.Columns
                        dttOut.Rows(dttOut.Rows.Count - 1).Item(dcoOLD.ColumnName) = dtr(dcoOLD.ColumnName)
                    Next
                    dttOut.Rows(dttOut.Rows.Count - 1).Item("xx_operat") = dtr("xx_operat2")
                End If

                If NTSCStr(dtr("xx_operat3")).Trim <> "" Then
                    dttOut.Rows.Add(dttOut.NewRow)
                    For Each dcoOLD As DataColumn In dttOut.Columns
                        dttOut.Rows(dttOut.Rows.Count - 1).Item(dcoOLD.ColumnName) = dtr(dcoOLD.ColumnName)
                    Next
                    dttOut.Rows(dttOut.Rows.Count - 1).Item("xx_operat") = dtr("xx_operat3")
                End If
                If NTSCStr(dtr("xx_operat4")).Trim <> "" Then
                    dttOut.Rows.Add(dttOut.NewRow)
                    For Each dcoOLD As DataColumn In dttOut.Columns
                        dttOut.Rows(dttOut.Rows.Count - 1).Item(dcoOLD.ColumnName) = dtr(dcoOLD.ColumnName)
                    Next
                    dttOut.Rows(dttOut.Rows.Count - 1).Item("xx_operat") = dtr("xx_operat4")
                End If
                If NTSCStr(dtr("xx_operat5")).Trim <> "" Then
                    dttOut.Rows.Add(dttOut.NewRow)
                    For Each dcoOLD As DataColumn In dttOut.Columns
                        dttOut.Rows(dttOut.Rows.Count - 1).Item(dcoOLD.ColumnName) = dtr(dcoOLD.ColumnName)
                    Next
                    dttOut.Rows(dttOut.Rows.Count - 1).Item("xx_operat") = dtr("xx_operat5")
                End If
                If NTSCStr(dtr("xx_operat6")).Trim <> "" Then
                    dttOut.Rows.Add(dttOut.NewRow)
                    For Each dcoOLD As DataColumn In dttOut.Columns
                        dttOut.Rows(dttOut.Rows.Count - 1).Item(dcoOLD.ColumnName) = dtr(dcoOLD.ColumnName)
                    Next
                    dttOut.Rows(dttOut.Rows.Count - 1).Item("xx_operat") = dtr("xx_operat6")
                End If
                If NTSCStr(dtr("xx_operat7")).Trim <> "" Then
                    dttOut.Rows.Add(dttOut.NewRow)
                    For Each dcoOLD As DataColumn In dttOut.Columns
                        dttOut.Rows(dttOut.Rows.Count - 1).Item(dcoOLD.ColumnName) = dtr(dcoOLD.ColumnName)
                    Next
                    dttOut.Rows(dttOut.Rows.Count - 1).Item("xx_operat") = dtr("xx_operat7")
                End If
                If NTSCStr(dtr("xx_operat8")).Trim <> "" Then
                    dttOut.Rows.Add(dttOut.NewRow)
                    For Each dcoOLD As DataColumn In dttOut.Columns
                        dttOut.Rows(dttOut.Rows.Count - 1).Item(dcoOLD.ColumnName) = dtr(dcoOLD.ColumnName)
                    Next
                    dttOut.Rows(dttOut.Rows.Count - 1).Item("xx_operat") = dtr("xx_operat8")
                End If
            Next
            ' AcceptChanges marks the appended copies and the edited time columns as Unchanged.
            ' Callers that inspect RowState therefore see no pending changes.
            dttOut.AcceptChanges()
            Return True
        Catch ex As Exception
            ' GestError receives strSql, which is either the partial activity text or the full
            ' union, depending on where the failure happened.
            Throw New NTSException(GestError(ex, Me, strSql, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' All 25 values are passed straight through, so their order must match the forwarded call
    ''' exactly.
    ''' </summary>
    Public Overridable Function RicalcolaCommessa(ByVal lInstidTTTasks0 As Integer, ByVal lComm As Integer, ByVal lInstidTTprevent As Integer, _
                                                  ByVal dCostototalecommessa As Decimal, ByVal dPrezzototalecommessa As Decimal, ByVal dPrezzoconcordatocommessa As Decimal, _
                                                  ByVal dCostoeffettivocommessa As Decimal, ByVal dCostorimanentecommessa As Decimal, ByVal dCostoprogrammatocommessa As Decimal, _
                                                  ByVal dCostodifferenzecommessa As Decimal, ByVal dCostototaleeffettivocommessa As Decimal, ByVal dCostototalerimanentecommessa As Decimal, _
                                                  ByVal dCostototaleprogrammatocommessa As Decimal, ByVal dCostototaledifferenzecommessa As Decimal, ByVal dCostoindirettototalecommessa As Decimal, _
                                                  ByVal dCostoindirettoeffettivocommessa As Decimal, ByVal dCostoindirettoprogrammatocommessa As Decimal, ByVal dRicavodefinitivoprevistocommessa As Decimal, _
                                                  ByVal dRicavodefinitivoeffettivocommessa As Decimal, ByVal dRicavodefinitivorimanentecommessa As Decimal, ByVal dRicavodefinitivodifferenzecommessa As Decimal, _
                                                  ByVal dRicavoaccontoprevistocommessa As Decimal, ByVal dRicavoaccontoeffettivocommessa As Decimal, ByVal dRicavoaccontorimanentecommessa As Decimal, _
                                                  ByVal dRicavoaccontodifferenzecommessa As Decimal, ByVal strDitta As String) As Boolean
        Try
            ' The extra trailing argument is always Nothing; this overload supplies no value for
            ' it.
            Return RicalcolaCommessa(lInstidTTTasks0, lComm, lInstidTTprevent, dCostototalecommessa, dPrezzototalecommessa, dPrezzoconcordatocommessa, _
                                     dCostoeffettivocommessa, dCostorimanentecommessa, dCostoprogrammatocommessa, dCostodifferenzecommessa, _
                                     dCostototaleeffettivocommessa, dCostototalerimanentecommessa, dCostototaleprogrammatocommessa, dCostototaledifferenzecommessa, _
                                     dCostoindirettototalecommessa, dCostoindirettoeffettivocommessa, dCostoindirettoprogrammatocommessa, _
                                     dRicavodefinitivoprevistocommessa, dRicavodefinitivoeffettivocommessa, dRicavodefinitivorimanentecommessa, dRicavodefinitivodifferenzecommessa, _
                                     dRicavoaccontoprevistocommessa, dRicavoaccontoeffettivocommessa, dRicavoaccontorimanentecommessa, dRicavoaccontodifferenzecommessa, _
                                     strDitta, Nothing)
        Catch ex As Exception
            ' The error is logged here and not rethrown. The function then reaches End Function
            ' without a Return, so it yields False.
            GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
        End Try
    End Function

    ''' <summary>
    ''' The input is a list of quoted names such as 'AB', 'O''K'. Characters outside quotes,
    ''' including commas and spaces, are ignored. Inside quotes a doubled quote stands for one quote
    ''' character. Each value is quoted again with CStrSQL, and the results are joined with commas.
    ''' </summary>
    Private Function RiquotaListaBusUser(ByVal strLista As String) As String
        Dim lstValori As New System.Collections.Generic.List(Of String)
        Dim sbValore As New System.Text.StringBuilder
        Dim bInValore As Boolean = False
        Dim n As Integer = 0
        ' bInValore records whether the scan is inside a quoted value. sbValore collects the
        ' characters of the current value until its closing quote.
        While n < strLista.Length
            Dim c As Char = strLista(n)
            If bInValore Then
                If c = "'"c Then
                    ' A quote followed by another quote is an escaped quote. Its partner is
                    ' skipped by the extra n += 1, so it cannot close the value. Example: O''K
                    ' yields O'K.
                    If n + 1 < strLista.Length AndAlso strLista(n + 1) = "'"c Then
                        sbValore.Append("'"c)
                        n += 1
                    Else
                        ' A lone quote closes the value. The value is stored requoted, and the
                        ' buffer is cleared for the next value.
                        lstValori.Add(CStrSQL(sbValore.ToString))
                        sbValore.Length = 0
                        bInValore = False
                    End If
                Else
                    sbValore.Append(c)
                End If
            ElseIf c = "'"c Then
                bInValore = True
            End If
            n += 1
        End While
        ' An unterminated final value is still kept. Example: 'AB','CD yields the two values AB
        ' and CD.
        If bInValore Then lstValori.Add(CStrSQL(sbValore.ToString))
        ' With no quoted value at all, the result is CStrSQL of an empty string. The IN lists then
        ' receive one literal and are never left empty.
        If lstValori.Count = 0 Then Return CStrSQL("")
        ' Example: the input 'AB' , 'CD' becomes CStrSQL("AB") and CStrSQL("CD") joined by a
        ' comma, with the original spacing dropped.
        Return String.Join(",", lstValori.ToArray())
    End Function
End Class
