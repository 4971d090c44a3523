' Collects data-access routines of CLDLBBASE that build SQL text by concatenation, run it through
' oCldBase.OpenRecordset and read the rows back. One routine decides whether an article's
' per-job-order flag may change by probing several movement tables for that article. A group of
' routines reads organig rows under optional filters, another rewrites a compact filter string
' into AND/OR clauses, and the last tests whether a document header exists. The methods share no
' state of their own. Each builds its statement in a local variable and, on any exception, wraps
' it with GestError and oApp.InfoError into a SOLNONEXException, so callers receive either a
' result or that exception.
#Region "Imports"

Imports SytaVan.CLN__STD
Imports System.Data.Common
Imports System.Text

#End Region

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

#Region " Dichiarazioni "

#End Region 'Dichiarazioni

#Region " Funzioni "
    ''' <summary>
    ''' Effettua le opportune verifiche sulla possibile variazione del flag
    ''' 'gestione per commessa'
    ''' (ar_commeca)
    ''' </summary>
    ''' <param name="strDitta"></param>
    ''' <param name="strCodart"></param>
    ''' <param name="bIsRoot"></param>
    ''' <param name="strOldValue"></param>
    ''' <param name="strNewValue"></param>
    ''' <param name="strMsgOut"></param>
    ''' <returns></returns>
    ''' <remarks>se restituisce False, significa che non è possibile 
    ''' effettuare il cambiamento</remarks>
    Public Overridable Function IsGescommUpdatable(ByVal strDitta As String, _
                                                   ByVal strCodart As String, _
                                                   ByVal bIsRoot As Boolean, _
                                                   ByVal strOldValue As String, _
                                                   ByVal strNewValue As String, _
                                                   ByRef strMsgOut As String) As Boolean

        ' strSQL is declared before the Try so that the Catch can hand whatever statement was
        ' being built or run to GestError.
        Dim strSQL As String = ""
        Dim dttArtico As New DataTable
        Dim dsT As DataSet
        ' Each flag enables one existence probe in the per-article loop. All of them start False,
        ' so any old/new pair not matched below, including equal values or codes other than N, O
        ' and S, runs no probe and ends with True.
        Dim bDoVerifyOrdlist As Boolean = False
        Dim bDoVerifyListprod As Boolean = False
        Dim bDoVerifyMovord As Boolean = False
        Dim bDoVerifyMovprb As Boolean = False
        Dim bDoVerifyMovmag As Boolean = False
        Dim bDoVerifyLotcdef As Boolean = False

        Try
            ' The transitions map to probes as follows. N to O enables ordlist, listprod and
            ' movord. N to S enables all six probes. O to N enables none. O to S, S to N and S to
            ' O enable movord, movprb, movmag and lotcdef.
            Select Case strOldValue
                Case "N"
                    Select Case strNewValue
                        Case "O"
                            bDoVerifyOrdlist = True
                            bDoVerifyListprod = True
                            bDoVerifyMovord = True
                        Case "S"
                            bDoVerifyOrdlist = True
                            bDoVerifyListprod = True
                            bDoVerifyMovord = True
                            bDoVerifyMovprb = True
                            bDoVerifyMovmag = True
                            bDoVerifyLotcdef = True
                    End Select
                Case "O"
                    Select Case strNewValue
                        Case "N"
                            'effettua il cambiamento
                        Case "S"
                            bDoVerifyMovord = True
                            bDoVerifyMovprb = True
                            bDoVerifyMovmag = True
                            bDoVerifyLotcdef = True
                    End Select

                Case "S"
                    Select Case strNewValue
                        Case "N"
                            bDoVerifyMovord = True
                            bDoVerifyMovprb = True
                            bDoVerifyMovmag = True
                            bDoVerifyLotcdef = True
                        Case "O"
                            bDoVerifyMovord = True
                            bDoVerifyMovprb = True
                            bDoVerifyMovmag = True
                            bDoVerifyLotcdef = True
                    End Select

            End Select

            ' With bIsRoot the check fans out to every article whose ar_codroot equals strCodart;
            ' otherwise it covers only the row for strCodart itself. If the query returns no rows,
            ' the loop body never runs and the change is allowed.
            If bIsRoot Then
                strSQL = " SELECT ar_codart" & _
                         " FROM artico" & _
                         " WHERE codditt = " & strDitta.CStrSQL & _
                         " AND ar_codroot = " & strCodart.CStrSQL & _
                         " ORDER BY ar_codart"

                dttArtico = oCldBase.OpenRecordset(strSQL)
            Else
                strSQL = " SELECT ar_codart" & _
                         " FROM artico" & _
                         " WHERE codditt = " & strDitta.CStrSQL & _
                         " AND ar_codart = " & strCodart.CStrSQL

                dttArtico = oCldBase.OpenRecordset(strSQL)
            End If


            ' Probes run per article in a fixed order: ordlist, listprod, movord, movprb, movmag,
            ' lotcdef. The first hit stops everything, so strMsgOut only ever describes that first
            ' article and archive.
            For Each dr As DataRow In dttArtico.Rows
                If bDoVerifyOrdlist Then
                    ' verifico che l'articolo non sia presente in proposte d'ordine senza commessa
                    strSQL = " SELECT TOP 1 ol_codart" & _
                             " FROM ordlist " & _
                             " WHERE ol_codart = " & CStrSQL(dr.Item("ar_codart")) & _
                             " AND ol_commeca = 0 " & _
                             " AND codditt = " & strDitta.CStrSQL

                    ' The result is read through the table named TMP. Only the presence of a row
                    ' matters, which is why the query asks for TOP 1.
                    dsT = oCldBase.OpenRecordset(strSQL, , "TMP")
                    If dsT.Tables("TMP").Rows.Count > 0 Then
                        dsT.Tables.Clear()
                        strMsgOut = oApp.Tr(Me, 128310605165850000, "Per l'articolo '" & NTSCStr(dr.Item("ar_codart")) & "'," & vbCrLf & _
                                      "non è possibile cambiare la 'Gestione per commessa', " & vbCrLf & _
                                      "in quanto esso è presente nell'archivio delle 'Proposte d'Ordine'," & vbCrLf & _
                                      "senza indicazione del numero di commessa.")
                        Return False
                    End If
                End If
                If bDoVerifyListprod Then
                    ' verifico che l'articolo non sia presente in liste produzione senza commessa
                    strSQL = " SELECT TOP 1 lp_codart" & _
                             " FROM listprod " & _
                             " WHERE lp_codart = " & CStrSQL(dr.Item("ar_codart")) & _
                             " AND lp_commeca = 0" & _
                             " AND codditt = " & strDitta.CStrSQL

                    dsT = oCldBase.OpenRecordset(strSQL, , "TMP")
                    If dsT.Tables("TMP").Rows.Count > 0 Then
                        dsT.Tables.Clear()
                        strMsgOut = oApp.Tr(Me, 128310605899986000, "Per l'articolo '" & NTSCStr(dr.Item("ar_codart")) & "'," & vbCrLf & _
                                      "non è possibile cambiare la 'Gestione per commessa', " & vbCrLf & _
                                      "in quanto esso è presente nell'archivio delle 'Liste di Produzione'," & vbCrLf & _
                                      "senza indicazione del numero di commessa.")
                        Return False
                    End If
                End If

                ' This probe is enabled by every transition except O to N, so almost any change of
                ' the flag depends on the article's order lines.
                If bDoVerifyMovord Then
                    'verifico che l'articolo non sia presente gli ordini senza commessa
                    strSQL = " SELECT TOP 1 mo_codart" & _
                             " FROM movord " & _
                             " WHERE mo_codart = " & CStrSQL(dr.Item("ar_codart")) & _
                             " AND codditt = " & strDitta.CStrSQL

                    ' Only for the N to O transition are orders restricted to those with
                    ' mo_commeca = 0. For every other transition that enables this probe, any
                    ' order line for the article blocks the change. For example, N to O passes
                    ' when all orders carry a job-order number, while S to N with the same orders
                    ' fails.
                    If strOldValue = "N" And strNewValue = "O" Then
                        strSQL &= " AND mo_commeca = 0"
                    End If

                    dsT = oCldBase.OpenRecordset(strSQL, , "TMP")
                    If dsT.Tables("TMP").Rows.Count > 0 Then
                        dsT.Tables.Clear()
                        ' The message mirrors the filter above. The text about the missing
                        ' job-order number is chosen only when the query was restricted to
                        ' mo_commeca = 0.
                        If strOldValue = "N" And strNewValue = "O" Then
                            strMsgOut = oApp.Tr(Me, 128310606546762000, "Per l'articolo '" & NTSCStr(dr.Item("ar_codart")) & "'," & vbCrLf & _
                                         "non è possibile cambiare la 'Gestione per commessa', " & vbCrLf & _
                                         "in quanto esso è presente nell'archivio degli 'Ordini/Impegni'," & vbCrLf & _
                                         "senza indicazione del numero di commessa.")

                        Else
                            strMsgOut = oApp.Tr(Me, 128310606546762001, "Per l'articolo '" & NTSCStr(dr.Item("ar_codart")) & "'," & vbCrLf & _
                                         "non è possibile cambiare la 'Gestione per commessa', " & vbCrLf & _
                                         "in quanto esso è presente nell'archivio degli 'Ordini/Impegni'.")
                        End If



                        Return False
                    End If
                End If

                ' This probe and the two that follow are enabled by N to S and by the O to S, S to
                ' N and S to O transitions. Each blocks on any row for the article, with no
                ' job-order filter.
                If bDoVerifyMovprb Then
                    'verifico che l'articolo non sia presente nelle note di prelievo
                    strSQL = " SELECT TOP 1 mm_codart" & _
                             " FROM movprb " & _
                             " WHERE mm_codart = " & CStrSQL(dr.Item("ar_codart")) & _
                             " AND codditt = " & strDitta.CStrSQL

                    dsT = oCldBase.OpenRecordset(strSQL, , "TMP")
                    If dsT.Tables("TMP").Rows.Count > 0 Then
                        dsT.Tables.Clear()
                        strMsgOut = oApp.Tr(Me, 128310606862506000, "Per l'articolo '" & NTSCStr(dr.Item("ar_codart")) & "'," & vbCrLf & _
                                     "non è possibile cambiare la 'Gestione per commessa', " & vbCrLf & _
                                     "in quanto esso è presente nell'archivio delle 'Note di Prelievo'.")
                        Return False
                    End If
                End If


                If bDoVerifyMovmag Then
                    'verifico che l'articolo non sia presente nei documenti di magazzino
                    strSQL = " SELECT TOP 1 mm_codart" & _
                             " FROM movmag " & _
                             " WHERE mm_codart = " & CStrSQL(dr.Item("ar_codart")) & _
                             " AND codditt = " & strDitta.CStrSQL

                    dsT = oCldBase.OpenRecordset(strSQL, , "TMP")
                    If dsT.Tables("TMP").Rows.Count > 0 Then
                        dsT.Tables.Clear()
                        strMsgOut = oApp.Tr(Me, 128310606862506002, "Per l'articolo '" & NTSCStr(dr.Item("ar_codart")) & "'," & vbCrLf & _
                                     "non è possibile cambiare la 'Gestione per commessa', " & vbCrLf & _
                                     "in quanto esso è presente nell'archivio dei 'Documenti di Magazzino'.")
                        Return False
                    End If
                End If

                If bDoVerifyLotcdef Then
                    'verifico che l'articolo non sia presente nell'archivio dei progressivi
                    strSQL = " SELECT TOP 1 ld_codart" & _
                             " FROM lotcdef " & _
                             " WHERE ld_codart = " & CStrSQL(dr.Item("ar_codart")) & _
                             " AND codditt = " & strDitta.CStrSQL

                    dsT = oCldBase.OpenRecordset(strSQL, , "TMP")
                    If dsT.Tables("TMP").Rows.Count > 0 Then
                        dsT.Tables.Clear()
                        strMsgOut = oApp.Tr(Me, 128310606862506001, "Per l'articolo '" & NTSCStr(dr.Item("ar_codart")) & "'," & vbCrLf & _
                                     "non è possibile cambiare la 'Gestione per commessa', " & vbCrLf & _
                                     "in quanto esso è presente nell'archivio dei 'Progressivi Definitivi'.")
                        Return False
                    End If
                End If

            Next 'dr 

            ' Reached when every article passed every enabled probe, or when there were no
            ' articles or no probes. In that case strMsgOut keeps the value the caller passed in.
            Return True 'effettua il cambiamento

        Catch ex As Exception
            ' Every failure is rethrown as SOLNONEXException together with the SQL text that was
            ' being run.
            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Restituisce gli organi del ruolo
    ''' </summary>
    ''' <param name="strDitta"></param>
    ''' <param name="lProgr"></param>
    ''' <param name="dttOut">Teble di Output con i dati richiesti 
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function GetOrganig(ByVal strDitta As String, ByVal lProgr As Integer, ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' Returns every column of the organig rows matching the company and og_progr. lProgr
            ' is concatenated as a plain number.
            strSQL = "SELECT * FROM organig WHERE codditt = " & strDitta.CStrSQL & _
                    " AND og_progr = " & lProgr

            ' dttOut receives the table even when it has no rows, so callers must check
            ' Rows.Count. The Boolean result is True on every path that does not throw.
            dttOut = oCldBase.OpenRecordset(strSQL)

            Return True
        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ' Nuova funzione che restituisce gli organi a seconda del CF|Personale
    ''' <summary>
    ''' Restituisce gli organi del ruolo
    ''' </summary>
    ''' <param name="strDitta"></param>
    ''' <param name="lConto"></param>
    ''' <param name="lCodlead"></param>
    ''' <param name="strRuolo"></param>
    ''' <param name="dttOut">Teble di Output con i dati richiesti 
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function GetOrganigFromConto(ByVal strDitta As String, ByVal lConto As Integer, ByVal lCodlead As Integer, ByVal strRuolo As String, ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""
        Try

            ' Only the company filter is mandatory, and each later condition is appended only when
            ' its argument is set. Passing 0, 0 and an empty role therefore returns every organig
            ' row of the company whose og_servdeleted is 'N'.
            strSQL = "SELECT organig.* FROM organig " & _
                    " WHERE organig.codditt = " & strDitta.CStrSQL

            ' A zero lConto or lCodlead means no filter on that column, so 0 cannot be used to
            ' search for rows whose stored value is 0.
            If lConto <> 0 Then
                strSQL &= " AND og_conto = " & lConto.ToString
            End If

            If lCodlead <> 0 Then
                strSQL &= " AND og_codlead = " & lCodlead.ToString
            End If

            If strRuolo <> "" Then
                ' The AttivaRuoliMultipli option is read from the OPZIONI settings with "0" as
                ' default and converted to Boolean. When it is on, a row matches if its own
                ' og_codruaz is the role or if orgaruoli links its og_progr to that role for the
                ' same company.
                If CType(GetSettingBus("OPZIONI", ".", ".", "AttivaRuoliMultipli", "0", " ", "0"), Boolean) Then

                    strSQL &= " AND (organig.og_codruaz = " & strRuolo.CStrSQL & " OR og_progr IN (SELECT og_progr FROM orgaruoli " & _
                                                                                " WHERE codditt = " & strDitta.CStrSQL & _
                                                                                "   AND orgaruoli.og_codruaz = " & strRuolo.CStrSQL & "))"

                Else

                    strSQL &= " AND organig.og_codruaz = " & strRuolo.CStrSQL

                End If
            End If

            ' Rows whose og_servdeleted holds any value other than 'N' are always excluded. The
            ' statement has no ORDER BY, so row order is whatever the database returns.
            strSQL &= " AND og_servdeleted = 'N'"

            ' As in GetOrganig, an empty table is a normal result, and the method still returns
            ' True.
            dttOut = oCldBase.OpenRecordset(strSQL)

            Return True
        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Restituisce gli organi del ruolo per verificare se quelli selezionati sono ancora validi
    ''' </summary>
    ''' <param name="strDitta"></param>
    ''' <param name="lConto"></param>
    ''' <param name="lCodlead"></param>
    ''' <param name="strRuolo"></param>
    ''' <param name="dttOut">Teble di Output con i dati richiesti 
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function GetOrganigDestFromConto(ByVal strDitta As String, ByVal lConto As Integer, ByVal lCodlead As Integer, ByVal strRuolo As String, ByRef dttOut As DataTable, ByVal strCoddest As String) As Boolean

        Dim strSQL As String = ""
        Try

            ' The conto, codlead and role filters that follow are built exactly as in
            ' GetOrganigFromConto. A change to those rules has to be made in both methods for the
            ' two lookups to agree.
            strSQL = "SELECT organig.* FROM organig" & _
                    " WHERE organig.codditt = " & strDitta.CStrSQL

            If lConto <> 0 Then
                strSQL &= " AND og_conto = " & lConto.ToString
            End If

            If lCodlead <> 0 Then
                strSQL &= " AND og_codlead = " & lCodlead.ToString
            End If

            If strRuolo <> "" Then
                If CType(GetSettingBus("OPZIONI", ".", ".", "AttivaRuoliMultipli", "0", " ", "0"), Boolean) Then

                    strSQL &= " AND (organig.og_codruaz = " & strRuolo.CStrSQL & " OR og_progr IN (SELECT og_progr FROM orgaruoli " & _
                                                                                " WHERE codditt = " & strDitta.CStrSQL & _
                                                                                "   AND orgaruoli.og_codruaz = " & strRuolo.CStrSQL & "))"

                Else

                    strSQL &= " AND organig.og_codruaz = " & strRuolo.CStrSQL

                End If
            End If

            ' Unlike the filters above, these conditions are always applied. Only rows with og_old
            ' = 'N', an og_dtfine not earlier than the current moment taken from Now, and
            ' og_coddest equal to strCoddest are returned. og_servdeleted is not tested here, and
            ' the rows come back sorted by og_progr.
            strSQL &= " AND og_old = 'N' " & _
                      " AND og_dtfine >= " & Now.CDataSQL & _
                      " AND og_coddest = " & strCoddest.CStrSQL & _
                      " ORDER BY organig.og_progr"

            ' dttOut may come back empty, and the method still returns True; the caller decides
            ' what an empty result means for its selection.
            dttOut = oCldBase.OpenRecordset(strSQL)

            Return True
        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''  Traduce e modifica la clausola Where, passatagli in ingresso, in una clausola Where valida per un database
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overridable Function TraduciWhere(ByVal strQuery As String, ByRef strSQL As String) As Boolean

        Dim strTrovato() As String = Nothing
        Dim strListafldOr() As String = Nothing
        Dim nCont As Integer = 0
        Dim nCont1 As Integer = 0
        Dim bInStringa As Boolean = False
        Dim sbWhere As New StringBuilder

        Try
            ' An empty strQuery leaves strSQL exactly as passed in and still returns True.
            If strQuery <> "" Then
                ' This first pass tracks whether the scan is inside a single-quoted literal by
                ' toggling on every apostrophe. A § found inside a literal is swapped for ▌ so the
                ' split below does not treat it as a clause separator. The swap keeps the string
                ' length, so the index stays valid.
                For nCont = 0 To strQuery.Length - 1
                    If strQuery.Chars(nCont) = "'"c Then
                        bInStringa = Not bInStringa
                    End If

                    If strQuery.Chars(nCont) = "§"c AndAlso bInStringa = True Then
                        strQuery = strQuery.Substring(0, nCont) & "▌"c & strQuery.Substring(nCont + 1)
                    End If
                Next

                'Sostituisce le clausole Or
                strTrovato = strQuery.Split("§"c)

                ' The incoming strSQL is the prefix, and each §-separated part is then appended as
                ' its own " AND (...)" group.
                sbWhere.Append(strSQL)

                For nCont = 0 To strTrovato.Length - 1
                    sbWhere.Append(" AND (")

                    ' Within a part, the first |-separated element is a prefix repeated before
                    ' each later element, and the elements are joined by OR. For example, "f=|1|2"
                    ' becomes "f=1 OR f= 2 OR f= " after the loop. The trim below then cuts the
                    ' last 4 + 2 = 6 characters, "OR f= ", leaving "f=1 OR f= 2 ", so the group is
                    ' " AND (f=1 OR f= 2 )".
                    strListafldOr = strTrovato(nCont).Split("|"c)
                    sbWhere.Append(strListafldOr(0))

                    ' A part with no | yields just " AND (part)", because this loop does not run
                    ' and the trim below is skipped.
                    For nCont1 = 1 To strListafldOr.Length - 1

                        sbWhere.Append(strListafldOr(nCont1))
                        sbWhere.Append(" OR ")
                        sbWhere.Append(strListafldOr(0))
                        sbWhere.Append(" ")

                    Next

                    ' The trim length of 4 plus the prefix length removes the trailing "OR", the
                    ' repeated prefix and the space after it. It keeps one space before the
                    ' closing parenthesis.
                    If strListafldOr.Length > 1 Then sbWhere = sbWhere.Remove(sbWhere.Length - (4 + strListafldOr(0).Length), 4 + strListafldOr(0).Length)

                    sbWhere.Append(")")
                Next

                ' Every § protected during the scan is restored here. The Replace covers the whole
                ' builder, including the original strSQL prefix.
                strSQL = sbWhere.Replace("▌", "§").ToString
            End If
            Return True

        Catch ex As Exception
            ' Unlike the other methods, the error report carries strQuery, possibly already
            ' rewritten, rather than an SQL statement.
            Throw New SOLNONEXException(GestError(ex, Me, strQuery, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Reports whether a document header with the given type, year, series and number exists for
    ''' the company. It looks in either testmags or testords depending on the type code.
    ''' </summary>
    Public Overridable Function IsDocRetail(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        Dim strTable As String = ""
        Dim strCampo As String = ""
        Dim strSQL As String = ""
        Dim dttDoc As New DataTable

        Try

            ' The type code picks both the table and the column prefix. The first list of letters
            ' maps to testmags with tms, while "#", "$", H, O, Q, R, V, X and Y map to testords
            ' with tds.
            Select Case strTipork
                Case "A", "B", "C", "D", "E", "F", "I", "J", "K", "L", "M", "N", "P", "S", "T", "U", "W", "Z"

                    strTable = "testmags"
                    strCampo = "tms"

                Case "#", "$", "H", "O", "Q", "R", "V", "X", "Y"

                    strTable = "testords"
                    strCampo = "tds"

            End Select

            ' Column names are built from the prefix. For example, strTipork "H" produces
            ' tds_tipork, tds_anno, tds_serie and tds_numdoc, queried against testords.
            strSQL = "SELECT " & strCampo & "_tipork FROM " & strTable & _
                     " WHERE codditt = " & strDitta.CStrSQL & _
                     " AND " & strCampo & "_tipork = " & strTipork.CStrSQL & _
                     " AND " & strCampo & "_anno = " & nAnno & _
                     " AND " & strCampo & "_serie = " & strSerie.CStrSQL & _
                     " AND " & strCampo & "_numdoc = " & lNumdoc

            dttDoc = oCldBase.OpenRecordset(strSQL)

            ' Only existence counts: one or more matching rows give True, and none give False.
            If dttDoc.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

#End Region


End Class
