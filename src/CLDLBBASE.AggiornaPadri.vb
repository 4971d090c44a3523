' Recomputes the price, cost, quantity and work figures of summary chapters in one company's job
' task tree, then passes each top-level task to AggiornaEvasioniCapitolo. AggiornaPadri selects
' the root tasks and hands each one to AggiornaCostiCapitolo. That method walks down the tree
' recursively and writes a chapter's totals only after its children are done. A nonzero instance
' id switches the queries from tasks and PREVENT to tttasks and TTPREVENT and limits them to that
' instance. Each overload without a connection passes Nothing. The other overloads pass the
' caller's dbConn to every query and update.
Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports SytaVan.CLN__STD

Partial Public Class CLDLBBASE
	Inherits System.MarshalByRefObject

	Public Overridable Function AggiornaPadri(ByVal lInstidTTTasks0 As Integer, ByVal lComm As Integer, ByVal lInstidTTprevent As Integer, ByVal strDitta As String) As Boolean

		Try

			Return AggiornaPadri(lInstidTTTasks0, lComm, lInstidTTprevent, strDitta, Nothing)

		Catch ex As Exception
			' If GestError returns, control reaches End Function with no Return, so the caller
			' gets False.
			GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
		End Try

	End Function

	Public Overridable Function AggiornaPadri(ByVal lInstidTTTasks0 As Integer, ByVal lComm As Integer, ByVal lInstidTTprevent As Integer, ByVal strDitta As String, ByRef dbConn As DbConnection) As Boolean


		Dim strSQL As String = ""
		Dim i As Integer = 0

		Dim rsData As DataSet = Nothing
		Dim strTasks As String = "tasks"
		Dim strPrevent As String = "PREVENT"
		Try

			' The two ids switch independently. For example, lInstidTTTasks0 = 7 with
			' lInstidTTprevent = 0 reads the tttasks rows of instance 7 joined with the regular
			' PREVENT table.
			If lInstidTTTasks0 <> 0 Then strTasks = "tttasks"
			If lInstidTTprevent <> 0 Then strPrevent = "TTPREVENT"

			' Only root chapters are read here (tsk_uidpadre = 0). This query does not join the
			' estimate table, so roots are picked whatever their estimate state; the state filter
			' applies only to the children that AggiornaCostiCapitolo totals.
			strSQL = "SELECT tsk_taskid, tsk_prevgrup, tsk_gestcost, tsk_summary, tsk_baseprz, tsk_basecost, tsk_baseqta, tsk_basework FROM " & strTasks & _
				" WHERE codditt = " & CStrSQL(strDitta) & _
				" AND tsk_commeca = " & lComm & _
				" AND tsk_uidpadre = 0" & _
				(IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "")).ToString

			rsData = oCldBase.OpenRecordset(strSQL, , "TASKS", , dbConn)


			' Each root starts its own recursion. The Boolean each call returns is not checked, so
			' the loop moves on to the next root either way.
			For i = 0 To rsData.Tables("TASKS").Rows.Count - 1
				Dim row As DataRow = rsData.Tables("TASKS").Rows(i)

				AggiornaCostiCapitolo(NTSCInt(row("tsk_taskid")), NTSCStr(row("tsk_prevgrup")), NTSCStr(row("tsk_gestcost")), NTSCStr(row("tsk_summary")), NTSCDec(row("tsk_baseprz")), NTSCDec(row("tsk_basecost")), NTSCDec(row("tsk_baseqta")), NTSCDec(row("tsk_basework")), lInstidTTTasks0, lComm, lInstidTTprevent, strDitta, dbConn)

			Next

			'aggiorna le evasioni

			strSQL = "SELECT tsk_taskid, tsk_flevas, tsk_ordflevas, tsk_baseprz, tsk_basecost, tsk_baseqta, tsk_basework FROM " & strTasks & _
				" INNER JOIN " & strPrevent & " ON " & strTasks & ".codditt = " & strPrevent & ".codditt" & _
				" AND " & strTasks & ".tsk_commeca = " & strPrevent & ".pre_commeca" & _
				" AND " & strTasks & ".tsk_prevnum = " & strPrevent & ".pre_prevnum" & _
				" AND " & strTasks & ".tsk_prevrev = " & strPrevent & ".pre_prevrev" & _
				" AND " & strTasks & ".tsk_varid = " & strPrevent & ".pre_varid" & _
				" WHERE " & strTasks & ".codditt = " & CStrSQL(strDitta) & _
				" AND tsk_commeca = " & lComm & _
				" AND tsk_uidpadre = 0  AND pre_stato <> '5'" & _
				(IIf(lInstidTTTasks0 <> 0, " AND tttasks.instid = " & lInstidTTTasks0, "")).ToString & _
				(IIf(lInstidTTprevent <> 0, " AND ttprevent.instid = " & lInstidTTprevent, "")).ToString


			' The instid filters above name tttasks and ttprevent directly. This works because
			' each filter is added only when its id is nonzero, which is exactly when that table
			' was chosen. rsData is replaced here, after the cost loop no longer needs it.
			rsData = oCldBase.OpenRecordset(strSQL, , "TASKS", , dbConn)

			For i = 0 To rsData.Tables("TASKS").Rows.Count - 1
				Dim row As DataRow = rsData.Tables("TASKS").Rows(i)

				' Only the two flags are passed on; the base figures this query also selects are
				' not used.
				AggiornaEvasioniCapitolo(NTSCInt(row("tsk_taskid")), NTSCStr(row("tsk_flevas")), NTSCStr(row("tsk_ordflevas")), lInstidTTTasks0, lComm, lInstidTTprevent, False, strDitta, dbConn)

			Next


			Return True

		Catch ex As Exception
			GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
		End Try

	End Function

	Public Overridable Function AggiornaCostiCapitolo(ByVal lIdTaskPadre As Integer, ByVal strPrevgrup As String, ByVal strGestcost As String, ByVal strSummary As String, ByVal dPbaseprz As Decimal, ByVal dPbasecost As Decimal, ByVal dPbaseqta As Decimal, ByVal dPbasework As Decimal, ByVal lInstidTTTasks0 As Integer, ByVal lComm As Integer, ByVal lInstidTTprevent As Integer, ByVal strDitta As String) As Boolean

		Try

			' Same wrapper pattern as AggiornaPadri: Nothing as the connection, and False if
			' GestError returns.
			Return AggiornaCostiCapitolo(lIdTaskPadre, strPrevgrup, strGestcost, strSummary, dPbaseprz, dPbasecost, dPbaseqta, dPbasework, lInstidTTTasks0, lComm, lInstidTTprevent, strDitta, Nothing)

		Catch ex As Exception
			GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
		End Try

	End Function

	''' <summary>
	''' Recalculates tsk_baseprz, tsk_basecost, tsk_baseqta and tsk_basework of chapter lIdTaskPadre
	''' as the totals of its children, bottom-up: each child chapter is recalculated first, so the
	''' totals read its new figures. The chapter's own cost mode decides which figures are totalled.
	''' </summary>
	Public Overridable Function AggiornaCostiCapitolo(ByVal lIdTaskPadre As Integer, ByVal strPrevgrup As String, ByVal strGestcost As String, ByVal strSummary As String, ByVal dPbaseprz As Decimal, ByVal dPbasecost As Decimal, ByVal dPbaseqta As Decimal, ByVal dPbasework As Decimal, ByVal lInstidTTTasks0 As Integer, ByVal lComm As Integer, ByVal lInstidTTprevent As Integer, ByVal strDitta As String, ByRef dbConn As System.Data.Common.DbConnection) As Boolean

		Dim strSQL As String = ""
		Dim strFiltro As String = ""
		Dim i As Integer = 0

		Dim rsData As DataSet = Nothing
		Dim strTasks As String = "tasks"
		Dim strPrevent As String = "PREVENT"
		Dim dBaseprz As Decimal = 0
		Dim dBasecost As Decimal = 0
		Dim dBaseqta As Decimal = 0
		Dim dBasework As Decimal = 0
		Try

			' Only a summary task is a total of its children. A grouped chapter (tsk_prevgrup "S")
			' keeps its own figures: they are the budget its "F" children are measured against.
			If strSummary <> "S" Or strPrevgrup = "S" Then Return True

			If lInstidTTTasks0 <> 0 Then strTasks = "tttasks"
			If lInstidTTprevent <> 0 Then strPrevent = "TTPREVENT"

			' The chapter's children, leaving out those whose estimate state is '5', as
			' AggiornaEvasioniCapitolo does.
			strFiltro = " FROM " & strTasks & _
				" INNER JOIN " & strPrevent & " ON " & strTasks & ".codditt = " & strPrevent & ".codditt" & _
				" AND " & strTasks & ".tsk_commeca = " & strPrevent & ".pre_commeca" & _
				" AND " & strTasks & ".tsk_prevnum = " & strPrevent & ".pre_prevnum" & _
				" AND " & strTasks & ".tsk_prevrev = " & strPrevent & ".pre_prevrev" & _
				" AND " & strTasks & ".tsk_varid = " & strPrevent & ".pre_varid" & _
				" WHERE " & strTasks & ".codditt = " & CStrSQL(strDitta) & _
				" AND tsk_commeca = " & lComm & _
				" AND tsk_uidpadre = " & lIdTaskPadre & " AND pre_stato <> '5'" & _
				(IIf(lInstidTTTasks0 <> 0, " AND tttasks.instid = " & lInstidTTTasks0, "")).ToString & _
				(IIf(lInstidTTprevent <> 0, " AND ttprevent.instid = " & lInstidTTprevent, "")).ToString

			' strFiltro is shared by this query and the SUM query below, so the totals cover
			' exactly the rows recursed into.
			strSQL = "SELECT tsk_taskid, tsk_prevgrup, tsk_gestcost, tsk_summary, tsk_baseprz, tsk_basecost, tsk_baseqta, tsk_basework" & strFiltro
			rsData = oCldBase.OpenRecordset(strSQL, , "TASKS", , dbConn)

			' With no children nothing is written.
			If rsData.Tables("TASKS").Rows.Count = 0 Then Return True

			' Child chapters first. Detail tasks and grouped chapters return at once.
			For i = 0 To rsData.Tables("TASKS").Rows.Count - 1
				Dim row As DataRow = rsData.Tables("TASKS").Rows(i)

				' Each recursive call has its own rsData, so a child's queries do not disturb this
				' loop. A False from any child skips this chapter's update and travels up to the
				' caller. The recursion assumes the tsk_uidpadre links form a tree; a task that is
				' its own ancestor would recurse without end.
				If Not AggiornaCostiCapitolo(NTSCInt(row("tsk_taskid")), NTSCStr(row("tsk_prevgrup")), NTSCStr(row("tsk_gestcost")), NTSCStr(row("tsk_summary")), NTSCDec(row("tsk_baseprz")), NTSCDec(row("tsk_basecost")), NTSCDec(row("tsk_baseqta")), NTSCDec(row("tsk_basework")), lInstidTTTasks0, lComm, lInstidTTprevent, strDitta, dbConn) Then Return False

			Next

			' This query runs after the loop, so the sums read the children's newly written
			' totals. A SUM with no GROUP BY returns one row, so Rows(0) exists.
			strSQL = "SELECT SUM(tsk_baseprz) AS baseprz, SUM(tsk_basecost) AS basecost, SUM(tsk_baseqta) AS baseqta, SUM(tsk_basework) AS basework" & strFiltro
			rsData = oCldBase.OpenRecordset(strSQL, , "TASKS", , dbConn)

			dBaseprz = NTSCDec(rsData.Tables("TASKS").Rows(0)("baseprz"))
			dBasecost = NTSCDec(rsData.Tables("TASKS").Rows(0)("basecost"))
			dBaseqta = NTSCDec(rsData.Tables("TASKS").Rows(0)("baseqta"))
			dBasework = NTSCDec(rsData.Tables("TASKS").Rows(0)("basework"))

			' A figure the chapter's cost mode does not manage keeps the chapter's own value (the
			' modes of LegTasksCompleteDao). "5" and codes outside 1-5 total every figure.
			Select Case strGestcost
				' Example: children with baseprz 100 and 50, basecost 40 and 20, and baseqta 2 and
				' 3 sum to 150, 60 and 5. In mode "3" the chapter takes all these sums but keeps
				' its own basework. In mode "1" only baseprz 150 comes from the children, and the
				' other three figures stay as they were.
				Case "1" : dBaseqta = dPbaseqta : dBasework = dPbasework : dBasecost = dPbasecost
				Case "2" : dBaseqta = dPbaseqta : dBasework = dPbasework
				Case "3" : dBasework = dPbasework
				Case "4" : dBaseqta = dPbaseqta
			End Select

			' Only the chapter row is updated. The instance filter applies to the task table
			' alone, because the estimate table is not part of this statement.
			strSQL = "UPDATE " & strTasks & " SET tsk_baseprz = " & CDblSQL(dBaseprz) & _
				", tsk_basecost = " & CDblSQL(dBasecost) & _
				", tsk_baseqta = " & CDblSQL(dBaseqta) & _
				", tsk_basework = " & CDblSQL(dBasework) & _
				" WHERE codditt = " & CStrSQL(strDitta) & _
				" AND tsk_commeca = " & lComm & _
				" AND tsk_taskid = " & lIdTaskPadre & _
				(IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "")).ToString
			oCldBase.Execute(strSQL, , dbConn)

			Return True

		Catch ex As Exception
			GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
		End Try

	End Function

End Class
