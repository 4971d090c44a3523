' Checks, for one company, whether any article with a size scale (ar_codtagl <> 0) holds a nonzero
' quantity in a size slot whose scale description in tabtagl is a single space. The check runs
' only when bit value 4 of ModuliExtAcquistati is set. It then runs four queries in turn against
' the company database: ARTDEFXTC, ARTDEFTC, LOTCDEFTC and MOVMAGTC. Each query reports only its
' first offending row, and every hit appends a translated warning to the ByRef strErr, so the
' result is False if any of the four found a row. DecodificaDocumento turns a movement's mm_tipork
' letter into the document label used in the MOVMAGTC message.
Imports System
Imports System.Data
Imports System.Data.Common
Imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLI

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

#Region " Dichiarazioni "

#End Region

#Region " INIZIO - Procedure aggiunte alla BD eredità "

#Region "Constraint TaglieCoerenti"

    ''' <summary>
    ''' strDitta is embedded in each query through CStrSQL. strErr is reset on entry and collects up
    ''' to four messages, one per table, separated by line breaks. Database errors are rethrown as
    ''' NTSException and never turned into a False result.
    ''' </summary>
    Public Overridable Function CheckCoerenzaTaglieQtaTCO(ByVal strDitta As String, ByRef strErr As String) As Boolean
        Dim intCount As Integer = 0
        Dim strSQL As String = ""
        Dim dtrDettaglio As DataRow
        Dim dtbDettaglio As New DataTable
        Dim arrStr() As String

        Try

            strErr = ""
            ' Bit test on the purchased-modules mask: with a value of 6, 6 And 4 = 4, so the check
            ' runs; with a value of 3, 3 And 4 = 0, so it is skipped.
            Dim bConsDTC As Boolean = ((oApp.ActKey.ModuliExtAcquistati And 4) <> 0)


            ' When the module bit is off, no query runs and the check passes.
            If bConsDTC Then

            Else
                ' Returning from inside Try still runs the Finally block, which clears and
                ' disposes the empty table created at declaration.
                Return True
            End If

            '        CHECK DI CONTROLLI ARTICOLO PER COERENZA CON SCALA TAGLIE

            'controllo ARTDEFXTC

            strSQL = "SELECT TOP 1 ar_codart, ar_descr, adt_fase, tb_codtagl, tb_destagl" & _
                        " FROM artico" & _
                            " INNER JOIN artdefxtc ON artico.codditt = artdefxtc.codditt AND artico.ar_codart = artdefxtc.adt_codart" & _
                            " INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl" & _
                        " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                            " AND ar_codtagl <> 0" & _
                            " AND" & vbTab & "(("


            ' Appends 24 OR-ed terms, one per size slot, inside the group opened by "((" above.
            ' For intCount = 3, Right("03", 2) gives "03" and the term is " OR (tb_dest03 = ' '
            ' AND adt_esist03 <> 0)". For intCount = 12, Right("012", 2) gives "12". The first
            ' term gets no " OR ", and the 24th term adds ")" to close the inner group.
            intCount = 1
            Do While intCount <= 24
                arrStr = New String() {strSQL, _
                                       IIf(intCount > 1, " OR ", "").ToString(), _
                                       "(tb_dest", _
                                       Right("0" & intCount, 2), _
                                       " = ' ' AND adt_esist", _
                                       Right("0" & intCount, 2), _
                                       " <> 0)", _
                                       IIf(intCount = 24, ")", "").ToString()}
                strSQL = String.Concat(arrStr)
                intCount += 1
            Loop


            ' A second group over the adt_lesist columns is OR-ed with the first. A row therefore
            ' matches if either quantity set has a nonzero value on a slot whose description is
            ' blank.
            strSQL = strSQL & " OR ("


            intCount = 1
            Do While intCount <= 24
                arrStr = New String() {strSQL, _
                                       IIf(intCount > 1, " OR ", "").ToString(), _
                                       "(tb_dest", _
                                       Right("0" & intCount, 2), _
                                       " = ' ' AND adt_lesist", _
                                       Right("0" & intCount, 2), _
                                       " <> 0)", _
                                       IIf(intCount = 24, ")", "").ToString()}
                strSQL = String.Concat(arrStr)
                intCount += 1
            Loop

            ' Closes the outermost parenthesis opened by "((". Without it the WHERE clause would
            ' be unbalanced and the query would fail.
            strSQL = strSQL & ")"

            ' Because of TOP 1 with this ordering, only the offending row with the lowest article
            ' code is returned.
            strSQL = strSQL & " ORDER BY ar_codart"

            dtbDettaglio = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            ' Only the first row is used. Other offending articles are not reported until this one
            ' is corrected and the check is run again.
            If dtbDettaglio.Rows.Count > 0 Then
                dtrDettaglio = dtbDettaglio.Rows(0)
                ' This first message assigns strErr instead of appending, because strErr is always
                ' empty at this point.
                strErr = oApp.Tr(Me, 130785708013021476, "Attenzione!" & vbCrLf & _
                         "Per l'articolo '" & _
                            NTSCStr(dtrDettaglio("ar_codart")) & "|'" & _
                            IIf(NTSCStr(dtrDettaglio("ar_descr")).Trim() <> "", " - |" & NTSCStr(dtrDettaglio("ar_descr")).Trim() & "|", "").ToString() & vbCrLf & _
                         "Fase '|" & _
                            NTSCStr(dtrDettaglio("adt_fase")) & "|'" & vbCrLf & _
                         "Taglia '|" & _
                            NTSCStr(dtrDettaglio("tb_codtagl")) & "|'" & _
                            IIf(NTSCStr(dtrDettaglio("tb_destagl")).Trim() <> "", " - |" & NTSCStr(dtrDettaglio("tb_destagl")).Trim() & "|", "").ToString() & vbCrLf & _
                         "esistono progressivi definitivi articoli (ARTDEFXTC) su taglie non presenti in tabella scala taglie.")
                dtrDettaglio = Nothing
            End If
            ' The table is cleared and disposed before the variable is reused for the next query.
            ' The Finally block disposes whichever table is held when the method exits.
            dtbDettaglio.Clear()
            dtbDettaglio.Dispose()

            'controllo ARTDEFTC
            strSQL = "SELECT TOP 1 ar_codart, ar_descr, adt_magaz, adt_fase, tb_codtagl, tb_destagl" & _
                        " FROM artico" & _
                            " INNER JOIN artdeftc ON artico.codditt = artdeftc.codditt AND artico.ar_codart = artdeftc.adt_codart" & _
                            " INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl" & _
                        " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                            " AND ar_codtagl <> 0" & _
                            " AND" & vbTab & "("


            ' Unlike ARTDEFXTC, this query has a single group opened by one "(" and closed by the
            ' 24th term. Only the adt_esist columns are tested here.
            intCount = 1
            Do While intCount <= 24
                arrStr = New String() {strSQL, _
                                       IIf(intCount > 1, " OR ", "").ToString(), _
                                       "(tb_dest", _
                                       Right("0" & intCount, 2), _
                                       " = ' ' AND adt_esist", _
                                       Right("0" & intCount, 2), _
                                       " <> 0)", _
                                       IIf(intCount = 24, ")", "").ToString()}
                strSQL = String.Concat(arrStr)
                intCount += 1
            Loop


            strSQL = strSQL & " ORDER BY ar_codart"

            dtbDettaglio = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            If dtbDettaglio.Rows.Count > 0 Then
                dtrDettaglio = dtbDettaglio.Rows(0)
                ' A vbCrLf separator is added only when an earlier check already wrote a message,
                ' so the combined text has no leading blank line.
                strErr = strErr & IIf(strErr.Trim() <> "", vbCrLf, "").ToString() & _
                          oApp.Tr(Me, 130785708063804676, "Attenzione!" & vbCrLf & _
                         "Per l'articolo '" & _
                            NTSCStr(dtrDettaglio("ar_codart")) & "|'" & _
                            IIf(NTSCStr(dtrDettaglio("ar_descr")).Trim() <> "", " - |" & NTSCStr(dtrDettaglio("ar_descr")).Trim() & "|", "").ToString() & vbCrLf & _
                         "Magazzino '|" & _
                            NTSCStr(dtrDettaglio("adt_magaz")) & "|'" & vbCrLf & _
                         "Fase '|" & _
                            NTSCStr(dtrDettaglio("adt_fase")) & "|'" & vbCrLf & _
                         "Taglia '|" & _
                            NTSCStr(dtrDettaglio("tb_codtagl")) & "|'" & _
                            IIf(NTSCStr(dtrDettaglio("tb_destagl")).Trim() <> "", " - |" & NTSCStr(dtrDettaglio("tb_destagl")).Trim() & "|", "").ToString() & vbCrLf & _
                         "esistono progressivi definitivi articoli/magazzino (ARTDEFTC) su taglie non presenti in tabella scala taglie.")
                dtrDettaglio = Nothing
            End If
            dtbDettaglio.Clear()
            dtbDettaglio.Dispose()


            'controllo LOTCDEFTC
            strSQL = "SELECT TOP 1 ar_codart, ar_descr, adt_magaz, adt_commeca, adt_lotto," & _
                                " adt_fase, adt_ubicaz, tb_codtagl, tb_destagl" & _
                        " FROM artico" & _
                            " INNER JOIN lotcdeftc ON artico.codditt = lotcdeftc.codditt AND artico.ar_codart = lotcdeftc.adt_codart" & _
                            " INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl" & _
                        " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                            " AND ar_codtagl <> 0" & _
                            " AND" & vbTab & "("


            ' This is the same single-group test on adt_esist columns, applied to the LOTCDEFTC
            ' table. Its message carries the extra key fields selected above: warehouse, job
            ' order, lot, phase and location.
            intCount = 1
            Do While intCount <= 24
                arrStr = New String() {strSQL, _
                                       IIf(intCount > 1, " OR ", "").ToString(), _
                                       "(tb_dest", _
                                       Right("0" & intCount, 2), _
                                       " = ' ' AND adt_esist", _
                                       Right("0" & intCount, 2), _
                                       " <> 0)", _
                                       IIf(intCount = 24, ")", "").ToString()}
                strSQL = String.Concat(arrStr)
                intCount += 1
            Loop


            strSQL = strSQL & " ORDER BY ar_codart"

            dtbDettaglio = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            If dtbDettaglio.Rows.Count > 0 Then
                dtrDettaglio = dtbDettaglio.Rows(0)
                strErr = strErr & IIf(strErr.Trim() <> "", vbCrLf, "").ToString() & _
                         oApp.Tr(Me, 130785708110281070, "Attenzione!" & vbCrLf & _
                         "Per l'articolo '" & _
                            NTSCStr(dtrDettaglio("ar_codart")) & "|'" & _
                            IIf(NTSCStr(dtrDettaglio("ar_descr")).Trim() <> "", " - |" & NTSCStr(dtrDettaglio("ar_descr")).Trim() & "|", "").ToString() & vbCrLf & _
                         "Magazzino '|" & _
                            NTSCStr(dtrDettaglio("adt_magaz")) & "|'" & vbCrLf & _
                         "Commessa '|" & _
                            NTSCStr(dtrDettaglio("adt_commeca")) & "|'" & vbCrLf & _
                         "Lotto '|" & _
                            NTSCStr(dtrDettaglio("adt_lotto")) & "|'" & vbCrLf & _
                         "Fase '|" & _
                            NTSCStr(dtrDettaglio("adt_fase")) & "|'" & vbCrLf & _
                         "Ubicazione '|" & _
                            NTSCStr(dtrDettaglio("adt_ubicaz")) & "|'" & vbCrLf & _
                         "Taglia '|" & _
                            NTSCStr(dtrDettaglio("tb_codtagl")) & "|'" & _
                            IIf(NTSCStr(dtrDettaglio("tb_destagl")).Trim() <> "", " - |" & NTSCStr(dtrDettaglio("tb_destagl")).Trim() & "|", "").ToString() & vbCrLf & _
                         "esistono progressivi definitivi lotti/commesse/ubicazioni (LOTCDEFTC) su taglie non presenti in tabella scala taglie.")
                dtrDettaglio = Nothing
            End If
            dtbDettaglio.Clear()
            dtbDettaglio.Dispose()


            'controllo MOVMAGTC
            strSQL = "SELECT TOP 1 ar_codart, ar_descr, movmag.mm_anno, movmag.mm_tipork," & _
                               " movmag.mm_serie, movmag.mm_numdoc, movmag.mm_riga," & _
                               " movmag.mm_codart, tabtagl.tb_codtagl, tabtagl.tb_destagl" & _
                    " FROM movmag" & _
                        " INNER JOIN movmagtc ON" & _
                            " movmag.codditt = movmagtc.codditt AND movmag.mm_tipork = movmagtc.mm_tipork AND movmag.mm_anno = movmagtc.mm_anno AND" & _
                            " movmag.mm_serie = movmagtc.mm_serie AND movmag.mm_numdoc = movmagtc.mm_numdoc AND movmag.mm_riga = movmagtc.mm_riga" & _
                        " INNER JOIN artico ON movmag.codditt = artico.codditt AND movmag.mm_codart = artico.ar_codart" & _
                        " INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl" & _
                    " WHERE movmag.codditt = " & CStrSQL(strDitta) & _
                        " AND ar_codtagl <> 0" & _
                        " AND" & vbTab & "("


            ' The quantity columns here are mm_quant01 to mm_quant24 of the size detail. The
            ' detail is reached from movmag through its full key: tipork, anno, serie, numdoc and
            ' riga.
            intCount = 1
            Do While intCount <= 24
                arrStr = New String() {strSQL, _
                                       IIf(intCount > 1, " OR ", "").ToString(), _
                                       "(tb_dest", _
                                       Right("0" & intCount, 2), _
                                       " = ' ' AND mm_quant", _
                                       Right("0" & intCount, 2), _
                                       " <> 0)", _
                                       IIf(intCount = 24, ")", "").ToString()}
                strSQL = String.Concat(arrStr)
                intCount += 1
            Loop


            ' Sorting by the document key makes TOP 1 pick the lowest year, then the lowest type,
            ' series, number and line among the offending movements.
            strSQL = strSQL & " ORDER BY movmag.mm_anno, movmag.mm_tipork, movmag.mm_serie, movmag.mm_numdoc, movmag.mm_riga"

            dtbDettaglio = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            If dtbDettaglio.Rows.Count > 0 Then
                dtrDettaglio = dtbDettaglio.Rows(0)
                ' The document description is built from DecodificaDocumento, the number and the
                ' series (added only if the series is not blank), followed by the year. For
                ' example, tipork "B", numdoc 15 and serie "A" give "|D.D.T Emesso| N°|15/A| del
                ' |" followed by the year.
                strErr = strErr & IIf(strErr.Trim() <> "", vbCrLf, "").ToString() & _
                         oApp.Tr(Me, 130785708155360926, "Attenzione!" & vbCrLf & _
                         "Per l'articolo '" & _
                            NTSCStr(dtrDettaglio("ar_codart")) & "|'" & _
                            IIf(NTSCStr(dtrDettaglio("ar_descr")).Trim() <> "", " - |" & NTSCStr(dtrDettaglio("ar_descr")).Trim() & "|", "").ToString() & vbCrLf & _
                         "|" & DecodificaDocumento(NTSCStr(dtrDettaglio("mm_tipork"))) & "| N°|" & _
                                NTSCStr(dtrDettaglio("mm_numdoc")) & IIf(NTSCStr(dtrDettaglio("mm_serie")).Trim() <> "", "/" & NTSCStr(dtrDettaglio("mm_serie")).Trim(), "").ToString() & _
                         "| del |" & _
                                NTSCStr(dtrDettaglio("mm_anno")) & _
                         "|" & vbCrLf & _
                         "Taglia '|" & _
                            NTSCStr(dtrDettaglio("tb_codtagl")) & "|'" & _
                            IIf(NTSCStr(dtrDettaglio("tb_destagl")).Trim() <> "", " - |" & NTSCStr(dtrDettaglio("tb_destagl")).Trim() & "|", "").ToString() & vbCrLf & _
                         "esistono movimenti di magazzino (MOVMAGTC) su taglie non presenti in tabella scala taglie.")
                dtrDettaglio = Nothing
            End If
            dtbDettaglio.Clear()
            dtbDettaglio.Dispose()

            ' All four checks always run before this point. The outcome depends only on whether
            ' any of them left text in strErr.
            If strErr.Trim() <> "" Then
                Return False
            Else
                Return True
            End If

        Catch exErr As Exception
            ' strSQL still holds the query that was being built or run when the failure happened,
            ' so it is passed to GestError for the error report.
            Throw New NTSException(GestError(exErr, Me, strSQL, oApp.InfoError, "", False))
        Finally
            ' This block runs on every exit, including the early Return and the exception path. It
            ' disposes the table assigned last, which may already have been cleared and disposed
            ' after its check.
            dtbDettaglio.Clear()
            dtbDettaglio.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Maps a one-letter movement type to an Italian document label. Matching is an exact,
    ''' case-sensitive string comparison: "T" gives "Carico da Produzione", while "t", "G" or an
    ''' empty string give "". A Nothing argument compares equal to "" in Visual Basic, so it also
    ''' falls to Case Else.
    ''' </summary>
    Public Overridable Function DecodificaDocumento(ByVal strTipork As String) As String
        Dim strRes As String
        Try
            strRes = ""
            Select Case strTipork
                Case "A"
                    strRes = "Fattura Immediata Emessa"
                Case "B"
                    strRes = "D.D.T Emesso"
                Case "C"
                    strRes = "Corrispettivo Emesso"
                Case "D"
                    strRes = "Fattura Differita Emessa"
                Case "E"
                    strRes = "Note di Addebito Emessa"
                Case "F"
                    strRes = "Ricevuta Fiscale Emessa"
                Case "I"
                    strRes = "Riemissione Ricevuta Fiscale"
                Case "J"
                    strRes = "Nota di Accredito Ricevuta"
                Case "K"
                    strRes = "Fattura Differita Ricevuta"
                Case "L"
                    strRes = "Fattura Immediata Ricevuta"
                Case "M"
                    strRes = "D.D.T. Ricevuto"
                Case "N"
                    strRes = "Nota di Accredito Emessa"
                Case "P"
                    strRes = "Fattura/Ricevuta Fiscale Differita"
                Case "S"
                    strRes = "Fattura/Ricevuta Fiscale Emessa"
                Case "T"
                    strRes = "Carico da Produzione"
                Case "U"
                    strRes = "Scarico a Produzione"
                Case "W"
                    strRes = "Nota di Prelievo"
                Case "Z"
                    strRes = "Bolla di Movimentazione Interna"
                Case Else
                    strRes = ""
            End Select
        Catch exErr As Exception
            Throw New NTSException(GestError(exErr, Me, "", oApp.InfoError, "", False))
        End Try
        ' The label is returned untranslated. CheckCoerenzaTaglieQtaTCO embeds it in the text it
        ' passes to oApp.Tr.
        Return strRes
    End Function

#End Region

#End Region

End Class
