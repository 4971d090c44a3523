' Decides whether an article code or a job-order number can be deleted for one company by probing
' other tables for rows that still reference it. Each of the two Boolean functions runs a fixed
' sequence of single-row SELECTs through oCldBase.OpenRecordset and stops at the first table that
' returns a row. On a hit it writes a localized reason into the ByRef message and returns False;
' it returns True only when every probe comes back empty. Any exception is rethrown as
' NTSException, carrying the SQL that was being built or run. Since the class inherits
' MarshalByRefObject, callers in another application domain use it through a proxy.
Partial Public Class CLDLBBASE
  Inherits System.MarshalByRefObject

  ''' <summary>
  ''' Checks 14 tables in a fixed order: bills of materials, offers, orders, stock movements,
  ''' movprb, order proposals, production lists, tasks, two budget tables, statistics,
  ''' non-conformity reports, artdefx and nnmatrics. Because the first match returns, the message
  ''' always names the earliest table in that order that uses the article. strMsgOut is only
  ''' assigned on a False result, so a caller must not read it after True.
  ''' </summary>
  Public Overridable Function IsArtiDeletable(ByVal strDitta As String, ByVal strCodart As String, ByRef strMsgOut As String) As Boolean
    ' Starts as an empty string so the Catch block has a value for GestError even if the failure
    ' comes before the first query is built.
    Dim strSQL As String = ""
    Dim oDstMng As DataSet

    Try
      ' TOP 1 is enough because only existence matters. The codditt filter limits the check to
      ' rows of the company passed in strDitta, so the same article code used by another company
      ' does not block deletion.
      strSQL = "SELECT top 1 md_codfigli FROM movdis " & _
               "WHERE md_codfigli = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      ' Every probe reads its result from the table named "TMP", which the following Rows.Count
      ' test depends on.
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      ' A row count above zero means at least one reference exists, and that alone blocks
      ' deletion.
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        ' The loaded tables are cleared only on this early-return path, before the DataSet is
        ' dropped.
        oDstMng.Tables.Clear()
        ' The article code is embedded between pipe characters in the text handed to oApp.Tr, so
        ' the message shows exactly which code was refused.
        strMsgOut = oApp.Tr(Me, 128734847484023839, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto già utilizzato nell'archivio distinta base")
        Return False
      End If

      ' Offers are checked only after the bill-of-materials probe found nothing, and the same
      ' ordering holds for every block below.
      strSQL = "SELECT top 1 mo_codart FROM movoff " & _
               "WHERE mo_codart = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 130680540850803900, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto gia' utilizzato nell'archivio offerte")
        Return False
      End If

      strSQL = "SELECT top 1 mo_codart FROM movord " & _
               "WHERE mo_codart = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128734847573567839, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto gia' utilizzato nell'archivio ordini/impegni/preventivi")
        Return False
      End If

      ' movmag and movprb, the next block, both use the column name mm_codart, so the two queries
      ' differ only in the table name.
      strSQL = "SELECT top 1 mm_codart FROM movmag " & _
               "WHERE mm_codart = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128734847609135839, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto gia' utilizzato nell'archivio documenti di magazzino")
        Return False
      End If

      strSQL = "SELECT top 1 mm_codart FROM movprb " & _
               "WHERE mm_codart = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128734847623175839, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto gia' utilizzato nell'archivio documenti di scarico/carico dimagazzino")
        Return False
      End If

      ' The order-proposal, production-list, task and budget probes follow the same pattern, each
      ' with its own prefixed code column.
      strSQL = "SELECT top 1 ol_codart FROM ordlist " & _
         "WHERE ol_codart = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128734847641271839, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto gia' utilizzato nell'archivio proposte d'ordine")
        Return False
      End If

      strSQL = "SELECT top 1 lp_codart FROM listprod " & _
         "WHERE lp_codart = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128734847656091839, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto gia' utilizzato nell'archivio liste di produzione")
        Return False
      End If

      strSQL = "SELECT top 1 tsk_codart FROM tasks " & _
         "WHERE tsk_codart = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128734847673875839, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto gia' utilizzato nell'archivio Tasks delle commesse (gest.progetti)")
        Return False
      End If

      strSQL = "SELECT top 1 bud_codart FROM budgetd " & _
         "WHERE bud_codart = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128734847686667839, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto gia' utilizzato nell'archivio Budget dettagli")
        Return False
      End If

      strSQL = "SELECT top 1 bvd_codart FROM budvend " & _
         "WHERE bvd_codart = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128734847703359839, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto gia' utilizzato nell'archivio Budget vendite")
        Return False
      End If

      ' Sales and purchase statistics are included, so an article that only appears in statistics
      ' still cannot be deleted.
      strSQL = "SELECT top 1 sv_codart FROM statven " & _
         "WHERE sv_codart = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128734847720987839, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto gia' utilizzato nell'archivio Statistiche vendite/acquisti")
        Return False
      End If

      strSQL = "SELECT top 1 nc_codart FROM rappnc " & _
         "WHERE nc_codart = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128734847737835839, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto gia' utilizzato nell'archivio Rapporti di Non Conformità (Q)")
        Return False
      End If

      ' artdefx is probed on adx_codart, and a hit gives a "present in" message rather than an
      ' "already used" one.
      strSQL = "SELECT top 1 adx_codart FROM artdefx " & _
         "WHERE adx_codart = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128734847750315839, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto presente nei 'Progressivi definitivi articoli'.")
        Return False
      End If

      ' nnmatrics is the last probe, filtered on rl_codart, and a hit here also gives a "present
      ' in" message.
      strSQL = "SELECT top 1 rl_codart FROM nnmatrics " & _
         "WHERE rl_codart = " & CStrSQL(strCodart) & " and codditt = " & CStrSQL(strDitta)
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128734847768411839, "L'articolo |" & strCodart & "| non puo' essere cancellato in quanto presente in 'Anagrafica matricole (parco)'.")
        Return False
      End If

      ' Reached only after all 14 probes returned no rows, and strMsgOut keeps whatever value the
      ' caller passed in.
      Return True
    Catch ex As Exception
      ' Every failure, whether from building the query, OpenRecordset or oApp.Tr, is wrapped in
      ' NTSException. strSQL holds the most recently built query, so the error shows which probe
      ' failed.
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
    Finally
    End Try
  End Function

#Region "NTSModList"

  ''' <summary>
  ''' Same first-match pattern as IsArtiDeletable, applied to a job-order number across 10 tables:
  ''' movmag, movprb, movord, priana, lotcdef, listprod, ordlist, tasks, prevent and comop. The
  ''' number is compared numerically. For example, lCommeca = 42 makes the first query end with "AND
  ''' mm_commeca = 42".
  ''' </summary>
  Public Overridable Function IsCommecaDeletable(ByVal strDitta As String, ByVal lCommeca As Integer, ByRef strMsgOut As String) As Boolean
    ' Initialized for the same reason as in IsArtiDeletable, so GestError always receives a
    ' string.
    Dim strSQL As String = ""
    Dim oDstMng As DataSet

    Try
      ' Unlike the company code, the Integer is concatenated directly as its decimal text, with no
      ' CStrSQL call. A value of -5 gives "mm_commeca = -5".
      strSQL = "SELECT TOP 1 mm_commeca " & _
         "FROM movmag " & _
         "WHERE codditt = " & CStrSQL(strDitta) & _
         " AND mm_commeca = " & lCommeca
      ' The result is read from the "TMP" table, just as in the article checks.
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        ' The message spans several lines joined with vbCrLf, and its last line names the blocking
        ' table, here stock movements.
        strMsgOut = oApp.Tr(Me, 128556866192656250, "Attenzione!" & vbCrLf & _
                                                    "La commessa n°" & lCommeca & " non può essere eliminata" & vbCrLf & _
                                                    "in quanto già utilizzata in:" & vbCrLf & _
                                                    "Movimenti di Magazzino.")
        Return False
      End If

      ' movprb holds the job-order number in the same mm_commeca column as movmag.
      strSQL = "SELECT TOP 1 mm_commeca " & _
         "FROM movprb " & _
         "WHERE codditt = " & CStrSQL(strDitta) & _
         " AND mm_commeca = " & lCommeca
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128556867670312500, "Attenzione!" & vbCrLf & _
                                                    "La commessa n°" & lCommeca & " non può essere eliminata" & vbCrLf & _
                                                    "in quanto già utilizzata in:" & vbCrLf & _
                                                    "Note di Prelievo.")
        Return False
      End If

      strSQL = "SELECT TOP 1 mo_commeca " & _
         "FROM movord " & _
         "WHERE codditt = " & CStrSQL(strDitta) & _
         " AND mo_commeca = " & lCommeca
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        ' This message and the priana one start directly with the job-order number, without the
        ' "Attenzione!" line that the other messages carry.
        strMsgOut = oApp.Tr(Me, 128556869219218750, "La commessa n°" & lCommeca & " non può essere eliminata" & vbCrLf & _
                                                  "in quanto già utilizzata in:" & vbCrLf & _
                                                  "Ordini/Impegni/Preventivi.")
        Return False
      End If

      strSQL = "SELECT TOP 1 pa_commeca " & _
         "FROM priana " & _
         "WHERE codditt = " & CStrSQL(strDitta) & _
         " AND pa_commeca = " & lCommeca
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128556869999375000, "La commessa n°" & lCommeca & " non può essere eliminata" & vbCrLf & _
                                                    "in quanto già utilizzata in:" & vbCrLf & _
                                                    "Movimenti di Prina Nota di C.A.")
        Return False
      End If

      ' lotcdef is matched on ld_commeca, so a job order that appears in its rows blocks deletion.
      strSQL = "SELECT TOP 1 ld_commeca " & _
         "FROM lotcdef " & _
         "WHERE codditt = " & CStrSQL(strDitta) & _
         " AND ld_commeca = " & lCommeca
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128556870930781250, "Attenzione!" & vbCrLf & _
                                                    "La commessa n°" & lCommeca & " non può essere eliminata" & vbCrLf & _
                                                    "in quanto già utilizzata in:" & vbCrLf & _
                                                    "Progressivi Definitivi per articolo/magazzino/lotto/commessa.")
        Return False
      End If

      strSQL = "SELECT TOP 1 lp_commeca " & _
         "FROM listprod " & _
         "WHERE codditt = " & CStrSQL(strDitta) & _
         " AND lp_commeca = " & lCommeca
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128556871674687500, "Attenzione!" & vbCrLf & _
                                                    "La commessa n°" & lCommeca & " non può essere eliminata" & vbCrLf & _
                                                    "in quanto già utilizzata in:" & vbCrLf & _
                                                    "Liste di Produzione.")
        Return False
      End If

      ' Order proposals are probed on ol_commeca.
      strSQL = "SELECT TOP 1 ol_commeca " & _
         "FROM ordlist " & _
         "WHERE codditt = " & CStrSQL(strDitta) & _
         " AND ol_commeca = " & lCommeca
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128556872250781250, "Attenzione!" & vbCrLf & _
                                                    "La commessa n°" & lCommeca & " non può essere eliminata" & vbCrLf & _
                                                    "in quanto già utilizzata in:" & vbCrLf & _
                                                    "Proposte d'Ordine.")
        Return False
      End If

      strSQL = "SELECT TOP 1 tsk_commeca " & _
         "FROM tasks " & _
         "WHERE codditt = " & CStrSQL(strDitta) & _
         " AND tsk_commeca = " & lCommeca
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128556873166093750, "Attenzione!" & vbCrLf & _
                                                    "La commessa n°" & lCommeca & " non può essere eliminata" & vbCrLf & _
                                                    "in quanto già utilizzata in:" & vbCrLf & _
                                                    "Attività Commesse (TASKS)")
        Return False
      End If

      ' From here on, each query fits the column and table on one line, but the filter keeps the
      ' same codditt-then-number order.
      strSQL = "SELECT TOP 1 pre_commeca FROM prevent " & _
         "WHERE codditt = " & CStrSQL(strDitta) & _
         " AND pre_commeca = " & lCommeca
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128556873720781250, "Attenzione!" & vbCrLf & _
                                                    "La commessa n°" & lCommeca & " non può essere eliminata" & vbCrLf & _
                                                    "in quanto già utilizzata in:" & vbCrLf & _
                                                    "Preventivi Commesse (PREVENT).")
        Return False
      End If

      ' comop is the last probe, so a job order referenced only by its operators is still refused.
      strSQL = "SELECT TOP 1 cop_commeca FROM comop " & _
         "WHERE codditt = " & CStrSQL(strDitta) & _
         " AND cop_commeca = " & lCommeca
      oDstMng = oCldBase.OpenRecordset(strSQL, , "TMP")
      If oDstMng.Tables("TMP").Rows.Count > 0 Then
        oDstMng.Tables.Clear()
        strMsgOut = oApp.Tr(Me, 128556874469687500, "Attenzione!" & vbCrLf & _
                                                    "La commessa n°" & lCommeca & " non può essere eliminata" & vbCrLf & _
                                                    "in quanto già utilizzata in:" & vbCrLf & _
                                                    "Operatori Commesse (COMOP).")
        Return False
      End If

      ' Returned only when none of the 10 probes found a row. As in the article check, strMsgOut
      ' is left untouched.
      Return True
    Catch ex As Exception
      ' The wrapped error carries strSQL, the text of the query that was being built or run when
      ' the failure occurred.
      Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
    Finally
    End Try
  End Function

#End Region

End Class
