' Computes, for one task of a job order, its description, type, cost-management mode, remaining
' amounts and baseline quantity, work and cost, and returns them through ByRef parameters. When
' the execution table is TTPROESEC, a stored procedure does the whole computation and its result
' row is copied out. For any other execution table, the task row is copied from TASKS into the
' work table TTTASKS under instance lIItttasks with its actual amounts reset. AggTasksCompleteDao
' then recalculates that copy, and the outputs are read back from it. Tasks whose group flag is F
' take their figures from their parent task and the executions booked on all its children; a final
' switch on the cost-management code zeroes what that mode does not track.
Imports SytaVan.CLN__STD
Imports System.Data.Common
Imports SytaVan.CLN_DB
Imports System.Data.SqlTypes
Imports System.Math
Imports SytaVan.CLE__APP
Imports System.Data.SqlClient
Imports SytaVan.CLN_SQL

Partial Public Class CLDLBBASE
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Returns True once the outputs are filled. Returns False when the copy inserts other than one
    ''' row, the recalculation fails, or the work row, the parent row or an aggregate row cannot be
    ''' read. On False, strGestcost and strPrevGrup may already have been overwritten. Any
    ''' exception, including an empty stored-procedure result, is rethrown as NTSException.
    ''' </summary>
    Public Overridable Function LegTasksCompleteDao(ByVal strDitta As String, ByVal strNometabProesec As String, ByVal lIITtproesec As Integer, ByVal lIItttasks As Integer, ByVal lCommeca As Integer, ByVal lTaskid As Integer, ByVal lEsecidDaEscludere As Integer, ByVal strFinoal As String, ByVal bControllaBaseCost As Boolean, ByRef strDestask As String, ByRef strDaraveout As String, ByRef strTipoTask As String, ByRef strGestcost As String, ByRef dQtares As Decimal, ByRef dWorkres As Decimal, ByRef dCostores As Decimal, ByRef dBasecost As Decimal, ByRef dBasecostun As Decimal, ByRef dBasework As Decimal, ByRef dBaseqta As Decimal, ByRef strPrevGrup As String, ByVal bDaordini As Boolean, ByRef strRilasciato As String) As Boolean
        Dim oDr As DataRow
        Dim oDt As New DataTable
        Dim strSql As String = ""
        Dim strControllaBasecost As String
        Dim strDaordini As String
        Dim lAffected As Integer = 0
        ' Parent task id, filled from the work row and used only by the F-group step.
        Dim lTaskUidpadre As Integer
        Dim dBaseQtaPadre As Decimal
        Dim dBaseWorkPadre As Decimal
        Dim dBaseCostoPadre As Decimal
        Dim dDiffWork As Decimal
        Dim dDiffQuta As Decimal
        Dim dDiffCosto As Decimal
        Dim dBaseCostoTasks As Decimal
        Dim dBaseWorkTasks As Decimal
        Dim dBaseQutaTasks As Decimal
        Dim strGestioneCostiPadre As String

        Try

            ' UCase makes the table-name match case-insensitive. On this path strNometabProesec
            ' itself is not passed to the procedure, only the instance ids.
            If UCase(strNometabProesec) = "TTPROESEC" Then
                ' The procedure takes its flags as 'S'/'N' strings, so both Booleans are converted
                ' first.
                If bControllaBaseCost Then strControllaBasecost = "S" Else strControllaBasecost = "N"
                If bDaordini Then strDaordini = "S" Else strDaordini = "N"

                ' Arguments are positional: the two instance ids, job order, task id, the
                ' execution to leave out, the two flags, and the company code quoted by CStrSQL.
                strSql = "bussp_LegTaskComp9 " & lIITtproesec.ToString & ", " & lIItttasks.ToString & ", " & lCommeca.ToString & ", " & lTaskid.ToString & ", " & lEsecidDaEscludere.ToString & ", " & CStrSQL(strControllaBasecost) & ", " & CStrSQL(strDaordini) & ", " & CStrSQL(strDitta)
                oDt = oCldBase.OpenRecordset(strSql, CLE__APP.DBTIPO.DBAZI, Nothing)
                ' Only the first row is read; an empty result makes Rows(0) throw, which the Catch
                ' turns into an NTSException.
                oDr = oDt.Rows(0)

                strDestask = NTSCStr(oDr("DescrTask"))
                strDaraveout = NTSCStr(oDr("DareAvereOut"))
                strTipoTask = NTSCStr(oDr("TipoTask"))
                strGestcost = NTSCStr(oDr("GestioneCosti"))
                dQtares = NTSCDec(oDr("QuantRes"))
                dWorkres = NTSCDec(oDr("WorkRes"))
                dCostores = NTSCDec(oDr("CostoRes"))
                dBasecost = NTSCDec(oDr("BaseCost"))
                dBasecostun = NTSCDec(oDr("BaseCostun"))
                dBasework = NTSCDec(oDr("BaseWork"))
                dBaseqta = NTSCDec(oDr("BaseQuant"))
                strPrevGrup = NTSCStr(oDr("PreventGrup"))
                strRilasciato = NTSCStr(oDr("Rilasciato"))
                oDr = Nothing
                oDt.Clear()
                ' The procedure's figures are returned as they stand: the F-group and cost-mode
                ' adjustments further down apply only to the copy path.
                Return True

            End If

            ' Defaults that the read-back of the work row overwrites; they survive only if the
            ' function returns False before that read.
            strGestcost = "2"
            strPrevGrup = "N"

            ' Prepares instance lIItttasks of TTTASKS before the copy below is written into it.
            oCldBase.ResetTblInstId("TTTASKS", False, lIItttasks)

            ' This column list and the SELECT list below are matched by position, so a column
            ' added to one must be added at the same place in the other.
            strSql = "INSERT INTO TTTASKS (codditt, instid " & _
                    ", tsk_commeca,  tsk_taskid,  tsk_codcapi,  tsk_descapi,  tsk_codtarg" & _
                    ",  tsk_destarg,  tsk_codctap,  tsk_desctap,  tsk_codctas,  tsk_descr" & _
                    ",  tsk_posiz,   tsk_livello ,  tsk_uidpadre,  tsk_summary,  tsk_prevgrup" & _
                    ",  tsk_progdate,  tsk_startdate,  tsk_finishdate,  tsk_actstart,  tsk_actfinish" & _
                    ",  tsk_basestart,  tsk_basefinish,  tsk_ultagg,   tsk_datins,  tsk_opnomeo" & _
                    ",  tsk_opnome,  tsk_deadline,  tsk_basecostun,  tsk_baseprzun,  tsk_baseprz" & _
                    ",  tsk_work,  tsk_actwork,  tsk_basework,  tsk_remwork,  tsk_qta" & _
                    ",  tsk_actqta,   tsk_baseqta,  tsk_remqta,  tsk_flevas,  tsk_cost" & _
                    ",  tsk_actcost,  tsk_basecost,  tsk_remcost,  tsk_pctworkcomp,  tsk_prevnum" & _
                    ",  tsk_prevrev,  tsk_varid, "

            strSql += " tsk_progprev,  tsk_codforn,  tsk_codinca,  tsk_coddestin" & _
                    ",  tsk_success,  tsk_relsucc,  tsk_codttas,  tsk_codart,  tsk_codlavo" & _
                    ",  tsk_contoca,  tsk_codcent,  tsk_codcena,  tsk_darave,  tsk_codcfam" & _
                    ",    tsk_escompca,  tsk_ump,  tsk_umwork,  tsk_datini,  tsk_datfin" & _
                    ",  tsk_data1,  tsk_data2,  tsk_data3,  tsk_data4,  tsk_data5" & _
                    ",  tsk_stato,  tsk_note1,  tsk_note2,  tsk_offcost" & _
                    ",   tsk_ordcost,  tsk_offflevas,  tsk_ordflevas,  tsk_offremcost,  tsk_ordremcost" & _
                    ",  tsk_tipotask,  tsk_gestcost,  tsk_sulcant,  tsk_rdaem,  tsk_genrda" & _
                    ",  tsk_ricprev,  tsk_percpz,  tsk_percpr,   tsk_impbase,  tsk_rilasciato" & _
                    ",  tsk_codrumod,    tsk_codvcl,  tsk_perqta,   tsk_posiz0,   tsk_uid0" & _
                    ",  tsk_posiz1,  tsk_uid1,  tsk_posiz2,  tsk_uid2,  tsk_posiz3" & _
                    ",  tsk_uid3, tsk_nlayout, tsk_diffwork, tsk_diffqta, tsk_diffcost, tsk_ordcostprg, tsk_orddiffcost" & _
                    ", tsk_offcostprg, tsk_offdiffcost, tsk_totcost, tsk_totdiffcost" & _
                    ",  tsk_ordqta, tsk_ordqtaprg, tsk_orddiffqta, tsk_ordremqta, tsk_ordwork, tsk_ordworkprg, tsk_orddiffwork, tsk_ordremwork" & _
                    ", tsk_totqta, tsk_totdiffqta, tsk_totwork, tsk_totdiffwork" & _
                    ", tsk_offqta, tsk_offqtaprg, tsk_offdiffqta, tsk_offremqta, tsk_offwork, tsk_offworkprg, tsk_offdiffwork, tsk_offremwork" & _
                    ", tsk_ricdur, tsk_dur, tsk_actdur, tsk_remdur, tsk_basedur, tsk_diffdur, tsk_nfigli" & _
                    ", tsk_pctordcomp, tsk_totactcost, tsk_totremcost )  "

            ' The copy resets the task to its baseline. Actual work, quantity and cost,
            ' tsk_pctworkcomp and the work, quantity and cost difference columns become 0. Work,
            ' qta, cost and their remaining columns take tsk_basework, tsk_baseqta or
            ' tsk_basecost, and tsk_flevas becomes 'C'. For example, basecost 500 gives cost 500,
            ' actcost 0 and remcost 500, while the duration columns are copied unchanged.
            strSql = strSql & "  SELECT  " & CStrSQL(strDitta) & ", " & lIItttasks & _
                    "  ,  tsk_commeca,  tsk_taskid,  tsk_codcapi,  tsk_descapi,  tsk_codtarg" & _
                    ",  tsk_destarg,  tsk_codctap,  tsk_desctap,  tsk_codctas,  tsk_descr" & _
                    ",  tsk_posiz,   tsk_livello ,  tsk_uidpadre,  tsk_summary,  tsk_prevgrup" & _
                    ",  tsk_progdate,  tsk_startdate,  tsk_finishdate,  tsk_actstart,  tsk_actfinish" & _
                    ",  tsk_basestart,  tsk_basefinish,  tsk_ultagg,   tsk_datins,  tsk_opnomeo" & _
                    ",  tsk_opnome,  tsk_deadline,  tsk_basecostun,  tsk_baseprzun,  tsk_baseprz" & _
                    ",  tsk_basework,  0,  tsk_basework,  tsk_basework,  tsk_baseqta" & _
                    ",  0,   tsk_baseqta,  tsk_baseqta,  'C',  tsk_basecost" & _
                    ",  0,  tsk_basecost,  tsk_basecost,  0,  tsk_prevnum" & _
                    ",  tsk_prevrev,  tsk_varid, "

            ' The offer and order columns are reset the same way. offcost and ordcost become 0,
            ' both completion flags 'C', and offremcost and ordremcost take tsk_basecost. Ordered
            ' and offered qta and work become 0, with their progress and remaining columns at the
            ' baseline. tsk_totremcost ends as tsk_basecost.
            strSql += "  tsk_progprev,  tsk_codforn,  tsk_codinca,  tsk_coddestin" & _
                    ",  tsk_success,  tsk_relsucc,  tsk_codttas,  tsk_codart,  tsk_codlavo" & _
                    ",  tsk_contoca,  tsk_codcent,  tsk_codcena,  tsk_darave,  tsk_codcfam" & _
                    ",    tsk_escompca,  tsk_ump,  tsk_umwork,  tsk_datini,  tsk_datfin" & _
                    ",  tsk_data1,  tsk_data2,  tsk_data3,  tsk_data4,  tsk_data5" & _
                    ",  tsk_stato,  tsk_note1,  tsk_note2,  0" & _
                    ",   0,  'C',  'C',  tsk_basecost,  tsk_basecost" & _
                    ",  tsk_tipotask,  tsk_gestcost,  tsk_sulcant,  tsk_rdaem,  tsk_genrda" & _
                    ",  tsk_ricprev,  tsk_percpz,  tsk_percpr,   tsk_impbase,  tsk_rilasciato" & _
                    ",  tsk_codrumod,    tsk_codvcl,  tsk_perqta,   tsk_posiz0,   tsk_uid0" & _
                    ",  tsk_posiz1,  tsk_uid1,  tsk_posiz2,  tsk_uid2,  tsk_posiz3" & _
                    ",  tsk_uid3, tsk_nlayout, 0, 0, 0, tsk_basecost, 0, tsk_basecost, 0, tsk_basecost" & _
                    ", 0,   0, tsk_baseqta, 0, tsk_baseqta, 0, tsk_basework, 0, tsk_basework" & _
                    ", tsk_baseqta, 0, tsk_basework, 0" & _
                    ", 0, tsk_baseqta, 0, tsk_baseqta, 0, tsk_basework, 0, tsk_basework" & _
                    ", tsk_ricdur, tsk_dur, tsk_actdur, tsk_remdur, tsk_basedur, tsk_diffdur, tsk_nfigli" & _
                    ", 0, 0, tsk_basecost "

            ' The source row is chosen by company, job order and task id.
            strSql = strSql & " FROM TASKS WHERE tsk_commeca=" & lCommeca & _
                    " and tsk_taskid=" & lTaskid & " And codditt = " & CStrSQL(strDitta)
            lAffected = oCldBase.Execute(strSql, CLE__APP.DBTIPO.DBAZI, Nothing)

            ' A count other than exactly one means the task is absent from TASKS or matched more
            ' than once. The function then returns False.
            If lAffected <> 1 Then
                LegTasksCompleteDao = False
                Exit Function
            End If

            ' These addends start at zero, and whatever the recalculation leaves in them is added
            ' to the base figures read back below. If they stay zero, the copy's stored baselines
            ' are returned unchanged.
            dBaseQutaTasks = 0
            dBaseWorkTasks = 0
            dBaseCostoTasks = 0

            ' Recalculates the copied task against the executions of strNometabProesec (instance
            ' lIITtproesec), leaving out execution lEsecidDaEscludere.
            If Not AggTasksCompleteDao(strDitta, strNometabProesec, lIITtproesec, "TTTASKS", lIItttasks, lCommeca, lTaskid, lEsecidDaEscludere, True, _
                                        False, False, IntSetDate("31/12/2099"), Nothing, lTaskUidpadre, dBaseQutaTasks, dBaseWorkTasks, dBaseCostoTasks) Then
                ' Nothing shown here removes the copied row when the recalculation fails.
                LegTasksCompleteDao = False
                Exit Function
            End If

            ' Reads the recalculated copy back and fetches both the plain and the order-based
            ' remaining columns, so bDaordini can pick between them.
            strSql = " SELECT tsk_uidpadre, tsk_descr, tsk_darave, tsk_tipotask, tsk_gestcost, tsk_remqta, tsk_remwork, tsk_remcost" & _
                     ", tsk_ordremqta, tsk_ordremwork, tsk_ordremcost" & _
                     ", tsk_basecost, tsk_basecostun, tsk_baseqta, tsk_basework, tsk_prevgrup, tsk_rilasciato" & _
                     " from TTTASKS " & _
                     " where codditt = " & CStrSQL(strDitta) & " And instid = " & lIItttasks & _
                     " and tsk_commeca = " & lCommeca & " and tsk_taskid = " & lTaskid
            oDt = oCldBase.OpenRecordset(strSql, CLE__APP.DBTIPO.DBAZI, Nothing)

            If oDt.Rows.Count > 0 Then
                oDr = oDt.Rows(0)
                strDestask = NTSCStr(oDr("tsk_descr"))
                strDaraveout = NTSCStr(oDr("tsk_darave"))
                strTipoTask = NTSCStr(oDr("tsk_tipotask"))
                strGestcost = NTSCStr(oDr("tsk_gestcost"))
                strRilasciato = NTSCStr(oDr("tsk_rilasciato"))
                ' With bDaordini the remaining figures come from the tsk_ordrem columns, otherwise
                ' from tsk_rem.
                If bDaordini Then
                    dQtares = NTSCDec(oDr("tsk_ordremqta"))
                    dWorkres = NTSCDec(oDr("tsk_ordremwork"))
                    dCostores = NTSCDec(oDr("tsk_ordremcost"))
                Else
                    dQtares = NTSCDec(oDr("tsk_remqta"))
                    dWorkres = NTSCDec(oDr("tsk_remwork"))
                    dCostores = NTSCDec(oDr("tsk_remcost"))
                End If
                ' The recalculation's addends are added to the base figures: stored basecost 800
                ' plus an addend of 120 gives dBasecost 920. The unit cost is taken without any
                ' addend.
                dBasecost = NTSCDec(oDr("tsk_basecost")) + dBaseCostoTasks
                dBasecostun = NTSCDec(oDr("tsk_basecostun"))
                dBasework = NTSCDec(oDr("tsk_basework")) + dBaseWorkTasks
                dBaseqta = NTSCDec(oDr("tsk_baseqta")) + dBaseQutaTasks
                strPrevGrup = NTSCStr(oDr("tsk_prevgrup"))
                ' The parent id comes from the work row. AggTasksCompleteDao, which received
                ' lTaskUidpadre as its nErrcode, leaves it as it was.
                lTaskUidpadre = NTSCInt(oDr("tsk_uidpadre"))
                oDr = Nothing
            Else
                ' No row for this instance after the recalculation makes the function fail.
                LegTasksCompleteDao = False
                Exit Function
            End If
            oDt.Clear()

            ' Group flag F: the figures are recomputed from the parent task lTaskUidpadre,
            ' overriding those just read.
            If strPrevGrup = "F" Then

                ' The parent is read from TASKS, not from the work copy, so its baseline is the
                ' stored one.
                strSql = " SELECT tsk_gestcost, tsk_basecost, tsk_baseqta, tsk_basework from TASKS " & _
                            " WHERE codditt = " & CStrSQL(strDitta) & " And tsk_commeca= " & lCommeca & _
                                     " and tsk_taskid=" & lTaskUidpadre & " "
                oDt = oCldBase.OpenRecordset(strSql, CLE__APP.DBTIPO.DBAZI, Nothing)
                If oDt.Rows.Count = 0 Then
                    oDt.Clear()
                    LegTasksCompleteDao = False
                    Exit Function
                End If
                dBaseCostoPadre = NTSCDec(oDt.Rows(0)("tsk_basecost"))
                dBaseQtaPadre = NTSCDec(oDt.Rows(0)("tsk_baseqta"))
                dBaseWorkPadre = NTSCDec(oDt.Rows(0)("tsk_basework"))
                strGestioneCostiPadre = NTSCStr(oDt.Rows(0)("tsk_gestcost"))
                oDt.Clear()

                ' Sums the signed executions (times pes_segno) booked on every child of the
                ' parent, found through tasks1 rows whose tsk_uidpadre is the parent. Execution
                ' lEsecidDaEscludere is excluded. The execution table name is spliced into the
                ' join as given.
                strSql = " SELECT sum(pes_costesec * pes_segno) as costesec" & _
                                   ", sum(pes_diffcost  * pes_segno) as diffcost" & _
                                   ", sum(pes_qtaesec * pes_segno) as qtaesec" & _
                                   ", sum(pes_diffqta * pes_segno) as diffqta" & _
                                   ", sum(pes_workesec * pes_segno) as workesec" & _
                                   ", sum(pes_diffwork * pes_segno) as diffwork " & _
                                " FROM tasks INNER JOIN (tasks AS tasks1 INNER JOIN " & strNometabProesec & _
                                " ON (tasks1.codditt = " & strNometabProesec & ".codditt)" & _
                                " AND (tasks1.tsk_taskid = " & strNometabProesec & ".pes_taskid)" & _
                                " AND (tasks1.tsk_commeca = " & strNometabProesec & ".pes_commeca)) " & _
                                " ON (tasks.codditt = tasks1.codditt)" & _
                                " And (tasks.tsk_taskid = tasks1.tsk_uidpadre)" & _
                                " AND (tasks.tsk_commeca = tasks1.tsk_commeca) " & _
                                " WHERE pes_esecid <> " & lEsecidDaEscludere & " And tasks.codditt = " & CStrSQL(strDitta) & _
                                     " and tasks.tsk_commeca=" & lCommeca & _
                                      " and tasks.tsk_taskid=" & lTaskUidpadre & " "

                ' Order executions (pes_tipork 'O') are counted only with bDaordini, and every
                ' other kind only without it, so the two sets never overlap.
                If bDaordini Then strSql += " and pes_tipork = 'O' "
                If Not bDaordini Then strSql += " and ( not ( pes_tipork = 'O' ) ) "

                ' An instance id of 0 drops the instance filter and sums executions of every
                ' instance.
                If lIITtproesec <> 0 Then strSql += " and " & strNometabProesec & ".instid = " & lIITtproesec
                oDt = oCldBase.OpenRecordset(strSql, CLE__APP.DBTIPO.DBAZI, Nothing)
                ' An aggregate without GROUP BY returns one row even when nothing matches, so no
                ' matching executions show up as NULL sums rather than as an empty result.
                If oDt.Rows.Count = 0 Then
                    oDt.Clear()
                    LegTasksCompleteDao = False
                    Exit Function
                End If
                ' The residual is the parent baseline minus the executed amount plus the
                ' differences. For example, parent basecost 1000, executions 400 and differences
                ' 50 give dCostores 650 and dBasecost 1000. Only COSTESEC being NULL chooses the
                ' reset branch.
                If Not oDt.Rows(0).Item("COSTESEC").Equals(DBNull.Value) Then
                    dCostores = dBaseCostoPadre - NTSCDec(oDt.Rows(0)("COSTESEC")) + NTSCDec(oDt.Rows(0).Item("DIFFCOST"))

                    dBasecost = dBaseCostoPadre
                    ' Cost always follows the parent here; work follows it only for parent mode 4
                    ' or 5, and quantity only for 3 or 5.
                    If strGestioneCostiPadre = "4" Or strGestioneCostiPadre = "5" Then
                        dBasework = dBaseWorkPadre
                        dWorkres = dBaseWorkPadre - NTSCDec(oDt.Rows(0).Item("WORKESEC")) + NTSCDec(oDt.Rows(0).Item("DIFFWORK"))
                    End If

                    If strGestioneCostiPadre = "3" Or strGestioneCostiPadre = "5" Then
                        dQtares = dBaseQtaPadre - NTSCDec(oDt.Rows(0)("QTAESEC")) + NTSCDec(oDt.Rows(0).Item("DIFFQTA"))
                        dBaseqta = dBaseQtaPadre
                    End If
                Else 'ESEC=0 = AZZERA TASK PADRE
                    ' With no executions the residuals equal the parent's baseline, under the same
                    ' mode rules as above.
                    dCostores = dBaseCostoPadre
                    dBasecost = dBaseCostoPadre
                    If strGestioneCostiPadre = "4" Or strGestioneCostiPadre = "5" Then
                        dBasework = dBaseWorkPadre
                        dWorkres = dBaseWorkPadre
                    End If
                    If strGestioneCostiPadre = "3" Or strGestioneCostiPadre = "5" Then
                        dQtares = dBaseQtaPadre
                        dBaseqta = dBaseQtaPadre
                    End If
                End If

                oDt.Clear()


                ' A second pass sums only the differences of executions of kind R or S, with the
                ' same parent, exclusion and instance filters.
                strSql = " SELECT sum(pes_diffcost * pes_segno) as diffcost" & _
                                   ", sum(pes_diffqta * pes_segno) as diffqta" & _
                                   ",  sum(pes_diffwork * pes_segno) as diffwork " & _
                                " FROM tasks INNER JOIN (tasks AS tasks1 INNER JOIN " & strNometabProesec & _
                                " ON (tasks1.codditt = " & strNometabProesec & ".codditt)" & _
                                " AND (tasks1.tsk_taskid = " & strNometabProesec & ".pes_taskid)" & _
                                " AND (tasks1.tsk_commeca = " & strNometabProesec & ".pes_commeca)) " & _
                                " ON (tasks.codditt = tasks1.codditt)" & _
                                " AND (tasks.tsk_taskid = tasks1.tsk_uidpadre)" & _
                                " AND (tasks.tsk_commeca = tasks1.tsk_commeca) " & _
                                " WHERE pes_esecid <> " & lEsecidDaEscludere & " and tasks.codditt = " & CStrSQL(strDitta) & _
                                     " and tasks.tsk_commeca=" & lCommeca & _
                                     " and tasks.tsk_taskid=" & lTaskUidpadre & _
                                      " and ( pes_tipork = 'R' or pes_tipork = 'S') "

                If lIITtproesec <> 0 Then strSql += " and " & strNometabProesec & ".instid = " & lIITtproesec
                oDt = oCldBase.OpenRecordset(strSql, CLE__APP.DBTIPO.DBAZI, Nothing)
                If oDt.Rows.Count = 0 Then
                    oDt.Clear()
                    LegTasksCompleteDao = False
                    Exit Function
                End If
                ' Differences are added to all three baselines, so dBasecost 1000 plus 30 gives
                ' 1030. They are added to the residuals only with bDaordini.
                If Not oDt.Rows(0).Item("DIFFCOST").Equals(DBNull.Value) Then
                    dDiffCosto = NTSCDec(oDt.Rows(0).Item("DIFFCOST"))
                    dDiffWork = NTSCDec(oDt.Rows(0).Item("DIFFWORK"))
                    dDiffQuta = NTSCDec(oDt.Rows(0).Item("DIFFQTA"))
                    dBaseqta = dBaseqta + dDiffQuta
                    dBasework = dBasework + dDiffWork
                    dBasecost = dBasecost + dDiffCosto
                    If bDaordini Then
                        dQtares = dQtares + dDiffQuta
                        dWorkres = dWorkres + dDiffWork
                        dCostores = dCostores + dDiffCosto
                    End If
                End If
                oDt.Clear()
            End If

            ' The task's own mode, read from the copy, zeroes the figures it does not track. Mode
            ' 5 and any unlisted code keep everything, and dBasecostun is never zeroed. This runs
            ' after the F-group step, so the parent-derived figures are masked by the child's mode
            ' too.
            Select Case strGestcost
                Case "1" ' quantita e costi non gestiti
                    dQtares = 0
                    dBaseqta = 0
                    dWorkres = 0
                    dBasework = 0
                    dCostores = 0
                    dBasecost = 0
                Case "2" ' quantita e ore non gestite
                    dQtares = 0
                    dBaseqta = 0
                    dWorkres = 0
                    dBasework = 0
                Case "3" 'ore non gestite
                    dWorkres = 0
                    dBasework = 0
                Case "4" 'qta non gestita
                    dQtares = 0
                    dBaseqta = 0
                Case "5" ' tutte gestite
            End Select

            LegTasksCompleteDao = True

        Catch ex As Exception
            ' GestError receives the last SQL text assembled, so the rethrown error carries the
            ' statement prepared before the failure.
            Throw New NTSException(GestError(ex, Me, strSql, oApp.InfoError, "", False))
        Finally
            ' Runs on every exit, including the early False returns, on whichever table oDt last
            ' referred to.
            oDt.Clear()
        End Try

    End Function

End Class
