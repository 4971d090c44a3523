' Looks up tasks of a job and checks the sibling tasks of a task. All SQL is built as text and run
' through oCldBase against the DBAZI database. Company codes go through CStrSQL, and numeric codes
' are concatenated directly. ControllaSalconFratelliDao finds a task's parent through tsk_uidpadre
' and selects the parent's other children. It copies each child into a work table, asks
' AggTasksCompleteDao to recompute it, then reads back its flags. Every method wraps failures in
' NTSException built by GestError with the SQL that was being run.
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP

Partial Public Class CLDLBBASE
    Inherits MarshalByRefObject

#Region " Dichiarazioni "

#End Region

#Region " Metodi "

    ''' <summary>
    ''' Returns True when the task row is found or the lookup is skipped, and False only when the
    ''' query finds no row. strTipoTask, strGestcost, strPrevGrup and strSummary are written only
    ''' when a row is found, so on every other return they keep whatever the caller passed in.
    ''' </summary>
    Public Overridable Function LegTaskGr( _
                              ByVal strDitta As String, _
                              ByVal strCommecain As String, _
                              ByVal strTaskidin As String, _
                              ByVal strNometabin As String, _
                              ByVal lInstidin As Integer, _
                              ByVal nObbl As Boolean, _
                              ByRef strValueout As String, _
                              ByRef strDaraveout As String, _
                              ByRef strTipoTask As String, _
                              ByRef strGestcost As String, _
                              ByRef strPrevGrup As String, _
                              ByRef strSummary As String, _
                              ByRef dbConn As DbConnection) As Boolean

        Dim strSQL As String = ""
        Dim dtsObj As New DataTable

        Try

            ' When the lookup is not mandatory, a code of "0" for either the job or the task means
            ' there is nothing to read, so the outputs are blanked and the call succeeds.
            If (strTaskidin = "0" Or strCommecain = "0") And nObbl = False Then
                strValueout = ""
                strDaraveout = ""
                Return True
            End If
            ' Same rule for empty codes. These two checks come before the Val test so that
            ' optional blank or zero codes give an empty description rather than the placeholder.
            If (strTaskidin = "" Or strCommecain = "") And nObbl = False Then
                strValueout = ""
                strDaraveout = ""
                Return True
            End If
            ' Reached when the lookup is mandatory or a code is not literally "0" or "". Val reads
            ' only a leading number, so "abc" or "0" with nObbl True gives 0 here. The result is
            ' the "******" placeholder with True, and no query is run.
            If Val(strCommecain) = 0 Or Val(strTaskidin) = 0 Then
                strValueout = "******"
                strDaraveout = ""
                Return True
            End If
            ' Rewrites both codes with their Val value so only the numeric part reaches the SQL
            ' text; for example "12x" becomes "12".
            strTaskidin = Val(strTaskidin)
            strCommecain = Val(strCommecain)

            ' The table name comes from the caller, so the same lookup can read any table that has
            ' these columns.
            strSQL = _
                " SELECT tsk_descr, tsk_darave, tsk_tipotask, tsk_gestcost, tsk_prevgrup, tsk_summary FROM " & strNometabin & _
                " WHERE codditt = " & CStrSQL(strDitta) & _
                " AND tsk_commeca = " & strCommecain & _
                " AND tsk_taskid = " & strTaskidin & " "
            ' A zero instance id adds no instid filter, so a row of any instance can match.
            If lInstidin <> 0 Then strSQL &= " and instid = " & lInstidin & " "

            ' Runs on the caller's connection, so the read can take part in the caller's work on
            ' that connection.
            dtsObj = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            ' A missing row is the only case that returns False.
            If dtsObj.Rows.Count = 0 Then
                strValueout = ""
                strDaraveout = ""
                Return False
            End If

            ' Only the first row is read if several match, for example when no instance filter was
            ' applied.
            strValueout = NTSCStr(dtsObj.Rows(0).Item("tsk_descr"))
            strDaraveout = NTSCStr(dtsObj.Rows(0).Item("tsk_darave"))
            strTipoTask = NTSCStr(dtsObj.Rows(0).Item("tsk_tipotask"))
            strGestcost = NTSCStr(dtsObj.Rows(0).Item("tsk_gestcost"))
            strPrevGrup = NTSCStr(dtsObj.Rows(0).Item("tsk_prevgrup"))
            strSummary = NTSCStr(dtsObj.Rows(0).Item("tsk_summary"))

            Return True

        Catch ex As Exception

            ' The SQL text is passed to GestError so the wrapped exception carries the failing
            ' statement.
            Throw New NTSException( _
                GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))

        Finally
            ' Runs on every exit, including the early Return paths inside Try.
            dtsObj.Clear()
        End Try

    End Function

    'restituisce la gestione costi del padre di un task
    Public Overridable Function LegGestCostPadreDao( _
                               ByVal strDitta As String, _
                               ByVal lCommeca As Integer, _
                               ByVal lTaskid As Integer) As String


        ' Returns the parent task's cost-management code, or "2" when the task is not found, has
        ' no parent, or the parent row is missing.
        Dim strSQL As String = ""
        Dim dtsObj As New DataTable
        Dim lTaskidPadre As Integer = 0
        Dim strGestCost As String = "2"

        Try
            ' tsk_uidpadre is used below as the parent's tsk_taskid within the same company and
            ' job.
            strSQL = "SELECT tsk_uidpadre from TASKS where codditt = " & CStrSQL(strDitta) & " And tsk_commeca = " & lCommeca & " and tsk_taskid = " & lTaskid
            ' No connection is passed here, unlike LegTaskGr.
            dtsObj = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            If dtsObj.Rows.Count > 0 Then
                lTaskidPadre = CLN__STD.NTSCInt(dtsObj.Rows(0).Item("tsk_uidpadre"))
            End If
            dtsObj.Clear()

            ' A zero parent id marks a top-level task, so the default "2" is kept. Example: task
            ' 15 with tsk_uidpadre 4 returns tsk_gestcost of task 4 in the same company and job.
            If lTaskidPadre <> 0 Then
                strSQL = "SELECT tsk_gestcost from TASKS WHERE codditt = " & CStrSQL(strDitta) & " And tsk_commeca=" & lCommeca & " and tsk_taskid=" & lTaskidPadre
                dtsObj = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
                If dtsObj.Rows.Count > 0 Then
                    strGestCost = NTSCStr(dtsObj.Rows(0).Item("tsk_gestcost"))
                End If
            End If

        Catch ex As Exception

            Throw New NTSException( _
                GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))

        Finally
            dtsObj.Clear()
        End Try

        ' Returned after Finally has run, so the table is already cleared.
        Return strGestCost

    End Function

    ''' <summary>
    ''' Existence test for a task in TASKS; True only when at least one row matches company, job and
    ''' task id.
    ''' </summary>
    Public Overridable Function LegTaskRk(ByVal strDitta As String, ByVal lCommeca As Integer, ByVal lTaskID As Integer) As Boolean

        Dim strSQL As String = ""
        Dim dtsObj As New DataTable

        Try

            ' Zero ids are rejected without querying the database.
            If lCommeca = 0 Or lTaskID = 0 Then
                Return False
            End If

            strSQL = _
            "SELECT tsk_taskid FROM TASKS WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " and tsk_commeca = " & lCommeca & " and tsk_taskid = " & lTaskID
            dtsObj = Me.oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            If dtsObj.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception

            Throw New NTSException( _
                GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))

        Finally
            dtsObj.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the task has no siblings, or when every sibling's work-table row is marked
    ''' "Q" or "S". Otherwise it returns False and strMess lists the unmarked siblings or an error
    ''' text. bDaordini chooses which flag is checked: tsk_ordflevas when True, tsk_flevas when
    ''' False.
    ''' </summary>
    Public Overridable Function ControllaSalconFratelliDao(ByVal strDitta As String, _
                                                           ByVal strNomtabttpr As String, _
                                                           ByVal lIIttproesebappo As Integer, _
                                                           ByVal strNomtabtttasks As String, _
                                                           ByVal lIItttasks As Integer, _
                                                           ByVal lCommeca As Integer, _
                                                           ByVal lTaskid As Integer, _
                                                           ByVal bDaordini As Boolean, _
                                                           ByRef strMess As String, _
                                                           ByRef dbConn As DbConnection) As Boolean

        Dim strSQL As String = ""
        Dim dtsObj As New DataTable
        Dim dtsTasksTTTasks As New DataTable
        ' Stays 0 if the task row is not found. The sibling query then selects the job's other
        ' tasks with tsk_uidpadre 0.
        Dim lTaskidPadre As Integer = 0
        Dim rowFratello As DataRow
        Dim dRettQta As Decimal, dRettWork As Decimal, dRettCost As Decimal
        Dim lRighetttasks As Integer
        Dim nErrcode As Integer
        Dim strFlevasTask As String = ""

        Try
            strMess = ""
            strSQL = "SELECT tsk_uidpadre FROM tasks WHERE codditt = " & CStrSQL(strDitta) & _
                    " And tsk_commeca = " & lCommeca & _
                    " and tsk_taskid = " & lTaskid
            dtsObj = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
            If dtsObj.Rows.Count > 0 Then
                lTaskidPadre = NTSCInt(dtsObj.Rows(0).Item("tsk_uidpadre"))
            End If
            dtsObj.Clear()

            ' Siblings share the parent and exclude the task itself. Ascending order fixes the
            ' order of ids in the message.
            strSQL = "SELECT tsk_taskid FROM tasks WHERE codditt = " & CStrSQL(strDitta) & _
                    " And tsk_commeca = " & lCommeca & _
                    " and tsk_uidpadre = " & lTaskidPadre & _
                    " and tsk_taskid <> " & lTaskid & _
                    " ORDER BY tsk_taskid"
            dtsObj = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
            ' With no sibling, the result is True with an empty message. Finally still clears the
            ' tables.
            If dtsObj.Rows.Count = 0 Then
                'non ci sono fratelli
                ControllaSalconFratelliDao = True
                Exit Function
            Else
                For Each rowFratello In dtsObj.Rows
                    ' The three totals are reset for each sibling because AggTasksCompleteDao
                    ' receives them ByRef and they are not read afterward here.
                    dRettQta = 0 : dRettWork = 0 : dRettCost = 0
                    ' INSERT ... SELECT copies one sibling from TASKS into TTTASKS under instance
                    ' lIItttasks. The SELECT list is positional, so adding a column means adding
                    ' it at the same place in both lists.
                    strSQL = "INSERT INTO TTTASKS (" & _
                    " codditt, instid , tsk_commeca, tsk_taskid, " & _
                    " tsk_codcapi,  tsk_descapi,  tsk_codtarg,  tsk_destarg, " & _
                    " tsk_codctap,  tsk_desctap,  tsk_codctas,  tsk_descr, " & _
                    " tsk_posiz,   tsk_livello ,  tsk_uidpadre,  tsk_summary, " & _
                    " tsk_prevgrup,  tsk_progdate,  tsk_startdate,  tsk_finishdate, " & _
                    " tsk_actstart,  tsk_actfinish,  tsk_basestart,  tsk_basefinish, " & _
                    " tsk_ultagg,   tsk_datins,  tsk_opnomeo,  tsk_opnome, " & _
                    " tsk_deadline,  tsk_basecostun,  tsk_baseprzun,  tsk_baseprz, " & _
                    " tsk_work,  tsk_actwork,  tsk_basework,  tsk_remwork, " & _
                    " tsk_qta,  tsk_actqta,   tsk_baseqta,  tsk_remqta, " & _
                    " tsk_flevas,  tsk_cost,  tsk_actcost,  tsk_basecost, " & _
                    " tsk_remcost,  tsk_pctworkcomp,  tsk_prevnum,  tsk_prevrev,  tsk_varid, "

                    strSQL = strSQL & _
                    " tsk_progprev,  tsk_codforn,  tsk_codinca, " & _
                    " tsk_coddestin,  tsk_success,  tsk_relsucc, " & _
                    " tsk_codttas,  tsk_codart,  tsk_codlavo, " & _
                    " tsk_contoca,  tsk_codcent,  tsk_codcena,  tsk_darave, " & _
                    " tsk_codcfam,    tsk_escompca, " & _
                    " tsk_ump,  tsk_umwork,  tsk_datini,  tsk_datfin, " & _
                    " tsk_data1,  tsk_data2,  tsk_data3,  tsk_data4, " & _
                    " tsk_data5,  tsk_stato,  tsk_note1,  tsk_note2, " & _
                    " tsk_offcost,   tsk_ordcost,  tsk_offflevas, " & _
                    " tsk_ordflevas,  tsk_offremcost,  tsk_ordremcost, " & _
                    " tsk_tipotask,  tsk_gestcost,  tsk_sulcant, " & _
                    " tsk_rdaem,  tsk_genrda,  tsk_ricprev, " & _
                    " tsk_percpz,  tsk_percpr,   tsk_impbase, " & _
                    " tsk_rilasciato,  tsk_codrumod,  " & _
                    "  tsk_codvcl,  tsk_perqta, " & _
                    "  tsk_posiz0,   tsk_uid0, " & _
                    " tsk_posiz1,  tsk_uid1, " & _
                    " tsk_posiz2,  tsk_uid2, " & _
                    " tsk_posiz3,  tsk_uid3," & _
                    " tsk_nlayout," & _
                    " tsk_diffwork," & _
                    " tsk_diffqta," & _
                    " tsk_diffcost," & _
                    " tsk_ordcostprg," & _
                    " tsk_orddiffcost," & _
                    " tsk_offcostprg," & _
                    " tsk_offdiffcost," & _
                    " tsk_totcost," & _
                    " tsk_totdiffcost, " & _
                    " tsk_ordqta," & _
                    " tsk_ordqtaprg," & _
                    " tsk_orddiffqta," & _
                    " tsk_ordremqta," & _
                    " tsk_ordwork," & _
                    " tsk_ordworkprg," & _
                    " tsk_orddiffwork," & _
                    " tsk_ordremwork," & _
                    " tsk_totqta," & _
                    " tsk_totdiffqta," & _
                    " tsk_totwork," & _
                    " tsk_totdiffwork," & _
                    " tsk_offqta," & _
                    " tsk_offqtaprg," & _
                    " tsk_offdiffqta," & _
                    " tsk_offremqta," & _
                    " tsk_offwork," & _
                    " tsk_offworkprg," & _
                    " tsk_offdiffwork," & _
                    " tsk_offremwork," & _
                    " tsk_ricdur," & _
                    " tsk_dur," & _
                    " tsk_actdur," & _
                    " tsk_remdur," & _
                    " tsk_basedur," & _
                    " tsk_diffdur," & _
                    " tsk_nfigli," & _
                    " tsk_pctordcomp," & _
                    " tsk_totactcost," & _
                    " tsk_totremcost" & _
                    " )  "

                    ' Seeds progress from the baseline. For example, tsk_work, tsk_basework and
                    ' tsk_remwork take tsk_basework while tsk_actwork is 0. Quantity and cost
                    ' follow the same pattern, tsk_flevas is 'C' and tsk_pctworkcomp is 0.
                    strSQL = strSQL & _
                    "  SELECT codditt, " & lIItttasks & " , tsk_commeca, " & _
                    " tsk_taskid, " & _
                    " tsk_codcapi,  tsk_descapi,  tsk_codtarg,  tsk_destarg, " & _
                    " tsk_codctap,  tsk_desctap,  tsk_codctas,  tsk_descr, " & _
                    " tsk_posiz,   tsk_livello ,  tsk_uidpadre,  tsk_summary, " & _
                    " tsk_prevgrup,  tsk_progdate,  tsk_startdate,  tsk_finishdate, " & _
                    " tsk_actstart,  tsk_actfinish,  tsk_basestart,  tsk_basefinish, " & _
                    " tsk_ultagg,   tsk_datins,  tsk_opnomeo,  tsk_opnome, " & _
                    " tsk_deadline,  tsk_basecostun,  tsk_baseprzun,  tsk_baseprz, " & _
                    " tsk_basework,  0,  tsk_basework,  tsk_basework, " & _
                    " tsk_baseqta,  0,   tsk_baseqta,  tsk_baseqta, " & _
                    " 'C',  tsk_basecost,  0,  tsk_basecost, " & _
                    " tsk_basecost,  0,  tsk_prevnum,  tsk_prevrev,  tsk_varid, "

                    ' Offered and ordered costs start at 0, their flags at 'C' and their remaining
                    ' costs at tsk_basecost. The diff columns are 0, the progressive and remaining
                    ' columns take the base values, and tsk_totremcost takes tsk_basecost. The NOT
                    ' EXISTS clause skips the insert when this sibling is already in the instance,
                    ' so a repeated call keeps the existing row.
                    strSQL = strSQL & _
                    "  tsk_progprev,  tsk_codforn,  tsk_codinca, " & _
                    " tsk_coddestin,  tsk_success,  tsk_relsucc, " & _
                    " tsk_codttas,  tsk_codart,  tsk_codlavo, " & _
                    " tsk_contoca,  tsk_codcent,  tsk_codcena,  tsk_darave, " & _
                    " tsk_codcfam,    tsk_escompca, " & _
                    " tsk_ump,  tsk_umwork,  tsk_datini,  tsk_datfin, " & _
                    " tsk_data1,  tsk_data2,  tsk_data3,  tsk_data4, " & _
                    " tsk_data5,  tsk_stato,  tsk_note1,  tsk_note2, " & _
                    " 0,   0,  'C',  'C',  tsk_basecost,  tsk_basecost,  tsk_tipotask,  tsk_gestcost, " & _
                    " tsk_sulcant, " & _
                    " tsk_rdaem,  tsk_genrda,  tsk_ricprev, " & _
                    " tsk_percpz,  tsk_percpr,   tsk_impbase, " & _
                    " tsk_rilasciato,  tsk_codrumod,  " & _
                    "  tsk_codvcl,  tsk_perqta, " & _
                    "  tsk_posiz0,   tsk_uid0, " & _
                    " tsk_posiz1,  tsk_uid1, " & _
                    " tsk_posiz2,  tsk_uid2, " & _
                    " tsk_posiz3,  tsk_uid3," & _
                    " tsk_nlayout," & _
                    " 0," & _
                    " 0," & _
                    " 0," & _
                    " tsk_basecost," & _
                    " 0," & _
                    " tsk_basecost," & _
                    " 0," & _
                    " tsk_basecost," & _
                    " 0,  " & _
                    " 0," & _
                    " tsk_baseqta," & _
                    " 0," & _
                    " tsk_baseqta," & _
                    " 0," & _
                    " tsk_basework," & _
                    " 0," & _
                    " tsk_basework," & _
                    " tsk_baseqta," & _
                    " 0," & _
                    " tsk_basework," & _
                    " 0," & _
                    " 0," & _
                    " tsk_baseqta," & _
                    " 0," & _
                    " tsk_baseqta," & _
                    " 0," & _
                    " tsk_basework," & _
                    " 0," & _
                    " tsk_basework," & _
                    " tsk_ricdur," & _
                    " tsk_dur," & _
                    " tsk_actdur," & _
                    " tsk_remdur," & _
                    " tsk_basedur," & _
                    " tsk_diffdur," & _
                    " tsk_nfigli," & _
                    " 0," & _
                    " 0," & _
                    " tsk_basecost " & _
                    " FROM TASKS  WHERE " & _
                    "tasks.codditt = " & CStrSQL(strDitta) & _
                    " and tsk_commeca = " & lCommeca & _
                    " and tsk_taskid =" & rowFratello("tsk_taskid").ToString() & _
                    " AND NOT EXISTS (SELECT codditt, tsk_commeca, tsk_taskid" & _
                    " FROM tttasks " & _
                    " WHERE instid = " & lIItttasks & _
                    " And tttasks.codditt = " & CStrSQL(strDitta) & _
                    " And tsk_commeca = " & lCommeca & _
                    " And tsk_taskid = " & rowFratello("tsk_taskid").ToString() & _
                    " And tttasks.codditt = tasks.codditt " & _
                    " And tttasks.tsk_commeca = tasks.tsk_commeca " & _
                    " And tttasks.tsk_taskid = tasks.tsk_taskid)"

                    ' Execute's row count is 1 for a new copy and 0 when the row already existed.
                    ' Both are accepted.
                    lRighetttasks = oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

                    If lRighetttasks = 1 Or lRighetttasks = 0 Then
                        'funziona inserimento in tttasks
                    Else
                        ' Replaces any sibling list collected so far, and Exit For leaves the
                        ' remaining siblings unchecked. The nonempty text makes the result False.
                        strFlevasTask = "errore in inserimento riga di task in tttasks..."
                        Exit For
                    End If
                    'a seconda della provenienza va calcolato solo il 
                    'consuntivo o solo l'ordinato former ON_PE_FASI
                    'false nella routine significa ordinato
                    If AggTasksCompleteDao(strDitta, _
                                           strNomtabttpr, _
                                           lIIttproesebappo, _
                                           strNomtabtttasks, _
                                           lIItttasks, _
                                           lCommeca, _
                                           NTSCInt(rowFratello("tsk_taskid")), _
                                           0, _
                                           True, _
                                           False, _
                                           False, _
                                           IntSetDate("31/12/2099"), _
                                           dbConn, _
                                           nErrcode, _
                                           dRettQta, _
                                           dRettWork, _
                                           dRettCost) = False Then

                        ' A False from the recomputation is handled the same way: it overwrites
                        ' the message and stops the loop.
                        strFlevasTask = "Errore in AggTaskCompleteDao"
                        Exit For
                    End If

                    ' Reads the flags from the table named by the caller after AggTasksCompleteDao
                    ' has updated the sibling's row.
                    strSQL = " SELECT tsk_flevas, tsk_ordflevas FROM " & _
                        strNomtabtttasks & _
                        " WHERE codditt = " & CStrSQL(strDitta) & _
                        " and instid= " & lIItttasks & _
                        " and tsk_commeca = " & lCommeca & _
                        " and tsk_taskid = " & rowFratello("tsk_taskid").ToString()

                    dtsTasksTTTasks = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

                    If dtsTasksTTTasks.Rows.Count > 0 Then

                        ' Any value other than "Q" or "S" appends the sibling id, including the
                        ' 'C' seeded at insert if it was left unchanged. Example: unmarked
                        ' siblings 12 and 14 give " task n. 12 task n. 14".
                        If bDaordini = True And (NTSCStr(dtsTasksTTTasks.Rows(0).Item("tsk_ordflevas")) <> "Q" And NTSCStr(dtsTasksTTTasks.Rows(0).Item("tsk_ordflevas")) <> "S") Then
                            strFlevasTask = strFlevasTask & " task n. " & rowFratello("tsk_taskid").ToString()
                        End If
                        If bDaordini = False And (NTSCStr(dtsTasksTTTasks.Rows(0).Item("tsk_flevas")) <> "Q" And NTSCStr(dtsTasksTTTasks.Rows(0).Item("tsk_flevas")) <> "S") Then
                            strFlevasTask = strFlevasTask & " task n. " & rowFratello("tsk_taskid").ToString()
                        End If
                    End If
                    ' Emptied before the next sibling so a previous sibling's row is not read.
                    dtsTasksTTTasks.Clear()
                Next
                dtsObj.Clear()


            End If

            ' Any collected text, whether an error or a list of siblings, makes the result False
            ' and is returned in strMess.
            If strFlevasTask <> "" Then
                ControllaSalconFratelliDao = False
                strMess = strFlevasTask
            Else
                ControllaSalconFratelliDao = True
                strMess = ""
            End If

        Catch ex As Exception

            Throw New NTSException( _
                GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))

        Finally
            ' Both tables are emptied on every exit, including the early return when there are no
            ' siblings and the rethrow path.
            dtsObj.Clear()
            dtsTasksTTTasks.Clear()
        End Try

    End Function

#End Region

End Class
