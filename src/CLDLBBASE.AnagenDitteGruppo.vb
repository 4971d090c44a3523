' Copies the anagen row identified by lCodanag, and its destgen destinations, into the tables that
' link to it: the accounts in anagra and their destinations in destdiv, the company rows in
' tabanaz and their destinations in anazul, and the leads of those accounts. Each copy method runs
' as a fixed chain of SQL statements. The main record is updated first, then the destination rows
' that already exist, then the missing destinations are inserted. Every statement goes to the
' DBAZI database with the caller's dbConn. Separately, RiempiTtanconf fills the ttanconf work
' table for one INSTID, and it relies on CorreggiFiltroDitteGruppoPerQuery to turn a company list
' into an IN list. Every method turns any exception into a SOLNONEXException that carries the SQL
' being run at the time.
Imports System
Imports System.Data
Imports System.Data.Common

Imports System.Exception
Imports System.Runtime.InteropServices

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

    '--------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Copies the shared registry entry lCodanag onto every linked customer record. Then it
    ''' refreshes and completes their delivery addresses. Returns True, or throws SOLNONEXException
    ''' with the failing SQL.
    ''' </summary>
    Public Overridable Function AggiornaAnagraDaAnagen(ByVal strOrigine As String, ByVal lCodanag As Integer, ByVal strDitta As String, ByVal lConto As Integer, Optional ByRef dbConn As DbConnection = Nothing) As Boolean

        ' strSQL always holds the statement currently being built or run, so the Catch can hand
        ' the failing SQL to GestError; it starts as "" so a failure before any SQL is built
        ' reports an empty statement.
        Dim strSQL As String = ""
        Dim strAddWhere As String = ""

        Try
            ' When the sync starts from ANAGRA, the account that triggered it (company strDitta,
            ' account lConto) is left out of the anagra update; every other anagra row linked to
            ' lCodanag is updated. The OR keeps any row that differs from that account in either
            ' the company or the account number. Any other origin adds no filter.
            If strOrigine = "ANAGRA" Then
                strAddWhere = " AND (anagra.codditt <> " & CStrSQL(strDitta) & " Or anagra.an_conto <> " & lConto.ToString & ") "
            Else : strAddWhere = ""
            End If

            ' UPDATE ... FROM joins each anagra row to its anagen row by code and copies the
            ' listed fields. an_ultagg is set to the local time at the moment the string is built,
            ' and an_opnome to the current user's name, both as literals.
            strSQL = " UPDATE anagra " & _
                     " SET anagra.an_descr1 = anagen.ag_descr1, anagra.an_descr2 = anagen.ag_descr2, anagra.an_indir = anagen.ag_indir, anagra.an_cap = anagen.ag_cap, " & _
                     " anagra.an_citta = anagen.ag_citta, anagra.an_prov = anagen.ag_prov, anagra.an_stato = anagen.ag_stato, anagra.an_codfis = anagen.ag_codfis, " & _
                     " anagra.an_pariva = anagen.ag_pariva, anagra.an_telef = anagen.ag_telef, anagra.an_faxtlx = anagen.ag_faxtlx, anagra.an_valuta = anagen.ag_valuta, " & _
                     " anagra.an_codling = anagen.ag_codling, anagra.an_ultagg = " & CDataOraSQL(Now) & ", anagra.an_destin = anagen.ag_destin, anagra.an_destpag = anagen.ag_destpag, " & _
                     " anagra.an_note = anagen.ag_note, anagra.an_note2 = anagen.ag_note2, anagra.an_email = anagen.ag_email, anagra.an_website = anagen.ag_website, " & _
                     " anagra.an_usaem = anagen.ag_usaem, anagra.an_opnome = " & CStrSQL(oApp.User.Nome) & ", anagra.an_webuid = anagen.ag_webuid, anagra.an_webpwd = anagen.ag_webpwd, " & _
                     " anagra.an_sesso = anagen.ag_sesso, anagra.an_datnasc = anagen.ag_datnasc, anagra.an_citnasc = anagen.ag_citnasc, anagra.an_pronasc = anagen.ag_pronasc, " & _
                     " anagra.an_stanasc = anagen.ag_stanasc, anagra.an_codfisest = anagen.ag_codfisest, anagra.an_cell = anagen.ag_cell, anagra.an_titolo = anagen.ag_titolo, " & _
                     " anagra.an_persfg = anagen.ag_persfg, anagra.an_profes = anagen.ag_profes, anagra.an_condom = anagen.ag_condom, anagra.an_tpsogiva = anagen.ag_tpsogiva, " & _
                     " anagra.an_codcomu = anagen.ag_codcomu, anagra.an_destcorr = anagen.ag_destcorr, anagra.an_destsedel = anagen.ag_destsedel, anagra.an_destdomf = anagen.ag_destdomf, " & _
                     " anagra.an_destresan = anagen.ag_destresan, anagra.an_siglaric = anagen.ag_siglaric, anagra.an_cognome = anagen.ag_cognome, anagra.an_nome = anagen.ag_nome, " & _
                     " anagra.an_codcomn = anagen.ag_codcomn, anagra.an_nazion1 = anagen.ag_nazion1, anagra.an_nazion2 = anagen.ag_nazion2, " & _
                     " anagra.an_statofed = anagen.ag_statofed, anagra.an_soggresi = anagen.ag_soggresi, anagra.an_omocodice = anagen.ag_omocodice, " & _
                     " anagra.an_estcodiso = anagen.ag_estcodiso, anagra.an_estpariva = anagen.ag_estpariva, anagra.an_codrtac = anagen.ag_codrtac, " & _
                     " anagra.an_latitud = anagen.ag_latitud, anagra.an_longitud = anagen.ag_longitud " & _
                     " FROM anagra, anagen " & _
                     " WHERE anagra.an_codanag = anagen.ag_codanag And anagra.an_codanag = " & lCodanag.ToString & strAddWhere
            ' The same dbConn is passed to every statement in the method, so all three steps use
            ' whatever connection the caller supplied, or Nothing when it was omitted.
            oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            ' Refreshes the destdiv rows that already exist for every anagra account linked to
            ' lCodanag, matching destgen by destination code. strAddWhere is not applied here, so
            ' the originating account's destinations are refreshed as well.
            strSQL = "UPDATE destdiv SET " & _
                       " destdiv.dd_nomdest = destgen.dd_nomdest, destdiv.dd_nomdest2 = destgen.dd_nomdest2, " & _
                       " destdiv.dd_inddest = destgen.dd_inddest, destdiv.dd_capdest = destgen.dd_capdest, " & _
                       " destdiv.dd_locdest = destgen.dd_locdest, destdiv.dd_prodest = destgen.dd_prodest, " & _
                       " destdiv.dd_turno = destgen.dd_turno, destdiv.dd_telef = destgen.dd_telef, " & _
                       " destdiv.dd_codfis = destgen.dd_codfis, destdiv.dd_pariva = destgen.dd_pariva, " & _
                       " destdiv.dd_faxtlx = destgen.dd_faxtlx, destdiv.dd_email = destgen.dd_email, " & _
                       " destdiv.dd_usaem = destgen.dd_usaem, destdiv.dd_stato = destgen.dd_stato, " & _
                       " destdiv.dd_codcomu = destgen.dd_codcomu, destdiv.dd_codfisest = destgen.dd_codfisest, " & _
                       " destdiv.dd_statofed = destgen.dd_statofed, " & _
                       " destdiv.dd_latitud = destgen.dd_latitud, destdiv.dd_longitud = destgen.dd_longitud " & _
                       " FROM destdiv, anagra, destgen " & _
                       " WHERE destdiv.codditt = anagra.codditt " & _
                       " AND destdiv.dd_conto = anagra.an_conto " & _
                       " AND anagra.an_codanag = destgen.dd_codanag " & _
                       " AND destdiv.dd_coddest = destgen.dd_coddest " & _
                       " AND anagra.an_codanag = " & lCodanag
            ' Must run before the insert below, which adds only the destination codes still
            ' missing, so each destination is either updated here or inserted there, never both.
            oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            ' Inserts the destgen destinations that a linked account lacks. The NOT IN subquery is
            ' correlated to the current anagra row. Example: accounts A and B share lCodanag,
            ' destgen has codes 1 and 2, and A already has 1; the insert adds A/2, B/1 and B/2.
            ' Zone, agent and carrier columns, which destgen doesn't supply, get 0.
            strSQL = " INSERT INTO destdiv " & _
                     "(codditt, dd_conto, dd_coddest, dd_nomdest, dd_inddest, " & _
                       " dd_capdest, dd_locdest, dd_prodest, dd_turno, dd_telef, dd_codzona, " & _
                       " dd_codfis, dd_pariva, dd_faxtlx, dd_agente, dd_agente2, dd_email, " & _
                       " dd_usaem, dd_vett, dd_vett2, dd_nomdest2, dd_stato, dd_codcomu, " & _
                       " dd_codfisest, dd_statofed, dd_latitud, dd_longitud) " & _
                       "SELECT DISTINCT codditt, an_conto, dd_coddest, dd_nomdest, dd_inddest, dd_capdest, " & _
                       " dd_locdest, dd_prodest, dd_turno, dd_telef, 0, dd_codfis, dd_pariva, dd_faxtlx, 0, 0, " & _
                       " dd_email, dd_usaem, 0, 0, dd_nomdest2, dd_stato, dd_codcomu, dd_codfisest, dd_statofed, " & _
                       " dd_latitud, dd_longitud " & _
                       " FROM destgen inner join anagra on destgen.dd_codanag = anagra.an_codanag " & _
                       " WHERE dd_codanag = " & lCodanag.ToString & _
                       " AND dd_coddest NOT IN (SELECT dd_coddest FROM destdiv WHERE codditt = anagra.codditt AND dd_conto = an_conto AND destdiv.dd_coddest = destgen.dd_coddest)"
            oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
            ' Reached only when all three statements succeed; failures throw instead of returning
            ' False.
            Return True

        Catch ex As Exception
            ' GestError receives the last statement assigned to strSQL, so the thrown
            ' SOLNONEXException refers to the step that was running.
            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Follows the same three-step order as AggiornaAnagraDaAnagen, but for the tabanaz company
    ''' rows linked through tb_azcodanag and their anazul destinations. With origin TABANAZ, rows of
    ''' company strDitta are kept out of the first update only.
    ''' </summary>
    Public Overridable Function AggiornaTabanazDaAnagen(ByVal strOrigine As String, ByVal lCodanag As Integer, ByVal strDitta As String, Optional ByRef dbConn As DbConnection = Nothing) As Boolean

        Dim strSQL As String = ""
        Dim strAddWhere As String = ""

        Try
            ' Only the company code is compared here; unlike the anagra variant there is no
            ' account number in the exclusion.
            If strOrigine = "TABANAZ" Then
                strAddWhere = " And tabanaz.codditt <> " & CStrSQL(strDitta)
            Else : strAddWhere = ""
            End If
            ' Maps anagen fields onto the tb_az... columns. tb_azultagg gets the current local
            ' time and tb_azopnome the current user's name as literals.
            strSQL = " UPDATE tabanaz " & _
                    " SET tabanaz.tb_azrags1 = anagen.ag_descr1, tabanaz.tb_azrags2 = anagen.ag_descr2, tabanaz.tb_azindir = anagen.ag_indir, tabanaz.tb_azcap = anagen.ag_cap, " & _
                    " tabanaz.tb_azcitta = anagen.ag_citta, tabanaz.tb_azprov = anagen.ag_prov, tabanaz.tb_azstato = anagen.ag_stato, tabanaz.tb_azcodf = anagen.ag_codfis, " & _
                    " tabanaz.tb_azpiva = anagen.ag_pariva, tabanaz.tb_aztelef = anagen.ag_telef, tabanaz.tb_azfaxtlx = anagen.ag_faxtlx, tabanaz.tb_azultagg = " & CDataOraSQL(Now) & ", " & _
                    " tabanaz.tb_azemail = anagen.ag_email, tabanaz.tb_azwebsite = anagen.ag_website, " & _
                    " tabanaz.tb_azusaem = anagen.ag_usaem, tabanaz.tb_azopnome = " & CStrSQL(oApp.User.Nome) & ", tabanaz.tb_azwebuid = anagen.ag_webuid, tabanaz.tb_azwebpwd = anagen.ag_webpwd, " & _
                    " tabanaz.tb_sesso = anagen.ag_sesso, tabanaz.tb_datnasc = anagen.ag_datnasc, tabanaz.tb_locnasc = anagen.ag_citnasc, tabanaz.tb_pronasc = anagen.ag_pronasc, " & _
                    " tabanaz.tb_azstanasc = anagen.ag_stanasc, tabanaz.tb_azcodfisest = anagen.ag_codfisest, tabanaz.tb_azcell = anagen.ag_cell, tabanaz.tb_aztitolo = anagen.ag_titolo, " & _
                    " tabanaz.tb_azpersfg = anagen.ag_persfg, tabanaz.tb_azprofes = anagen.ag_profes, tabanaz.tb_azcondom = anagen.ag_condom, " & _
                    " tabanaz.tb_azcodcomu = anagen.ag_codcomu, tabanaz.tb_uldestcorr = anagen.ag_destcorr, tabanaz.tb_uldestsedel = anagen.ag_destsedel, tabanaz.tb_uldestdomf = anagen.ag_destdomf, " & _
                    " tabanaz.tb_uldestresan = anagen.ag_destresan, tabanaz.tb_azsiglaric = anagen.ag_siglaric, tabanaz.tb_azcognome = anagen.ag_cognome, tabanaz.tb_aznome = anagen.ag_nome, " & _
                    " tabanaz.tb_azcodcomn = anagen.ag_codcomn, tabanaz.tb_aznazion1 = anagen.ag_nazion1, tabanaz.tb_aznazion2 = anagen.ag_nazion2, " & _
                    " tabanaz.tb_azstatofed = anagen.ag_statofed, tabanaz.tb_azsoggresi = anagen.ag_soggresi, tabanaz.tb_azomocodice = anagen.ag_omocodice, " & _
                    " tabanaz.tb_azestcodiso = anagen.ag_estcodiso, tabanaz.tb_azestpariva = anagen.ag_estpariva, tabanaz.tb_azcodrtac = anagen.ag_codrtac, " & _
                    " tabanaz.tb_latitud = anagen.ag_latitud, tabanaz.tb_longitud = anagen.ag_longitud " & _
                    " FROM tabanaz, anagen " & _
                    " WHERE tabanaz.tb_azcodanag = anagen.ag_codanag " & _
                    " And tabanaz.tb_azcodanag = " & lCodanag.ToString & strAddWhere

            oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            ' Updates anazul rows of every company whose tabanaz row links to lCodanag, matching
            ' destgen by destination code. The origin filter is not applied, so the originating
            ' company's rows are refreshed too.
            strSQL = "UPDATE anazul SET " & _
                       " anazul.ul_nomdest = destgen.dd_nomdest, anazul.ul_nomdest2 = destgen.dd_nomdest2, " & _
                       " anazul.ul_inddest = destgen.dd_inddest, anazul.ul_capdest = destgen.dd_capdest, " & _
                       " anazul.ul_locdest = destgen.dd_locdest, anazul.ul_prodest = destgen.dd_prodest, " & _
                       " anazul.ul_turno = destgen.dd_turno, anazul.ul_telef = destgen.dd_telef, " & _
                       " anazul.ul_codfis = destgen.dd_codfis, anazul.ul_pariva = destgen.dd_pariva, " & _
                       " anazul.ul_faxtlx = destgen.dd_faxtlx, anazul.ul_email = destgen.dd_email, " & _
                       " anazul.ul_usaem = destgen.dd_usaem, anazul.ul_stato = destgen.dd_stato, " & _
                       " anazul.ul_codcomu = destgen.dd_codcomu, anazul.ul_codfisest = destgen.dd_codfisest, " & _
                       " anazul.ul_statofed = destgen.dd_statofed, " & _
                       " anazul.ul_latitud = destgen.dd_latitud, anazul.ul_longitud = destgen.dd_longitud " & _
                       " FROM anazul, tabanaz, destgen " & _
                       " WHERE anazul.codditt = tabanaz.codditt " & _
                       " AND anazul.ul_coddest = destgen.dd_coddest " & _
                       " AND tabanaz.tb_azcodanag = destgen.dd_codanag " & _
                       " And tabanaz.tb_azcodanag = " & lCodanag
            oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            ' Adds destgen destinations missing from anazul for each linked company. The NOT IN
            ' subquery is keyed on that company and the destination code, so a code already
            ' present for one company is still inserted for another.
            strSQL = " INSERT INTO anazul " & _
                       "(codditt, ul_coddest, ul_nomdest, ul_nomdest2, ul_inddest, " & _
                       " ul_capdest, ul_locdest, ul_prodest, ul_turno, ul_telef, ul_codfis, ul_pariva, " & _
                       " ul_faxtlx, ul_email, ul_usaem, ul_stato, ul_codcomu, ul_codfisest, ul_statofed, " & _
                       " ul_latitud, ul_longitud) " & _
                       "SELECT DISTINCT codditt, dd_coddest, dd_nomdest, dd_nomdest2, dd_inddest, " & _
                       " dd_capdest, dd_locdest, dd_prodest, dd_turno, dd_telef, dd_codfis, dd_pariva, " & _
                       " dd_faxtlx, dd_email, dd_usaem, dd_stato, dd_codcomu, dd_codfisest, dd_statofed, " & _
                       " dd_latitud, dd_longitud " & _
                       " FROM destgen INNER JOIN tabanaz on destgen.dd_codanag = tabanaz.tb_azcodanag " & _
                       " WHERE dd_codanag = " & lCodanag.ToString & _
                       " AND dd_coddest NOT IN (SELECT ul_coddest FROM anazul " & _
                       " WHERE anazul.codditt = tabanaz.codditt AND anazul.ul_coddest = destgen.dd_coddest)"
            oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
            Return True

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Gives each destination of the accounts linked to lCodanag a lead of its own where it has
    ''' none yet. It then refreshes the account-level and destination-level leads from anagra and
    ''' destdiv.
    ''' </summary>
    Public Overridable Function AggiornaLeadsDaAnagen(ByVal lCodanag As Integer, Optional ByRef dbConn As DbConnection = Nothing) As Boolean

        Dim strSQL As String = ""
        Dim dtDestSenzaLead As New DataTable, dtAnaext As New DataTable
        Dim bAnaext As Boolean = False
        Dim i As Integer = 0, iCodLead As Integer = 0

        Try

            ' Picks the destdiv rows with dd_codlead = 0 of linked accounts whose an_tipo is not
            ' 'S'. The inner join to leads with le_coddest = 0 means that only accounts which
            ' already have an account-level lead are picked; an account without one yields no
            ' rows. le_opinc comes from that lead.
            strSQL = "SELECT destdiv.codditt, an_codanag, dd_conto, dd_coddest, an_descr1, le_opinc " & _
                        " FROM (destdiv INNER JOIN anagra ON destdiv.codditt = anagra.codditt AND destdiv.dd_conto = anagra.an_conto) " & _
                        " INNER JOIN leads ON anagra.codditt = leads.codditt AND anagra.an_conto = leads.le_conto" & _
                        " WHERE an_tipo <> 'S' AND dd_codlead = 0 AND le_coddest = 0 AND an_codanag = " & lCodanag.ToString
            dtDestSenzaLead = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            ' The anaext probe runs only when there is something to process. bAnaext records
            ' whether anaext already holds any 'L' row, which decides whether each new lead also
            ' gets an anaext row.
            If dtDestSenzaLead.Rows.Count > 0 Then

                strSQL = "SELECT TOP 1 ax_tipork FROM anaext WHERE ax_tipork = 'L'"
                dtAnaext = oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
                If dtAnaext.Rows.Count > 0 Then bAnaext = True
                dtAnaext.Clear()

            End If

            ' For each destination, in order: obtain a lead code, stamp it on destdiv, ensure an
            ' acclead row exists, insert the lead, and optionally add the anaext row.
            For i = 0 To dtDestSenzaLead.Rows.Count - 1
                ' The value read with LegNuma from counter "C8" of the row's company is passed to
                ' AggNuma, and the value AggNuma returns becomes the lead code. Both calls use the
                ' caller's connection.
                iCodLead = LegNuma(NTSCStr(dtDestSenzaLead.Rows(i)("codditt")), "C8", " ", 0, True, dbConn)
                iCodLead = AggNuma(NTSCStr(dtDestSenzaLead.Rows(i)("codditt")), "C8", " ", 0, iCodLead, True, True, "", dbConn)

                ' Stamping dd_codlead moves the destination out of the dd_codlead = 0 selection,
                ' so a later run does not create a second lead for it.
                strSQL = "UPDATE destdiv SET dd_codlead = " & iCodLead.ToString & " WHERE codditt = " & CStrSQL(dtDestSenzaLead.Rows(i)("codditt")) & " AND dd_conto = " & NTSCInt(dtDestSenzaLead.Rows(i)("dd_conto")).ToString & _
                            " AND dd_coddest = " & NTSCInt(dtDestSenzaLead.Rows(i)("dd_coddest")).ToString
                oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

                ''Modifica del 02-12-2011: aggiunto utente predefinito per la visualizzazione e la modifica lead e opportunità
                strSQL = "SELECT opcr_codlead FROM acclead WHERE codditt = " & CStrSQL(dtDestSenzaLead.Rows(i)("codditt")) & " AND opcr_codlead = " & iCodLead
                ' The acclead row is inserted only when none exists for this company and lead
                ' code. Its user comes from the setting UtentePredefinitoCrm, read with "Admin"
                ' passed as the default arguments, and both flags are set to 'S'.
                If oCldBase.OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn).Rows.Count = 0 Then
                    strSQL = "INSERT INTO acclead (codditt, opcr_codlead, opcr_opnome, opcr_crmmod, opcr_crmvis) VALUES (" & _
                            CStrSQL(dtDestSenzaLead.Rows(i)("codditt")) & ", " & iCodLead & ", " & _
                            CStrSQL(GetSettingBus("BS--CLIE", "OPZIONI", ".", "UtentePredefinitoCrm", "Admin", " ", "Admin")) & ", 'S', 'S')"
                    oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
                End If

                ' The new lead takes the account's an_descr1 and the le_opinc of the account-level
                ' lead found above. le_coddest is set to the destination code, which is what the
                ' destination-level refresh at the end joins on.
                strSQL = "INSERT INTO leads (codditt, le_codlead, le_descr1, le_conto, le_coddest, le_opinc) " & _
                            " VALUES (" & CStrSQL(dtDestSenzaLead.Rows(i)("codditt").ToString) & ", " & iCodLead.ToString & ", " & _
                            CStrSQL(dtDestSenzaLead.Rows(i)("an_descr1").ToString) & ", " & NTSCInt(dtDestSenzaLead.Rows(i)("dd_conto")).ToString & ", " & _
                            NTSCInt(dtDestSenzaLead.Rows(i)("dd_coddest")).ToString & ", " & NTSCInt(dtDestSenzaLead.Rows(i)("le_opinc")).ToString & ") "
                oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

                ' The anaext row has account and destination set to 0 and type 'L'. Its ax_ultagg
                ' comes from the database's getdate(), not from the client clock used elsewhere.
                If bAnaext Then
                    strSQL = "INSERT INTO anaext (codditt, ax_conto, ax_coddest, ax_codlead, ax_tipork, ax_codart, ax_matric, ax_ultagg, ax_opnome) " & _
                            " VALUES (" & CStrSQL(dtDestSenzaLead.Rows(i)("codditt").ToString) & ", 0, 0, " & iCodLead.ToString & ", " & _
                            "'L', ' ', ' ', getdate(), " & CStrSQL(oApp.User.Nome) & ") "
                    oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)
                End If

            Next

            ' Releases the selected rows; the remaining statements work directly in SQL.
            dtDestSenzaLead.Clear()

            ' Refreshes the account-level leads (le_coddest = 0) from anagra, only for linked
            ' accounts with an_tipo 'C' and a non-zero account number. le_ultagg gets the client's
            ' local time, while le_servdtua gets the GMT time from DataGMT.
            strSQL = "UPDATE leads SET le_descr1 = an_descr1, le_descr2 = an_descr2, le_indir = an_indir, le_cap = an_cap, " & _
                     "le_citta = an_citta, le_prov = an_prov, le_codfis = an_codfis, le_pariva = an_pariva, " & _
                     "le_telef = an_telef, le_faxtlx = an_faxtlx, le_ultagg = " & CDataOraSQL(Now) & ", " & _
                     "le_note = an_note, le_stato = an_stato, le_note2 = an_note2, le_email = an_email, " & _
                     "le_website = an_website, le_usaem = an_usaem, le_codling = an_codling, le_opnome = " & CStrSQL(oApp.User.Nome) & ", le_webuid = an_webuid, " & _
                     "le_webpwd = an_webpwd, le_siglaric = an_siglaric, le_cell = an_cell, le_titolo = an_titolo, " & _
                     "le_latitud = an_latitud, le_longitud = an_longitud, le_servdtua = " & CDataOraSQL(Me.DataGMT) & _
                       " FROM anagra INNER JOIN leads ON anagra.codditt = leads.codditt AND anagra.an_conto = leads.le_conto" & _
                       " WHERE anagra.an_codanag = " & lCodanag.ToString & " AND anagra.an_tipo = 'C' AND leads.le_coddest = 0 AND anagra.an_conto <> 0"
            oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            ' Refreshes the destination-level leads from the destdiv row with the same company,
            ' account and destination code, again only for 'C' accounts with a non-zero account. A
            ' null dd_nomdest becomes ' ', and le_descr2 keeps at most the first 30 characters of
            ' dd_nomdest2.
            strSQL = "UPDATE leads SET le_descr1 = case when dd_nomdest is null Then ' ' Else dd_nomdest End, le_descr2 = SUBSTRING(dd_nomdest2, 1, 30), le_indir = dd_inddest, le_cap = dd_capdest, " & _
                    "le_citta = dd_locdest, le_prov = dd_prodest, le_codfis = dd_codfis, le_pariva = dd_pariva, " & _
                    "le_faxtlx = dd_faxtlx, le_ultagg = " & CDataOraSQL(Now) & ", " & _
                    "le_stato = dd_stato, le_email = dd_email, le_usaem = dd_usaem, le_latitud = dd_latitud, " & _
                    "le_longitud = dd_longitud, le_opnome = " & CStrSQL(oApp.User.Nome) & ", le_servdtua = " & CDataOraSQL(Me.DataGMT) & _
                      " FROM (destdiv INNER JOIN leads ON destdiv.codditt = leads.codditt AND destdiv.dd_conto = leads.le_conto AND destdiv.dd_coddest = leads.le_coddest) " & _
                      " INNER JOIN anagra ON anagra.codditt = destdiv.codditt AND anagra.an_conto = destdiv.dd_conto " & _
                      " WHERE anagra.an_codanag = " & lCodanag.ToString & " AND anagra.an_tipo = 'C' AND anagra.an_conto <> 0"
            oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, dbConn)

            Return True

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Returns the current UTC time of this machine's clock; the lead refreshes use it for
    ''' le_servdtua.
    ''' </summary>
    Public Overridable Function DataGMT() As Date

        Return My.Computer.Clock.GmtTime

    End Function

    ''' <summary>
    ''' Fills ttanconf for the given INSTID with the configuration fields of every account in the
    ''' listed companies. It then replaces selected fields with the values from anagpc wherever the
    ''' account's an_opzgest flags ask for them.
    ''' </summary>
    Public Overridable Function RiempiTtanconf(ByVal INSTID As Integer, ByVal strFiltrodittegruppo As String) As Boolean

        Dim strSQL As String = ""

        Try
            ' strDitta is passed as "", so an empty filter becomes '' and the IN clauses below
            ' match only accounts whose company code is a blank string.
            strFiltrodittegruppo = CorreggiFiltroDitteGruppoPerQuery("", strFiltrodittegruppo)
            ' Runs before the insert, which adds a row for every matching account without checking
            ' for rows already present under this INSTID.
            ResetTblInstId("TTANCONF", False, INSTID)

            ' an_pdcbase is not copied but derived: 'Standard-PR' when the account's chart
            ' (tabpcon) has tb_pcprof = 'S', otherwise 'Standard-AZ'. The inner join leaves out
            ' accounts whose an_codpcon has no tabpcon row.
            strSQL = "INSERT INTO ttanconf (instid, codditt, an_codpcon, an_pdcbase, an_conto, an_funzion, an_voceirap, an_varirap, an_pervari, an_indirap, an_indiidd, an_indiiddsit, an_azcom, an_ricmimp, an_ricmpro, an_stseimp, an_stsepro) " &
                        "SELECT " & INSTID.ToString & ", codditt, an_codpcon, "
            strSQL += "CASE WHEN tb_pcprof = 'S' THEN 'Standard-PR' ELSE 'Standard-AZ' END "
            strSQL &= ", an_conto, an_funzion, an_voceirap, an_varirap, an_pervari, an_indirap, an_indiidd, an_indiiddsit, an_azcom, an_ricmimp, an_ricmpro, an_stseimp, an_stsepro " &
                        "FROM anagra INNER JOIN tabpcon ON anagra.an_codpcon = tabpcon.tb_codpcon " &
                        "WHERE codditt IN ( " & strFiltrodittegruppo & " ) "
            ' Unlike the copy methods, these statements pass Nothing rather than a caller's
            ' connection.
            oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            'aggiorniamo voci automatiche (se necessario) dal sottoconto
            strSQL = "UPDATE ttanconf " &
                        "SET an_voceirap = CASE WHEN SUBSTRING(an_opzgest, 2, 1) = 'S' THEN pc_voceirap ELSE ttanconf.an_voceirap END, " &
                        "an_varirap = CASE WHEN SUBSTRING(an_opzgest, 2, 1) = 'S' THEN pc_varirap ELSE ttanconf.an_varirap END, " &
                        "an_pervari = CASE WHEN SUBSTRING(an_opzgest, 2, 1) = 'S' THEN pc_pervari ELSE ttanconf.an_pervari END," &
                        "an_indirap = CASE WHEN SUBSTRING(an_opzgest, 2, 1) = 'S' THEN pc_indirap ELSE ttanconf.an_indirap END," &
                        "an_indiidd = CASE WHEN SUBSTRING(an_opzgest, 3, 1) = 'S' THEN pc_indiidd ELSE ttanconf.an_indiidd END," &
                        "an_indiiddsit = CASE WHEN SUBSTRING(an_opzgest, 3, 1) = 'S' THEN pc_indiiddsit ELSE ttanconf.an_indiiddsit END," &
                        "an_azcom = CASE WHEN SUBSTRING(an_opzgest, 6, 1) = 'S' THEN pc_azcom ELSE ttanconf.an_azcom END," &
                        "an_ricmimp = CASE WHEN SUBSTRING(an_opzgest, 4, 1) = 'S' THEN pc_ricmimp ELSE ttanconf.an_ricmimp END, " &
                        "an_ricmpro = CASE WHEN SUBSTRING(an_opzgest, 4, 1) = 'S' THEN pc_ricmpro ELSE ttanconf.an_ricmpro END," &
                        "an_stseimp = CASE WHEN SUBSTRING(an_opzgest, 5, 1) = 'S' THEN pc_stseimp ELSE ttanconf.an_stseimp END," &
                        "an_stsepro = CASE WHEN SUBSTRING(an_opzgest, 5, 1) = 'S'THEN pc_stsepro ELSE ttanconf.an_stsepro END " &
                        "FROM (ttanconf INNER JOIN anagpc ON ttanconf.an_funzion = anagpc.pc_conto AND ttanconf.an_pdcbase = anagpc.pc_codpcon) " &
                        "INNER JOIN anagra ON ttanconf.codditt = anagra.codditt AND ttanconf.an_conto = anagra.an_conto " &
                        "WHERE ttanconf.codditt IN ( " & strFiltrodittegruppo & " ) And ttanconf.an_funzion <> 0 And instid = " & INSTID.ToString
            ' Positions 2 to 6 of anagra.an_opzgest act as flags. When a position holds 'S', its
            ' fields take the anagpc values of the row keyed by an_funzion and an_pdcbase: 2 sets
            ' voceirap, varirap, pervari and indirap; 3 sets indiidd and indiiddsit; 4 sets
            ' ricmimp and ricmpro; 5 sets stseimp and stsepro; 6 sets azcom. For example, a row
            ' flagged only at position 3 changes just the two indiidd fields. Rows with an_funzion
            ' 0 or no anagpc match keep the values copied from anagra.
            oCldBase.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            ' Returns True only after both statements run; any error throws instead.
            Return True

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
        End Try

    End Function

    ''' <summary>
    ''' Turns a comma-separated company list into a quoted list for an IN clause, falling back to
    ''' strDitta when the list is empty. Example: "01, '02'" loses its quotes to become "01, 02",
    ''' splits into "01" and " 02", builds "'01', '02', " and is returned as "'01', '02'".
    ''' </summary>
    Public Overridable Function CorreggiFiltroDitteGruppoPerQuery(ByVal strDitta As String, ByVal strFiltroDitteGruppo As String) As String

        Try

            If strFiltroDitteGruppo = "" Then strFiltroDitteGruppo = strDitta
            ' Stripping every single quote first makes quoted and bare input give the same result;
            ' Trim then removes the spaces around each code.
            Dim s() As String = strFiltroDitteGruppo.Replace("'", "").Split(","c)
            strFiltroDitteGruppo = ""
            For i As Integer = 0 To s.Length - 1
                strFiltroDitteGruppo &= "'" & s(i).Trim & "', "
            Next
            ' Split always returns at least one element, so the loop adds at least "'', "; this
            ' line drops the trailing ", " left by the last element.
            If strFiltroDitteGruppo.Length > 0 Then strFiltroDitteGruppo = strFiltroDitteGruppo.Substring(0, strFiltroDitteGruppo.Length - 2)
            Return strFiltroDitteGruppo

        Catch ex As Exception
            Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try

    End Function

End Class
