' Reads and writes the NetPro side of additional orders kept in the movord, attivit and assris
' tables. SalvaOrdineAggNetPro_CaricaOrDaMovmag uses the caller's connection to load the orders
' linked to a document, or to its deleted rows, and returns them in four ByRef tables.
' DeleteDocAggNetPro writes 'DEL' rows into NetPro's fxorders, fxdemands and fxjobs tables under
' one timestamp batch, registers that batch in fxbatches and then calls NetProCallSocket.
' GetStatusEXEOrdineNetpro checks one order row for status EXE. Every query is built by string
' concatenation, and any failure is rethrown as an NTSException that carries the last SQL text.
Option Strict Off
Option Explicit On

Imports System
Imports System.ServiceModel
Imports System.ServiceProcess

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLN__MENU
Imports SytaVan.CLN__SQL
Imports SytaVan.CLE__APP
Imports SytaVan.CLD__BASE


Partial Public Class CLDLBBASE
	Inherits System.MarshalByRefObject


#Region " Proprietà "


#End Region

#Region "Creazione, inizializzazione e distruzione"

#End Region

#Region " Funzioni di salvataggio su NetPro "

	''' <summary>
	''' Salva OrdineAgg su NetPro e carica i dataTable con gli ordini su NetPro
	''' </summary>
	''' <param name="ds">Dataset dell'ordine aggiuntivista</param>
	''' <param name="dbConn">DB coonection del db di NetPro sul quale operare.</param>
	''' <param name="dttOrd">DataTable degli ordini di lavorazione capo di netPro che si è creato.</param>
	''' <param name="dttOrdImp">DataTable degli ordini di prelievo su NetPro.</param>
	''' <param name="dttOrdAtt">DataTable delle attivita su NetPro.</param>
	''' <param name="dttOrdAss">DataTable degli ordini di assegnazione su NetPro.</param>
	Public Overridable Function SalvaOrdineAggNetPro_CaricaOrDaMovmag(ByRef ds As DataSet, ByRef dbConn As System.Data.Common.DbConnection, ByRef dttOrd As DataTable, ByRef dttOrdImp As DataTable, _
													ByRef dttOrdAtt As DataTable, ByRef dttOrdAss As DataTable) As Boolean


		' Kept outside the Try so that the Catch can pass the statement that was running when the
		' failure happened to GestError.
		Dim strSQL As String = ""
		Try
			' The first query loads the order lines that already have a NetPro id (mo_netpid not
			' empty). Their columns are aliased to the ec_/et_ names of the order dataset, so
			' callers can read them like document rows. Only the company code is taken from the
			' header here; the rest of the WHERE clause depends on CORPO_DEL.
			strSQL = "SELECT DISTINCT mo_tipork as ec_tipork, mo_anno as ec_anno, mo_serie as ec_serie, mo_descr as ec_descr, " _
				& " mo_numord as ec_numdoc, mo_riga as ec_riga, mo_netpid as ec_netpid, mo_flevas as ec_flevas, " _
				& " mo_netpstatus as ec_netpstatus, mo_codart as ec_codart, mo_fase as ec_fase, " _
				& " mo_commeca as ec_commeca, mo_magaz as ec_magaz, mo_quant as ec_quant, mo_quaeva as ec_quaeva, " _
				& " mo_datcons as ec_datcons, td_datord as et_datdoc, af_descr as xxo_fase, " _
				& " mo_dtpianini as ec_dtpianini, mo_dtpianfin as ec_dtpianfin, mo_dtrichini as ec_dtrichini, mo_dtrichfin as ec_dtrichfin " _
				& " FROM " & oCldBase.strJoinTestordMovord _
				& " LEFT JOIN movmag ON movmag.codditt = movord.codditt AND movmag.mm_ortipo = movord.mo_tipork AND movmag.mm_oranno = movord.mo_anno AND movmag.mm_orserie = movord.mo_serie " _
				& " AND movmag.mm_ornum = movord.mo_numord AND movmag.mm_orriga = movord.mo_riga " _
				& " LEFT JOIN artfasi ON movord.codditt = artfasi.codditt AND movord.mo_codart = artfasi.af_codart AND movord.mo_fase = artfasi.af_fase " _
				& " WHERE movord.codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0)("codditt")) & " AND mo_netpid <> ''"
			' When deleted body rows exist, they are matched through their own order keys
			' (mm_ortipo, mm_oranno, mm_orserie, mm_ornum, mm_orriga). Otherwise the document is
			' matched through movmag, the warehouse lines that reference the order.
			If ds.Tables.Contains("CORPO_DEL") Then
				If ds.Tables("CORPO_DEL").Rows.Count > 0 Then
					strSQL &= " AND ("
					For Each rowDel As DataRow In ds.Tables("CORPO_DEL").Rows
						strSQL &= " (mo_tipork = " & CStrSQL(rowDel("mm_ortipo")) _
							& " AND mo_anno = " & rowDel("mm_oranno").ToString() _
							& " AND mo_serie = " & CStrSQL(rowDel("mm_orserie")) _
							& " AND mo_numord = " & rowDel("mm_ornum").ToString() _
							& " AND mo_riga = " & rowDel("mm_orriga").ToString() & ") OR "
					Next
					' Each appended clause ends in ") OR ", and cutting 3 characters removes the
					' trailing "OR ". With one deleted row the result is " AND ( (mo_tipork = ...
					' AND mo_riga = 4) )".
					If ds.Tables("CORPO_DEL").Rows.Count > 0 Then
						strSQL = strSQL.Substring(0, strSQL.Length - 3)
					End If
					strSQL &= ")"
				Else
					' The same column is already bound to the header's company code, so this
					' second, different value leaves the result empty unless the company code is
					' itself '.k'.
					strSQL &= " AND movord.codditt = '.k'"
				End If
			Else
				' No CORPO_DEL table: the filter uses the warehouse document's type, year, series
				' and number from the header.
				With ds.Tables("TESTA").Rows(0)
					strSQL &= " AND mm_tipork = " & CStrSQL(.Item("et_tipork")) _
						& " AND mm_anno = " & .Item("et_anno").ToString() _
						& " AND mm_serie = " & CStrSQL(.Item("et_serie")) _
						& " AND mm_numdoc = " & .Item("et_numdoc").ToString()
				End With
			End If
			dttOrd = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
			' When nothing is found, or the first order is not of type 'H', the method stops here.
			' dttOrdImp, dttOrdAtt and dttOrdAss are then left exactly as the caller passed them
			' in.
			If dttOrd.Rows.Count = 0 OrElse dttOrd.Rows(0).Item("ec_tipork").ToString() <> "H" Then
				Return True
			End If

			' Same column set as the first query, plus the mo_*or origin fields. These let the
			' caller tie each picking order back to its production line.
			strSQL = "SELECT DISTINCT mo_tipork as ec_tipork, mo_anno as ec_anno, mo_serie as ec_serie, mo_descr as ec_descr, " _
				& " mo_numord as ec_numdoc, mo_riga as ec_riga, mo_netpid as ec_netpid, mo_flevas as ec_flevas, " _
				& " mo_netpstatus as ec_netpstatus, mo_codart as ec_codart, mo_fase as ec_fase, " _
				& " mo_commeca as ec_commeca, mo_magaz as ec_magaz, mo_quant as ec_quant, mo_quaeva as ec_quaeva, " _
				& " mo_datcons as ec_datcons, td_datord as et_datdoc, " _
				& " mo_tiporkor as ec_tiporkor, mo_annoor as ec_annoor, mo_serieor as ec_serieor, " _
				& " mo_numordor as ec_numordor, mo_rigaor as ec_rigaor, af_descr as xxo_fase, " _
				& " mo_dtpianini as ec_dtpianini, mo_dtpianfin as ec_dtpianfin, mo_dtrichini as ec_dtrichini, mo_dtrichfin as ec_dtrichfin " _
				& " FROM " & oCldBase.strJoinTestordMovord _
				& " LEFT JOIN movmag ON movmag.codditt = movord.codditt AND movmag.mm_ortipo = movord.mo_tipork AND movmag.mm_oranno = movord.mo_anno AND movmag.mm_orserie = movord.mo_serie " _
				& " AND movmag.mm_ornum = movord.mo_numord AND movmag.mm_orriga = movord.mo_riga " _
				& " LEFT JOIN artfasi ON movord.codditt = artfasi.codditt AND movord.mo_codart = artfasi.af_codart AND movord.mo_fase = artfasi.af_fase " _
				& " WHERE movord.codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0)("codditt")) & " AND mo_netpid <> ''"
			' Here a CORPO_DEL table with zero rows goes to the document filter below, unlike the
			' first query, where it produced the '.k' condition.
			If ds.Tables.Contains("CORPO_DEL") AndAlso ds.Tables("CORPO_DEL").Rows.Count > 0 Then
				If ds.Tables("CORPO_DEL").Rows.Count > 0 Then
					strSQL &= " AND ("
					For Each rowDel As DataRow In ds.Tables("CORPO_DEL").Rows
						' Picking orders are tied to the deleted rows through their origin fields
						' (the production order: mo_tiporkor 'H' plus year, series, number and
						' row). They are not matched on their own keys.
						strSQL &= " (mo_tiporkor = 'H' AND mo_annoor = " & rowDel("mm_oranno").ToString() _
							& " AND mo_serieor = " & CStrSQL(rowDel("mm_orserie")) _
							& " AND mo_numordor = " & rowDel("mm_ornum").ToString() _
							& " AND mo_rigaor = " & rowDel("mm_orriga").ToString() & ") OR "
					Next
					' Strips the trailing "OR " in the same way as the first query.
					If ds.Tables("CORPO_DEL").Rows.Count > 0 Then
						strSQL = strSQL.Substring(0, strSQL.Length - 3)
					End If
					strSQL &= ")"
				Else
					strSQL &= " AND movord.codditt = '.k'"
				End If
			Else
				' The document filter uses movmag type 'U' with the header's year, series and
				' number, not the header's own type.
				With ds.Tables("TESTA").Rows(0)
					strSQL &= " AND mm_tipork = 'U' AND mm_anno = " & .Item("et_anno").ToString() _
						& " AND mm_serie = " & CStrSQL(.Item("et_serie")) _
						& " AND mm_numdoc = " & .Item("et_numdoc").ToString()
				End With
			End If
			' The result replaces dttOrdImp through ByRef, so the caller's variable now refers to
			' this new table.
			dttOrdImp = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

			' Loads activities (attivit) that have a NetPro id, with the work description from
			' tablavo and the planned and requested dates.
			strSQL = "SELECT DISTINCT at_tipork, at_anno, at_serie, at_numord, at_riga, at_fase, at_netpid, " _
				& " at_qtapr, at_qtaes, at_tempattpr, at_tempesepr, tb_deslavo as xx_codlavo, " _
				& " at_dtpianini, at_dtpianfin, at_dtrichini, at_dtrichfin " _
				& " FROM attivit LEFT JOIN tablavo ON attivit.codditt = tablavo.codditt AND attivit.at_codlavo = tablavo.tb_codlavo " _
				& " LEFT JOIN movmag ON movmag.codditt = attivit.codditt AND movmag.mm_ortipo = attivit.at_tipork AND movmag.mm_oranno = attivit.at_anno AND movmag.mm_orserie = attivit.at_serie " _
				& " AND movmag.mm_ornum = attivit.at_numord AND movmag.mm_orriga = attivit.at_riga " _
				& " WHERE attivit.codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0)("codditt")) & " AND at_netpid <> ''"
			If ds.Tables.Contains("CORPO_DEL") AndAlso ds.Tables("CORPO_DEL").Rows.Count > 0 Then
				If ds.Tables("CORPO_DEL").Rows.Count > 0 Then
					strSQL &= " AND ("
					For Each rowDel As DataRow In ds.Tables("CORPO_DEL").Rows
						' Activities are matched on their own keys, fixed to type 'H', with the
						' year, series, number and row of each deleted line.
						strSQL &= " (at_tipork = 'H' AND at_anno = " & rowDel("mm_oranno").ToString() _
							& " AND at_serie = " & CStrSQL(rowDel("mm_orserie")) _
							& " AND at_numord = " & rowDel("mm_ornum").ToString() _
							& " AND at_riga = " & rowDel("mm_orriga").ToString() & ") OR "
					Next
					If ds.Tables("CORPO_DEL").Rows.Count > 0 Then
						strSQL = strSQL.Substring(0, strSQL.Length - 3)
					End If
					strSQL &= ")"
				Else
					strSQL &= " AND attivit.codditt = '.k'"
				End If
			Else
				' The document filter for activities uses movmag type 'T'.
				With ds.Tables("TESTA").Rows(0)
					strSQL &= " AND mm_tipork = 'T' AND mm_anno = " & .Item("et_anno").ToString() _
						& " AND mm_serie = " & CStrSQL(.Item("et_serie")) _
						& " AND mm_numdoc = " & .Item("et_numdoc").ToString()
				End With
			End If
			dttOrdAtt = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

			' Loads the resource assignments (assris) with their work center. Unlike the other
			' three queries, there is no NetPro id condition.
			strSQL = "SELECT DISTINCT as_tipork, as_anno, as_serie, as_numord, as_riga, as_fase, as_codcent " _
				& " FROM assris " _
				& " LEFT JOIN movmag ON movmag.codditt = assris.codditt AND movmag.mm_ortipo = assris.as_tipork AND movmag.mm_oranno = assris.as_anno AND movmag.mm_orserie = assris.as_serie " _
				& " AND movmag.mm_ornum = assris.as_numord AND movmag.mm_orriga = assris.as_riga " _
				& " WHERE assris.codditt = " & CStrSQL(ds.Tables("TESTA").Rows(0)("codditt"))
			If ds.Tables.Contains("CORPO_DEL") AndAlso ds.Tables("CORPO_DEL").Rows.Count > 0 Then
				If ds.Tables("CORPO_DEL").Rows.Count > 0 Then
					strSQL &= " AND ("
					For Each rowDel As DataRow In ds.Tables("CORPO_DEL").Rows
						' Matched on type 'H' plus the deleted row's year, series, number and row,
						' like the activities.
						strSQL &= " (as_tipork = 'H' AND as_anno = " & rowDel("mm_oranno").ToString() _
							& " AND as_serie = " & CStrSQL(rowDel("mm_orserie")) _
							& " AND as_numord = " & rowDel("mm_ornum").ToString() _
							& " AND as_riga = " & rowDel("mm_orriga").ToString() & ") OR "
					Next
					If ds.Tables("CORPO_DEL").Rows.Count > 0 Then
						strSQL = strSQL.Substring(0, strSQL.Length - 3)
					End If
					strSQL &= ")"
				Else
					strSQL &= " AND assris.codditt = '.k'"
				End If
			Else
				With ds.Tables("TESTA").Rows(0)
					strSQL &= " AND mm_tipork = 'T' AND mm_anno = " & .Item("et_anno").ToString() _
						& " AND mm_serie = " & CStrSQL(.Item("et_serie")) _
						& " AND mm_numdoc = " & .Item("et_numdoc").ToString()
				End With
			End If
			' All four tables are filled only on this path; the only other return is the early one
			' above.
			dttOrdAss = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
			Return True
		Catch ex As Exception
			' Any failure, including a missing TESTA row or column, is wrapped by GestError
			' together with strSQL and rethrown.
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try

	End Function

	''' <summary>
	''' Cancella l'ordine aggiuntivista in NetPro
	''' </summary>
	''' <param name="ds">DataSet dell'ordine aggiuntivista</param>
	''' <param name="strState">Stato della testata in editing sul client</param>
	''' <param name="strNetProDB">Db di NetPro sul quale andare a lavorare</param>
	''' <param name="dbConn">Db Connection sul quale eseguire le query</param>
	Public Overridable Function DeleteDocAggNetPro(ByRef ds As DataSet, ByVal strState As String, ByVal strNetProDB As String, ByRef dbConn As System.Data.Common.DbConnection) As Boolean
		' These are created before the Try so that the Finally block can always clear them, even
		' after an early return.
		Dim dttOrdCorpo As New DataTable
		Dim dttOrdAss As New DataTable
		Dim strRigheNoDel As String = ""
		Dim strSQL As String = ""
		'---------------------------------------
		'Spiegazione pezza del timestamp
		'Questa pezza è stata fatta perche su netPro doveva rimanere lo storico degli ordini agg che vengono creati in netPro
		'ma questi per essere univoci devono avere il timestamp diverso per fare in modo che questo si verificasse basta che
		'fosse diverso come ora in millisecondi, quindi aspettando che passino 2 ore (varie ore 1 ora e + ) questo valore
		'si ripeteva ed essendo io univoco oltre mm_ordata e mm_orora anche il timestampp dovendo mettere 
		'RELORD 'ORD' e inserendo NOW_COLLS si avevano false segnalazioni di vincolo violato
		'Quindi eliminando ogni volta questo record la vincolo non viene violato.
		Dim strTimestamp As String = Now.ToFileTimeUtc().ToString

		Try
			' With no NetPro database name there is nothing to write, and the method reports
			' success.
			If strNetProDB = "" Then Return True
			' Documents of these types have no NetPro counterpart and are skipped.
			Select Case ds.Tables("TESTA").Rows(0)("et_tipork").ToString()
				Case "X", "Q", "#", "V", "$"
					Return True
			End Select


			' When the header is not being deleted (state other than "D"), lines with ec_flevas =
			' 'C' are protected. Their row numbers become a comma list, for example rows 2 and 5
			' give "2,5", and that list is excluded below. With state "D" every linked line is
			' deleted.
			If strState <> "D" Then
				Dim rowsOrd() As DataRow = ds.Tables("CORPO").Select("ec_flevas = 'C'")
				Dim i As Integer = 0
				For i = 0 To rowsOrd.Length - 1
					strRigheNoDel &= rowsOrd(i)("ec_riga").ToString() & ","
				Next
				' Drops the trailing comma; an empty list adds no NOT IN clause.
				If strRigheNoDel.Length > 0 Then strRigheNoDel = strRigheNoDel.Substring(0, strRigheNoDel.Length - 1)
			End If

			With ds.Tables("TESTA").Rows(0)
				strSQL = "SELECT mo_netpid, mo_codart, mo_fase, mo_riga " _
					& " FROM movord " _
					& " WHERE codditt = " & CStrSQL(.Item("codditt")) _
					& " AND mo_tipork = " & CStrSQL(.Item("et_tipork")) _
					& " AND mo_anno = " & .Item("et_anno").ToString() _
					& " AND mo_serie = " & CStrSQL(.Item("et_serie")) _
					& " AND mo_numord = " & .Item("et_numdoc").ToString() _
					& " AND mo_netpid <> ''"
				If strRigheNoDel.Length > 0 Then
					strSQL &= " AND mo_riga NOT IN (" & strRigheNoDel & ")"
				End If
			End With
			' These are the document's own order lines that have a NetPro id and are not
			' protected.
			dttOrdCorpo = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

			For Each rowOr As DataRow In dttOrdCorpo.Rows
				' Every such line produces one 'DEL' row in fxorders, keyed by its NetPro id.
				strSQL = "INSERT INTO " & strNetProDB & ".DBO.fxorders (fbatch, forder, faction) VALUES (" _
					& CStrSQL(strTimestamp) & ", " & CStrSQL(rowOr("mo_netpid")) & ", 'DEL') "
				oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
				'se ordine aggiuntivista non di prelievo
				If ds.Tables("TESTA").Rows(0)("et_tipork").ToString() <> "H" Then
					' The fxdemands part number is the article code, plus "." and the phase when
					' the phase is not zero. For example, article ABC with phase 3 gives "ABC.3",
					' and phase 0 gives "ABC". The operation is 0 and the sequence is the order
					' row.
					strSQL = "INSERT INTO " & strNetProDB & ".DBO.fxdemands (fbatch, forder, foperatn, fpnumb, fsequence, faction) VALUES (" _
					& CStrSQL(strTimestamp) & ", " _
					& CStrSQL(rowOr("mo_netpid")) & ", 0, " _
					& CStrSQL(NTSCStr(rowOr("mo_codart")) & "" _
					& IIf(NTSCInt(rowOr("mo_fase")) = 0, "", "." & NTSCInt(rowOr("mo_fase")).ToString()).ToString()) & ", " _
					& NTSCInt(rowOr("mo_riga")).ToString() & ", 'DEL') "
					oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
				ElseIf rowOr Is dttOrdCorpo.Rows(0) Then
					' The picking orders and activities belong to the whole document, not to this
					' line: they are removed once, with the first line.
					With ds.Tables("TESTA").Rows(0)
						' Picking orders are read as type 'Y' with the header's year, series and
						' number. Protected lines are excluded through the origin row mo_rigaor,
						' not through the picking order's own row.
						strSQL = "SELECT mo_riga, mo_netpid, mo_codart, mo_fase " _
							& " FROM movord " _
							& " WHERE codditt = " & CStrSQL(.Item("codditt")) _
							& " AND mo_tipork = 'Y' AND mo_anno = " & .Item("et_anno").ToString() _
							& " AND mo_serie = " & CStrSQL(.Item("et_serie")) _
							& " AND mo_numord = " & .Item("et_numdoc").ToString() _
							& " AND mo_netpid <> ''"
						If strRigheNoDel.Length > 0 Then
							strSQL &= " AND mo_rigaor NOT IN (" & strRigheNoDel & ")"
						End If
					End With
					' dttOrdAss is reused for both follow-up queries, so it holds only the latest
					' result.
					dttOrdAss = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
					For Each row As DataRow In dttOrdAss.Rows
						strSQL = "INSERT INTO " & strNetProDB & ".DBO.fxdemands (fbatch, forder, foperatn, fpnumb, fsequence, faction) VALUES (" _
							& CStrSQL(strTimestamp) & ", " _
							& CStrSQL(row("mo_netpid")) & ", 0, " _
							& CStrSQL(NTSCStr(row("mo_codart")) & "" _
							& IIf(NTSCInt(row("mo_fase")) = 0, "", "." & NTSCInt(row("mo_fase")).ToString()).ToString()) & ", " _
							& NTSCInt(row("mo_riga")).ToString() & ", 'DEL') "
						oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
					Next


					With ds.Tables("TESTA").Rows(0)
						' The activities of the document (same type as the header) get one fxjobs
						' 'DEL' row each. The phase is written unquoted as the operation number.
						strSQL = "SELECT at_netpid, at_fase " _
							& " FROM attivit " _
							& " WHERE codditt = " & CStrSQL(.Item("codditt")) _
							& " AND at_tipork = " & CStrSQL(.Item("et_tipork")) _
							& " AND at_anno = " & .Item("et_anno").ToString() _
							& " AND at_serie = " & CStrSQL(.Item("et_serie")) _
							& " AND at_numord = " & .Item("et_numdoc").ToString() _
							& " AND at_netpid <> ''"
						If strRigheNoDel.Length > 0 Then
							strSQL &= " AND at_riga NOT IN (" & strRigheNoDel & ")"
						End If
					End With
					dttOrdAss = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
					For Each rowAtt As DataRow In dttOrdAss.Rows
						strSQL = "INSERT INTO " & strNetProDB & ".DBO.fxjobs (fbatch, forder, foperatn, faction) VALUES (" _
							& CStrSQL(strTimestamp) & ", " _
							& CStrSQL(rowAtt("at_netpid")) & ", " _
							& rowAtt("at_fase").ToString() & ", 'DEL') "
						oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
					Next


				End If
			Next


			' The batch header is written after all detail rows that share the same fbatch. It has
			' action ALGN, type ORD and status REL.
			strSQL = "INSERT INTO " & strNetProDB & ".DBO.fxbatches (fbatch, faction, ftype, fstatus) VALUES (" _
				& CStrSQL(strTimestamp) & ", 'ALGN', 'ORD', 'REL')"
			oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

			' NetProCallSocket is called with the company, the type "ORD" and the same batch id.
			Call NetProCallSocket(NTSCStr(ds.Tables("TESTA").Rows(0)("codditt")), "ORD", strTimestamp)

			Return True
		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		Finally
			' Runs on every exit, including the early returns above.
			dttOrdCorpo.Clear()
			dttOrdAss.Clear()
		End Try
	End Function

	''' <summary>
	''' Restituisce se l'ordine NetPro indicato ha lo stato EXE settato vale a dire se quel documento ha effettivamente prelevato la materia prima oppure no.
	''' </summary>
	Public Overridable Function GetStatusEXEOrdineNetpro(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal nRiga As Integer) As Boolean
		Dim strSQL As String = ""
		Dim dtt As New DataTable

		Try

			' Only a row of exactly this order line whose NetPro status is 'EXE' can match. The
			' numeric keys are concatenated without quotes.
			strSQL = "SELECT mo_netpid, mo_netpstatus FROM movord " _
			& " WHERE codditt = " & CStrSQL(strDitta) _
			& " AND mo_tipork = " & CStrSQL(strTipork) _
			& " AND mo_anno = " & nAnno _
			& " AND mo_serie = " & CStrSQL(strSerie) _
			& " AND mo_numord = " & lNumord _
			& " AND mo_riga = " & nRiga _
			& " AND mo_netpstatus = 'EXE'"

			' Nothing is passed as the connection, unlike the other methods, which use the
			' caller's dbConn.
			dtt = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			' Any matching row means True; no row, whether from another status or no such line,
			' means False.
			If dtt.Rows.Count > 0 Then
				Return True
			Else
				Return False
			End If

		Catch ex As Exception
			Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		Finally
			' Clears the local table on both the return and the exception paths.
			dtt.Clear()
		End Try

	End Function

#End Region

End Class
