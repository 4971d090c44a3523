Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports SytaVan.CLN__STD

Partial Public Class CLDLBBASE
	Inherits System.MarshalByRefObject

	Public Overridable Function AggiornaPadri(ByVal lInstidTTTasks0 As Integer, ByVal lComm As Integer, ByVal lInstidTTprevent As Integer, ByVal strDitta As String) As Boolean

		Try

			' Delegates with no connection.
			Return AggiornaPadri(lInstidTTTasks0, lComm, lInstidTTprevent, strDitta, Nothing)

		Catch ex As Exception
			GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
		End Try

	End Function

	''' <summary>
	''' The same connection is passed to every query and every per-chapter update.
	''' </summary>
	Public Overridable Function AggiornaPadri(ByVal lInstidTTTasks0 As Integer, ByVal lComm As Integer, ByVal lInstidTTprevent As Integer, ByVal strDitta As String, ByRef dbConn As DbConnection) As Boolean


		Dim strSQL As String = ""
		Dim i As Integer = 0

		Dim rsData As DataSet = Nothing
		Dim strTasks As String = "tasks"
		Dim strPrevent As String = "PREVENT"
		Try

			' A non-zero instance id switches to the temporary copy and also adds that instance
			' filter to the query. Zero keeps the live table unfiltered.
			If lInstidTTTasks0 <> 0 Then strTasks = "tttasks"
			If lInstidTTprevent <> 0 Then strPrevent = "TTPREVENT"

			' tsk_uidpadre = 0 limits the query to top-level chapters.
			strSQL = "SELECT tsk_taskid, tsk_prevgrup, tsk_gestcost, tsk_summary, tsk_baseprz, tsk_basecost, tsk_baseqta, tsk_basework FROM " & strTasks & _
				" WHERE codditt = " & CStrSQL(strDitta) & _
				" AND tsk_commeca = " & lComm & _
				" AND tsk_uidpadre = 0" & _
				(IIf(lInstidTTTasks0 <> 0, " AND instid = " & lInstidTTTasks0, "")).ToString

			rsData = oCldBase.OpenRecordset(strSQL, , "TASKS", , dbConn)


			For i = 0 To rsData.Tables("TASKS").Rows.Count - 1
				Dim row As DataRow = rsData.Tables("TASKS").Rows(i)

				' Costs are refreshed for every chapter before any completion status is touched.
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


			' Only chapters whose estimate state is not '5' get their completion status refreshed.
			' The ttprevent.instid filter is added only when the temporary estimate table is in
			' use.
			rsData = oCldBase.OpenRecordset(strSQL, , "TASKS", , dbConn)

			For i = 0 To rsData.Tables("TASKS").Rows.Count - 1
				Dim row As DataRow = rsData.Tables("TASKS").Rows(i)

				AggiornaEvasioniCapitolo(NTSCInt(row("tsk_taskid")), NTSCStr(row("tsk_flevas")), NTSCStr(row("tsk_ordflevas")), lInstidTTTasks0, lComm, lInstidTTprevent, False, strDitta, dbConn)

			Next


			' True only when both passes finish. Any exception is logged instead, and the function
			' then returns the Boolean default, False.
			Return True

		Catch ex As Exception
			GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
		End Try

	End Function

	Public Overridable Function AggiornaCostiCapitolo(ByVal lIdTaskPadre As Integer, ByVal strPrevgrup As String, ByVal strGestcost As String, ByVal strSummary As String, ByVal dPbaseprz As Decimal, ByVal dPbasecost As Decimal, ByVal dPbaseqta As Decimal, ByVal dPbasework As Decimal, ByVal lInstidTTTasks0 As Integer, ByVal lComm As Integer, ByVal lInstidTTprevent As Integer, ByVal strDitta As String) As Boolean

		Try

			Return AggiornaCostiCapitolo(lIdTaskPadre, strPrevgrup, strGestcost, strSummary, dPbaseprz, dPbasecost, dPbaseqta, dPbasework, lInstidTTTasks0, lComm, lInstidTTprevent, strDitta, Nothing)

		Catch ex As Exception
			GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
		End Try

	End Function

End Class
