' For one task of a job order, AggTasksCompleteDao reads that task's execution rows from a table
' named by the caller, up to a cut-off date. It passes each row's execution id to AggTasksDao
' along with the same company, table, instance and option arguments. It sums the signed quantity,
' work and cost differences of rows typed R or S, and writes the totals to the ByRef outputs only
' after the loop ends. Any exception is rethrown as NTSException carrying the SQL text.
Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

#Region "Methods"

    Public Overridable Function AggTasksCompleteDao(ByVal strDitta As String, ByVal strNomtabin As String, ByVal lIIin As Integer, ByVal strNomtabout As String, ByVal lIIout As Integer, ByVal lCommeca As Integer, ByVal lTaskid As Integer, ByVal lEsecidDaEscludere As Integer, ByVal bDallinizio As Boolean, ByVal bVissforbudg As Boolean, ByVal bAbortsforbudg As Boolean, ByVal strFinoal As String, ByRef dbConn As Data.Common.DbConnection, ByRef nErrcode As Integer, ByRef dRettqta As Decimal, ByRef dRettwork As Decimal, ByRef dRettcost As Decimal) As Boolean
        Dim dt As DataTable
        Dim r As DataRow
        Dim sSQL As String = ""
        Dim dblCosto As Decimal
        Dim dblQta As Decimal
        Dim dblWork As Decimal
        dt = New DataTable
        Try
            AggTasksCompleteDao = True
            ' The table name is concatenated in as given, and pes_data <= includes rows dated on
            ' strFinoal itself.
            sSQL = " SELECT pes_esecid, pes_tipork, pes_diffqta, pes_diffwork, pes_diffcost , pes_segno " & _
                    " from " & strNomtabin & " where codditt = " & CLN__STD.CStrSQL(strDitta) & " And pes_commeca = " & lCommeca & _
                    " and pes_taskid = " & lTaskid & " and pes_data <= " & CLN__STD.CDataSQL(strFinoal)

            ' Only for PROESEB and only when not recomputing from the start are rows limited to
            ' pes_elabor = 'N'; UCase makes the table-name match case-insensitive.
            If UCase(strNomtabin) = "PROESEB" And bDallinizio = False Then
                sSQL = sSQL & " and pes_elabor = 'N' "
            End If

            ' Zero means no instance filter.
            If Not lIIin = 0 Then
                sSQL = sSQL & " and instid = " & lIIin & " "
            End If

            ' Zero means no execution is excluded.
            If Not lEsecidDaEscludere = 0 Then
                sSQL = sSQL & " and pes_esecid <> " & lEsecidDaEscludere & " "
            End If
            dt = oCldBase.OpenRecordset(sSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
            For Each r In dt.Rows
                ' Each execution is updated before its values are added. AggTasksDao returns
                ' True or throws, so the False branch below never runs: on the first failure the
                ' Catch rethrows, the ByRef totals stay unchanged and the executions already
                ' applied stay applied.
                If AggTasksDao(strDitta, strNomtabin, lIIin, strNomtabout, lIIout, lCommeca, CLN__STD.NTSCInt(r("pes_esecid")), bDallinizio, bVissforbudg, bAbortsforbudg, dbConn, nErrcode) = False Then
                    dt.Clear()
                    AggTasksCompleteDao = False
                    Exit Function
                End If

                ' Rows of other types still went through AggTasksDao above but add nothing to the
                ' totals.
                If r("pes_tipork").ToString = "R" Or r("pes_tipork").ToString = "S" Then
                    ' pes_segno sets the direction: pes_diffqta 5 with pes_segno -1 lowers the
                    ' total by 5.
                    dblQta = dblQta + (CLN__STD.NTSCDec(r("pes_diffqta")) * CLN__STD.NTSCDec(r("pes_segno")))
                    dblWork = dblWork + (CLN__STD.NTSCDec(r("pes_diffwork")) * CLN__STD.NTSCDec(r("pes_segno")))
                    dblCosto = dblCosto + (CLN__STD.NTSCDec(r("pes_diffcost")) * CLN__STD.NTSCDec(r("pes_segno")))
                End If
            Next
            dt.Clear()

            ' With no matching rows the outputs are set to zero, since the accumulators start at
            ' zero.
            dRettqta = dblQta
            dRettwork = dblWork
            dRettcost = dblCosto
            AggTasksCompleteDao = True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        Finally
            ' Runs on every exit, including Exit Function and the rethrow.
            dt.Clear()
        End Try
    End Function
#End Region
End Class
