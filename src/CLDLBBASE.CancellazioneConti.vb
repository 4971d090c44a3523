' Decides whether a customer, supplier or sub-account may be deleted for a company, and finds the
' CRM lead linked to an account. IsAnagDeletable runs a fixed sequence of TOP 1 existence queries,
' one per archive, and stops at the first one that finds the account; that query's translated
' message is returned through strMsgOut along with False. CercaLeadDaConto has two overloads that
' share one implementation. That implementation first offers the call to a custom-class hook, then
' reads the leads table only when the module flags allow it. Both methods wrap any failure in
' NTSException via GestError.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Data.OleDb

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLS__LOG


Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

    ''' <summary>
    ''' Returns True only when none of the queries below finds a row. strMsgOut is assigned only on
    ''' a False result, so on True the caller's value is left as it was. The checks run in source
    ''' order, and the first match returns at once, so later archives are never queried. For
    ''' example, an account present in both prinot and keymag is reported only for Prima nota.
    ''' </summary>
    Public Overridable Function IsAnagDeletable(ByVal strDitta As String, ByVal lConto As Integer, _
                                                ByRef strMsgOut As String) As Boolean
        ' Declared outside the Try so the Catch can pass the text of the query that was running
        ' when the failure happened on to GestError.
        Dim sSQL As String = ""

        Try
            Dim rs As DataSet

            'scadenze/effetti attivi e passivi
            '*********************************
            sSQL = "SELECT top 1 sc_conto FROM scaden WHERE sc_conto = " & lConto & " and codditt = " & strDitta.CStrSQL
            ' Each check reuses the name "TMP" for the result table and only needs to know whether
            ' a row exists. TOP 1 keeps the query from reading every row that references the
            ' account.
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                ' The tables are cleared before the early return. Every block that finds a match
                ' repeats this step.
                rs.Tables.Clear()
                ' The numeric first argument of Tr is passed as given, and the Italian text
                ' follows it. The account code is inserted between the two '|' characters.
                strMsgOut = oApp.Tr(Me, 128310605165850000, "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già utilizzato nell'archivio Scadenze ed effetti (attivi e passivi)")
                Return False
            End If

            'Primanota
            '**********
            sSQL = "SELECT top 1 pn_conto FROM prinot WHERE pn_conto = " & lConto & " and codditt = " & strDitta.CStrSQL
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 128310605899986000, "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già utilizzato nell'archivio Prima nota ")
                Return False
            End If

            'Magazzino
            '**********
            sSQL = "SELECT top 1 km_conto FROM keymag WHERE km_conto = " & lConto & " and codditt = " & strDitta.CStrSQL
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 128310606546762000, "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già utilizzato nell'archivio di Magazzino ")
                Return False
            End If

            'Ordini
            '*******
            sSQL = "SELECT top 1 ko_conto FROM keyord WHERE ko_conto = " & lConto & " and codditt = " & strDitta.CStrSQL
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 128310606862506000, "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già utilizzato nell'archivio degli Ordini ")
                Return False
            End If

            'Doc. prelievo
            '**************
            sSQL = "SELECT top 1 km_conto FROM keyprb WHERE km_conto = " & lConto & " and codditt = " & strDitta.CStrSQL
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 128310606917262000, "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già utilizzato nell'archivio delle Note di prelievo ")
                Return False
            End If

            'Commesse
            '*********
            sSQL = "SELECT top 1 co_conto FROM commess WHERE co_conto = " & lConto & " and codditt = " & strDitta.CStrSQL
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 128310607474650000, "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già utilizzato nell'archivio delle Commesse ")
                Return False
            End If

            'Statistiche
            '***********
            sSQL = "SELECT top 1 sv_conto FROM statven WHERE sv_conto = " & lConto & " and codditt = " & strDitta.CStrSQL
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 128310608013006000, "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già utilizzato nell'archivio delle Statistiche ")
                Return False
            End If

            'RDA/RDO
            '********
            sSQL = "SELECT top 1 to_conto FROM testrdo WHERE to_conto = " & lConto & " and codditt = " & strDitta.CStrSQL
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 128310608295210000, "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già utilizzato nell'archivio delle RDA/RDO ")
                Return False
            End If

            'Proposte d'ordine
            '*****************
            sSQL = "SELECT top 1 ol_conto FROM ordlist WHERE ol_conto = " & lConto & " and codditt = " & strDitta.CStrSQL
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 128310608604402000, "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già utilizzato nell'archivio delle Proposte d'ordine ")
                Return False
            End If

            'Budget vendite
            '***************
            sSQL = "SELECT top 1 bvd_conto FROM budvend WHERE bvd_conto = " & lConto & " and codditt = " & strDitta.CStrSQL
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 128310608811258000, "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già utilizzato nell'archivio dei Budget vendite ")
                Return False
            End If

            'Intrastat
            '**********
            sSQL = "SELECT top 1 ik_conto FROM intrac WHERE ik_conto = " & lConto & " and codditt = " & strDitta.CStrSQL
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 128310609367086000, "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già utilizzato nell'archivio Intrastat ")
                Return False
            End If


            'Gestione Chiamate / Gestione Offerte
            '-------------------------------------
            'Gestione Chiamate
            sSQL = "SELECT TOP 1 op_conto FROM nnchiam WHERE codditt = " _
                    & strDitta.CStrSQL & " AND op_conto = " & lConto.ToString
            ' Unlike the previous checks, this one puts the company condition first and converts
            ' the account with ToString. It still filters on the same two columns.
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 129585856823271485, _
                                    "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già presente in 'Gestione Chiamate'.")
                Return False
            End If

            'Gestione Offerte 
            sSQL = "SELECT TOP 1 td_conto FROM testoff " & _
                   " INNER JOIN leads ON leads.codditt = testoff.codditt AND td_codlead = le_codlead " & _
                   "  WHERE testoff.codditt = " & strDitta.CStrSQL & _
                   "   AND " & lConto & " IN (td_conto, le_conto)"
            ' The offers query joins each offer to its lead by company and lead code. It matches
            ' when the account is either the offer's own account or the lead's account, so an
            ' account tied to an offer only through its lead also blocks deletion.
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 129585857131826172, _
                                    "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già presente in 'Gestione Offerte'.")
                Return False
            End If

            'Customer Service
            '----------------
            'Matricola
            sSQL = "SELECT TOP 1 rl_conto FROM nnmatric WHERE codditt = " _
                    & strDitta.CStrSQL & " AND rl_conto = " & lConto.ToString
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 129860375806665350, _
                                    "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già presente in una matricola del Customer Service.")
                Return False
            End If

            'Contratto
            sSQL = "SELECT TOP 1 nnc_conto FROM nncontra WHERE codditt = " _
                    & strDitta.CStrSQL & " AND nnc_conto = " & lConto.ToString
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                strMsgOut = oApp.Tr(Me, 129860375794793466, _
                                    "Il cliente/fornitore/sottoconto con codice |" & lConto.ToString & "| non puo' essere cancellato in quanto già presente in un contratto del Customer Service.")
                Return False
            End If

            'Gpv disconnesso
            '----------------
            sSQL = "SELECT TOP 1 codditt FROM reoffconf WHERE codditt = " _
            & strDitta.CStrSQL

            ' This query filters on the company alone, not on lConto. If any row exists in
            ' reoffconf for the company, every account of that company is reported as not
            ' deletable.
            rs = oCldBase.OpenRecordset(sSQL, , "TMP")
            If rs.Tables("TMP").Rows.Count > 0 Then
                rs.Tables.Clear()
                ' This message carries no account code, because the condition does not depend on
                ' the account.
                strMsgOut = oApp.Tr(Me, 130710780710527779,
                                    "Non è possibile cancellare clienti/fornitori/sottoconti " &
                                    "se è stato configurato il modulo GPV Disconnesso.")
                Return False
            End If


            ' Reached only when all the checks above returned no rows.
            Return True

        Catch ex As Exception
            ' The last query text assigned to sSQL goes into the error details, even when the
            ' failure happened after that query had completed.
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Calls the seven-argument overload with lModuliSupDittaDitt set to 0. That makes its "And 8"
    ''' test always false, so only the first two flag values decide whether a lead is looked up.
    ''' </summary>
    Public Overridable Function CercaLeadDaConto(ByVal strDitta As String, ByVal strTipoconto As String, _
                                                 ByVal lConto As Integer, ByVal lCoddest1 As Integer, _
                                                 ByVal lModuliDittaDitt As Integer, _
                                                 ByVal lModuliExtDittaDitt As Integer) As Integer
        Try
            Return CercaLeadDaConto(strDitta, strTipoconto, lConto, lCoddest1, lModuliDittaDitt, lModuliExtDittaDitt, _
                                    0)
        Catch ex As Exception
            ' sSQL is not available in this overload, so the SQL argument to GestError is omitted.
            Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Returns the lead code for the given account and destination code, or 0 when no lead is found
    ''' or the module flags do not allow the lookup.
    ''' </summary>
    Public Overridable Function CercaLeadDaConto(ByVal strDitta As String, ByVal strTipoconto As String, _
                                                 ByVal lConto As Integer, ByVal lCoddest1 As Integer, _
                                                 ByVal lModuliDittaDitt As Integer, _
                                                 ByVal lModuliExtDittaDitt As Integer, _
                                                 ByVal lModuliSupDittaDitt As Integer) As Integer
        Dim sSQL As String = ""
        ' The New DataTable is replaced by the result of OpenRecordset before it is read. Its
        ' initial value only ensures the variable is never Nothing.
        Dim oTable As New DataTable

        Try
            Dim oReturn As Object = Nothing
            Dim oColPar As New ArrayList(New Object() {strDitta, strTipoconto, lConto, lCoddest1, lModuliDittaDitt, _
                                                        lModuliExtDittaDitt, lModuliSupDittaDitt})
            ' All seven parameters are packed in signature order for the custom-class hook. If the
            ' hook reports that it handled the call, its returned object, converted with NTSCInt,
            ' becomes the result, and the built-in lookup is skipped.
            If CheckInvokeCustomFunction(Me.CustomClass, Me, MethodBase.GetCurrentMethod, _
                                         oColPar, oReturn) Then
                Return NTSCInt(oReturn)
            End If

            ' The default result is 0, so both the Exit Function below and an empty query result
            ' return 0.
            CercaLeadDaConto = 0

            'Ritorna il codice del lead cercandolo nei vari moduli di CRM 
            If ((lModuliExtDittaDitt And 32) Or (lModuliDittaDitt And 4096)) <> 0 Or _
               (lModuliSupDittaDitt And 8) <> 0 Then
            Else
                ' The condition is reached by the empty Then branch and continues to the query.
                ' This Else exits when all three masked values are zero. Example:
                ' lModuliExtDittaDitt = 0, lModuliDittaDitt = 4096 and lModuliSupDittaDitt = 0
                ' give (0 Or 4096) <> 0, which is True, so the lookup runs. With all three values
                ' at 0 the function exits and returns 0.
                Exit Function
            End If

            'lead
            sSQL = "SELECT TOP 1 le_codlead FROM leads " & _
                   "WHERE codditt = " & strDitta.CStrSQL & _
                   " AND le_conto = " & lConto & _
                   " AND le_coddest = " & lCoddest1
            ' This overload of OpenRecordset returns a DataTable directly, unlike the DataSet form
            ' with the "TMP" table used in IsAnagDeletable.
            oTable = oCldBase.OpenRecordset(sSQL)
            ' TOP 1 has no ORDER BY, so when several leads share the account and destination code,
            ' the query does not fix which one is returned.
            If oTable.Rows.Count > 0 Then
                CercaLeadDaConto = NTSCInt(oTable.Rows(0).Item("le_codlead"))
            End If
            ' This clears the rows only and does not touch CercaLeadDaConto, which already holds
            ' the lead code read above.
            oTable.Clear()

        Catch ex As Exception
            ' Wraps the failure with the lead query text, or with an empty string if the failure
            ' happened before sSQL was assigned, such as in the custom hook.
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError))
        End Try
    End Function


End Class
