' Adds three database helpers to the class, each built from a SQL string and run through
' oCldBase.OpenRecordset or oCldBase.Execute. CercaContrda finds the contrda row valid on a
' document date and hands four codes back through ByRef parameters. Caricattproesebappo copies
' proeseb rows into TTPROESEC under a caller-supplied instid. TrovaEsecIdDaPriana returns the
' highest pes_esecid for a pes_paprogr. Every method rewraps any exception as SOLNONEXException
' through GestError, passing the last SQL text, and empties its DataTable in Finally.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

#Region " Helpers "


    ''' <summary>
    ''' On a match, the four ByRef outputs get cd_codtcon, cd_codpcam, cd_codclaq and cd_codlivq and
    ''' the method returns True; when it returns False they are left untouched. Each branch first
    ''' tries a row for the exact article with cd_codsgme = 0. Only if that finds nothing does it
    ''' try a row whose cd_codart is a single space, keyed by the article's ar_sotgru. Results are
    ''' sorted by cd_dtinval DESC, so when several validity periods cover strDatdoc, the one
    ''' starting latest wins.
    ''' </summary>
    Public Overridable Function CercaContrda(ByVal strCodditt As String, ByVal strNomprog As String, ByVal strTipork As String, ByVal nMagimp As Integer, ByVal lConto As Integer, ByVal nCodcent As Integer,
                          ByVal strCodart As String, ByVal nCodcaum As Integer, ByVal nFase As Integer, ByVal strDatdoc As String, ByVal bCollaudiSuDocEmessi As Boolean,
                          ByRef nCodtcon As Integer, ByRef nCodpcam As Integer, ByRef nCodclaq As Integer, ByRef nCodlivq As Integer,
                          ByRef dbConn As System.Data.Common.DbConnection) As Boolean

        Dim obRecord As DataTable
        Dim strSQL As String = ""
        obRecord = New DataTable()
        ' Stays 0 when the article is not in artico, so the fallback queries then look for a
        ' blank-article row with cd_codsgme = 0.
        Dim nCodsgme As Integer = 0

        Try

            ' Every path that leaves through Exit Function before ControlloOK returns this False.
            CercaContrda = False


            ' Single quotes in the article code are doubled to keep the literal well formed, e.g.
            ' O'K is sent as 'O''K'.
            strSQL = "SELECT ar_sotgru from artico where ar_codart = '" + Replace(strCodart, "'", "''") + "' " _
                    & " AND codditt = " + CStrSQL(strCodditt) + " "

            obRecord = oCldBase.OpenRecordset(strSQL, , dbConn)
            If obRecord.Rows.Count > 0 Then
                nCodsgme = NTSCInt(obRecord.Rows(0)("ar_sotgru"))
            End If
            ' The rows are emptied before the variable is reassigned by the next query.
            obRecord.Clear()

            ' This branch matches on nCodcaum and forces cd_codcent = 0, ignoring nCodcent. The
            ' BSDBAVLA branch does the reverse.
            If strNomprog = "BSVEBOLL" Then

                ' The "T" case and the next case run identical query pairs; they differ only in
                ' which strTipork values reach them.
                If strTipork = "T" Then

                    strSQL = "SELECT * from contrda where cd_codart = '" + Replace(strCodart, "'", "''") + "' and cd_conto = " & lConto _
                        & " and cd_codsgme = 0 and cd_codcent = 0 and cd_fase = " & nFase & " and cd_codcaum = " & nCodcaum _
                        & " and cd_dtinval <= " + CDataSQL(strDatdoc) + " and cd_dtfival >= " + CDataSQL(strDatdoc) _
                        + " AND codditt = " + CStrSQL(strCodditt) + " order by cd_dtinval DESC "
                    obRecord = oCldBase.OpenRecordset(strSQL, , dbConn)
                    If obRecord.Rows.Count > 0 Then
                        nCodtcon = NTSCInt(obRecord.Rows(0)("cd_codtcon"))
                        nCodpcam = NTSCInt(obRecord.Rows(0)("cd_codpcam"))
                        nCodclaq = NTSCInt(obRecord.Rows(0)("cd_codclaq"))
                        nCodlivq = NTSCInt(obRecord.Rows(0)("cd_codlivq"))
                        obRecord.Clear()
                        GoTo ControlloOK
                    Else
                        obRecord.Clear()
                        ' The fallback ignores the article code and matches on the ar_sotgru value
                        ' read above. For example, an article whose ar_sotgru is 12 with no own
                        ' row matches a row with cd_codart ' ' and cd_codsgme 12.
                        strSQL = "SELECT * from contrda where cd_codart = ' ' and cd_conto = " & lConto & " and cd_codsgme = " & nCodsgme _
                            & " and cd_codcent = 0 and cd_fase = " & nFase & " and cd_codcaum = " & nCodcaum _
                            & " and cd_dtinval <= " + CDataSQL(strDatdoc) + " and cd_dtfival >= " + CDataSQL(strDatdoc) _
                            + " AND codditt = " + CStrSQL(strCodditt) + " order by cd_dtinval DESC "
                        obRecord = oCldBase.OpenRecordset(strSQL, , dbConn)
                        If obRecord.Rows.Count > 0 Then
                            nCodtcon = NTSCInt(obRecord.Rows(0)("cd_codtcon"))
                            nCodpcam = NTSCInt(obRecord.Rows(0)("cd_codpcam"))
                            nCodclaq = NTSCInt(obRecord.Rows(0)("cd_codclaq"))
                            nCodlivq = NTSCInt(obRecord.Rows(0)("cd_codlivq"))
                            obRecord.Clear()
                            GoTo ControlloOK
                        Else
                            obRecord.Clear()
                            CercaContrda = False
                            Exit Function
                        End If
                    End If

                ElseIf strTipork = "M" Or strTipork = "L" Or strTipork = "Z" Or (bCollaudiSuDocEmessi And (strTipork = "A" Or strTipork = "B")) Then

                    strSQL = "SELECT * from contrda where cd_codart = '" + Replace(strCodart, "'", "''") + "' and cd_conto = " & lConto _
                        & " and cd_codsgme = 0 and cd_codcent = 0 and cd_fase = " & nFase & " and cd_codcaum = " & nCodcaum _
                        & " and cd_dtinval <= " + CDataSQL(strDatdoc) + " and cd_dtfival >= " + CDataSQL(strDatdoc) _
                        + " AND codditt = " + CStrSQL(strCodditt) + " order by cd_dtinval DESC "
                    obRecord = oCldBase.OpenRecordset(strSQL, , dbConn)
                    If obRecord.Rows.Count > 0 Then
                        nCodtcon = NTSCInt(obRecord.Rows(0)("cd_codtcon"))
                        nCodpcam = NTSCInt(obRecord.Rows(0)("cd_codpcam"))
                        nCodclaq = NTSCInt(obRecord.Rows(0)("cd_codclaq"))
                        nCodlivq = NTSCInt(obRecord.Rows(0)("cd_codlivq"))
                        obRecord.Clear()
                        GoTo ControlloOK
                    Else
                        obRecord.Clear()
                        strSQL = "SELECT * from contrda where cd_codart = ' ' and cd_conto = " & lConto & " and cd_codsgme = " & nCodsgme _
                            & " and cd_codcent = 0 and cd_fase = " & nFase & " and cd_codcaum = " & nCodcaum _
                            & " and cd_dtinval <= " + CDataSQL(strDatdoc) + " and cd_dtfival >= " + CDataSQL(strDatdoc) _
                            + " AND codditt = " + CStrSQL(strCodditt) + " order by cd_dtinval DESC "
                        obRecord = oCldBase.OpenRecordset(strSQL, , dbConn)
                        If obRecord.Rows.Count > 0 Then
                            nCodtcon = NTSCInt(obRecord.Rows(0)("cd_codtcon"))
                            nCodpcam = NTSCInt(obRecord.Rows(0)("cd_codpcam"))
                            nCodclaq = NTSCInt(obRecord.Rows(0)("cd_codclaq"))
                            nCodlivq = NTSCInt(obRecord.Rows(0)("cd_codlivq"))
                            obRecord.Clear()
                            GoTo ControlloOK
                        Else
                            obRecord.Clear()
                            CercaContrda = False
                            Exit Function
                        End If

                    End If
                Else
                    ' Under BSVEBOLL, any other strTipork returns False without querying contrda.
                    CercaContrda = False
                    Exit Function

                End If

            ElseIf strNomprog = "BSDBAVLA" Then

                ' Matches cd_codcent = nCodcent and requires cd_codcaum = 0, so nCodcaum plays no
                ' part here.
                strSQL = "SELECT * from contrda where cd_codart = '" + Replace(strCodart, "'", "''") + "' and cd_conto = " & lConto _
                    & " and cd_codsgme = 0 and cd_codcent = " & nCodcent & " and cd_fase = " & nFase & " and cd_codcaum = 0 " _
                    + " and cd_dtinval <= " + CDataSQL(strDatdoc) + " and cd_dtfival >= " + CDataSQL(strDatdoc) _
                    + " AND codditt = " + CStrSQL(strCodditt) + " order by cd_dtinval DESC "
                obRecord = oCldBase.OpenRecordset(strSQL, , dbConn)
                ' Both successful cases in this branch reach ControlloOK by falling out of the If
                ' blocks rather than by GoTo.
                If obRecord.Rows.Count > 0 Then
                    nCodtcon = NTSCInt(obRecord.Rows(0)("cd_codtcon"))
                    nCodpcam = NTSCInt(obRecord.Rows(0)("cd_codpcam"))
                    nCodclaq = NTSCInt(obRecord.Rows(0)("cd_codclaq"))
                    nCodlivq = NTSCInt(obRecord.Rows(0)("cd_codlivq"))
                    obRecord.Clear()
                Else
                    obRecord.Clear()
                    strSQL = "SELECT * from contrda where cd_codart = ' ' and cd_conto = " & lConto & " and cd_codsgme = " & nCodsgme _
                        & " and cd_codcent = " & nCodcent & " and cd_fase = " & nFase & " and cd_codcaum = 0 " _
                        + " and cd_dtinval <= " + CDataSQL(strDatdoc) + " and cd_dtfival >= " + CDataSQL(strDatdoc) _
                        + " AND codditt = " + CStrSQL(strCodditt) + " order by cd_dtinval DESC "
                    obRecord = oCldBase.OpenRecordset(strSQL, , dbConn)
                    If obRecord.Rows.Count > 0 Then
                        nCodtcon = NTSCInt(obRecord.Rows(0)("cd_codtcon"))
                        nCodpcam = NTSCInt(obRecord.Rows(0)("cd_codpcam"))
                        nCodclaq = NTSCInt(obRecord.Rows(0)("cd_codclaq"))
                        nCodlivq = NTSCInt(obRecord.Rows(0)("cd_codlivq"))
                        obRecord.Clear()
                    Else
                        obRecord.Clear()
                        CercaContrda = False
                        Exit Function
                    End If
                End If


            End If

' Reached by GoTo after a BSVEBOLL match, by fall-through after a BSDBAVLA match, and also when
' strNomprog is neither name, in which case no contrda query runs and the outputs keep their
' values.
ControlloOK:
            CercaContrda = True
            Exit Function

        Catch ex As Exception

            ' strSQL holds the last statement built, so the error report carries the query that
            ' was running.
            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        Finally

            ' Runs on every exit, including the Exit Function paths inside Try.
            obRecord.Clear()

        End Try


    End Function


    ' questa viene chiamata da Bsdbavla
    Public Overridable Function Caricattproesebappo(strDitta As String, lIIttproesebappo As Integer, lCommeca As Integer, lTaskid As Integer,
                               ByRef dbConn As System.Data.Common.DbConnection) As Boolean

        ' Returns False only when TASKS has no row for lCommeca and lTaskid. Otherwise it inserts
        ' the matching proeseb rows into TTPROESEC tagged with instid lIIttproesebappo and returns
        ' True, even if nothing was inserted.
        Dim obRecord As DataTable
        obRecord = New DataTable()
        Dim strSQL As String = ""
        Dim strtsk_prevgrup As String = ""
        Dim ntsk_uidpadre As Integer = 0

        Try

            Caricattproesebappo = True

            ' Only tsk_prevgrup and tsk_uidpadre are read from the result; the first chooses the
            ' copy scope and the second selects the related tasks.
            strSQL = " SELECT tsk_uidpadre, tsk_darave, tsk_tipotask, tsk_gestcost, " _
                    & " tsk_prevgrup from TASKS " _
                    & " WHERE tsk_commeca = " & lCommeca & " and tsk_taskid = " & lTaskid _
                    & " And codditt = " + CStrSQL(strDitta)
            obRecord = oCldBase.OpenRecordset(strSQL, , dbConn)
            If obRecord.Rows.Count > 0 Then
                strtsk_prevgrup = NTSCStr(obRecord.Rows(0)("tsk_prevgrup"))
                ntsk_uidpadre = NTSCInt(obRecord.Rows(0)("tsk_uidpadre"))
            Else
                Caricattproesebappo = False
                Exit Function
            End If
            obRecord.Clear()

            ' qui devo inserire se non esiste riga per riga, ma da padre a figlio, prima il padre poi il figlio
            If strtsk_prevgrup = "N" Then

                ' The NOT EXISTS guard skips proeseb rows whose codditt, pes_commeca and
                ' pes_esecid already sit in TTPROESEC under the same instid. Repeated calls with
                ' one instid therefore add no duplicates. For example, calling once for each of
                ' two tasks with the same parent copies the parent's rows only on the first call.
                strSQL = "INSERT INTO TTPROESEC ( codditt, instid, " _
                & " pes_commeca,  pes_esecid, " _
                & " pes_taskid,  pes_qtaesec, " _
                & " pes_workesec,  pes_salcon, " _
                & " pes_pctworkcomp,  pes_diffwork, " _
                & " pes_remworkdop,  pes_diffqta, " _
                & " pes_remqtadop,  pes_costesec, " _
                & " pes_data,  pes_diffcost, " _
                & " pes_remcostdop,  pes_note,  pes_opnome,  pes_segno,  pes_tipork,  pes_ortipork, " _
                & " pes_oranno,  pes_orserie,  pes_ornum,  pes_orriga,  pes_mmtipork,  pes_mmanno, " _
                & " pes_mmserie,  pes_mmnum,  pes_mmriga,  pes_paprogr,  pes_olprogr, pes_elabor ) " _
                & " SELECT " + CStrSQL(strDitta) + ", " & lIIttproesebappo & ", " _
                & " pes_commeca,  pes_esecid, " _
                & " pes_taskid,  pes_qtaesec, " _
                & " pes_workesec,  pes_salcon, " _
                & " pes_pctworkcomp,  pes_diffwork, " _
                & " pes_remworkdop,  pes_diffqta, " _
                & " pes_remqtadop,  pes_costesec, " _
                & " pes_data,  pes_diffcost, " _
                & " pes_remcostdop,  pes_note,  pes_opnome,  pes_segno,  pes_tipork,  pes_ortipork, " _
                & " pes_oranno,  pes_orserie,  pes_ornum,  pes_orriga,  pes_mmtipork,  pes_mmanno, " _
                & " pes_mmserie,  pes_mmnum,  pes_mmriga,  pes_paprogr,  pes_olprogr, pes_elabor  " _
                & " FROM proeseb" _
                & " WHERE pes_commeca = " & lCommeca & " and pes_taskid = " & lTaskid _
                & " And proeseb.codditt = " + CStrSQL(strDitta) _
                & " And NOT EXISTS (SELECT codditt, pes_commeca, pes_esecid" _
                & " FROM ttproesec " _
                & " WHERE instid = " & lIIttproesebappo _
                & " And ttproesec.codditt = " + CStrSQL(strDitta) _
                & " And pes_commeca = " & lCommeca _
                & " And ttproesec.codditt = proeseb.codditt " _
                & " And ttproesec.pes_commeca = proeseb.pes_commeca " _
                & " And ttproesec.pes_esecid = proeseb.pes_esecid)"

                ' The insert runs on the caller's dbConn, so it goes through the same connection
                ' as the preceding TASKS query.
                oCldBase.Execute(strSQL, , dbConn)


            Else
                ' The join ties each proeseb row to its TASKS row by codditt, pes_commeca and
                ' pes_taskid, so the tsk_uidpadre filter can select the rows of every task under
                ' that parent.
                strSQL = "INSERT INTO TTPROESEC ( codditt, instid, pes_commeca, pes_esecid, " _
                    & " pes_taskid,  pes_qtaesec, " _
                    & " pes_workesec,  pes_salcon, " _
                    & " pes_pctworkcomp,  pes_diffwork, " _
                    & " pes_remworkdop,  pes_diffqta, " _
                    & " pes_remqtadop,  pes_costesec, " _
                    & " pes_data,  pes_diffcost, " _
                    & " pes_remcostdop,  pes_note,  pes_opnome,  pes_segno,  pes_tipork,  pes_ortipork, " _
                    & " pes_oranno,  pes_orserie,  pes_ornum,  pes_orriga,  pes_mmtipork,  pes_mmanno, " _
                    & " pes_mmserie,  pes_mmnum,  pes_mmriga,  pes_paprogr,  pes_olprogr, pes_elabor  ) " _
                    & " SELECT " + CStrSQL(strDitta) + ", " & lIIttproesebappo & ", " _
                    & " pes_commeca,  pes_esecid, " _
                    & " pes_taskid,  pes_qtaesec, " _
                    & " pes_workesec,  pes_salcon, " _
                    & " pes_pctworkcomp,  pes_diffwork, " _
                    & " pes_remworkdop,  pes_diffqta, " _
                    & " pes_remqtadop,  pes_costesec, " _
                    & " pes_data,  pes_diffcost, " _
                    & " pes_remcostdop,  pes_note,  pes_opnome,  pes_segno,  pes_tipork,  pes_ortipork, " _
                    & " pes_oranno,  pes_orserie,  pes_ornum,  pes_orriga,  pes_mmtipork,  pes_mmanno, " _
                    & " pes_mmserie,  pes_mmnum,  pes_mmriga,  pes_paprogr,  pes_olprogr, pes_elabor  " _
                    & " FROM PROESEB" _
                    & " inner join TASKS" _
                    & " ON (TASKS.codditt = PROESEB.codditt)" _
                    & " AND (TASKS.tsk_commeca = PROESEB.pes_commeca)" _
                    & " And (TASKS.tsk_taskid = PROESEB.pes_taskid) " _
                    & " WHERE proeseb.codditt = " + CStrSQL(strDitta) _
                    & " And pes_commeca = " & lCommeca _
                    & " and tsk_uidpadre = " & ntsk_uidpadre _
                    & " And NOT EXISTS (SELECT codditt, pes_commeca, pes_esecid" _
                    & " FROM ttproesec " _
                    & " WHERE instid = " & lIIttproesebappo _
                    & " and ttproesec.codditt = " + CStrSQL(strDitta) _
                    & " And pes_commeca = " & lCommeca _
                    & " And ttproesec.codditt = proeseb.codditt " _
                    & " And ttproesec.pes_commeca = proeseb.pes_commeca " _
                    & " And ttproesec.pes_esecid = proeseb.pes_esecid)"
                oCldBase.Execute(strSQL, , dbConn)

            End If

            ' Reached whichever scope ran, regardless of how many rows the insert added.
            Caricattproesebappo = True
            Exit Function

        Catch ex As Exception

            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        Finally

            obRecord.Clear()

        End Try


    End Function

    ''' <summary>
    ''' Returns the highest pes_esecid among rows with pes_tipork 'P' and pes_paprogr = lPaprogr, or
    ''' 0 when no row matches. strNometabProesec is spliced into the SQL as the table name, so it
    ''' must name a table with codditt, pes_tipork, pes_paprogr and pes_esecid. It also needs
    ''' pes_commeca or instid whenever the matching filter is applied.
    ''' </summary>
    Public Overridable Function TrovaEsecIdDaPriana(strDitta As String, strNometabProesec As String, lIITtproesec As Integer, lCommeca As Integer, lPaprogr As Integer) As Integer

        Dim obRecord As DataTable
        Dim strsql As String = ""
        obRecord = New DataTable()
        Dim nPes_esecid As Integer = 0

        Try

            strsql = "SELECT pes_esecid from " + strNometabProesec _
                & " where codditt = " + CStrSQL(strDitta) _
                & " And pes_tipork='P' and pes_paprogr = " & lPaprogr & " "
            ' A value of 0 means no filter. For example, lCommeca 0 with lIITtproesec 0 searches
            ' every pes_commeca and every instid of the firm.
            If Not lCommeca = 0 Then
                strsql = strsql + " and pes_commeca = " & lCommeca
            End If

            If lIITtproesec <> 0 Then
                strsql = strsql + " and instid = " & lIITtproesec
            End If
            ' Descending order puts the maximum pes_esecid in Rows(0).
            strsql = strsql + " order by pes_esecid DESC"


            ' This method has no connection parameter, so Nothing is passed for it, unlike the
            ' other two helpers.
            obRecord = oCldBase.OpenRecordset(strsql, , Nothing)
            If obRecord.Rows.Count > 0 Then
                nPes_esecid = NTSCInt(obRecord.Rows(0)("pes_esecid"))
            Else
                ' Returning 0 for "not found" assumes no real pes_esecid is 0; callers cannot tell
                ' the two apart.
                TrovaEsecIdDaPriana = 0
                Exit Function
            End If
            TrovaEsecIdDaPriana = nPes_esecid

        Catch ex As Exception

            ' The message includes the composed query, including the dynamic table name and any
            ' optional filters that were added.
            Throw New SOLNONEXException(GestError(ex, Me, strsql, oApp.InfoError, "", False))

        Finally

            obRecord.Clear()

        End Try

    End Function

#End Region

End Class
