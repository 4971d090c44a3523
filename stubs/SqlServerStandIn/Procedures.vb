' Stands in for SQL Server: a test/run stand-in over SQLite, not the real server.
' Answers the stored procedures that the product calls (as a bare statement "name arg, arg, ..."
' or with EXEC) with plain SQLite SQL. The arguments arrive as the SQL literals the caller wrote
' (masked by TSql while rewriting) and are spliced back in as literals, never as text.
Imports System.Collections.Generic

Friend NotInheritable Class Procedures

    Private Sub New()
    End Sub

    Friend Shared Function Answer(name As String, args As List(Of String), lits As List(Of String)) As String
        Select Case name.ToLowerInvariant()
            Case "bussp_getsettingbus" : Return GetSettingBus(Need(name, args, 7))
            Case "bussp_legtaskcomp9" : Return LegTaskComp9(Need(name, args, 8))
            Case "bussp_aggpria2comp" : Return AggPria2Comp(Need(name, args, 4))
            Case Else
                Throw New NotSupportedException("The SQL Server stand-in has no procedure " & name & ".")
        End Select
    End Function

    Private Shared Function Need(name As String, args As List(Of String), count As Integer) As List(Of String)
        If args.Count <> count Then
            Throw New ArgumentException(name & " takes " & count & " arguments, got " & args.Count & ".")
        End If
        Return args
    End Function

    ''' <summary>bussp_getsettingbus liv1, liv2, liv3, prop, user, company, doctype: the REGDIR/REGPROP
    ''' lookup, the same SELECT that GetSettingBus (src/CLDLBBASE.vb) builds for other databases.
    ''' A dimension the directory does not depend on (rd_diput/rd_dipaz/rd_diptdoc not 'S') is
    ''' looked up under a single space.</summary>
    Private Shared Function GetSettingBus(a As List(Of String)) As String
        Return "SELECT rp_nomprop, rp_valprop FROM REGDIR INNER JOIN REGPROP ON rd_liv1 = rp_liv1 " &
               " AND rd_liv2 = rp_liv2 AND rd_liv3 = rp_liv3 " &
               " WHERE upper(rtrim(rp_liv1)) = upper(rtrim(" & a(0) & "))" &
               " AND upper(rtrim(rp_liv2)) = upper(rtrim(" & a(1) & "))" &
               " AND upper(rtrim(rp_liv3)) = upper(rtrim(" & a(2) & "))" &
               " AND rp_idut = CASE WHEN rd_diput = 'S' THEN " & a(4) & " ELSE ' ' END" &
               " AND rp_idaz = CASE WHEN rd_dipaz = 'S' THEN " & a(5) & " ELSE ' ' END" &
               " AND rp_idtdoc = CASE WHEN rd_diptdoc = 'S' THEN " & a(6) & " ELSE ' ' END" &
               " AND rp_nomprop = " & a(3)
    End Function

    ''' <summary>bussp_LegTaskComp9 instProesec, instTttasks, commeca, taskid, excludedEsecid,
    ''' checkBaseCost 'S'/'N', fromOrders 'S'/'N', company.
    ''' Instead of the real procedure (server-side code this code base does not hold), it returns
    ''' the one row LegTasksCompleteDao reads: the task's own TASKS row, with
    ''' the remaining quantity/work/cost taken as its baseline less the executions booked on it in
    ''' TTPROESEC (instance instProesec unless 0, leaving out excludedEsecid; only 'O' executions
    ''' when fromOrders is 'S', all others otherwise), each signed by pes_segno and corrected by its
    ''' pes_diff* variation. It writes nothing, ignores instTttasks and checkBaseCost, and does not
    ''' apply the parent-task ('F' group) rules. No such task: no row.</summary>
    Private Shared Function LegTaskComp9(a As List(Of String)) As String
        Return "SELECT t.tsk_descr AS DescrTask, t.tsk_darave AS DareAvereOut, t.tsk_tipotask AS TipoTask," &
               " t.tsk_gestcost AS GestioneCosti," &
               " t.tsk_baseqta - IFNULL(e.qta, 0) AS QuantRes, t.tsk_basework - IFNULL(e.work, 0) AS WorkRes," &
               " t.tsk_basecost - IFNULL(e.cost, 0) AS CostoRes, t.tsk_basecost AS BaseCost," &
               " t.tsk_basecostun AS BaseCostun, t.tsk_basework AS BaseWork, t.tsk_baseqta AS BaseQuant," &
               " t.tsk_prevgrup AS PreventGrup, t.tsk_rilasciato AS Rilasciato" &
               " FROM TASKS t CROSS JOIN (SELECT sum((pes_qtaesec - pes_diffqta) * pes_segno) AS qta," &
               "   sum((pes_workesec - pes_diffwork) * pes_segno) AS work," &
               "   sum((pes_costesec - pes_diffcost) * pes_segno) AS cost" &
               "   FROM TTPROESEC WHERE codditt = " & a(7) & " AND pes_commeca = " & a(2) &
               "   AND pes_taskid = " & a(3) & " AND pes_esecid <> " & a(4) &
               "   AND (" & a(0) & " = 0 OR instid = " & a(0) & ")" &
               "   AND CASE WHEN " & a(6) & " = 'S' THEN pes_tipork = 'O' ELSE pes_tipork <> 'O' END) e" &
               " WHERE t.codditt = " & a(7) & " AND t.tsk_commeca = " & a(2) & " AND t.tsk_taskid = " & a(3)
    End Function

    ''' <summary>bussp_aggpria2comp company, firstProgr, lastProgr, decimals.
    ''' Instead of the real procedure (server-side code this code base does not hold; its callers,
    ''' ScriviPriana2DaTestmag and ScriviPriana2DaTestmag_Lavorazioni, run it after writing the
    ''' PRIANA2 line pairs pa2_progr firstProgr..lastProgr and read nothing back from it), it does
    ''' nothing: the PRIANA2 rows stay as the callers wrote them. It only checks
    ''' that it got its four arguments.</summary>
    Private Shared Function AggPria2Comp(a As List(Of String)) As String
        Return "SELECT 0 WHERE 0"
    End Function
End Class
