' Recomputes tsk_flevas and tsk_ordflevas for a task and the two levels of tasks beneath it,
' working bottom-up from the grandchildren. The overload without a connection forwards to the one
' taking a DbConnection. That overload walks the tree with three nested queries that share one
' parent-link filter and one join to the preventive table. At each level the children's values are
' folded into S, Q and C flags, the result is written as S or C, tasks written as S are marked
' released, and the outcome is passed up to the level above.
Imports SytaVan.CLN__STD

Partial Public Class CLDLBBASE
  Inherits MarshalByRefObject

  '*********************************************************************************************
  'Inizializza l'evasione flevas e ordflevas a partire dalle task figlie
  'Parametri: lIdTaskPadre, id della task dove lanciare l'aggiornamento
  '           strFlevas, valore evasione flevas 'Q' o 'S'
  '           strOrdFlevas, valore evasione ordflevas 'Q' o 'S'
  '           lInstidTTTasks0, istanza in TTTASKS, 0 per usare la tabella tasks
  '           lComm, commessa
  '           lInstidTTprevent, istanza in TTPREVENT, 0 per usare la tabella PREVENT
  '           strDitta, ditta
  '**********************************************************************************************************

  Public Overridable Function AggiornaEvasioniCapitolo(ByVal lIdTaskPadre As Integer, ByVal strFlevas As String, ByVal strOrdFlevas As String, ByVal lInstidTTTasks0 As Integer, ByVal lComm As Integer, ByVal lInstidTTprevent As Integer, ByVal bVisualizzaMessaggi As Boolean, ByVal strDitta As String) As Boolean
    Try
      ' Forwards every argument unchanged with no connection and returns the other overload's True
      ' or False.
      Return AggiornaEvasioniCapitolo(lIdTaskPadre:=lIdTaskPadre, strFlevas:=strFlevas, strOrdFlevas:=strOrdFlevas, lInstidTTTasks0:=lInstidTTTasks0, lComm:=lComm, lInstidTTprevent:=lInstidTTprevent, bVisualizzaMessaggi:=bVisualizzaMessaggi, strDitta:=strDitta, dbConn:=Nothing)
    Catch Err As Exception
      ' If the forwarded call throws, the error is reported and the function returns its default
      ' False.
      GestError(Err, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
    End Try
  End Function

  ''' <summary>
  ''' Returns True once all levels are processed, including when the task has no children and
  ''' nothing is written. It returns False after any exception, because the result is set only at
  ''' the very end. dbConn is handed to every query and update, so all statements share the caller's
  ''' connection when one is given.
  ''' </summary>
  Public Overridable Function AggiornaEvasioniCapitolo(ByVal lIdTaskPadre As Integer, ByVal strFlevas As String, ByVal strOrdFlevas As String, ByVal lInstidTTTasks0 As Integer, ByVal lComm As Integer, ByVal lInstidTTprevent As Integer, ByVal bVisualizzaMessaggi As Boolean, ByVal strDitta As String, ByRef dbConn As System.Data.Common.DbConnection) As Boolean
    Dim strSQLUpd As String = ""
    Dim rstTaskPadri As DataSet = Nothing
    Dim rstTaskFigli As DataSet = Nothing
    Dim rstTaskFigliDiTaskFig As DataSet = Nothing
    Dim bFlevasPadreS As Boolean = False
    Dim bFlevasFiglioS As Boolean = False
    Dim bFlevasS As Boolean = False
    Dim bFlevasPadreQ As Boolean = False
    Dim bFlevasFiglioQ As Boolean = False
    Dim bFlevasQ As Boolean = False
    Dim bFlevasPadreC As Boolean = False
    Dim bFlevasFiglioC As Boolean = False
    Dim bFlevasC As Boolean = False
    Dim bOrdFlevasPadreS As Boolean = False
    Dim bOrdFlevasFiglioS As Boolean = False
    Dim bOrdFlevasS As Boolean = False
    Dim bOrdFlevasPadreQ As Boolean = False
    Dim bOrdFlevasFiglioQ As Boolean = False
    Dim bOrdFlevasQ As Boolean = False
    Dim bOrdFlevasPadreC As Boolean = False
    Dim bOrdFlevasFiglioC As Boolean = False
    Dim bOrdFlevasC As Boolean = False
    Dim strSQLTask As String = ""
    ' Default tables. The lines below switch to tttasks/TTPREVENT when an instance id is non-zero,
    ' and the same instid filter is then appended to every query and update.
    Dim strTab As String = "tasks"
    Dim strPreve As String = "PREVENT"
    Dim l As Integer = 0
    Dim k As Integer = 0
    Dim i As Integer = 0

    Try
      If lInstidTTTasks0 <> 0 Then
        strTab = "tttasks"
      End If
      If lInstidTTprevent <> 0 Then
        strPreve = "TTPREVENT"
      End If

      ' First level: the direct children of lIdTaskPadre in the given company and job, joined to
      ' their preventive row on company, job, number, revision and variant. Tasks whose preventive
      ' has pre_stato '5' are left out at every level.
      strSQLTask = "SELECT tsk_taskid, tsk_flevas , tsk_ordflevas " &
                   "FROM " & strTab & " INNER JOIN " & strPreve & " ON " & strTab & ".codditt = " & strPreve &
                   ".codditt AND " & strTab & ".tsk_commeca = " & strPreve & ".pre_commeca AND " & strTab &
                   ".tsk_prevnum = " & strPreve & ".pre_prevnum AND " & strTab & ".tsk_prevrev = " & strPreve &
                   ".pre_prevrev AND " & strTab & ".tsk_varid = " & strPreve & ".pre_varid " &
                   "WHERE " & strTab & ".codditt = " & CStrSQL(strDitta) & " AND tsk_commeca = " & lComm &
                   " AND tsk_uidpadre = " & lIdTaskPadre & " AND pre_stato <> '5'" &
                   IIf(lInstidTTTasks0 <> 0, " AND tttasks.instid = " & lInstidTTTasks0, "").ToString &
                   IIf(lInstidTTprevent <> 0, " AND ttprevent.instid = " & lInstidTTprevent, "").ToString

      rstTaskPadri = oCldBase.OpenRecordset(strSQLTask, CLE__APP.DBTIPO.DBAZI, "TASKS", , dbConn)
      ' Seed flags from the caller's values. They stand only when the query finds no children, and
      ' in that case no UPDATE runs.
      bFlevasPadreS = IIf(strFlevas = "S", True, False)
      bFlevasPadreQ = IIf(strFlevas = "Q", True, False)
      bOrdFlevasPadreS = IIf(strOrdFlevas = "S", True, False)
      bOrdFlevasPadreQ = IIf(strOrdFlevas = "Q", True, False)
      If rstTaskPadri.Tables("TASKS").Rows.Count <> 0 Then
        ' Once children exist, the parent's result is built purely from them, so all six parent
        ' flags restart from False.
        bFlevasPadreS = False : bFlevasPadreQ = False : bFlevasPadreC = False : bOrdFlevasPadreS = False : bOrdFlevasPadreQ = False : bOrdFlevasPadreC = False

        For l = 0 To rstTaskPadri.Tables("TASKS").Rows.Count - 1
          strSQLTask = "SELECT tsk_taskid, tsk_flevas, tsk_ordflevas  " &
                       "FROM " & strTab & " INNER JOIN " & strPreve & " ON " & strTab & ".codditt = " & strPreve &
                       ".codditt AND " & strTab & ".tsk_commeca = " & strPreve & ".pre_commeca AND " & strTab &
                       ".tsk_prevnum = " & strPreve & ".pre_prevnum AND " & strTab & ".tsk_prevrev = " & strPreve &
                       ".pre_prevrev AND " & strTab & ".tsk_varid = " & strPreve & ".pre_varid " &
                       "WHERE " & strTab & ".codditt = " & CStrSQL(strDitta) & " AND tsk_commeca = " & lComm &
                       " AND tsk_uidpadre = " & NTSCInt(rstTaskPadri.Tables("TASKS").Rows(l)("tsk_taskid")) & " AND pre_stato <> '5'" &
                       IIf(lInstidTTTasks0 <> 0, " AND tttasks.instid = " & lInstidTTTasks0, "").ToString &
                       IIf(lInstidTTprevent <> 0, " AND ttprevent.instid = " & lInstidTTprevent, "").ToString
          ' Second level: the children of the current first-level task, filtered exactly like the
          ' query above.
          rstTaskFigli = oCldBase.OpenRecordset(strSQLTask, CLE__APP.DBTIPO.DBAZI, "TASKS", , dbConn)

          ' A first-level task with no children of its own contributes its stored values
          ' unchanged, Q included.
          bFlevasFiglioS = IIf(NTSCStr(rstTaskPadri.Tables("TASKS").Rows(l)("tsk_flevas")) = "S", True, False)
          bFlevasFiglioQ = IIf(NTSCStr(rstTaskPadri.Tables("TASKS").Rows(l)("tsk_flevas")) = "Q", True, False)
          bOrdFlevasFiglioS = IIf(NTSCStr(rstTaskPadri.Tables("TASKS").Rows(l)("tsk_ordflevas")) = "S", True, False)
          bOrdFlevasFiglioQ = IIf(NTSCStr(rstTaskPadri.Tables("TASKS").Rows(l)("tsk_ordflevas")) = "Q", True, False)
          ' Only a first-level task that has children is rewritten in this block.
          If rstTaskFigli.Tables("TASKS").Rows.Count <> 0 Then
            bFlevasFiglioS = False : bFlevasFiglioQ = False : bFlevasFiglioC = False : bOrdFlevasFiglioS = False : bOrdFlevasFiglioQ = False : bOrdFlevasFiglioC = False

            For k = 0 To rstTaskFigli.Tables("TASKS").Rows.Count - 1
              ' Third level: the children of the current second-level task. This is the deepest
              ' level read, so tasks further down are never consulted.
              strSQLTask = "SELECT tsk_flevas , tsk_ordflevas FROM " & strTab & " INNER JOIN " & strPreve & " ON " & strTab &
                           ".codditt = " & strPreve & ".codditt AND " & strTab & ".tsk_commeca = " & strPreve & ".pre_commeca AND " &
                           strTab & ".tsk_prevnum = " & strPreve & ".pre_prevnum AND " & strTab & ".tsk_prevrev = " & strPreve &
                           ".pre_prevrev AND " & strTab & ".tsk_varid = " & strPreve & ".pre_varid " &
                           "WHERE " & strTab & ".codditt = " & CStrSQL(strDitta) & " AND tsk_commeca = " & lComm &
                           " AND tsk_uidpadre = " & NTSCInt(rstTaskFigli.Tables("TASKS").Rows(k)("tsk_taskid")) &
                           " AND pre_stato <> '5'" &
                           IIf(lInstidTTTasks0 <> 0, " AND tttasks.instid = " & lInstidTTTasks0, "").ToString &
                           IIf(lInstidTTprevent <> 0, " AND ttprevent.instid = " & lInstidTTprevent, "").ToString

              rstTaskFigliDiTaskFig = oCldBase.OpenRecordset(strSQLTask, CLE__APP.DBTIPO.DBAZI, "TASKS", , dbConn)

              ' A childless second-level task reports its stored S or Q. Any other stored value
              ' leaves both flags False and counts as C when folded upward.
              bFlevasS = IIf(NTSCStr(rstTaskFigli.Tables("TASKS").Rows(k)("tsk_flevas")) = "S", True, False)
              bFlevasQ = IIf(NTSCStr(rstTaskFigli.Tables("TASKS").Rows(k)("tsk_flevas")) = "Q", True, False)
              bOrdFlevasS = IIf(NTSCStr(rstTaskFigli.Tables("TASKS").Rows(k)("tsk_ordflevas")) = "S", True, False)
              bOrdFlevasQ = IIf(NTSCStr(rstTaskFigli.Tables("TASKS").Rows(k)("tsk_ordflevas")) = "Q", True, False)

              ' Only a second-level task with children of its own is rewritten; a childless one
              ' keeps its stored values.
              If rstTaskFigliDiTaskFig.Tables("TASKS").Rows.Count <> 0 Then
                bFlevasS = False : bFlevasQ = False : bFlevasC = False : bOrdFlevasS = False : bOrdFlevasQ = False : bOrdFlevasC = False
                ' Folding rule per field: a C row clears S and Q and locks C, and once C is set,
                ' later S or Q rows are ignored. Example: grandchildren S, Q give S and Q both
                ' True; S, C gives only C; C, S also gives only C.
                For i = 0 To rstTaskFigliDiTaskFig.Tables("TASKS").Rows.Count - 1
                  With rstTaskFigliDiTaskFig.Tables("TASKS").Rows(i)
                    If NTSCStr(.Item("tsk_flevas")) = "C" Then
                      bFlevasS = False : bFlevasQ = False : bFlevasC = True
                    End If
                    If NTSCStr(.Item("tsk_flevas")) = "Q" Then
                      If Not bFlevasC Then
                        bFlevasQ = True
                      End If
                    End If
                    If (NTSCStr(.Item("tsk_flevas")) = "S") Then
                      If Not bFlevasC Then
                        bFlevasS = True
                      End If
                    End If

                    If NTSCStr(.Item("tsk_ordflevas")) = "C" Then
                      bOrdFlevasS = False : bOrdFlevasQ = False : bOrdFlevasC = True
                    End If
                    If NTSCStr(.Item("tsk_ordflevas")) = "Q" Then
                      If Not bOrdFlevasC Then
                        bOrdFlevasQ = True
                      End If
                    End If
                    If (NTSCStr(.Item("tsk_ordflevas")) = "S") Then
                      If Not bOrdFlevasC Then
                        bOrdFlevasS = True
                      End If
                    End If
                  End With
                Next i

                ' Q is dropped before writing, so the written value is S only when at least one
                ' child is S and none is C. Children that are all Q, for example Q, Q, are written
                ' as C. Because the flags are cleared here, this task passes upward as S or C,
                ' never Q.
                bOrdFlevasQ = False
                bFlevasQ = False

                strSQLUpd = "UPDATE " & strTab & " SET tsk_flevas = " & CStrSQL(IIf(bFlevasS = True, "S", "C")) &
                             ", tsk_ordflevas = " & CStrSQL(IIf(bOrdFlevasS = True, "S", "C")) &
                             " WHERE codditt = " & CStrSQL(strDitta) & " AND tsk_commeca = " & lComm &
                             " AND tsk_taskid = " & NTSCStr(rstTaskFigli.Tables("TASKS").Rows(k)("tsk_taskid")) &
                             IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "").ToString
                oCldBase.Execute(strSQLUpd, , dbConn)

                ' Must run after the update above, since it checks the tsk_flevas just written. It
                ' sets tsk_rilasciato only when that value is S; tsk_ordflevas plays no part.
                strSQLUpd = "UPDATE " & strTab & " SET tsk_rilasciato = 'S' WHERE codditt = " & CStrSQL(strDitta) & " AND tsk_commeca = " & lComm & " AND tsk_taskid = " & NTSCStr(rstTaskFigli.Tables("TASKS").Rows(k)("tsk_taskid")) & " AND tsk_flevas = 'S'" &
                             IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "").ToString

                oCldBase.Execute(strSQLUpd, , dbConn)
              End If
              ' Folds this second-level task into its first-level parent. S or Q is recorded
              ' unless a sibling already forced C, while any other outcome forces C and clears S
              ' and Q.
              If bFlevasS Then
                If Not bFlevasFiglioC Then
                  bFlevasFiglioS = True
                End If
              ElseIf bFlevasQ Then
                If Not bFlevasFiglioC Then
                  bFlevasFiglioQ = True
                End If
              Else
                ' Example: siblings reporting S, then C, then S leave only bFlevasFiglioC True, so
                ' the parent is written C.
                bFlevasFiglioS = False
                bFlevasFiglioQ = False
                bFlevasFiglioC = True
              End If

              ' Same fold for the order flag, kept independent of tsk_flevas.
              If bOrdFlevasS Then
                If Not bOrdFlevasFiglioC Then
                  bOrdFlevasFiglioS = True
                End If
              ElseIf bOrdFlevasQ Then
                If Not bOrdFlevasFiglioC Then
                  bOrdFlevasFiglioQ = True
                End If
              Else
                bOrdFlevasFiglioS = False
                bOrdFlevasFiglioQ = False
                bOrdFlevasFiglioC = True
              End If
            Next k

            ' As at the lower level, Q is discarded. S plus Q from a childless sibling writes S,
            ' while Q alone writes C.
            bOrdFlevasFiglioQ = False
            bFlevasFiglioQ = False

            ' Writes the first-level task from its children's fold before the next first-level
            ' task is read. The level above uses these in-memory flags, not a re-read of the row.
            strSQLUpd = "UPDATE " & strTab & " SET tsk_flevas = " & CStrSQL(IIf(bFlevasFiglioS = True, "S", "C")) &
                         ", tsk_ordflevas = " & CStrSQL(IIf(bOrdFlevasFiglioS = True, "S", "C")) &
                         " WHERE codditt = " & CStrSQL(strDitta) & " AND tsk_commeca = " & lComm &
                         " AND tsk_taskid = " & NTSCStr(rstTaskPadri.Tables("TASKS").Rows(l)("tsk_taskid")) &
                         IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "").ToString
            oCldBase.Execute(strSQLUpd, , dbConn)

            ' Release marker for the first-level task, again based on the value just written.
            strSQLUpd = "UPDATE " & strTab & " SET tsk_rilasciato = 'S' WHERE codditt = " & CStrSQL(strDitta) & " AND tsk_commeca = " & lComm & " AND tsk_taskid = " & NTSCStr(rstTaskPadri.Tables("TASKS").Rows(l)("tsk_taskid")) & " AND tsk_flevas = 'S'" &
                         IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "").ToString

            oCldBase.Execute(strSQLUpd, , dbConn)
          End If
          ' Folds the first-level result into the top task with the same precedence: C beats S and
          ' Q, and S or Q count only while no C has appeared.
          If bFlevasFiglioS Then
            If Not bFlevasPadreC Then
              bFlevasPadreS = True
            End If
          ElseIf bFlevasFiglioQ Then
            If Not bFlevasPadreC Then
              bFlevasPadreQ = True
            End If
          Else
            bFlevasPadreS = False
            bFlevasPadreQ = False
            bFlevasPadreC = True
          End If
          If bOrdFlevasFiglioS Then
            If Not bOrdFlevasPadreC Then
              bOrdFlevasPadreS = True
            End If
          ElseIf bOrdFlevasFiglioQ Then
            If Not bOrdFlevasPadreC Then
              bOrdFlevasPadreQ = True
            End If
          Else
            bOrdFlevasPadreS = False
            bOrdFlevasPadreQ = False
            bOrdFlevasPadreC = True
          End If
        Next l

        ' The top task gets S only if some first-level child reported S and none reported C;
        ' otherwise it gets C.
        bOrdFlevasPadreQ = False
        bFlevasPadreQ = False

        ' Writes the task passed in, addressed directly by lIdTaskPadre.
        strSQLUpd = "UPDATE " & strTab & " SET tsk_flevas = " & CStrSQL(IIf(bFlevasPadreS = True, "S", "C")) &
                     ", tsk_ordflevas = " & CStrSQL(IIf(bOrdFlevasPadreS = True, "S", "C")) &
                     " WHERE codditt = " & CStrSQL(strDitta) & " AND tsk_commeca = " & lComm &
                     " AND tsk_taskid = " & CStr(lIdTaskPadre) &
                     IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "").ToString
        oCldBase.Execute(strSQLUpd, , dbConn)

        ' Marks the top task released only if the update above wrote S.
        strSQLUpd = "UPDATE " & strTab & " SET tsk_rilasciato = 'S' WHERE codditt = " & CStrSQL(strDitta) & " AND tsk_commeca = " & lComm & " AND tsk_taskid = " & CStr(lIdTaskPadre) & " AND tsk_flevas = 'S'" &
                                  IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "").ToString

        oCldBase.Execute(strSQLUpd, , dbConn)
      End If

      ' Reached only when no query or update threw.
      AggiornaEvasioniCapitolo = True
    Catch Err As Exception
      ' Errors are reported through GestError, and the function falls back to its default False.
      GestError(Err, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
    End Try

  End Function

End Class
