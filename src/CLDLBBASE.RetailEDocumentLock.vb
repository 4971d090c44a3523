' Runs company-scoped SQL through oCldBase to answer several lookups: whether a document carries
' the retail flag, which unit-of-measure codes are in use, which fiscal period contains a date,
' and which business release is installed. It also maintains document lock rows in ttkeys.
' DocumentLockAdd writes rows marked instid -1, with the user name in ke_codart and the lock
' timestamp in ke_datreg. DocumentLockRemove deletes by that same user and timestamp, so a caller
' must pass the identical timestamp to both calls. Every method wraps any exception in
' NTSException through GestError, passing the SQL text that was last built.
Imports System.Data.Common

Imports SytaVan.CLN__STD

Imports SytaVan.CLE__CLNS
Imports SytaVan.CLE__APP
Imports System.Data.SqlClient
Imports System.IO
Imports System.Data
Imports System.Linq

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

    ''' <summary>
    ''' esegue controllo se il doc preso in esame è generato un documetto
    ''' </summary>
    Public Overridable Function IsDocRetailNew(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        ' These three parts are chosen from strTipork and assembled into table and column names,
        ' so one query serves both header tables.
        Dim strTableTest As String = ""
        Dim strPrefissoTabella As String = ""
        Dim strPostfixCampoNumdoc As String = ""

        Dim strSQL As String = ""
        Dim dt As New DataTable

        Try
            ' If strTipork is in neither list, all three parts stay empty and the query is built
            ' with no table name or column prefix.
            Select Case strTipork
                ' For example, "B" gives table testmagc and column tm_numdoc, while "R" gives
                ' table testord and column td_numord.
                Case "A", "B", "C", "D", "E", "F", "I", "J", "K", "L", "M", "N", "P", "S", "T", "U", "W", "Z"
                    strTableTest = "testmagc"
                    strPrefissoTabella = "tm"
                    strPostfixCampoNumdoc = "doc"
                Case "#", "$", "H", "O", "Q", "R", "V", "X", "Y"
                    strTableTest = "testord"
                    strPrefissoTabella = "td"
                    strPostfixCampoNumdoc = "ord"
            End Select

            ' TOP 1 is enough because only existence matters; the _retail = 'S' condition is what
            ' makes a matching header count as retail.
            strSQL = "SELECT TOP 1 " & strPrefissoTabella & "_tipork " & _
                                    "FROM " & strTableTest & " " & _
                                    "WHERE codditt = " & CStrSQL(strDitta) & " AND " & _
                                          strPrefissoTabella & "_tipork = " & CStrSQL(strTipork) & " AND " & _
                                          strPrefissoTabella & "_anno = " & nAnno & " AND " & _
                                          strPrefissoTabella & "_serie = " & CStrSQL(strSerie) & " AND " & _
                                          strPrefissoTabella & "_num" & strPostfixCampoNumdoc & " = " & lNumdoc & " AND " & _
                                          strPrefissoTabella & "_retail = 'S'"

            dt = oCldBase.OpenRecordset(strSQL)
            ' Any returned row means the document exists with the retail flag; a missing document
            ' and a non-retail one both give False.
            If dt.Rows.Count > 0 Then Return True

            Return False

        Catch ex As Exception
            ' The SQL text is passed along so that the reported error shows the statement that
            ' failed.
            Throw New NTSException(GestError(ex, Me, _
                                                strSQL, _
                                                oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' carica i codici unita misura in articolo e quelle della tabella umis
    ''' </summary>
    Public Overridable Function CaricaUmMis(ByVal strDitta As String, ByRef dttOut As DataTable) As Boolean
        Dim strSQL As String = ""
        Dim dttLocal As New DataTable
        Dim rThis As DataRow = Nothing
        Dim rHaveUM() As DataRow = Nothing

        Try

            ' The caller's table is emptied and its schema rebuilt as a single tb_codumis column,
            ' so any columns it had before are discarded.
            dttOut.Clear()
            dttOut.Columns.Clear()
            dttOut.Columns.Add("tb_codumis", GetType(String))
            ' Case sensitivity makes the Select duplicate checks below treat "KG" and "kg" as
            ' different codes, matching the case-sensitive collation in the query.
            dttOut.CaseSensitive = True

            ' The case-sensitive collation stops DISTINCT from merging codes that differ only in
            ' letter case, so both variants reach the loop.
            strSQL = "select distinct " & _
                             "ar_unmis COLLATE Latin1_GENERAL_CS_AS as ar_unmis, " & _
                             "ar_unmis2 COLLATE Latin1_GENERAL_CS_AS as ar_unmis2, " & _
                             "ar_confez2 COLLATE Latin1_GENERAL_CS_AS as ar_confez2, " & _
                             "ar_um4 COLLATE Latin1_GENERAL_CS_AS as ar_um4 " & _
                        "from artico " & _
                        "WHERE codditt = " & CStrSQL(strDitta)
            dttLocal = oCldBase.OpenRecordset(strSQL)

            ' Each of the four columns is added only when it is non-empty and not already present;
            ' a row with ar_unmis "PZ" and ar_unmis2 "PZ" adds one PZ row.
            For Each rThis In dttLocal.Rows
                If NTSCStr(rThis("ar_unmis")) <> "" Then
                    rHaveUM = dttOut.Select("tb_codumis = " & CStrSQL(NTSCStr(rThis("ar_unmis"))))

                    If rHaveUM.Length = 0 Then
                        dttOut.Rows.Add(NTSCStr(rThis("ar_unmis")))
                    End If
                End If
                If NTSCStr(rThis("ar_unmis2")) <> "" Then
                    rHaveUM = dttOut.Select("tb_codumis = " & CStrSQL(NTSCStr(rThis("ar_unmis2"))))

                    If rHaveUM.Length = 0 Then
                        dttOut.Rows.Add(NTSCStr(rThis("ar_unmis2")))
                    End If
                End If
                If NTSCStr(rThis("ar_confez2")) <> "" Then
                    rHaveUM = dttOut.Select("tb_codumis = " & CStrSQL(NTSCStr(rThis("ar_confez2"))))

                    If rHaveUM.Length = 0 Then
                        dttOut.Rows.Add(NTSCStr(rThis("ar_confez2")))
                    End If
                End If
                If NTSCStr(rThis("ar_um4")) <> "" Then
                    rHaveUM = dttOut.Select("tb_codumis = " & CStrSQL(NTSCStr(rThis("ar_um4"))))

                    If rHaveUM.Length = 0 Then
                        dttOut.Rows.Add(NTSCStr(rThis("ar_um4")))
                    End If
                End If
            Next

            ' Codes from tabumis are appended after the article codes, so the output lists article
            ' codes first in encounter order, then table codes not yet seen.
            strSQL = "SELECT tb_codumis FROM tabumis WHERE codditt = " & CStrSQL(strDitta) & " GROUP BY tb_codumis"
            dttLocal = oCldBase.OpenRecordset(strSQL)

            For Each rThis In dttLocal.Rows
                If NTSCStr(rThis("tb_codumis")) <> "" Then
                    rHaveUM = dttOut.Select("tb_codumis = " & CStrSQL(NTSCStr(rThis("tb_codumis"))))

                    If rHaveUM.Length = 0 Then
                        dttOut.Rows.Add(NTSCStr(rThis("tb_codumis")))
                    End If
                End If
            Next

            ' AcceptChanges marks the added rows as unchanged, so the caller sees them as original
            ' data rather than pending inserts.
            dttOut.AcceptChanges()
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            ' Only the local working table is cleared; dttOut keeps the collected codes.
            dttLocal.Clear()
        End Try
    End Function

    ''' <summary>
    ''' esegue controllo su ut_escomp in tabesco a seconda della data che prende in esame se effettivamente esiste un'esercizio contabile o meno
    ''' </summary>
    Public Overridable Function EscompFromDate(ByVal strDitta As String, ByVal dtDate As Date, ByRef nEscomp As Integer, ByRef dttEscomp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            ' BETWEEN includes both ends, so a date equal to tb_dtineser or tb_dtfieser matches
            ' that period.
            strSQL = "SELECT tabesco.* FROM tabesco " & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND " & CDataSQL(dtDate) & " BETWEEN tb_dtineser AND tb_dtfieser "
            dttEscomp = oCldBase.OpenRecordset(strSQL)
            ' When no period contains the date, nEscomp is left as passed in, but dttEscomp has
            ' still been replaced by the empty result.
            If dttEscomp.Rows.Count = 0 Then
                Return False
            Else
                ' With several matching rows, the code of the first one is used; without ORDER BY
                ' the database decides which row comes first.
                nEscomp = NTSCInt(dttEscomp.Rows(0)("tb_codesco"))
                Return True
            End If
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' recupera il file di release di business locale (non legato alla Applicazione, che potrebbe essere diverso)
    ''' </summary>
    ''' <param name="dttOut">restituisce i campi rel_maior, rel_pers</param>
    Public Overridable Function GetBusRelease(ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""

        Try
            ' When the shared dataset holds a RELEASE table, the cached copy is used instead of
            ' querying the database.
            If oApp.bDSShared And oApp.DSShared.Tables.Contains("RELEASE") Then
                ' Clone copies only the schema, so dttOut gets every column of the cached table,
                ' whereas the database path returns only rel_maior and rel_pers.
                dttOut = oApp.DSShared.Tables.Item("RELEASE").Clone()
                For Each ritem As DataRow In oApp.DSShared.Tables.Item("RELEASE").Select("rel_sw = 'BUSINESS'")
                    dttOut.ImportRow(ritem)
                Next
            Else
                ' The database path compares UPPER(rel_sw), while the cached path filters with
                ' DataTable.Select on rel_sw = 'BUSINESS'.
                strSQL = "SELECT rel_maior, rel_pers FROM release WHERE UPPER(rel_sw) = 'BUSINESS'"
                dttOut = oCldBase.OpenRecordset(strSQL)
            End If

            ' True is returned even when no BUSINESS row exists, so callers must check dttOut's
            ' row count.
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

#Region "Gestione concorrenza Documento/Ordine da ERP (salvato in TTKEYS)"

    ''' <summary>
    ''' Records a lock row for the given document and version, plus version-0 or versioned rows for
    ''' the documents its lines reference. ke_rigaa holds the session id.
    ''' </summary>
    Public Overridable Function DocumentLockAdd(ByVal strDitta As String, _
                                                ByVal dtControllaConcorrenzaOggettiDataLock As Date, _
                                                ByVal strTipork As String, _
                                                ByVal nAnno As Integer, _
                                                ByVal strSerie As String, _
                                                ByVal lNumdoc As Integer, _
                                                ByVal lVers As Integer) As Boolean
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Dim strIdSessione As String = ""
        Try
            ' Names longer than 18 characters skip locking yet report success; DocumentLockRemove
            ' applies the same test, so no rows are ever written or deleted for such users.
            If oApp.User.Nome.Length > 18 Then ' gestione utenti massimo 18 caratteri
                Return True
            End If

            ' The session id is the web message id in a web app, otherwise the operating-system
            ' process id.
            If IsWebApp() Then
                strIdSessione = oApp.WebIDMsg
            Else
                strIdSessione = Process.GetCurrentProcess.Id.ToString
            End If

            ' The lookup does not filter on user or session, so an existing lock held by anyone
            ' makes the method return True without inserting anything, including the linked rows.
            strSQL = "SELECT TOP 1 * FROM ttkeys " & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND instid = -1 AND ke_tipork = " & CStrSQL(strTipork) & _
                    " AND ke_anno = " & nAnno.ToString & _
                    " AND ke_serie = " & CStrSQL(strSerie) & _
                    " AND ke_numdoc = " & lNumdoc.ToString & _
                    " AND ke_vers = " & lVers.ToString

            dt = oCldBase.OpenRecordset(strSQL)
            If dt.Rows.Count > 0 Then
                Return True
            Else

                ' This is the main lock row; the linked rows below reuse the same user, timestamp
                ' and session, so one DocumentLockRemove call clears them all.
                strSQL = "INSERT INTO ttkeys (codditt, instid, ke_codart, ke_datreg, " & _
                                            " ke_tipork, ke_anno, ke_serie, ke_numdoc, ke_vers, ke_rigaa) " & _
                " VALUES (" & CStrSQL(strDitta) & ", -1, " & CStrSQL(oApp.User.Nome) & ", " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock) & _
                ", " & CStrSQL(strTipork) & ", " & nAnno.ToString & _
                ", " & CStrSQL(strSerie) & ", " & lNumdoc.ToString & ", " & lVers.ToString & ", " & CStrSQL(strIdSessione) & ")"
                oCldBase.Execute(strSQL)

                ' Linked documents are found from the line tables, and which table is read depends
                ' on strTipork; any type not listed gets only the main row.
                Select Case strTipork
                    ' For "O" and "R", each distinct referenced document on movord lines with
                    ' nonzero mo_oanum gets one row with version 0; GROUP BY keeps several lines
                    ' pointing to the same document from producing duplicate rows.
                    Case "O", "R"
                        strSQL = "INSERT INTO ttkeys (codditt, instid, ke_codart, ke_datreg, " & _
                                                    " ke_tipork, ke_anno, ke_serie, ke_numdoc, ke_vers, ke_rigaa) " & _
                                    " SELECT " & CStrSQL(strDitta) & ", -1, " & CStrSQL(oApp.User.Nome) & ", " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock) & _
                                           ", " & " mo_oatipo, mo_oaanno, mo_oaserie, mo_oanum, 0, " & CStrSQL(strIdSessione) & _
                                    " FROM movord" & _
                                    " WHERE codditt = " & CStrSQL(strDitta) & _
                                    " AND mo_tipork = " & CStrSQL(strTipork) & " AND mo_anno = " & nAnno.ToString & " AND mo_serie = " & CStrSQL(strSerie) & " AND mo_numord = " & lNumdoc.ToString & _
                                    " AND mo_oanum <> 0 " & _
                                    " GROUP BY mo_oatipo, mo_oaanno, mo_oaserie, mo_oanum "
                        oCldBase.Execute(strSQL)
                        ' "R" also locks the documents referenced by the mo_oq* fields, keeping
                        ' their own version from mo_oqvers rather than 0.
                        If strTipork = "R" Then

                            strSQL = "INSERT INTO ttkeys (codditt, instid, ke_codart, ke_datreg, " & _
                                                         " ke_tipork, ke_anno, ke_serie, ke_numdoc, ke_vers, ke_rigaa) " & _
                                        " SELECT " & CStrSQL(strDitta) & ", -1, " & CStrSQL(oApp.User.Nome) & ", " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock) & _
                                               ", " & " mo_oqtipo, mo_oqanno, mo_oqserie, mo_oqnum, mo_oqvers, " & CStrSQL(strIdSessione) & _
                                        " FROM movord" & _
                                        " WHERE codditt = " & CStrSQL(strDitta) & _
                                        " AND mo_tipork = " & CStrSQL(strTipork) & " AND mo_anno = " & nAnno.ToString & " AND mo_serie = " & CStrSQL(strSerie) & " AND mo_numord = " & lNumdoc.ToString & _
                                        " AND mo_oqnum <> 0 " & _
                                        " GROUP BY mo_oqtipo, mo_oqanno, mo_oqserie, mo_oqnum, mo_oqvers "
                            oCldBase.Execute(strSQL)

                        End If

                    ' These types read movmag twice, once for the mm_or* references and once for
                    ' the mm_np* references, both with version 0. "D", "K" and "P" are not in this
                    ' list, so they get no linked rows.
                    Case "A", "B", "C", "E", "F", "I", "J", "L", "M", "N", "S", "T", "U", "Z"

                        strSQL = "INSERT INTO ttkeys (codditt, instid, ke_codart, ke_datreg, " & _
                                                     " ke_tipork, ke_anno, ke_serie, ke_numdoc, ke_vers, ke_rigaa) " & _
                                    " SELECT " & CStrSQL(strDitta) & ", -1, " & CStrSQL(oApp.User.Nome) & ", " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock) & _
                                           ", " & " mm_ortipo, mm_oranno, mm_orserie, mm_ornum, 0, " & CStrSQL(strIdSessione) & _
                                    " FROM movmag" & _
                                    " WHERE codditt = " & CStrSQL(strDitta) & _
                                    " AND mm_tipork = " & CStrSQL(strTipork) & " AND mm_anno = " & nAnno.ToString & _
                                    " AND mm_serie = " & CStrSQL(strSerie) & " AND mm_numdoc = " & lNumdoc.ToString & _
                                    " AND mm_ornum <> 0 " & _
                                    " GROUP BY mm_ortipo, mm_oranno, mm_orserie, mm_ornum "
                        oCldBase.Execute(strSQL)

                        strSQL = "INSERT INTO ttkeys (codditt, instid, ke_codart, ke_datreg, " & _
                                                    " ke_tipork, ke_anno, ke_serie, ke_numdoc, ke_vers, ke_rigaa) " & _
                                    " SELECT " & CStrSQL(strDitta) & ", -1, " & CStrSQL(oApp.User.Nome) & ", " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock) & _
                                           ", " & " mm_nptipo, mm_npanno, mm_npserie, mm_npnum, 0, " & CStrSQL(strIdSessione) & _
                                    " FROM movmag" & _
                                    " WHERE codditt = " & CStrSQL(strDitta) & _
                                    " AND mm_tipork = " & CStrSQL(strTipork) & " AND mm_anno = " & nAnno.ToString & _
                                    " AND mm_serie = " & CStrSQL(strSerie) & " AND mm_numdoc = " & lNumdoc.ToString & _
                                    " AND mm_npnum <> 0 " & _
                                    " GROUP BY mm_nptipo, mm_npanno, mm_npserie, mm_npnum "
                        oCldBase.Execute(strSQL)

                    ' "W" reads movprb instead of movmag, and only the mm_or* references.
                    Case "W"


                        strSQL = "INSERT INTO ttkeys (codditt, instid, ke_codart, ke_datreg, " & _
                                                     " ke_tipork, ke_anno, ke_serie, ke_numdoc, ke_vers, ke_rigaa) " & _
                                    " SELECT " & CStrSQL(strDitta) & ", -1, " & CStrSQL(oApp.User.Nome) & ", " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock) & _
                                           ", " & " mm_ortipo, mm_oranno, mm_orserie, mm_ornum, 0, " & CStrSQL(strIdSessione) & _
                                    " FROM movprb" & _
                                    " WHERE codditt = " & CStrSQL(strDitta) & _
                                    " AND mm_tipork = " & CStrSQL(strTipork) & " AND mm_anno = " & nAnno.ToString & _
                                    " AND mm_serie = " & CStrSQL(strSerie) & " AND mm_numdoc = " & lNumdoc.ToString & _
                                    " AND mm_ornum <> 0 " & _
                                    " GROUP BY mm_ortipo, mm_oranno, mm_orserie, mm_ornum "
                        oCldBase.Execute(strSQL)

                End Select
            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            ' Only the local lookup table is cleared here; the inserted rows remain until
            ' DocumentLockRemove runs.
            dt.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every lock row this user wrote with the given timestamp, whatever document, version
    ''' or session it names. For example, an "R" order that referenced two documents left three
    ''' rows, and one call removes all three.
    ''' </summary>
    Public Overridable Function DocumentLockRemove(ByVal strDitta As String, _
                                                    ByVal dtControllaConcorrenzaOggettiDataLock As Date) As Boolean
        Dim strSQL As String = ""
        Try
            If oApp.User.Nome.Length > 18 Then ' gestione utenti massimo 18 caratteri
                Return True
            End If
            ' The timestamp must be the exact value given to DocumentLockAdd; both sides format it
            ' with CDataOraSQL, so any difference in value leaves the rows in place.
            strSQL = "DELETE FROM ttkeys " & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND instid = -1 AND ke_codart = " & CStrSQL(oApp.User.Nome) & _
                    " AND ke_datreg = " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock)
            oCldBase.Execute(strSQL)

            ' True is returned even when nothing matched, so a repeated call is harmless.
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

#End Region

End Class
