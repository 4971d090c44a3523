' Reads table schemas and company metadata through oCldBase.OpenRecordset, sending each query to
' the company database (DBAZI) or the procedures database (DBPRC). GetTableStructure returns an
' empty table shaped like the named table. IsPerDitta reads the ot_perditta flag of ordertbl, and
' IsDbMultiDitta counts the companies in tabanaz. Where an in-memory copy exists in oApp, these
' two methods use it instead of querying. Failures are rethrown as NTSException built by
' CLN__STD.GestError with the SQL text.
Imports System.Data.Common

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

#Region " Configurazione "
    Public Overridable Function GetTableStructure(ByVal strTabella As String, ByVal bArcproc As Boolean, ByRef dttOut As DataTable, Optional ByVal dbConn As DbConnection = Nothing) As Boolean
        Dim strSQL As String = ""
        Try
            ' "top 0" fetches the column definitions without any rows. strTabella is concatenated
            ' unquoted, so it must be a plain table name.
            strSQL = "SELECT top 0 * FROM " & strTabella

            If bArcproc Then
                dttOut = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBPRC, dbConn)
            Else
                dttOut = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
            End If
            ' The name is upper-cased whatever case the caller passed.
            dttOut.TableName = strTabella.ToUpper

            ' Any TS column is dropped, so callers get only the other columns.
            If dttOut.Columns.Contains("TS") Then dttOut.Columns.Remove("TS")
            dttOut.AcceptChanges()
            Return True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function
    Public Overridable Function GetTableDataDictionary(ByVal strTabella As String, ByVal bArcproc As Boolean, ByRef dttOut As DataTable) As Boolean
        ' Always returns False and leaves dttOut as passed.
        Return False
    End Function
#End Region

#Region " Metodi 'AUTOMATICI' "


    Public Overridable Function IsPerDitta(ByVal bPerDbAzienda As Boolean, ByVal strNomeTabella As String, Optional ByVal dbConn As DbConnection = Nothing) As Boolean
        Dim strSQL As String = "SELECT ot_perditta FROM ordertbl " & _
                                "where ot_nometab = '" & Replace(strNomeTabella, "'", "''") & "' "
        Dim dtsPerDitta As New DataSet
        Dim dtrOrderTbl() As DataRow = Nothing
        Dim bPerDitta As Boolean = False
        Try
            If bPerDbAzienda Then
                ' For the company database the cached ordertbl is searched first. Single quotes
                ' are doubled so names containing quotes stay valid inside the filter expression.
                dtrOrderTbl = oApp.Db.dttOrderTbl.Select("ot_nometab = '" & Replace(strNomeTabella, "'", "''") & "'")
                If dtrOrderTbl.Length > 0 Then
                    ' Only the first match is read. "S" means per company, and any other value
                    ' gives False.
                    If dtrOrderTbl(0).Item("ot_perditta").ToString = "S" Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    ' On a cache miss the query runs, with its result table named after
                    ' strNomeTabella so the lookup below can find it.
                    dtsPerDitta = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, strNomeTabella, , dbConn)
                End If
            Else
                dtsPerDitta = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBPRC, strNomeTabella, , dbConn)
            End If
            ' A table absent from ordertbl counts as not per company.
            If dtsPerDitta.Tables(strNomeTabella).Rows.Count = 0 Then Return False

            If dtsPerDitta.Tables(strNomeTabella).Rows(0).Item("ot_perditta").ToString = "S" Then bPerDitta = True
            Return bPerDitta
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            ' This also runs on the cached-path returns, where it disposes the unused empty
            ' DataSet.
            dtsPerDitta.Dispose()
        End Try
    End Function

    Public Overridable Function IsDbMultiDitta(ByRef strCoddittaunica As String) As Boolean
        Dim bMultiDitta As Boolean = False
        Dim dtsTabAnaz As DataSet
        Dim strSQL As String

        Try
            If oApp.bDSShared And oApp.DSShared.Tables.Contains("TABANAZ") Then
                dtsTabAnaz = New DataSet
                ' The shared table is copied because a DataTable can belong to only one DataSet.
                ' This also keeps the Dispose below from touching the shared one.
                dtsTabAnaz.Tables.Add(oApp.DSShared.Tables("TABANAZ").Copy)
            Else
                strSQL = "SELECT codditt FROM tabanaz"
                dtsTabAnaz = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, "TABANAZ")
            End If
            ' 0 rows gives False with oApp.Ditta as the single code. 1 row gives False with that
            ' row's codditt. 2 or more gives True and leaves strCoddittaunica unchanged.
            If Not (dtsTabAnaz.Tables("TABANAZ").Rows.Count = 0) Then
                If dtsTabAnaz.Tables("TABANAZ").Rows.Count > 1 Then
                    bMultiDitta = True
                Else
                    bMultiDitta = False
                    strCoddittaunica = dtsTabAnaz.Tables("TABANAZ").Rows(0).Item("codditt").ToString
                End If
            Else
                bMultiDitta = False
                strCoddittaunica = oApp.Ditta
            End If
            dtsTabAnaz.Dispose()
            Return bMultiDitta
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    Public Overridable Function ValCodiceDb(ByVal strCodice As String, _
                                            ByVal strCodditt As String, _
                                            ByVal strNomeTabella As String, _
                                            ByVal strTipoCod As String, _
                                   Optional ByRef strDescampo As String = "", _
                                   Optional ByRef dttTable As DataTable = Nothing, _
                                   Optional ByVal strFilter1 As String = "", _
                                   Optional ByVal strFilter2 As String = "", _
                                   Optional ByVal strFilter3 As String = "") As Boolean
        Try
            ' Forwards to the overload with a final argument, passing Nothing there.
            Return ValCodiceDb(strCodice, strCodditt, strNomeTabella, strTipoCod, strDescampo, dttTable, strFilter1, strFilter2, strFilter3, Nothing)
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, ""))
        End Try
    End Function

#End Region


End Class
