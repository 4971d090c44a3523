' Checks whether a document is already held open in another session by reading the ttkeys lock
' table, and builds a translated warning naming the holding user when it is. DocumentLockCheck
' first purges lock rows older than a day. It then looks for a lock on the document itself and,
' for order, warehouse and withdrawal types, follows the parent columns of movord, movmag or
' movprb to find a lock on the document this one refers to. TraduciTipork supplies the readable
' type name placed in that warning. Every query goes through oCldBase against the DBAZI database,
' and failures are rethrown as NTSException through GestError together with the last query text.
' CheckCausaleSplitPaymentFromTpbf is a separate lookup that tests the tb_tipmov of the tabcauc
' row linked to a tabtpbf code.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLDLBBASE
   Inherits System.MarshalByRefObject



#Region "Check Concorrenza da TTKeys"
#Region "Metodi Principali"
   ''' <summary>
   ''' Aggiorna le KEYS sulla base dati con chiave primaria composta da:
   ''' Ditta, tipo, anno, serie e numero
   ''' </summary>
   ''' <param name="strDitta">Codice Dita dell'oggetto</param>
   ''' <param name="dtControllaConcorrenzaOggettiDataLock">La data in cui è fatto l'oggetto NON SALVABILE</param>
   ''' <param name="strTipork">Strig indicante il tipo dell'oggetto</param>
   ''' <param name="nAnno">Anno dell'oggetto</param>
   ''' <param name="strSerie">Serie dell'oggetto</param>
   ''' <param name="lNumdoc">Numero dell'oggetto</param>
   ''' <param name="lVers">Versione dell'oggetto</param>
   ''' <param name="strMsgOut">Messaggio di errore (se c'è) di uscita</param>
   ''' <returns>Se si è connessi alla stessa risorsa o meno (a me me ritorna True)</returns>
   ''' <remarks>
   ''' Attenzione alcuni parametri in ingresso possono essere inesatti.
   ''' Esempio: Se l'oggetto analizzato è di tipo ORDINE MA se in un altro terminale è aperto un'OFFERTA 
   '''          che lo ha generato automaticamente allora tale metodo so agganca ANCHE a quella ttkeys senza
   '''          preoccuparsi del fatto che numeri, serie e tipi sono diversi.
   ''' </remarks>
   Public Overridable Function DocumentLockCheck(ByVal strDitta As String, ByVal dtControllaConcorrenzaOggettiDataLock As Date, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lVers As Integer, ByRef strMsgOut As String) As Boolean
      ' Holds the statement currently being run; the Catch block passes its value to GestError, so
      ' after a failure it carries the last query built.
      Dim strSQLQuery As String = ""
      ' Starts as an empty table so the Finally block can call Clear even when the method leaves
      ' before any query has run.
      Dim adoRs As DataTable = New DataTable
      ' VersioneTr is the translated word for version, fetched once; VersioneVal and AggiuntaMsg
      ' are rebuilt from whichever lock row is found.
      Dim VersioneTr As String = ""
      Dim VersioneVal As String = ""
      Dim AggiuntaMsg As String = ""

      Try
         ' Cleared first because callers can only detect a conflict from this text: every normal
         ' exit returns True, so an empty message is the only sign that no other session holds the
         ' document.
         strMsgOut = ""
         VersioneTr = oApp.Tr(Me, 130427113595536490, "Versione")

         'Controllo se l'utente è un utente di riserva e non controllo nulla
         If oApp.User.Nome.Length > 18 Then Return True

         'Tolgo tutte le chiavi che sono passati almeno un giorno significa che hanno 
         'lasciato l'area di bootstrap aperta
         strSQLQuery = "DELETE FROM ttkeys " & _
            " WHERE codditt = " & CStrSQL(strDitta) & " AND instid = -1" & _
            " AND ke_datreg < " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock.AddHours(-24))
         ' Purges, for this company only, lock rows with instid -1 whose ke_datreg is more than 24
         ' hours before the lock date, whatever document they belong to. For example, with a lock
         ' date of day 2 at 10:00, every such row registered before day 1 at 10:00 is deleted.
         ' Running this before the lookups means a lock left behind by a session that never closed
         ' cannot block the document. The user-name length check above returns before this, so
         ' users with names over 18 characters neither purge nor see conflicts.
         oCldBase.Execute(strSQLQuery, CLE__APP.DBTIPO.DBAZI, Nothing)

         ' Direct check on the same company, type, year, series and number. The NOT clause
         ' excludes only the caller's own row, identified by both the lock timestamp and the user
         ' name. A row written by the same user at another ke_datreg still counts as a conflict,
         ' and so does a row by another user at the same instant.
         strSQLQuery = "SELECT TOP 1 * FROM ttkeys " & _
                            " WHERE codditt = " & CStrSQL(strDitta) & " AND instid = -1" & _
                            " AND ke_tipork = " & CStrSQL(strTipork) & _
                            " AND ke_anno = " & nAnno.ToString & _
                            " AND ke_serie = " & CStrSQL(strSerie) & _
                            " AND ke_numdoc = " & lNumdoc.ToString & _
                            " AND NOT (ke_datreg = " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock) & _
                            " AND ke_codart = " & CStrSQL(oApp.User.Nome) & ")"

         adoRs = oCldBase.OpenRecordset(strSQLQuery, CLE__APP.DBTIPO.DBAZI, Nothing)

         ' TOP 1 has no ORDER BY, so when several rows match only one is reported, and which one
         ' is left to the database.
         If adoRs.Rows.Count > 0 Then
            ' The version suffix is shown only for a nonzero ke_vers: ke_vers 3 gives a comma, the
            ' translated word and 3, while ke_vers 0 gives an empty suffix.
            VersioneVal = ", " & VersioneTr & " " + adoRs.Rows(0).Item("ke_vers").ToString
            AggiuntaMsg = IIf(NTSCInt(adoRs.Rows(0).Item("ke_vers")) <> 0, VersioneVal, "").ToString

            ' The warning text goes through oApp.Tr with a fixed id. Its pipe-separated pieces
            ' carry the type name from TraduciTipork, the year, series, number and optional
            ' version of the lock row, its ke_codart (the column that holds the user name in these
            ' rows) and its ke_datreg.
            strMsgOut = oApp.Tr(Me, 129176018401035157 _
                                , "Attenzione: il documento di tipo '|" & TraduciTipork(adoRs.Rows(0).Item("ke_tipork").ToString) _
                                & "|', Anno |" & adoRs.Rows(0).Item("ke_anno").ToString _
                                & "|, Serie |'" & adoRs.Rows(0).Item("ke_serie").ToString _
                                & "'|, Numero |" & adoRs.Rows(0).Item("ke_numdoc").ToString & "| |" & AggiuntaMsg _
                                & "|" & vbCrLf _
                                & "è aperto dall'operatore '|" & adoRs.Rows(0).Item("ke_codart").ToString _
                                & "|' dal '|" & NTSCDate(adoRs.Rows(0).Item("ke_datreg")).ToString & "|'")

            ' A conflict still returns True; only strMsgOut tells it apart from the no-conflict
            ' exit at the end.
            Return True
         End If

         'Controllo se è cambianto il numero documento per i TIPORK:
         Select Case strTipork
            ' For order types the direct lookup is not enough: the movord rows of this document
            ' point to another document through the mo_oa columns, and a lock on that document is
            ' reported too.
            Case "O", "R" 'Ordini Fornitore e Impegni Cliente

               'Utilizzo come serie quella del padre e come numero il numero FITTIZIO
               strSQLQuery = "SELECT TOP 1 ttkeys.* FROM ttkeys" & _
                            " INNER JOIN movord ON ttkeys.codditt = movord.codditt " & _
                            " AND ttkeys.ke_tipork = movord.mo_oatipo" & _
                            " AND ttkeys.ke_anno = movord.mo_oaanno " & _
                            " AND ttkeys.ke_serie = movord.mo_oaserie" & _
                            " AND ttkeys.ke_numdoc = movord.mo_oanum " & _
                            " WHERE movord.codditt = " & CStrSQL(strDitta) & _
                            " AND instid = -1" & _
                            " AND mo_tipork = " & CStrSQL(strTipork) & _
                            " AND mo_anno = " & nAnno.ToString & _
                            " AND mo_serie = " & CStrSQL(strSerie) & _
                            " AND mo_numord = " & lNumdoc.ToString & _
                            " AND mo_oanum <> 0 " & _
                            " AND NOT (ke_datreg = " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock) & _
                            " AND ke_codart = " & CStrSQL(oApp.User.Nome) & ")"

               ' Only movord rows with a nonzero mo_oanum take part, so documents without that
               ' reference skip this check; the same NOT clause keeps the caller's own lock out.
               adoRs = oCldBase.OpenRecordset(strSQLQuery, CLE__APP.DBTIPO.DBAZI, Nothing)

               If adoRs.Rows.Count > 0 Then
                  VersioneVal = ", " & VersioneTr & " " + adoRs.Rows(0).Item("ke_vers").ToString
                  AggiuntaMsg = IIf(NTSCInt(adoRs.Rows(0).Item("ke_vers")) <> 0, VersioneVal, "").ToString

                  strMsgOut = oApp.Tr(Me, 129176112953476563 _
                                      , "Attenzione: il documento di tipo '|" & TraduciTipork(adoRs.Rows(0).Item("ke_tipork").ToString) _
                                      & "|', Anno |" & adoRs.Rows(0).Item("ke_anno").ToString _
                                      & "|, Serie |'" & adoRs.Rows(0).Item("ke_serie").ToString _
                                      & "'|, Numero |" & adoRs.Rows(0).Item("ke_numdoc").ToString & "| |" & AggiuntaMsg _
                                      & "|" & vbCrLf _
                                      & "è aperto (direttamente o indirettamente) dall'operatore '|" & adoRs.Rows(0).Item("ke_codart").ToString _
                                      & "|' dal '|" & NTSCDate(adoRs.Rows(0).Item("ke_datreg")).ToString & "|'")

                  Return True
               End If

               ' Only type R is also checked against the mo_oq columns, and here the version must
               ' match as well (ke_vers = mo_oqvers), so a lock on another version of that
               ' document is not reported.
               If strTipork = "R" Then
                  'Utilizzo come serie quella del padre e come numero il numero REALE
                  strSQLQuery = "SELECT TOP 1 ttkeys.* FROM ttkeys" & _
                            " INNER JOIN movord ON ttkeys.codditt = movord.codditt " & _
                            " AND ttkeys.ke_tipork = movord.mo_oqtipo" & _
                            " AND ttkeys.ke_anno = movord.mo_oqanno " & _
                            " AND ttkeys.ke_serie = movord.mo_oqserie" & _
                            " AND ttkeys.ke_numdoc = movord.mo_oqnum " & _
                            " AND ttkeys.ke_vers = movord.mo_oqvers" & _
                            " WHERE movord.codditt = " & CStrSQL(strDitta) & _
                            " AND instid = -1" & _
                            " AND mo_tipork = " & CStrSQL(strTipork) & _
                            " AND mo_anno = " & nAnno.ToString & _
                            " AND mo_serie = " & CStrSQL(strSerie) & _
                            " AND mo_numord = " & lNumdoc.ToString & _
                            " AND mo_oqnum <> 0 " & _
                            " AND NOT (ke_datreg = " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock) & _
                            " AND ke_codart = " & CStrSQL(oApp.User.Nome) & ")"

                  adoRs = oCldBase.OpenRecordset(strSQLQuery, CLE__APP.DBTIPO.DBAZI, Nothing)

                  If adoRs.Rows.Count > 0 Then
                     VersioneVal = ", " & VersioneTr & " " + adoRs.Rows(0).Item("ke_vers").ToString
                     AggiuntaMsg = IIf(NTSCInt(adoRs.Rows(0).Item("ke_vers")) <> 0, VersioneVal, "").ToString

                     strMsgOut = oApp.Tr(Me, 129176112981308594 _
                                         , "Attenzione: il documento di tipo '|" & TraduciTipork(adoRs.Rows(0).Item("ke_tipork").ToString) _
                                         & "|', Anno |" & adoRs.Rows(0).Item("ke_anno").ToString _
                                         & "|, Serie |'" & adoRs.Rows(0).Item("ke_serie").ToString _
                                         & "'|, Numero |" & adoRs.Rows(0).Item("ke_numdoc").ToString & "| |" & AggiuntaMsg _
                                         & "|" & vbCrLf _
                                         & "è aperto (direttamente o indirettamente) dall'operatore '|" & adoRs.Rows(0).Item("ke_codart").ToString _
                                         & "|' dal '|" & NTSCDate(adoRs.Rows(0).Item("ke_datreg")).ToString & "|'")

                     Return True
                  End If
               End If

            'Bolle di movimento, Buoni Prelievo, Note di addebito e ricevute fiscali,
            'Carico impianto o note di accredito, Carico xto lav terzi,
            'Note cedente o Fattura cedente, Carico da produzione, Movimento interno
            Case "A", "B", "C", "E", "F", "I", "J", "L", "M", "N", "S", "T", "U", "Z"

               'Utilizzo come serie quella del padre e come numero il numero FITTIZIO
               strSQLQuery = "SELECT TOP 1 ttkeys.* FROM ttkeys" & _
                            " INNER JOIN movmag ON ttkeys.codditt = movmag.codditt " & _
                            " AND ttkeys.ke_tipork = movmag.mm_ortipo" & _
                            " AND ttkeys.ke_anno = movmag.mm_oranno " & _
                            " AND ttkeys.ke_serie = movmag.mm_orserie" & _
                            " AND ttkeys.ke_numdoc = movmag.mm_ornum " & _
                            " WHERE movmag.codditt = " & CStrSQL(strDitta) & _
                            " AND instid = -1" & _
                            " AND mm_tipork = " & CStrSQL(strTipork) & _
                            " AND mm_anno = " & nAnno.ToString & _
                            " AND mm_serie = " & CStrSQL(strSerie) & _
                            " AND mm_numdoc = " & lNumdoc.ToString & _
                            " AND mm_ornum <> 0 " & _
                            " AND NOT (ke_datreg = " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock) & _
                            " AND ke_codart = " & CStrSQL(oApp.User.Nome) & ")"

               ' Warehouse movement types follow movmag instead, first through the mm_or columns;
               ' rows with mm_ornum 0 are left out.
               adoRs = oCldBase.OpenRecordset(strSQLQuery, CLE__APP.DBTIPO.DBAZI, Nothing)

               If adoRs.Rows.Count > 0 Then
                  VersioneVal = ", " & VersioneTr & " " + adoRs.Rows(0).Item("ke_vers").ToString
                  AggiuntaMsg = IIf(NTSCInt(adoRs.Rows(0).Item("ke_vers")) <> 0, VersioneVal, "").ToString

                  strMsgOut = oApp.Tr(Me, 129176113010029297 _
                                      , "Attenzione: il documento di tipo '|" & TraduciTipork(adoRs.Rows(0).Item("ke_tipork").ToString) _
                                      & "|', Anno |" & adoRs.Rows(0).Item("ke_anno").ToString _
                                      & "|, Serie |'" & adoRs.Rows(0).Item("ke_serie").ToString _
                                      & "'|, Numero |" & adoRs.Rows(0).Item("ke_numdoc").ToString & "| |" & AggiuntaMsg _
                                      & "|" & vbCrLf _
                                      & "è aperto (direttamente o indirettamente) dall'operatore '|" & adoRs.Rows(0).Item("ke_codart").ToString _
                                      & "|' dal '|" & NTSCDate(adoRs.Rows(0).Item("ke_datreg")).ToString & "|'")

                  Return True
               End If

               'Utilizzo come serie quella del padre e come numero il numero REALE
               strSQLQuery = "SELECT TOP 1 ttkeys.* FROM ttkeys" & _
                            " INNER JOIN movmag ON ttkeys.codditt = movmag.codditt " & _
                            " AND ttkeys.ke_tipork = movmag.mm_nptipo" & _
                            " AND ttkeys.ke_anno = movmag.mm_npanno " & _
                            " AND ttkeys.ke_serie = movmag.mm_npserie" & _
                            " AND ttkeys.ke_numdoc = movmag.mm_npnum " & _
                            " WHERE movmag.codditt = " & CStrSQL(strDitta) & _
                            " AND instid = -1" & _
                            " AND mm_tipork = " & CStrSQL(strTipork) & _
                            " AND mm_anno = " & nAnno.ToString & _
                            " AND mm_serie = " & CStrSQL(strSerie) & _
                            " AND mm_numdoc = " & lNumdoc.ToString & _
                            " AND mm_npnum <> 0 " & _
                            " AND NOT (ke_datreg = " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock) & _
                            " AND ke_codart = " & CStrSQL(oApp.User.Nome) & ")"

               ' Second movmag pass through the mm_np columns. Unlike the R case, no version join
               ' is made, so a lock on any version of that document matches.
               adoRs = oCldBase.OpenRecordset(strSQLQuery, CLE__APP.DBTIPO.DBAZI, Nothing)

               If adoRs.Rows.Count > 0 Then
                  VersioneVal = ", " & VersioneTr & " " + adoRs.Rows(0).Item("ke_vers").ToString
                  AggiuntaMsg = IIf(NTSCInt(adoRs.Rows(0).Item("ke_vers")) <> 0, VersioneVal, "").ToString

                  strMsgOut = oApp.Tr(Me, 129176113034111328 _
                                      , "Attenzione: il documento di tipo '|" & TraduciTipork(adoRs.Rows(0).Item("ke_tipork").ToString) _
                                      & "|', Anno |" & adoRs.Rows(0).Item("ke_anno").ToString _
                                      & "|, Serie |'" & adoRs.Rows(0).Item("ke_serie").ToString _
                                      & "'|, Numero |" & adoRs.Rows(0).Item("ke_numdoc").ToString & "| |" & AggiuntaMsg _
                                      & "|" & vbCrLf _
                                      & "è aperto (direttamente o indirettamente) dall'operatore '|" & adoRs.Rows(0).Item("ke_codart").ToString _
                                      & "|' dal '|" & NTSCDate(adoRs.Rows(0).Item("ke_datreg")).ToString & "|'")

                  Return True
               End If


            ' Type W reads movprb instead of movmag but uses the same mm_or columns, and it has no
            ' second pass.
            Case "W" 'Prelievo

               'Utilizzo come serie quella del padre e come numero il numero FITTIZIO
               strSQLQuery = "SELECT TOP 1 ttkeys.* FROM ttkeys" & _
                            " INNER JOIN movprb ON ttkeys.codditt = movprb.codditt " & _
                            " AND ttkeys.ke_tipork = movprb.mm_ortipo" & _
                            " AND ttkeys.ke_anno = movprb.mm_oranno " & _
                            " AND ttkeys.ke_serie = movprb.mm_orserie" & _
                            " AND ttkeys.ke_numdoc = movprb.mm_ornum " & _
                            " WHERE movprb.codditt = " & CStrSQL(strDitta) & _
                            " AND instid = -1" & _
                            " AND mm_tipork = " & CStrSQL(strTipork) & _
                            " AND mm_anno = " & nAnno.ToString & _
                            " AND mm_serie = " & CStrSQL(strSerie) & _
                            " AND mm_numdoc = " & lNumdoc.ToString & _
                            " AND mm_ornum <> 0 " & _
                            " AND NOT (ke_datreg = " & CDataOraSQL(dtControllaConcorrenzaOggettiDataLock) & _
                            " AND ke_codart = " & CStrSQL(oApp.User.Nome) & ")"

               adoRs = oCldBase.OpenRecordset(strSQLQuery, CLE__APP.DBTIPO.DBAZI, Nothing)

               If adoRs.Rows.Count > 0 Then
                  VersioneVal = ", " & VersioneTr & " " + adoRs.Rows(0).Item("ke_vers").ToString
                  AggiuntaMsg = IIf(NTSCInt(adoRs.Rows(0).Item("ke_vers")) <> 0, VersioneVal, "").ToString

                  strMsgOut = oApp.Tr(Me, 129176113060195313 _
                                      , "Attenzione: il documento di tipo '|" & TraduciTipork(adoRs.Rows(0).Item("ke_tipork").ToString) _
                                      & "|', Anno |" & adoRs.Rows(0).Item("ke_anno").ToString _
                                      & "|, Serie |'" & adoRs.Rows(0).Item("ke_serie").ToString _
                                      & "'|, Numero |" & adoRs.Rows(0).Item("ke_numdoc").ToString & "| |" & AggiuntaMsg _
                                      & "|" & vbCrLf _
                                      & "è aperto (direttamente o indirettamente) dall'operatore '|" & adoRs.Rows(0).Item("ke_codart").ToString _
                                      & "|' dal '|" & NTSCDate(adoRs.Rows(0).Item("ke_datreg")).ToString & "|'")

                  Return True
               End If

         End Select

         ' Reached when no lock is found, and also for types not listed in the Select (for example
         ' H or Q), which get only the direct check; strMsgOut is still empty here.
         Return True

      Catch ex As Exception
         ' Any failure, including one from the purge, is wrapped by GestError together with the
         ' last SQL text, so the function never returns False: callers get either True or an
         ' exception.
         Throw New NTSException(GestError(ex, Me, strSQLQuery, oApp.InfoError, "", False))

      Finally
         ' Empties the rows of the table adoRs refers to last; this runs on every exit, including
         ' the early returns.
         adoRs.Clear()

      End Try

   End Function

#End Region 'Metodi Principali


#Region "Metodi Privati"

   ''' <summary>
   ''' Maps a one-character document type code to an Italian description for the lock warning. Any
   ''' code not in the list, such as "K", is returned unchanged, so the message still shows the raw
   ''' code.
   ''' </summary>
   Public Overridable Function TraduciTipork(ByVal strTiporkIn As String) As String
      Dim strTiporkOut As String

      Try
         strTiporkOut = strTiporkIn  'Ritorna il parametro origianel se poi non lo traduce
         Select Case strTiporkIn

            ' The list covers the order, movmag and W types that DocumentLockCheck follows, as
            ' well as further types such as H, X or V that it only checks directly.
            Case "A" : strTiporkOut = "Fattura Imm. emessa"
            Case "B" : strTiporkOut = "DDT emesso"
            Case "C" : strTiporkOut = "Corrispettivo emesso"
            Case "E" : strTiporkOut = "Nota di Addeb. emessa"
            Case "F" : strTiporkOut = "Ric.Fiscale Emessa"
            Case "I" : strTiporkOut = "Riemissione Ric.Fiscali"
            Case "J" : strTiporkOut = "Nota Accr. ricevuta"
            Case "L" : strTiporkOut = "Fattura Imm. ricevuta"
            Case "M" : strTiporkOut = "DDT ricevuto"
            Case "N" : strTiporkOut = "Nota Accr. emessa"
            Case "S" : strTiporkOut = "Fatt.Ric.Fisc. Emessa"
            Case "T" : strTiporkOut = "Carico da produzione"
            Case "W" : strTiporkOut = "Nota di prelievo"
            Case "Z" : strTiporkOut = "Bolla di mov. interna"
            Case "R" : strTiporkOut = "Impegno cliente"
            Case "O" : strTiporkOut = "Ordine fornitore"
            Case "H" : strTiporkOut = "Ordine di produzione"
            Case "X" : strTiporkOut = "Impegno Trasferimento"
            Case "Q" : strTiporkOut = "Preventivo"
            Case "#" : strTiporkOut = "Impegno di commessa"
            Case "V" : strTiporkOut = "Impegno cliente aperto"
            Case "$" : strTiporkOut = "Ordine fornitore aperto"
            Case "!" : strTiporkOut = "Offerta"

         End Select

      Catch ex As Exception
         Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))

      End Try

      Return strTiporkOut

   End Function

#End Region 'Metodi Privati

#End Region '#Region "CONCORRENZA DA TTKeys"

#Region "Metodi Pubblici Manuali"

   ''' <summary>
   ''' Returns True when the tabtpbf row with code nCodtpbf for the company joins, through
   ''' tb_codcauc, to a tabcauc row whose tb_tipmov is 'P'. It returns False otherwise, including
   ''' when the code does not exist.
   ''' </summary>
   Public Overridable Function CheckCausaleSplitPaymentFromTpbf(ByVal strDitta As String, ByVal nCodtpbf As Integer) As Boolean
      Dim adoRsTabcauc As DataTable = New DataTable
      Dim strSQLTabcauc As String = ""

      Try
         ' Only the presence of a row matters; tb_tipmov is selected just to have a column, and
         ' nCodtpbf is concatenated as a plain number.
         strSQLTabcauc = "SELECT tb_tipmov FROM tabtpbf" & _
               " INNER JOIN tabcauc ON tabtpbf.tb_codcauc = tabcauc.tb_codcauc " & _
               " WHERE codditt = " & CStrSQL(strDitta) & _
               " AND tb_codtpbf = " & nCodtpbf & _
               " AND tb_tipmov = 'P'"
         adoRsTabcauc = oCldBase.OpenRecordset(strSQLTabcauc, CLE__APP.DBTIPO.DBAZI, Nothing)
         If adoRsTabcauc.Rows.Count > 0 Then
            Return True
         Else
            Return False
         End If
      Catch ex As Exception
         ' The query text is passed to GestError along with the exception, as in the lock check
         ' above.
         Throw New NTSException(GestError(ex, Me, strSQLTabcauc, oApp.InfoError, "", False))
      Finally
         ' Runs after both the True and the False returns.
         adoRsTabcauc.Clear()
      End Try
   End Function

#End Region

End Class
