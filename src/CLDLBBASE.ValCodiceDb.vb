' Checks whether a code exists in a database table and returns its description, and optionally its
' whole record, to the caller. A registered custom implementation can take over the whole call. An
' empty or zero code is accepted without any query. Otherwise a large Select Case maps each known
' logical table name to a physical table, a description field and a ready-made WHERE filter. Any
' other name is resolved through the dalconf metadata rows, which give the table, key fields, key
' types, the per-company flag and the target database. The query is then answered from the shared
' in-memory dataset when allowed, or through oCldBase.OpenRecordset.
Imports System.Data.Common

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

#Region "Metodi"
#Region "Helper"

    ''' <summary>
    ''' Returns True when the code is empty or zero, or when at least one row matches, and False
    ''' when none does. strFilter1 to strFilter3 carry extra key values whose meaning depends on the
    ''' table case chosen below. A dbConn that is not Nothing is handed to OpenRecordset and also
    ''' turns off the shared-cache path.
    ''' </summary>
    Public Overridable Function ValCodiceDb(ByVal strCodice As String, ByVal strCodditt As String, ByVal strNomeTabella As String, ByVal strTipoCod As String, ByRef strDescampo As String, ByRef dttTable As DataTable, _
                                            ByVal strFilter1 As String, ByVal strFilter2 As String, ByVal strFilter3 As String, ByVal dbConn As DbConnection) As Boolean

#Region "Variabili locali"
        Dim strQuery As String = ""
        Dim strCampoChiave As String = ""
        Dim strNomeTab As String = ""
        Dim strCampoDesc As String = ""
        Dim strFiltroCondSql As String = ""
        ' Set only in Case Else, from dalconf and possibly IsPerDitta; it is what adds the codditt
        ' condition there.
        Dim bPerDitta As Boolean
        ' The explicit cases that set this keep it as given; in Case Else it is overwritten from
        ' the dl_db column.
        Dim bPerAzi As Boolean = False
        Dim strCampiChiave As String = ""
        ' Replaced by the result of OpenRecordset on the query paths; the shared-cache path
        ' returns before using it.
        Dim rsRecordset As New DataSet
        Dim dtrows As DataRow()
#End Region
        Try
            Dim oRet As Object = Nothing
            ' The arguments are packed in declaration order, so slot 4 is strDescampo and slot 5
            ' is dttTable; the custom hook reads and may replace them here.
            Dim oParams As New ArrayList(New Object() {strCodice, strCodditt, strNomeTabella, strTipoCod, strDescampo, dttTable, strFilter1, strFilter2, strFilter3, dbConn})
            ' When the check returns True the rest of the method is skipped: both ByRef outputs
            ' are read back from slots 4 and 5 and oRet becomes the Boolean result.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), oParams, oRet) Then
                strDescampo = NTSCStr(oParams(4))
                dttTable = oParams(5) ' oggetto di ritorno params(5)
                Return CBool(oRet) ' Valore Ritorno
            End If
#Region "InizioModifica"
            ' Cleared before the empty-code checks, so an early return never leaves the caller's
            ' old description in place.
            strDescampo = ""
            '(|= modificato a TipoCod per NUMERIC ma parametro tipo String e utilizzo NTSCDec per NULL e pulizia var 'DESCAMPO')
            If strTipoCod = "N" Then
                ' For numeric codes a value such as "0" counts as no code. The check uses the
                ' caller's strTipoCod, even though Case Else later replaces it with the dalconf
                ' key types.
                If NTSCDec(strCodice) = 0 Then
                    strCampoDesc = ""
                    ' A caller who passed a table gets back a new DataTable with no columns or
                    ' rows; Nothing stays Nothing.
                    If Not dttTable Is Nothing Then
                        dttTable = Nothing
                        dttTable = New DataTable
                    End If
                    Return True
                End If
            Else
                ' For other types only an exactly empty string counts as no code; a code made of
                ' spaces goes on to the lookup.
                If strCodice = "" Then
                    strCampoDesc = ""
                    If Not dttTable Is Nothing Then
                        dttTable = Nothing
                        dttTable = New DataTable
                    End If
                    Return True
                End If
            End If
#End Region

            ' Each explicit case sets strNomeTab, strCampoDesc and a complete filter. After the
            ' Select, the query uses only those three values plus bPerAzi.
            Select Case strNomeTabella
#Region "Tabelle Dell'Ambiente"
                Case "ANAGRACF", "ANAGRAFC"
                    strNomeTab = "anagra" : strCampoChiave = "an_conto" : strCampoDesc = "an_descr1"
                    ' These two names accept every an_tipo except 'S'. The next three cases pin
                    ' an_tipo to 'C', 'F' and 'S' on the same anagra table.
                    strFiltroCondSql = "an_tipo <> 'S' AND an_conto = " & CStrSQL(strCodice) & " AND codditt = " & CStrSQL(strCodditt)
                Case "ANAGRAC"
                    strNomeTab = "anagra" : strCampoChiave = "an_conto" : strCampoDesc = "an_descr1"
                    strFiltroCondSql = "an_tipo = 'C' AND an_conto = " & CStrSQL(strCodice) & " AND codditt = " & CStrSQL(strCodditt)
                Case "ANAGRAF"
                    strNomeTab = "anagra" : strCampoChiave = "an_conto" : strCampoDesc = "an_descr1"
                    strFiltroCondSql = "an_tipo = 'F' AND an_conto = " & CStrSQL(strCodice) & " AND codditt = " & CStrSQL(strCodditt)
                Case "ANAGRAS"
                    strNomeTab = "anagra" : strCampoChiave = "an_conto" : strCampoDesc = "an_descr1"
                    strFiltroCondSql = "an_tipo = 'S' AND an_conto = " & CStrSQL(strCodice) & " AND codditt = " & CStrSQL(strCodditt)
                Case "ANAGPC"
                    strNomeTab = "anagpc" : strCampoChiave = "pc_conto" : strCampoDesc = "pc_descr1"
                    ' Has no codditt condition; the row is chosen by the code plus strFilter1
                    ' against pc_codpcon.
                    strFiltroCondSql = "pc_conto = " & CStrSQL(strCodice) & " AND pc_codpcon = " & CStrSQL(strFilter1)
                Case "ARTFASI"
                    strNomeTab = "artfasi" : strCampoChiave = "af_codart" : strCampoDesc = "af_descr"
                    ' The code is compared numerically with af_fase, and strFilter1 supplies the
                    ' value for af_codart.
                    strFiltroCondSql = "af_fase = " & CDblSQL(strCodice) & " AND af_codart = " & CStrSQL(strFilter1) & " AND codditt = " & CStrSQL(strCodditt)
                Case "DESTDIV"
                    strNomeTab = "destdiv" : strCampoChiave = "dd_coddest" : strCampoDesc = "dd_nomdest"
                    ' Both the code and strFilter1 go through CDblSQL here, so both are treated as
                    ' numeric keys.
                    strFiltroCondSql = "dd_coddest = " & CDblSQL(strCodice) & " AND dd_conto = " & CDblSQL(strFilter1) & " AND codditt = " & CStrSQL(strCodditt)
                Case "TABSMEL"
                    strNomeTab = "tabsmel" : strCampoChiave = "tb_numsmel" : strCampoDesc = "tb_dessmel"
                    strFiltroCondSql = "tb_numsmel = " & CDblSQL(strCodice) & " AND tb_codsmel = " & CStrSQL(strFilter1) & " AND codditt = " & CStrSQL(strCodditt)

#Region "Aziendali"
                ' bPerAzi sends the query to the process database (DBPRC) and skips the shared
                ' cache.
                Case "ABI"
                    bPerAzi = True
                    strNomeTab = "abi" : strCampoChiave = "abiabi" : strCampoDesc = "abibanc"
                    ' With bPerAzi set, this and CAB skip the codditt condition and the shared
                    ' cache.
                    strFiltroCondSql = "abiabi = " & CStrSQL(strCodice)
                Case "CAB"
                    bPerAzi = True
                    strNomeTab = "abicab" : strCampoChiave = "abccab" : strCampoDesc = "abccomune"
                    strFiltroCondSql = "abccab = " & CStrSQL(strCodice) & " AND abcabi = " & CDblSQL(strFilter1)
                Case "TABCLAS"
                    strNomeTab = "tabclas" : strCampoChiave = "tb_codclas" : strCampoDesc = "tb_desclas"
                    strFiltroCondSql = "tb_codpcon = " & CStrSQL(strFilter1) & " AND tb_codclas = " & CDblSQL(strCodice)
                Case "TABMAST"
                    strNomeTab = "tabmast" : strCampoChiave = "tb_codmast" : strCampoDesc = "tb_desmast"
                    strFiltroCondSql = "tb_codpcon = " & CStrSQL(strFilter1) & " AND tb_codmast = " & CDblSQL(strCodice)
                Case "TABPECG"
                    ' The description field is the key field itself, so strDescampo receives the
                    ' stored code.
                    strNomeTab = "tabpecg" : strCampoChiave = "tb_codpecg" : strCampoDesc = "tb_codpecg"
                    strFiltroCondSql = "tb_codpecg = " & CDblSQL(strCodice)
                Case "TABPECE"
                    strNomeTab = "tabpece" : strCampoChiave = "tb_codpece" : strCampoDesc = "tb_codpece"
                    strFiltroCondSql = "tb_codpece = " & CDblSQL(strCodice)
#End Region

#Region "Per Ditta"
                Case "ANADITAC"
                    strNomeTab = "anaditac" : strCampoChiave = "codditt" : strCampoDesc = "codditt"
                    ' The code is itself the company code, and strCodditt plays no part in the
                    ' filter.
                    strFiltroCondSql = "codditt = " & CStrSQL(strCodice)
                Case "ANADITACS"
                    strNomeTab = "anaditacs" : strCampoChiave = "codditt" : strCampoDesc = "codditt"
                    strFiltroCondSql = "codditt = " & CStrSQL(strCodice)
                Case "ANADITACE"
                    strNomeTab = "anaditace" : strCampoChiave = "codditt" : strCampoDesc = "codditt"
                    ' Matches the code numerically against ae_numesco within the given company.
                    strFiltroCondSql = "ae_numesco = " & CDblSQL(strCodice) & " AND codditt = " & CStrSQL(strCodditt)
                Case "TABCAUS"
                    strNomeTab = "tabcaus" : strCampoChiave = "tb_codcaus" : strCampoDesc = "tb_descaus"
                    strFiltroCondSql = "tb_codcaus = " & CDblSQL(strCodice) & " AND tb_anno = " & CDblSQL(strFilter1)
                Case "TABPRCR"
                    strNomeTab = "tabprcr" : strCampoChiave = "tb_codprcr" : strCampoDesc = "tb_dtulrc"
                    strFiltroCondSql = "tb_codprcr = " & CDblSQL(strCodice) & " AND tb_escomp = " & CDblSQL(strFilter1) & " AND codditt = " & CStrSQL(strCodditt)
                Case "ANADITASD"
                    strNomeTab = "anaditasd" : strCampoChiave = "asd_numprogr" : strCampoDesc = "asd_desunpro"
                    strFiltroCondSql = "asd_numprogr = " & CDblSQL(strCodice) & " AND asd_numesco = " & CDblSQL(strFilter1) & " AND codditt = " & CStrSQL(strCodditt)
                Case "ANASTO"
                    strNomeTab = "anasto" : strCampoChiave = "as_codanag" : strCampoDesc = "as_codanag"
                    ' strFilter1 is a date, and both bounds are inclusive. For example, a date of
                    ' the 15th matches a row running from the 1st to the 31st, and also rows that
                    ' start or end on the 15th.
                    strFiltroCondSql = "as_codanag = " & CDblSQL(strCodice) & " AND as_datini <= " & CDataSQL(strFilter1) & " AND as_datfin >= " & CDataSQL(strFilter1)

#Region "Utente"
                Case "OPERAT"
                    strNomeTab = "operat" : strCampoChiave = "OpNome" : strCampoDesc = "OpNome"
                    strFiltroCondSql = "OpNome = " & CStrSQL(strCodice)
                    ' The order of this assignment relative to the others does not matter, since
                    ' bPerAzi is read only after the Select.
                    bPerAzi = True
#End Region
#End Region

#Region "Distinte d7"
                Case "TABD7PERCIP"
                    ' The description returned is the row's codditt value.
                    strNomeTab = "d7percip" : strCampoChiave = "pe_7codperc" : strCampoDesc = "codditt"
                    strFiltroCondSql = "pe_7codperc = " & CStrSQL(strCodice) & " AND codditt = " & CStrSQL(strCodditt)
#End Region

                Case "SUBCOMM"
                    strNomeTab = "subcomm" : strCampoChiave = "sco_subcommeca" : strCampoDesc = "sco_descr"
                    strFiltroCondSql = "sco_subcommeca = " & CStrSQL(strCodice) & " AND sco_commeca = " & CDblSQL(strFilter1) & " AND codditt = " & CStrSQL(strCodditt)

                Case "ARTMAGA"
                    strNomeTab = "artmaga" : strCampoChiave = "am_codmaga" : strCampoDesc = "am_codmaga"
                    ' Four conditions identify a row: the store (the code), the article
                    ' (strFilter1), the phase (strFilter2) and the company.
                    strFiltroCondSql = "am_codmaga = " & CDblSQL(strCodice) & " AND am_codart = " & CStrSQL(strFilter1) & " AND am_fase = " & CDblSQL(strFilter2) & " AND codditt = " & CStrSQL(strCodditt)
                Case "ARTPROX"
                    strNomeTab = "artprox" : strCampoChiave = "apx_codart" : strCampoDesc = "apx_codart"
                    strFiltroCondSql = "apx_codart = " & CStrSQL(strCodice) & " AND apx_fase = " & CDblSQL(strFilter1) & " AND codditt = " & CStrSQL(strCodditt)
                Case "ANALOTTI"
                    strNomeTab = "analotti" : strCampoChiave = "alo_codart" : strCampoDesc = "alo_codart"
                    strFiltroCondSql = "alo_lotto = " & CDblSQL(strCodice) & " AND alo_codart = " & CStrSQL(strFilter1) & " AND codditt = " & CStrSQL(strCodditt)
                Case "ANALOTTIX"
                    strNomeTab = "analotti" : strCampoChiave = "alo_codart" : strCampoDesc = "alo_codart"
                    ' Differs from ANALOTTI only in matching the code as a string against
                    ' alo_lottox instead of numerically against alo_lotto.
                    strFiltroCondSql = "alo_lottox = " & CStrSQL(strCodice) & " AND alo_codart = " & CStrSQL(strFilter1) & " AND codditt = " & CStrSQL(strCodditt)
                Case "ARTVAL"
                    strNomeTab = "artval" : strCampoChiave = "ax_codart" : strCampoDesc = "ax_descr"
                    strFiltroCondSql = "ax_codart = " & CStrSQL(strCodice) & " AND ax_codvalu = " & CDblSQL(strFilter1) & " AND codditt = " & CStrSQL(strCodditt)

#Region "Gestione Master/Detail TRC"
                Case "PROFIL"
                    bPerAzi = True
                    strNomeTab = "profil" : strCampoChiave = "prf_codice" : strCampoDesc = "prf_nome"
                    strFiltroCondSql = "prf_codice = " & CStrSQL(strCodice)
                Case "TRCFLD"
                    bPerAzi = True
                    strNomeTab = "trcfld" : strCampoChiave = "trc_codice" : strCampoDesc = "trc_descr"
                    strFiltroCondSql = "trc_codice = " & CStrSQL(strCodice)
                Case "TRCVAL"
                    bPerAzi = True
                    strNomeTab = "trcval" : strCampoChiave = "trv_codice" : strCampoDesc = "trv_valbus"
                    strFiltroCondSql = "trv_codice = " & CStrSQL(strCodice)
#End Region

                Case "SCHTBL"
                    bPerAzi = True
                    strNomeTab = "schtbl" : strCampoChiave = "sct_nometab" : strCampoDesc = "sct_desctab"
                    strFiltroCondSql = "sct_nometab = " & CStrSQL(strCodice)
                Case "SCHFLD"
                    bPerAzi = True
                    strNomeTab = "schfld" : strCampoChiave = "scf_order" : strCampoDesc = "scf_nomefld"
                    ' The code names the table, and strFilter1 is the numeric field order.
                    strFiltroCondSql = "scf_nometab = " & CStrSQL(strCodice) & " AND scf_order = " & CDblSQL(strFilter1)

                Case "MAPTBL"
                    bPerAzi = True
                    strNomeTab = "maptbl" : strCampoChiave = "mpt_codprof" : strCampoDesc = "mpt_descr"
                    ' The code goes through NTSCInt and is concatenated as a number, without any
                    ' SQL literal helper.
                    strFiltroCondSql = "mpt_codprof = " & NTSCInt(strCodice) & " AND mpt_nometabbus = " & CStrSQL(strFilter1) & " AND mpt_nometabext = " & CStrSQL(strFilter2)
                Case "TABGRU2"
                    strNomeTab = "tabgru2" : strCampoChiave = "tb_codgru2" : strCampoDesc = "tb_desgru2"
                    strFiltroCondSql = "tb_codgru2 = " & NTSCInt(strCodice) & " AND tb_codpcca = " & CStrSQL(strFilter1)
                Case "TABCLC2"
                    strNomeTab = "tabclc2" : strCampoChiave = "tb_codclc2" : strCampoDesc = "tb_desclc2"
                    strFiltroCondSql = "tb_codclc2 = " & NTSCInt(strCodice) & " AND tb_codpcca = " & CStrSQL(strFilter1)
                Case "TABMAC2"
                    strNomeTab = "tabmac2" : strCampoChiave = "tb_codmac2" : strCampoDesc = "tb_desmac2"
                    strFiltroCondSql = "tb_codmac2 = " & NTSCInt(strCodice) & " AND tb_codpcca = " & CStrSQL(strFilter1)
                Case "ANAGCA2"
                    strNomeTab = "anagca2" : strCampoChiave = "ac_conto" : strCampoDesc = "ac_descr1"
                    strFiltroCondSql = "ac_conto = " & NTSCInt(strCodice) & " AND ac_codpcca = " & CStrSQL(strFilter1)
                Case "TABDICV"
                    strNomeTab = "tabdicv" : strCampoChiave = "tb_coddicv" : strCampoDesc = "tb_desdicv"
                    ' The codditt condition comes from a subquery. When tabdica's tb_liv for
                    ' dictionary strFilter1 is 1, the filter matches rows stored under a single
                    ' blank codditt. Otherwise it matches rows under strCodditt.
                    strFiltroCondSql = "tb_coddica = " & CStrSQL(strFilter1) & " AND tb_coddicv = " & CStrSQL(strCodice) & " AND codditt =  (CASE WHEN (SELECT tb_liv FROM tabdica WHERE tb_coddica = " & CStrSQL(strFilter1) & ") = 1  THEN ' ' ELSE  " & CStrSQL(strCodditt) & " END)"
                Case "TABDICA"
                    strNomeTab = "tabdica" : strCampoChiave = "tb_coddica" : strCampoDesc = "tb_desdica"
                    strFiltroCondSql = "tb_coddica = " & CStrSQL(strCodice)
                    ' tb_applicaa is filtered only when strFilter1 is not Nothing and not blank;
                    ' otherwise any value passes.
                    If Not strFilter1 Is Nothing AndAlso strFilter1.Trim.Length <> 0 Then
                        strFiltroCondSql &= " AND tb_applicaa = " & CStrSQL(strFilter1)
                    End If
                Case "TABTCDC"
                    strNomeTab = "tabtcdc" : strCampoChiave = "tb_codtcdc" : strCampoDesc = "tb_destcdc"
                    strFiltroCondSql = "tb_codtcdc = " & CStrSQL(strCodice)
                    ' Same optional pattern: tb_tipork is filtered only when strFilter1 has
                    ' non-blank text.
                    If Not strFilter1 Is Nothing AndAlso strFilter1.Trim.Length <> 0 Then
                        strFiltroCondSql &= " AND tb_tipork = " & CStrSQL(strFilter1)
                    End If
                Case "CAREVIS"
                    strNomeTab = "carevis" : strCampoChiave = "rev_rev" : strCampoDesc = "rev_status"
                    ' All three parts of this key are converted with NTSCInt and concatenated as
                    ' numbers.
                    strFiltroCondSql = "rev_rev = " & NTSCInt(strCodice) & " AND rev_codgrua = " & NTSCInt(strFilter1) & " AND rev_escompg = " & NTSCInt(strFilter2)
                Case "DWIMPSCE"
                    strNomeTab = "dwimpsce" : strCampoChiave = "sce_progr" : strCampoDesc = "sce_descr"
                    strFiltroCondSql = "sce_progr = " & CDblSQL(strCodice) & " AND sce_codscen = " & CDblSQL(strFilter1) & " AND codditt = " & CStrSQL(strCodditt)
                Case "TASKS"
                    strNomeTab = "tasks" : strCampoChiave = "tsk_taskid" : strCampoDesc = "tsk_descr"
                    strFiltroCondSql = "tsk_taskid = " & CDblSQL(strCodice) & " AND tsk_commeca = " & CDblSQL(strFilter1) & " AND codditt = " & CStrSQL(strCodditt)

                Case "TABPECX"
                    ' The filter holds only the company, so the outcome depends on whether the
                    ' company has any row. The empty description field makes the query below read
                    ' all columns and leaves strDescampo empty.
                    strNomeTab = "tabpecx" : strCampoChiave = "tb_codpecx" : strCampoDesc = ""
                    strFiltroCondSql = "codditt = " & CStrSQL(strCodditt)

                Case "COMWBS"
                    strNomeTab = "comwbs" : strCampoChiave = "cwb_idwbs" : strCampoDesc = "cwb_descr"
                    ' Only rows with cwb_summary = 'N' can validate.
                    strFiltroCondSql = "cwb_summary = 'N' AND cwb_idwbs = " & CDblSQL(strCodice) & " AND cwb_commeca = " & CDblSQL(strFilter1) & " AND cwb_subcommeca = " & CStrSQL(strFilter2) & " AND codditt = " & CStrSQL(strCodditt)

                Case "ATTPREVC"
                    ' No description field is set, so strDescampo stays empty and the whole row is
                    ' read.
                    strNomeTab = "attprevc" : strCampoChiave = "ap_codattp" : strCampoDesc = ""
                    strFiltroCondSql = "codditt = " & CStrSQL(strCodditt) & " AND ap_codattp = " & CDblSQL(strCodice)

                Case "NNMODRICH"
                    strNomeTab = "nnmodrich" : strCampoChiave = "nnm_codrich" : strCampoDesc = "nnm_desrich"
                    strFiltroCondSql = "codditt = " & CStrSQL(strCodditt) & " AND nnm_codrich = " & CDblSQL(strCodice)

                Case "VALVARI"
                    strNomeTab = "valvari" : strCampoChiave = "vv_valvari" : strCampoDesc = "vv_desvvar"
                    strFiltroCondSql = "vv_valvari = " & CStrSQL(strCodice) & " AND vv_codvari = " & CStrSQL(strFilter1) & " AND codditt = " & CStrSQL(strCodditt)

                ' Any name not listed above is looked up in the dalconf metadata. strFiltroCondSql
                ' is still empty on entry here.
                Case Else

#End Region

#Region "determino se è una tabella TAB o tabella dell'ambiente"

                    'controllo assegnazione del valore nome tabella
                    If strNomeTabella.Length = 4 Then
                        ' A four-character name is treated as a short TAB table name. For example,
                        ' "ABCD" becomes "TABABCD" before the metadata lookup; the Select is not
                        ' re-entered.
                        strNomeTabella = "TAB" & strNomeTabella
                    End If

                    ' A seven-character TAB name also matches the generic 'TAB' entry. With
                    ' descending sort on dl_nome, a specific "TABABCD" row sorts before "TAB",
                    ' which is its prefix, so dtrows(0) is the specific declaration when one
                    ' exists.
                    strQuery = "dl_nome = '" & strNomeTabella & "'"
                    If (strNomeTabella.Substring(0, 3)).ToUpper = "TAB" AndAlso strNomeTabella.Length = 7 Then
                        strQuery = strQuery & " OR dl_nome = 'TAB'"
                    End If
                    dtrows = oApp.DbAp.dttDalconf.Select(strQuery, "dl_nome DESC")

                    ' With no metadata row there is nothing to build a query from, so the method
                    ' stops with an error that names the code and table.
                    If dtrows.Length = 0 Then Throw New NTSException(oApp.Tr(Me, 129100919096972657, "La funzione ValCodiceDb non è stata in grado di determinare il tipo di campo da trattare: parametri " & vbCrLf & "Codice: |" & strCodice & "|, strNomeTabella: |" & strNomeTabella & "|. Forse manca la dichiarazione della tabella in Arcproc.dalconf"))

                    ' Table, key list, description field and key types all come from the first
                    ' matching row. strTipoCod is overwritten here and drives the key loop below.
                    strNomeTab = dtrows(0)("dl_nometab").ToString
                    strCampiChiave = dtrows(0)("dl_campichiave").ToString
                    strCampoDesc = dtrows(0)("dl_descampo").ToString
                    strCampoChiave = dtrows(0)("dl_campichiave").ToString
                    strTipoCod = dtrows(0)("dl_tipocampichiave").ToString

                    If strNomeTab.ToUpper = "TAB" AndAlso strNomeTabella.Length = 7 AndAlso _
                        (strNomeTabella.Substring(0, 3)).ToUpper = "TAB" Then
                        'impostazione del nome della tabella per le dichiarazioni Tab corrette, 
                        'perchè oApp.DbAp.dttDalconf possiede solo dichiarazioni con la prima lettera del NOME come maiuscola
                        strNomeTab = strNomeTabella
                        'se è stato dichiarato non cambio le chiavi di ricerca e le informazioni estraenti
                        If strCampiChiave.Trim <> "" Then
                            'adeguamento del nome del campo chiave per le dichiarazioni Tab corrette,
                            'perchè oApp.DbAp.dttDalconf possiede solo dichiarazioni con la prima lettera del NOME come maiuscola
                            strCampiChiave = strCampiChiave & strNomeTabella.Substring(3)
                            ' For generic TAB entries the field names are completed with the
                            ' four-character suffix. For example, a declared key "tb_cod" and the
                            ' name "TABABCD" give "tb_codABCD", and the physical table becomes
                            ' "TABABCD".
                            strCampoDesc = strCampoDesc & strNomeTabella.Substring(3)
                            strCampoChiave = strCampoChiave & strNomeTabella.Substring(3)
                        End If
                    End If


                    ' The dl_perditta flag "S" marks a per-company table. For generic TAB entries
                    ' it is replaced by IsPerDitta. bPerAzi is still False at that point, because
                    ' only explicit cases set it, so IsPerDitta receives True.
                    bPerDitta = (dtrows(0)("dl_perditta").ToString = "S")
                    If dtrows(0)("dl_nometab").ToString.ToUpper = "TAB" Then
                        bPerDitta = Me.IsPerDitta(Not bPerAzi, strNomeTab, dbConn)
                    End If
                    ' Set only after IsPerDitta has run; dl_db "A" sends the query to
                    ' OpenRecordset with DBPRC, and any other value to the cache/DBAZI path.
                    bPerAzi = (dtrows(0)("dl_db").ToString = "A")

                    ' The filter literal is built by the declared key type: N numeric, S string, D
                    ' date. A key list "a;b" with types "N;S" pairs its keys, in order, with the
                    ' code and strFilter1..3.
                    Dim strChiavi() As String = strCampoChiave.Split(";"c)
                    ' Type letters are compared case-insensitively. The value array holds four
                    ' entries, so at most four keys can be paired.
                    Dim strTipi() As String = strTipoCod.Split(";"c)
                    Dim strValori() As String = {strCodice, strFilter1, strFilter2, strFilter3}
                    ' For example, keys "tb_codx;tb_anno" with types "S;N", code "AB" and
                    ' strFilter1 "2020" give "tb_codx = " & CStrSQL("AB") & " AND tb_anno = " &
                    ' CDblSQL("2020").
                    For i As Integer = 0 To strChiavi.Length - 1
                        If i > 0 Then strFiltroCondSql &= " AND "
                        Select Case strTipi(i).ToUpper
                            Case "N"
                                strFiltroCondSql &= strChiavi(i) & " = " & CDblSQL(strValori(i))
                            Case "S"
                                strFiltroCondSql &= strChiavi(i) & " = " & CStrSQL(strValori(i))
                            Case "D"
                                strFiltroCondSql &= strChiavi(i) & " = " & CDataSQL(strValori(i))
                        End Select
                    Next


                    ' For per-company tables the company condition is appended last. A company
                    ' code that converts to an empty string raises an error rather than querying
                    ' without it.
                    If bPerDitta Then
                        If Not NTSCStr(strCodditt) = "" Then
                            strFiltroCondSql = strFiltroCondSql & " AND codditt = " & CStrSQL(strCodditt)
                        Else : Throw New NTSException(oApp.Tr(Me, 127954334714744390, "La funzione ValCodiceDb è stata chiamata avvisando che la tabella è 'per ditta' ma non è stao passato il codice ditta" & vbCrLf & "NomeTabella: |" & strNomeTabella & "|"))
                        End If
                    End If

            End Select
#End Region

#Region "Valido il Codice con il flag Cancellato"
            ' The explicit cases always set a table name, so this is reached only when the dalconf
            ' row's dl_nometab is blank.
            If strNomeTab = "" Then Throw New NTSException(oApp.Tr(Me, 127791221373906250, "La funzione ValCodiceDb non è stata in grado di determinare il tipo di campo da trattare: parametri " & vbCrLf & "Codice: |" & strCodice & "|, strNomeTabella: |" & strNomeTabella & "|"))

            ' dttTable doubles as a request flag. Nothing means only the description column is
            ' read (the whole row when there is none). Any table, even an empty one, means the
            ' whole record is returned in it.
            If dttTable Is Nothing AndAlso strCampoDesc <> "" Then
                ' This narrow query applies only when the caller passed no table and a description
                ' field is known; every other combination reads all columns.
                strQuery = "SELECT " & strCampoDesc & " FROM " & strNomeTab & " WHERE " & strFiltroCondSql
            Else
                strQuery = "SELECT * FROM " & strNomeTab & " WHERE " & strFiltroCondSql
            End If
            If bPerAzi Then
                ' This path never consults the shared cache.
                rsRecordset = oCldBase.OpenRecordset(strQuery, CLE__APP.DBTIPO.DBPRC, strNomeTab, Nothing, dbConn)
            Else
                ' The cache is used only when shared data is enabled, no connection was passed,
                ' and the dataset holds a table under the upper-cased name. The SQL filter text is
                ' reused as a DataTable.Select expression.
                If (oApp.bDSShared AndAlso dbConn Is Nothing AndAlso oApp.DSShared.Tables.Contains(strNomeTab.ToUpper)) Then
                    dtrows = oApp.DSShared.Tables(strNomeTab.ToUpper).Select(strFiltroCondSql)

                    If dtrows.Length = 0 Then
                        ' On no match, a caller-supplied table is swapped for an empty clone that
                        ' keeps the cached table's schema.
                        If Not dttTable Is Nothing Then dttTable = oApp.DSShared.Tables(strNomeTab.ToUpper).Clone
                        Return False
                    Else
                        ' Only the first matching row is used, even if several match.
                        If strCampoDesc <> "" Then strDescampo = NTSCStr(dtrows(0)(strCampoDesc))
                        If Not dttTable Is Nothing Then
                            dttTable = oApp.DSShared.Tables(strNomeTab.ToUpper).Clone
                            ' ImportRow copies the cached row into the clone rather than sharing
                            ' it. AcceptChanges leaves the copied row in the Unchanged state.
                            dttTable.ImportRow(dtrows(0))
                            dttTable.AcceptChanges()
                        End If
                        Return True
                    End If
                Else
                    ' Non-DBPRC queries that cannot use the cache go through DBAZI, with the
                    ' caller's connection when one was given.
                    rsRecordset = oCldBase.OpenRecordset(strQuery, CLE__APP.DBTIPO.DBAZI, strNomeTab, Nothing, dbConn)
                End If
            End If
            ' Relies on the returned dataset holding a table named strNomeTab, the name passed to
            ' OpenRecordset.
            If rsRecordset.Tables(strNomeTab).Rows.Count = 0 Then
                ' Copy gives the caller the result schema with no rows.
                If Not dttTable Is Nothing Then dttTable = rsRecordset.Tables(strNomeTab).Copy

                Return False
            Else
                ' A caller-supplied table forces SELECT *, so the description column is always
                ' present when strCampoDesc is set.
                If strCampoDesc <> "" Then strDescampo = NTSCStr(rsRecordset.Tables(strNomeTab).Rows(0)(strCampoDesc))
                ' Copy hands the caller a table separate from the recordset, containing every row
                ' returned and not only the first.
                If Not dttTable Is Nothing Then dttTable = rsRecordset.Tables(strNomeTab).Copy

                Return True
            End If
#End Region

        Catch ex As Exception
            ' Every failure, including the errors raised above, is passed through GestError and
            ' rethrown as a new NTSException.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

#End Region
#End Region
End Class
