Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLDLBBASE

  Inherits System.MarshalByRefObject

  ''' <summary>
  ''' Returns False at the first table that still refers to this destination of this account, with
  ''' strMsgOut set to a message naming that table. When several tables use the destination, only
  ''' the first in the order below is reported. strMsgOut is left untouched when True is returned.
  ''' </summary>
  Public Overridable Function IsDestdivDeletable(strDitta As String, lConto As Integer, lCoddest As Integer,
                                                 ByRef strMsgOut As String) As Boolean
    ' Starts empty so the Catch has a value to pass even when the failure comes before the first
    ' query.
    Dim strSQL As String = ""
    ' Stays empty when the destination row is missing, and the message is then built with nothing
    ' between its pipes. The blocking checks below never read it.
    Dim strDescrCliDes As String = ""
    ' Filled from the anagra lookup below. An account code with no anagra row leaves it empty, and
    ' the checks still run.
    Dim strDescrConto As String = ""
    ' Created here rather than left Nothing, so the Finally block has a table to clear and dispose
    ' even when the first OpenRecordset call throws.
    Dim dtRS As New DataTable

    ' Every query and every exit, including each Return False, passes through this Try. Any
    ' database error is wrapped by the Catch, and dtRS is released by the Finally.
    Try

      ' -------------------------------------------------------------------------------------------------------
      ' Leggo un po di infon utili da visualizzare
      ' -------------------------------------------------------------------------------------------------------
      strSQL = "SELECT an_descr1 FROM anagra " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND an_conto = " & lConto

      ' Every query in this method, lookups and checks alike, goes to the company database (DBAZI)
      ' with Nothing as the third argument.
      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      If dtRS.Rows.Count > 0 Then
        ' Only the first row is read if the query returns more than one.
        strDescrConto = NTSCStr(dtRS.Rows(0)("an_descr1"))
      End If
      ' Released before dtRS is reassigned by the next OpenRecordset. The same Clear and Dispose
      ' pair follows each query below.
      dtRS.Clear() : dtRS.Dispose()

      ' The destination name is looked up by the same firm and account plus the destination code,
      ' the three values every check below filters on.
      strSQL = "SELECT dd_nomdest FROM destdiv " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND dd_conto = " & lConto & " AND dd_coddest = " & lCoddest

      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      If dtRS.Rows.Count > 0 Then
        strDescrCliDes = NTSCStr(dtRS.Rows(0)("dd_nomdest"))
      End If
      dtRS.Clear() : dtRS.Dispose()
      ' -------------------------------------------------------------------------------------------------------


      strSQL = "SELECT TOP 1 mp_idpall FROM mpallet " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND mp_conto = " & lConto & " AND mp_coddest = " & lCoddest
      ' TOP 1 is enough because only whether a row exists matters. The selected mp_idpall value is
      ' never read, and the same holds for the column picked by each later check.
      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      ' One matching pallet row is enough to block deletion and skip all later checks.
      If dtRS.Rows.Count > 0 Then
        ' Chr(13) & Chr(10) breaks the message into lines, and the numeric first argument differs
        ' for each table's message.
        strMsgOut = oApp.Tr(Me, 129016529953621824,
          "La destinazione '|" & lCoddest.ToString &
          "|' - |" & strDescrCliDes & "|" & Chr(13) & Chr(10) &
          "associata al conto '|" & lConto.ToString & "|' - |" & strDescrConto & "|" & Chr(13) & Chr(10) &
          "NON può essere eliminata in quanto già presente in: " & Chr(13) & Chr(10) &
          " --> 'Gestione Pallet'.")
        Return False
      End If
      ' Reached only when no pallet row matched. From here each check runs only if every earlier
      ' one found nothing.
      dtRS.Clear() : dtRS.Dispose()


      ' Calls table. Like most checks here, its account and destination columns carry the table's
      ' own prefix (op_conto, op_coddest).
      strSQL = "SELECT TOP 1 op_codchia FROM nnchiam " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND op_conto = " & lConto & " AND op_coddest = " & lCoddest
      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      If dtRS.Rows.Count > 0 Then
        ' Same message text as the pallet one except for the final line, which here names the
        ' calls module.
        strMsgOut = oApp.Tr(Me, 129016534075809324,
          "La destinazione '|" & lCoddest.ToString &
          "|' - |" & strDescrCliDes & "|" & Chr(13) & Chr(10) &
          "associata al conto '|" & lConto.ToString & "|' - |" & strDescrConto & "|" & Chr(13) & Chr(10) &
          "NON può essere eliminata in quanto già presente in: " & Chr(13) & Chr(10) &
          " --> 'Gestione Chiamate'.")
        Return False
      End If
      dtRS.Clear() : dtRS.Dispose()

      ' Contracts check. lConto and lCoddest are Integers and go into the SQL as their decimal
      ' text, while strDitta goes through CStrSQL, as in every query of this method.
      strSQL = "SELECT TOP 1 nnc_numcontr FROM nncontras " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND nnc_conto = " & lConto & " AND nnc_coddest = " & lCoddest
      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      If dtRS.Rows.Count > 0 Then
        strMsgOut = oApp.Tr(Me, 129016534208153074,
          "La destinazione '|" & lCoddest.ToString &
          "|' - |" & strDescrCliDes & "|" & Chr(13) & Chr(10) &
          "associata al conto '|" & lConto.ToString & "|' - |" & strDescrConto & "|" & Chr(13) & Chr(10) &
          "NON può essere eliminata in quanto già presente in: " & Chr(13) & Chr(10) &
          " --> 'Gestione Contratti'.")
        Return False
      End If
      dtRS.Clear() : dtRS.Dispose()

      ' Serial-number check: rl_codart is selected, but as elsewhere only the row count is used.
      strSQL = "SELECT TOP 1 rl_codart FROM nnmatrics " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND rl_conto = " & lConto & " AND rl_coddest = " & lCoddest
      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      If dtRS.Rows.Count > 0 Then
        strMsgOut = oApp.Tr(Me, 129016534811121824,
          "La destinazione '|" & lCoddest.ToString &
          "|' - |" & strDescrCliDes & "|" & Chr(13) & Chr(10) &
          "associata al conto '|" & lConto.ToString & "|' - |" & strDescrConto & "|" & Chr(13) & Chr(10) &
          "NON può essere eliminata in quanto già presente in: " & Chr(13) & Chr(10) &
          " --> 'Gestione Matricole'.")
        Return False
      End If
      dtRS.Clear() : dtRS.Dispose()

      ' Prepaid and hours-bank check, with the same firm, account and destination filter as the
      ' others.
      strSQL = "SELECT TOP 1 nnp_numprep FROM nnprepag " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND nnp_conto = " & lConto & " AND nnp_coddest = " & lCoddest
      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      If dtRS.Rows.Count > 0 Then
        strMsgOut = oApp.Tr(Me, 129016535340028074,
          "La destinazione '|" & lCoddest.ToString &
          "|' - |" & strDescrCliDes & "|" & Chr(13) & Chr(10) &
          "associata al conto '|" & lConto.ToString & "|' - |" & strDescrConto & "|" & Chr(13) & Chr(10) &
          "NON può essere eliminata in quanto già presente in: " & Chr(13) & Chr(10) &
          " --> 'Gestione Prepagati/Monte-ore'.")
        Return False
      End If
      dtRS.Clear() : dtRS.Dispose()

      ' Organization check. With lCoddest = 0, this and every other check match rows whose
      ' destination column holds 0.
      strSQL = "SELECT TOP 1 og_progr FROM organig " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND og_conto = " & lConto & " AND og_coddest = " & lCoddest
      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      If dtRS.Rows.Count > 0 Then
        strMsgOut = oApp.Tr(Me, 129016536093465574,
          "La destinazione '|" & lCoddest.ToString &
          "|' - |" & strDescrCliDes & "|" & Chr(13) & Chr(10) &
          "associata al conto '|" & lConto.ToString & "|' - |" & strDescrConto & "|" & Chr(13) & Chr(10) &
          "NON può essere eliminata in quanto già presente in: " & Chr(13) & Chr(10) &
          " --> 'Gestione Organizzazione'.")
        Return False
      End If
      dtRS.Clear() : dtRS.Dispose()

      ' Warehouses link to the account through tb_magconto, not through a column named like the
      ' other tables' _conto columns.
      strSQL = "SELECT TOP 1 tb_codmaga FROM tabmaga " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND tb_magconto = " & lConto & " AND tb_coddest = " & lCoddest
      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      ' A warehouse row for this account and destination blocks deletion just like the tables
      ' above, even though the account column has a different name.
      If dtRS.Rows.Count > 0 Then
        strMsgOut = oApp.Tr(Me, 129016536737528074,
          "La destinazione '|" & lCoddest.ToString &
          "|' - |" & strDescrCliDes & "|" & Chr(13) & Chr(10) &
          "associata al conto '|" & lConto.ToString & "|' - |" & strDescrConto & "|" & Chr(13) & Chr(10) &
          "NON può essere eliminata in quanto già presente in: " & Chr(13) & Chr(10) &
          " --> 'Magazzini/depositi/terzisti'.")
        Return False
      End If
      dtRS.Clear() : dtRS.Dispose()


      ' Documents can hold the destination in either tm_coddest or tm_coddest2, so a match in
      ' either column blocks deletion. Note di prelievo, offers, orders and packing lists below
      ' follow the same two-column rule.
      strSQL = "SELECT TOP 1 tm_tipork FROM testmag " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND tm_conto = " & lConto &
               " AND (tm_coddest = " & lCoddest & " OR tm_coddest2 = " & lCoddest & ")"
      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      If dtRS.Rows.Count > 0 Then
        strMsgOut = oApp.Tr(Me, 129016537269246824,
          "La destinazione '|" & lCoddest.ToString &
          "|' - |" & strDescrCliDes & "|" & Chr(13) & Chr(10) &
          "associata al conto '|" & lConto.ToString & "|' - |" & strDescrConto & "|" & Chr(13) & Chr(10) &
          "NON può essere eliminata in quanto già presente in: " & Chr(13) & Chr(10) &
          " --> 'Gestione Documenti'.")
        Return False
      End If
      dtRS.Clear() : dtRS.Dispose()

      ' Pick notes in testprb use the same tm_ column names as testmag, so this query differs only
      ' in the table name. Its message names the pick notes separately from the other documents.
      strSQL = "SELECT TOP 1 tm_tipork FROM testprb " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND tm_conto = " & lConto &
               " AND (tm_coddest = " & lCoddest & " OR tm_coddest2 = " & lCoddest & ")"
      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      If dtRS.Rows.Count > 0 Then
        strMsgOut = oApp.Tr(Me, 129016537744871824,
          "La destinazione '|" & lCoddest.ToString &
          "|' - |" & strDescrCliDes & "|" & Chr(13) & Chr(10) &
          "associata al conto '|" & lConto.ToString & "|' - |" & strDescrConto & "|" & Chr(13) & Chr(10) &
          "NON può essere eliminata in quanto già presente in: " & Chr(13) & Chr(10) &
          " --> 'Gestione Documenti (Note di Prelievo)'.")
        Return False
      End If
      dtRS.Clear() : dtRS.Dispose()

      ' Offers use td_ columns, and testord below uses the same column names with the same
      ' two-column destination test.
      strSQL = "SELECT TOP 1 td_tipork FROM testoff " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND td_conto = " & lConto &
               " AND (td_coddest = " & lCoddest & " OR td_coddest2 = " & lCoddest & ")"
      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      If dtRS.Rows.Count > 0 Then
        strMsgOut = oApp.Tr(Me, 129016538266903074,
          "La destinazione '|" & lCoddest.ToString &
          "|' - |" & strDescrCliDes & "|" & Chr(13) & Chr(10) &
          "associata al conto '|" & lConto.ToString & "|' - |" & strDescrConto & "|" & Chr(13) & Chr(10) &
          "NON può essere eliminata in quanto già presente in: " & Chr(13) & Chr(10) &
          " --> 'Gestione Offerte'.")
        Return False
      End If
      dtRS.Clear() : dtRS.Dispose()

      strSQL = "SELECT TOP 1 td_tipork FROM testord " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND td_conto = " & lConto &
               " AND (td_coddest = " & lCoddest & " OR td_coddest2 = " & lCoddest & ")"
      ' Example: take lConto = 1001 and lCoddest = 5, where the only referencing row is a testord
      ' row with td_coddest = 0 and td_coddest2 = 5. Every earlier check finds nothing, this query
      ' returns that row, and the method returns False with the 'Gestione Ordini' message.
      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      If dtRS.Rows.Count > 0 Then
        strMsgOut = oApp.Tr(Me, 129016538794715574,
          "La destinazione '|" & lCoddest.ToString &
          "|' - |" & strDescrCliDes & "|" & Chr(13) & Chr(10) &
          "associata al conto '|" & lConto.ToString & "|' - |" & strDescrConto & "|" & Chr(13) & Chr(10) &
          "NON può essere eliminata in quanto già presente in: " & Chr(13) & Chr(10) &
          " --> 'Gestione Ordini'.")
        Return False
      End If
      dtRS.Clear() : dtRS.Dispose()

      ' Packing lists use tp_ columns and select tp_anno, but only the row count matters here too.
      strSQL = "SELECT TOP 1 tp_anno FROM testpac " &
               "WHERE codditt = " & CStrSQL(strDitta) & " AND tp_conto = " & lConto &
               " AND (tp_coddest = " & lCoddest & " OR tp_coddest2 = " & lCoddest & ")"
      dtRS = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
      If dtRS.Rows.Count > 0 Then
        ' Last of the twelve messages. A check added after this block would be reported only when
        ' none of these tables match.
        strMsgOut = oApp.Tr(Me, 129016539306873429,
          "La destinazione '|" & lCoddest.ToString &
          "|' - |" & strDescrCliDes & "|" & Chr(13) & Chr(10) &
          "associata al conto '|" & lConto.ToString & "|' - |" & strDescrConto & "|" & Chr(13) & Chr(10) &
          "NON può essere eliminata in quanto già presente in: " & Chr(13) & Chr(10) &
          " --> 'Gestione Packing List'.")
        Return False
      End If
      dtRS.Clear() : dtRS.Dispose()


      ' Reached only when none of the twelve tables has a row for this company, account and
      ' destination.
      Return True

    Catch Err As Exception
      ' strSQL still holds the last query that was built, so the wrapped error shows which check
      ' failed.
      Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

    Finally
      ' This also runs after every early Return False, so the table from the check that blocked
      ' deletion is released here. On the other paths it repeats the Clear and Dispose already
      ' done.
      dtRS.Clear() : dtRS.Dispose()

    End Try

  End Function


End Class
