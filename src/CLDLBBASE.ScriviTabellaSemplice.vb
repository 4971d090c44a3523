' Writes the pending changes of a DataTable to the database table described by a matching row of
' oApp.DbAp.dttDalconf, and returns True once every change is written. A custom implementation can
' take over the call through CheckInvokeCustomFunction. Otherwise the configuration row supplies
' the physical table name, the key columns and their types, the column prefix, whether rows are
' per company, and which database to target. Rows are then processed in a fixed order: deleted
' rows, then added rows, then modified rows. Each row is sent as its own SQL statement through
' oCldBase.Execute, then passed to the optional oScriptE hook, then accepted.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Windows.Forms
Imports System.Resources
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLIENTE
Imports SytaVan.CLN__STD.CLMenuItem

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject



    ''' <summary>
    ''' Delete and update filters use the Original version of the key columns, so an update that
    ''' changes a key still finds the stored row by its old key. Any failure is rethrown as an
    ''' NTSException that carries the last SQL text built.
    ''' </summary>
    Public Overridable Function ScriviTabellaSemplice(ByVal strDitta As String, _
                                            ByVal strNomeTabella As String, _
                                            ByRef dttTable As DataTable, _
                                            ByVal strActLogProg As String, _
                                            ByVal strActLogNomOggLog As String, _
                                            ByVal strActLogDesLog As String, _
                                            ByRef dbConn As DbConnection) As Boolean

        '----------------------------------------------------------------------------------------
        'La dttTable passata in ingresso per l'inserimento, la modifica, o la cancellazione deve 
        'contenere le colonne col prefisso.
        '----------------------------------------------------------------------------------------

        Dim strNomeTab As String
        ' Filter applied to dttDalconf to find the configuration row for strNomeTabella.
        Dim strWhereString As String = ""

        Dim strQuery As String
        Dim strValori As String = ""
        ' Key column names and key types are split on ";" and read in parallel by index, so
        ' strTipoCampoChiave needs at least as many entries as strCampiChiave.
        Dim strCampiChiave() As String
        Dim strTipoCampoChiave() As String
        Dim strPrefisso As String

        Dim strNomeOggLog As String
        ' Overwritten by the configuration row's dl_db value before any write.
        Dim strLetteraDb As String = "D"

        ' When True, filters gain a codditt condition and the log key starts with the company
        ' code.
        Dim bPerDitta As Boolean
        ' Lets the Catch block know whether the failure happened while deleting.
        Dim bFaseCancellazione As Boolean
        Dim strSQL As String

        ' Set to Nothing so the Catch block can refer to it even if the failure happens before any
        ' Select.
        Dim drDaModif() As DataRow = Nothing
        Dim drDalconf() As DataRow
        Dim i As Integer
        Dim j As Integer

        strNomeTab = ""
        strPrefisso = "tb_"
        bPerDitta = False
        strNomeOggLog = ""
        bFaseCancellazione = False
        strSQL = ""

        Try
            ' The order must match the method parameters; indexes 2 and 6 are the ByRef arguments,
            ' copied back when the custom function handles the call.
            Dim invokeParams As New ArrayList(New Object() {strDitta, strNomeTabella, dttTable, strActLogProg, strActLogNomOggLog, strActLogDesLog, dbConn})
            Dim ris As Object = Nothing
            If CLN__STD.CheckInvokeCustomFunction(Me.CustomClass, Me, Reflection.MethodBase.GetCurrentMethod, invokeParams, ris) Then
                dttTable = invokeParams(2)
                dbConn = invokeParams(6)
                Return ris
            End If

            'recupero nome della tabella 
            strWhereString = "dl_nome = '" & strNomeTabella & "'"

            'controllo se è una tab
            If strNomeTabella.Substring(0, 3).ToUpper = "TAB" And strNomeTabella.Length = 7 Then
                ' A seven-character name starting with "TAB", for example "TABABCD", also matches
                ' the generic "TAB" configuration row. A name shorter than three characters makes
                ' the Substring call throw.
                strWhereString = strWhereString & " OR dl_nome = 'TAB'"
            End If

            ' With a descending sort, a specific row such as "TABABCD" comes before the generic
            ' "TAB", so only the most specific match is used below.
            drDalconf = oApp.DbAp.dttDalconf.Select(strWhereString, "dl_nome DESC")
            If drDalconf.Length = 0 Then
                Throw New NTSException(oApp.Tr(Me, 127791221374531250, "Tabella '|" & strNomeTabella.ToUpper & "|' non gestita dalla fuzione BD__BASE.ScriviTabellaSemplice (o non dichiarata in Arcproc.DALCONF)"))
            End If

            strNomeTab = drDalconf(0).Item("dl_nometab").ToString
            strCampiChiave = drDalconf(0).Item("dl_campichiave").ToString.Split(";")
            strTipoCampoChiave = drDalconf(0).Item("dl_tipocampichiave").ToString.Split(";")

            strPrefisso = drDalconf(0).Item("dl_prefisso").ToString
            ' Only the value "S" marks the table as per company.
            bPerDitta = (drDalconf(0).Item("dl_perditta").ToString = "S")

            If drDalconf(0).Item("dl_nometab").ToString.ToLower = "tab" Then
                ' For the generic tab row, IsPerDitta decides the per-company flag instead of
                ' dl_perditta.
                bPerDitta = IsPerDitta(True, strNomeTabella, Nothing)
            End If

            strLetteraDb = drDalconf(0).Item("dl_db").ToString

            ' For the generic row, the requested name becomes the physical table. A single key
            ' column gets the name's suffix appended, for example key "cod" with "TABABCD" gives
            ' "codABCD".
            If strNomeTab.ToUpper = "TAB" And strNomeTabella.Length = 7 And strNomeTabella.Substring(0, 3).ToUpper = "TAB" Then
                strNomeTab = strNomeTabella
                'recupero il codice della tab per poter fare i select
                If strCampiChiave.Length = 1 Then
                    strCampiChiave(0) = strCampiChiave(0) & strNomeTabella.Substring(3)
                End If
            End If

            bFaseCancellazione = True
            ' Values of deleted rows are available only in their Original version, which is why
            ' every key read in this loop uses DataRowVersion.Original.
            drDaModif = dttTable.Select(Nothing, Nothing, DataViewRowState.Deleted)
            For j = 0 To drDaModif.Length - 1

                'inserisco nel log le cancellazioni
                If Not strActLogProg = "" And strCampiChiave.Length > 0 Then
                    strNomeOggLog = ""
                    If bPerDitta = True Then
                        ' The log key is built from the SQL-formatted company code (per-company
                        ' tables only) followed by each key value, separated by commas. Without a
                        ' company code, the leading comma is removed on the next step.
                        strNomeOggLog = CLN__STD.CStrSQL(strDitta)
                    End If

                    For i = 0 To strCampiChiave.Length - 1
                        Select Case strTipoCampoChiave(i)
                            Case "N"
                                strNomeOggLog = strNomeOggLog & "," & CLN__STD.CDblSQL(drDaModif(j)(strCampiChiave(i), DataRowVersion.Original).ToString)
                            Case "S"
                                strNomeOggLog = strNomeOggLog & "," & CLN__STD.CStrSQL(drDaModif(j)(strCampiChiave(i), DataRowVersion.Original).ToString)
                            Case "D"
                                strNomeOggLog = strNomeOggLog & "," & CLN__STD.CDataSQL(drDaModif(j)(strCampiChiave(i), DataRowVersion.Original).ToString)
                        End Select
                    Next
                    If bPerDitta = False Then strNomeOggLog = strNomeOggLog.Substring(1)

                    ' The description skips everything up to the first comma on per-company
                    ' tables, so it shows only the key values. The last argument is True when the
                    ' target is not the "D" database.
                    Me.ScriviActLog(strDitta, strActLogProg, strActLogNomOggLog, strNomeTabella, strNomeOggLog, "A", "D", "DELETE: " & strActLogDesLog & " (" & IIf(bPerDitta, strNomeOggLog.Substring(strNomeOggLog.IndexOf(",") + 1), strNomeOggLog).ToString & ")", strLetteraDb <> "D")

                End If

                'effettuo la delete
                strQuery = "DELETE FROM " & strNomeTab & " WHERE "
                ' The company filter comes first, then one "key = value AND " term per key column.
                If bPerDitta = True Then
                    strQuery = strQuery & strNomeTab & ".codditt = " & CLN__STD.CStrSQL(strDitta) & " AND "
                End If
                For i = 0 To strCampiChiave.Length - 1
                    strQuery = strQuery & strCampiChiave(i) & " = "
                    Select Case strTipoCampoChiave(i)
                        Case "N"
                            strQuery = strQuery & CLN__STD.CDblSQL(drDaModif(j)(strCampiChiave(i), DataRowVersion.Original).ToString) & " AND "
                        Case "S"
                            strQuery = strQuery & CLN__STD.CStrSQL(drDaModif(j)(strCampiChiave(i), DataRowVersion.Original).ToString) & " AND "
                        Case "D"
                            strQuery = strQuery & CLN__STD.CDataSQL(drDaModif(j)(strCampiChiave(i), DataRowVersion.Original).ToString) & " AND "
                    End Select
                Next
                'ad ogni modo non posso fare una delete senza where
                If bPerDitta = True Or strCampiChiave.Length > 0 Then strQuery = strQuery.Substring(0, strQuery.Length - 4)

                ' The earlier Substring drops the trailing "AND " but leaves a space, which the
                ' statement tolerates.
                strSQL = strQuery
                ' Writes go to DBAZI when dl_db is "D" and to DBPRC otherwise. The activity log
                ' flag follows the same rule.
                oCldBase.Execute(strSQL, CType(IIf(strLetteraDb = "D", CLE__APP.DBTIPO.DBAZI, CLE__APP.DBTIPO.DBPRC), CLE__APP.DBTIPO), dbConn)
                ' The script hook runs after the statement succeeds and before the row is
                ' accepted, so it still sees the row's pending state.
                If Not oScriptE Is Nothing Then
                    oScriptE.Exec("ScriviTabellaSemplice_DELETE", oApp, Me, drDaModif(j))
                End If

                ' Accepting each row right after its delete removes it from the table, so a later
                ' call does not delete it again.
                drDaModif(j).AcceptChanges()
            Next

            'effettuo gli inserimenti
            bFaseCancellazione = False
            ' The column list is built once from the table's columns and shared by every insert;
            ' only the VALUES part is built per row.
            drDaModif = dttTable.Select(Nothing, Nothing, DataViewRowState.Added)

            strQuery = "INSERT INTO " & strNomeTab & " " & GetQueryInsertField(dttTable, strPrefisso, "")

            For j = 0 To drDaModif.Length - 1

                strValori = GetQueryInsertValue(dttTable, drDaModif(j), strPrefisso, "")

                strSQL = strQuery & " VALUES " & strValori
                oCldBase.Execute(strSQL, CType(IIf(strLetteraDb = "D", CLE__APP.DBTIPO.DBAZI, CLE__APP.DBTIPO.DBPRC), CLE__APP.DBTIPO), dbConn)
                If Not oScriptE Is Nothing Then
                    oScriptE.Exec("ScriviTabellaSemplice_INSERT", oApp, Me, drDaModif(j))
                End If

                ' The row becomes Unchanged, so a repeated call does not insert it a second time.
                drDaModif(j).AcceptChanges()

            Next


            'controllo se ci sono degli aggiornamenti
            drDaModif = dttTable.Select(Nothing, Nothing, DataViewRowState.ModifiedCurrent)


            ' Modified rows are logged and updated the same way, with the log key built from
            ' Original key values.
            For j = 0 To drDaModif.Length - 1

                If Not strActLogProg = "" And strCampiChiave.Length > 0 Then
                    strNomeOggLog = ""
                    If bPerDitta = True Then
                        strNomeOggLog = CLN__STD.CStrSQL(strDitta)
                    End If

                    For i = 0 To strCampiChiave.Length - 1
                        Select Case strTipoCampoChiave(i)
                            Case "N"
                                strNomeOggLog = strNomeOggLog & "," & CLN__STD.CDblSQL(drDaModif(j)(strCampiChiave(i), DataRowVersion.Original).ToString)
                            Case "S"
                                strNomeOggLog = strNomeOggLog & "," & CLN__STD.CStrSQL(drDaModif(j)(strCampiChiave(i), DataRowVersion.Original).ToString)
                            Case "D"
                                strNomeOggLog = strNomeOggLog & "," & CLN__STD.CDataSQL(drDaModif(j)(strCampiChiave(i), DataRowVersion.Original).ToString)
                        End Select
                    Next
                    If bPerDitta = False Then strNomeOggLog = strNomeOggLog.Substring(1)

                    Me.ScriviActLog(strDitta, strActLogProg, strActLogNomOggLog, strNomeTabella, strNomeOggLog, "M", "D", "UPDATE: " & strActLogDesLog & " (" & IIf(bPerDitta, strNomeOggLog.Substring(strNomeOggLog.IndexOf(",") + 1), strNomeOggLog).ToString & ")", strLetteraDb <> "D")

                End If


                ' GetQueryUpdate builds the SET list from the row and the prefix. The WHERE clause
                ' below uses the old key values.
                strQuery = "UPDATE " & strNomeTab & " SET " & _
                    GetQueryUpdate(dttTable, drDaModif(j), strPrefisso, "")
                strQuery = strQuery & " WHERE "
                If bPerDitta = True Then
                    strQuery = strQuery & strNomeTab & ".codditt = " & CLN__STD.CStrSQL(strDitta) & " AND "
                End If

                For i = 0 To strCampiChiave.Length - 1
                    strQuery = strQuery & strCampiChiave(i) & " = "
                    Select Case strTipoCampoChiave(i)
                        Case "N"
                            strQuery = strQuery & CLN__STD.CDblSQL(drDaModif(j)(strCampiChiave(i), DataRowVersion.Original).ToString) & " AND "
                        Case "S"
                            strQuery = strQuery & CLN__STD.CStrSQL(drDaModif(j)(strCampiChiave(i), DataRowVersion.Original).ToString) & " AND "
                        Case "D"
                            strQuery = strQuery & CLN__STD.CDataSQL(drDaModif(j)(strCampiChiave(i), DataRowVersion.Original).ToString) & " AND "
                    End Select
                Next
                'ad ogni modo non posso fare update senza where
                If bPerDitta = True Or strCampiChiave.Length > 0 Then strQuery = strQuery.Substring(0, strQuery.Length - 4)

                ' Trailing "AND " trimmed as in the delete phase.
                strSQL = strQuery
                oCldBase.Execute(strSQL, CType(IIf(strLetteraDb = "D", CLE__APP.DBTIPO.DBAZI, CLE__APP.DBTIPO.DBPRC), CLE__APP.DBTIPO), dbConn)
                If Not oScriptE Is Nothing Then
                    oScriptE.Exec("ScriviTabellaSemplice_UPDATE", oApp, Me, drDaModif(j))
                End If

                drDaModif(j).AcceptChanges()

            Next

            ' The shared cache date is refreshed only after all three phases succeed, keyed by the
            ' upper-case physical table name, the name ValCodiceDb reads the cache under.
            If oApp.bDSShared Then DBCacheAggDBCacheDate(strNomeTab.ToUpper)

            ' Reached only after every delete, insert and update statement has succeeded.
            Return True

        Catch ex As Exception
            ' The inner Try discards any error from RejectChanges, so the original exception is
            ' the one reported.
            Try
                ' During the delete phase, RejectChanges restores the failing row j from Deleted
                ' to its original state, so it stays visible as not deleted. Rows already accepted
                ' keep their new state.
                If bFaseCancellazione Then drDaModif(j).RejectChanges()
            Catch
            End Try
            ' strSQL still holds the statement that was being run, so the error report shows the
            ' failing SQL.
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

End Class
