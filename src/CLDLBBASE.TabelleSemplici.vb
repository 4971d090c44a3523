Imports SytaVan.CLN__STD
Imports System.Data.Common


Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

#Region "Metodi di accesso ai dati THEGRAPH"
    ''' <summary>
    ''' Costruisce la stringa che ci darà la clausola set della SQL di update per i tracciati record (mov_mag, testmag, anagra).
    ''' IN ALTERNATIVA si può usare GetTableUpdate che fa la medesima cosa utilizzando il dizionario (Arcproc.dalconf + VISTE + ...)
    ''' </summary>
    ''' <param name="dttTabella">Identifica la Tabella Fisica sul DB da cui leggere l'elenco delle colonne. (es.Mag1.mag_mov)</param>
    ''' <param name="dtrRiga">Specifica il datarow su cui fare l'update</param>
    ''' <param name="strAliasPrefissoCampo">(opzionale) Alias del prefisso dei campi all'interno di viste linkate.
    ''' (Esempio: La Vista VIS__MOV specifica il campo TipMatr come tm_tipmatr,
    ''' il cui prefisso di mov_mag è mo_ ed il cui prefisso di schedamat è tm_)</param>
    Public Overridable Function GetQueryUpdate(ByRef dttTabella As DataTable, ByRef dtrRiga As DataRow, ByVal strPrefissoCampo As String, ByVal strColonnaCounter As String, ByVal strAliasPrefissoCampo As String, ByRef dttFieldAlias As DataTable) As String
        ' Collects "field = value, " pairs, one per column written; the trailing separator is
        ' trimmed once the loop ends.
        Dim strSQL As New System.Text.StringBuilder
        Dim strUpdate As String = ""
        Dim drwFieldAlias As DataRow() = Nothing
        Dim bFounded As Boolean = False
        Dim strCampoDb As String = ""

        ' strTableName is used only for the DTTNvarchar lookup that decides whether a string value
        ' gets the N prefix. The DataTable name is replaced by the name that lookup expects.
        Dim strTableName As String = dttTabella.TableName

        Try

            ' TESTA maps to TESTMAG, or to TESTORD with prefix "td_". TESTAC maps to TESTMAGC.
            ' CORPO maps to MOVMAG, or to MOVORD with prefix "mo_". Any other name is used
            ' unchanged.
            Select Case strTableName
                Case "TESTA"
                    strTableName = "TESTMAG"
                    If strPrefissoCampo = "td_" Then strTableName = "TESTORD"
                Case "TESTAC"
                    strTableName = "TESTMAGC"
                Case "CORPO"
                    strTableName = "MOVMAG"
                    If strPrefissoCampo = "mo_" Then strTableName = "MOVORD"
            End Select

            'CUSTOM--------------------------------------------------------------
            Dim oRes As Object = Nothing
            ' If a custom override handles the call, its ByRef changes to the table (0), row (1)
            ' and alias table (5) are copied back, and its result is returned through NTSCStr.
            Dim args As New ArrayList(New Object() {dttTabella, dtrRiga, strPrefissoCampo, strColonnaCounter, strAliasPrefissoCampo, dttFieldAlias})
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), args, oRes) Then
                'passo i parametri da ripassare...
                dttTabella = args(0)
                dtrRiga = args(1)
                dttFieldAlias = args(5)
                Return CLN__STD.NTSCStr(oRes)
            End If
            '--------------------------------------------------------------------

            strPrefissoCampo = strPrefissoCampo.ToLower()
            strColonnaCounter = strColonnaCounter.ToLower()

            ' An empty alias means the columns carry the real prefix, so both prefixes are the
            ' same and no renaming takes place.
            If strAliasPrefissoCampo = "" Then
                strAliasPrefissoCampo = strPrefissoCampo
            Else
                strAliasPrefissoCampo = strAliasPrefissoCampo.ToLower()
            End If

            ' This length both guards the Substring calls below and marks where the alias prefix
            ' ends when it is swapped for the real one.
            Dim nAliasPrefissoCampoLen As Integer = strAliasPrefissoCampo.Length 'Questo mi serve a capire quanto è esteso il prefisso
            Dim i As Integer

            For i = 0 To dttTabella.Columns.Count - 1

                With dttTabella.Columns(i)
                    Dim strCurrentColumn As String = .ColumnName.ToLower
                    Select Case strCurrentColumn
                        ' The timestamp column is never written, so "ts" adds nothing.
                        Case "ts" 'Essendo una timestamp non è inserible.
                        Case Else
                            ' A column is skipped if it is auto-increment, if EsclusioneDefault
                            ' returns True for its NTSDefault extended property, if it is the
                            ' counter column, or if its name is shorter than the alias prefix.
                            ' That last check keeps the Substring on the prefix from throwing.
                            If Not .AutoIncrement _
                                AndAlso Not (.ExtendedProperties.Count > 0 AndAlso EsclusioneDefault(NTSCStr(.ExtendedProperties("NTSDefault")))) _
                                AndAlso strCurrentColumn <> strColonnaCounter _
                                AndAlso Not (.ColumnName.Length < nAliasPrefissoCampoLen) _
                                Then
                                ' instid and codditt are written whatever the prefix: instid as a
                                ' number, codditt as a string.
                                If strCurrentColumn = "instid" Then
                                    strSQL.Append(strCurrentColumn & " = " & CDblSQL(dtrRiga(.ColumnName).ToString) & ", ")
                                ElseIf strCurrentColumn = "codditt" Then
                                    strSQL.Append(strCurrentColumn & " = " & CStrSQL(dtrRiga(.ColumnName)) & ", ")
                                Else
                                    ' Other columns are written only if they start with the alias
                                    ' prefix, "hh_", "qq_" or "pers_". PadRight(5) lets names
                                    ' shorter than five characters be tested for "pers_" without
                                    ' throwing.
                                    If (strCurrentColumn.Substring(0, nAliasPrefissoCampoLen) = strAliasPrefissoCampo) OrElse (strCurrentColumn.Substring(0, 3) = "hh_") OrElse (strCurrentColumn.Substring(0, 3) = "qq_") _
                                        OrElse strCurrentColumn.PadRight(5).Substring(0, 5) = "pers_" _
                                    Then
                                        strCampoDb = strCurrentColumn
                                        bFounded = False
                                        ' dttFieldAlias maps a DataTable column (its "datatable"
                                        ' field, matched in lower case) to the database column in
                                        ' its "database" field. A match wins over the prefix rule.
                                        If Not dttFieldAlias Is Nothing Then 'Se ho trovato l'alias devo sostituire il campo...
                                            drwFieldAlias = dttFieldAlias.Select("datatable = '" & strCampoDb & "'")
                                            If drwFieldAlias.Length > 0 Then 'il nome del campo è il database che c'è nella riga corrispondente...
                                                strCampoDb = drwFieldAlias(0)("database").ToString.ToLower()
                                                bFounded = True
                                            End If
                                        End If

                                        If Not bFounded Then
                                            ' The alias prefix is replaced by the real one. With
                                            ' prefix "mo_" and alias "tm_", the column
                                            ' "tm_tipmatr" becomes "mo_" & "tipmatr" =
                                            ' "mo_tipmatr". Columns matched by "hh_", "qq_" or
                                            ' "pers_" keep their name.
                                            If strCurrentColumn.Substring(0, nAliasPrefissoCampoLen) = strAliasPrefissoCampo Then
                                                strCampoDb = strPrefissoCampo & strCurrentColumn.Substring(nAliasPrefissoCampoLen) 'mo_ =3, mov.mo_ = 7 (ma quando faccio l'udpdate non deve averlo...)
                                            Else
                                                strCampoDb = strCurrentColumn
                                            End If
                                        End If

                                        ' A blank target name, for example from an alias row with
                                        ' an empty "database" value, drops the column from the SET
                                        ' clause.
                                        If strCampoDb.Trim() <> "" Then
                                            strSQL.Append(strCampoDb & " = ")
                                            ' In a nullable column, an empty string and DBNull
                                            ' both give empty text from ToString, so both are
                                            ' written as null.
                                            If .AllowDBNull AndAlso dtrRiga(.ColumnName).ToString() = "" Then
                                                strSQL.Append("null")
                                            Else
                                                Dim strDataType As String = .DataType.ToString
                                                Select Case strDataType
                                                    Case "System.String"
                                                        ' A string gets the N prefix only when DTTNvarchar
                                                        ' lists this table and database column, matched on
                                                        ' the mapped table name and the target field name.
                                                        If oApp.DTTNvarchar.Select("tabella = '" & strTableName & "' AND colonna = '" & strCampoDb & "'").Length > 0 Then
                                                            strSQL.Append("N" & CStrSQL(dtrRiga(.ColumnName)))
                                                        Else
                                                            strSQL.Append(CStrSQL(dtrRiga(.ColumnName)))
                                                        End If
                                                    Case "System.DateTime"
                                                        ' Columns whose names contain ultagg, _start, _stop,
                                                        ' dtor or dataora keep their time of day. For
                                                        ' 10:30:00 CDataOraSQL is used; at exactly 00:00:00
                                                        ' CDataSQL is used, the same as for every other date
                                                        ' column.
                                                        If strCurrentColumn.IndexOf("ultagg") > -1 _
                                                            OrElse strCurrentColumn.IndexOf("_start") > -1 _
                                                            OrElse strCurrentColumn.IndexOf("_stop") > -1 _
                                                            OrElse strCurrentColumn.IndexOf("dtor") > -1 _
                                                            OrElse strCurrentColumn.IndexOf("dataora") > -1 _
                                                        Then
                                                            Dim dateTmp As Date = NTSCDate(NTSCStr(dtrRiga(.ColumnName)))
                                                            If dateTmp.Hour <> 0 Or dateTmp.Minute <> 0 Or dateTmp.Second <> 0 Then
                                                                strSQL.Append(CDataOraSQL(dtrRiga(.ColumnName).ToString))
                                                            Else
                                                                strSQL.Append(CDataSQL(dtrRiga(.ColumnName).ToString))
                                                            End If
                                                        Else
                                                            strSQL.Append(CDataSQL(dtrRiga(.ColumnName).ToString))
                                                        End If
                                                    ' Every other data type, numeric or not, goes
                                                    ' through CDblSQL.
                                                    Case Else
                                                        strSQL.Append(CDblSQL(dtrRiga(.ColumnName).ToString))
                                                End Select
                                            End If
                                            strSQL.Append(", ")
                                        End If

                                    End If
                                End If
                            End If
                    End Select

                End With

            Next i

            strUpdate = strSQL.ToString
            ' Removes the final ", ". With no column written the text is empty and is returned as
            ' "".
            If strUpdate.Length > 2 Then
                strUpdate = strUpdate.Remove(strUpdate.Length - 2)
            End If

            Return strUpdate

        Catch Err As Exception
            ' strUpdate is filled only after the loop, so a failure inside the loop is reported
            ' with empty SQL text.
            Throw New NTSException(GestError(Err, Me, strUpdate, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Gestione delle tabelle semplici.
    ''' </summary>
    ''' <param name="strDitta">Identifica la Ditta</param>
    ''' <param name="strNomeTabella">Identifica la Tabella sull'Anagrafica Cliente (Arcproc.Dalconf) con dl_nome</param>
    ''' <param name="dsOut">Dataset di Output</param>
    Public Overridable Function LeggiTabellaSemplice(ByVal strDitta As String, _
                                                     ByVal strNomeTabella As String, _
                                                     ByRef dsOut As System.Data.DataSet _
                                                    ) As Boolean
        Try
            ' Forwards with bSoloCampiChiaveEDescr False and no extra filter, so every column of
            ' every row in scope is read.
            Return LeggiTabellaSemplice(strDitta, strNomeTabella, dsOut, False, "")
        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, String.Empty, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Gestione delle tabelle semplici.
    ''' </summary>
    ''' <param name="strDitta">Identifica la Ditta</param>
    ''' <param name="strNomeTabella">Identifica la Tabella sull'Anagrafica Cliente (Arcproc.Dalconf) con dl_nome</param>
    ''' <param name="dsOut">Dataset di Output</param>
    Public Overridable Function LeggiTabellaSemplice(ByVal strDitta As String, _
                                                     ByVal strNomeTabella As String, _
                                                     ByRef dsOut As System.Data.DataSet, _
                                                     ByVal bSoloCampiChiaveEDescr As Boolean, _
                                                     ByVal strWhere As String _
                                                    ) As Boolean

        Dim strSQL As String = ""
        Dim strTableName As String = ""
        Dim strColKey As String = ""
        Dim strPerDitta As String = "S"
        Dim strCampoDescr As String = ""
        Dim drwDalconf As DataRow()

        Try

            'CUSTOM--------------------------------------------------------------
            Dim oRes As Object = Nothing
            ' A custom override can replace the whole read. Only dsOut is passed back, since it is
            ' the only ByRef parameter.
            Dim args As New ArrayList(New Object() {strDitta, strNomeTabella, dsOut, bSoloCampiChiaveEDescr, strWhere})
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), args, oRes) Then
                'passo i parametri da ripassare...
                dsOut = args(2)
                Return oRes
            End If
            '--------------------------------------------------------------------

            strSQL = "dl_nome = '" & strNomeTabella & "'"
            ' As in ScriviTabellaSemplice, a seven-character "TAB" name may fall back to the
            ' generic 'TAB' row in DALCONF. Sorting dl_nome descending puts the specific row
            ' first.
            If strNomeTabella.Substring(0, 3).ToUpper() = "TAB" And strNomeTabella.Length = 7 Then
                strSQL = strSQL & " OR dl_nome = 'TAB'"
            End If
            drwDalconf = oApp.DbAp.dttDalconf.Select(strSQL, "dl_nome DESC")
            If drwDalconf.Length = 0 Then
                Throw New NTSException(oApp.Tr(Me, 127791221374218750, "*** Tabella '|" & strNomeTabella.ToUpper & "|' non gestita dalla fuzione BD__BASE.LeggiTabellaSemplice (o non dichiarata in Arcproc.DALCONF)"))
            Else
                ' Every setting is taken from the first row, which is the specific one when both
                ' rows exist.
                strTableName = drwDalconf(0)("dl_nometab").ToString()
                strColKey = drwDalconf(0)("dl_campichiave").ToString()
                strCampoDescr = NTSCStr(drwDalconf(0)("dl_descampo"))
                '--------------------------------------------------------------------------------------
                'Per TAB... dove la tabella è specificata nella chiave del record di DALCONF
                If strTableName.ToUpper() = "TAB" And strNomeTabella.Length = 7 And strNomeTabella.Substring(0, 3).ToUpper() = "TAB" Then
                    strTableName = strNomeTabella
                    ' The four-character suffix is added to the end of the whole key list, so with
                    ' "a;b" only "b" gets it. The description field gets the suffix in lower case,
                    ' but only when the key list is not blank.
                    If strColKey.Trim() <> "" Then
                        strColKey = strColKey & strNomeTabella.Substring(3)
                        strCampoDescr = strCampoDescr & strNomeTabella.Substring(3).ToLower
                    End If
                End If
                '--------------------------------------------------------------------------------------
                Select Case strNomeTabella.ToUpper
                    ' TABMAGA reads its own columns plus four xx_ descriptions from joined tables.
                    ' It is always filtered by company, and bSoloCampiChiaveEDescr is ignored
                    ' here.
                    Case "TABMAGA"
                        strSQL = "SELECT tabmaga.*, an_descr1 as xx_magconto, tabmaga1.tb_desmaga as xx_magass, dd_nomdest as xx_coddest, tb_desstab as xx_desstab " & _
                            "FROM (((tabmaga LEFT JOIN tabmaga as tabmaga1 ON tabmaga.codditt = tabmaga1.codditt AND tabmaga.tb_magass = tabmaga1.tb_codmaga) " & _
                            "LEFT JOIN anagra on tabmaga.codditt = anagra.codditt AND tabmaga.tb_magconto = anagra.an_conto) " & _
                            "LEFT JOIN destdiv ON anagra.codditt = destdiv.codditt AND anagra.an_conto = destdiv.dd_conto AND tabmaga.tb_coddest = destdiv.dd_coddest) " & _
                            "LEFT JOIN tabstab ON tabmaga.codditt = tabstab.codditt AND tabmaga.tb_codstab = tabstab.tb_codstab " & _
                            "WHERE tabmaga.codditt = " & CStrSQL(strDitta) & " "
                        ' The joined tabmaga1 and tabstab also have tb_ columns, so the caller's
                        ' tb_ references are qualified with tabmaga to avoid ambiguous names.
                        If strWhere.Trim <> "" Then strSQL = strSQL & " AND " & strWhere.Replace("tb_", "tabmaga.tb_")
                        strSQL = strSQL & " ORDER BY tabmaga.tb_codmaga "
                    Case "TABPAGA"
                        ' TABPAGA is read without a company filter. Only the caller's filter, if
                        ' any, restricts it.
                        strSQL = "SELECT tabpaga.*, tb_descovg as xx_concassp FROM tabpaga LEFT JOIN tabcovg ON tabpaga.tb_concassp = tabcovg.tb_codcovg "
                        If strWhere.Trim() <> "" Then strSQL = strSQL & " WHERE " & strWhere
                        strSQL = strSQL & " ORDER BY tabpaga.tb_codpaga "

                    Case Else
                        'se la tabella non ha campo per ditta, il dataset sarà non per ditta
                        strPerDitta = drwDalconf(0)("dl_perditta").ToString()
                        '--------------------------------------------------------------------------------------
                        'Per TAB... dove la tabella è specificata nella chiave del record di DALCONF
                        If drwDalconf(0)("dl_nometab").ToString().ToLower() = "tab" Then
                            ' For the generic TAB row, whether the table is per company comes from
                            ' IsPerDitta, not from dl_perditta.
                            strPerDitta = IIf(IsPerDitta(True, strNomeTabella, Nothing), "S", "N").ToString
                        End If

                        strSQL = "SELECT * FROM " & strTableName
                        ' Reads only the key columns, with ";" turned into ",", plus the
                        ' description field when one is configured.
                        If bSoloCampiChiaveEDescr Then
                            strSQL = "SELECT " _
                                    & strColKey.Replace(";", ",") & IIf(strCampoDescr.Trim() <> "", ", " & strCampoDescr, "").ToString() _
                                    & " FROM " & strTableName
                        End If
                        ' For a per-company table the company comes first and the caller's filter
                        ' is added with AND, giving "WHERE codditt = 'X' AND filter". Otherwise
                        ' the filter alone forms the WHERE clause, and with no filter there is
                        ' none.
                        If strPerDitta = "S" Then
                            strSQL = strSQL & " WHERE codditt = " & CStrSQL(strDitta) & IIf(strWhere.Trim <> "", " AND " & strWhere, "").ToString
                        ElseIf strWhere.Trim <> "" Then
                            'Gestito strWhere per le tabelle non per ditta
                            strSQL = strSQL & " WHERE " & strWhere
                        End If
                        ' Rows are sorted by the key columns in their configured order, and left
                        ' unsorted when no key is configured.
                        If strColKey <> "" Then
                            strSQL = strSQL & " ORDER BY " & strColKey.Replace(";", ",")
                        End If
                End Select
            End If

            ' dl_db "D" reads from DBAZI and any other value from DBPRC. The result table is named
            ' after strNomeTabella as passed, so callers look it up under the name they asked for,
            ' not under the physical table.
            dsOut = oCldBase.OpenRecordset(strSQL, IIf(drwDalconf(0)("dl_db").ToString() = "D", CLE__APP.DBTIPO.DBAZI, CLE__APP.DBTIPO.DBPRC), strNomeTabella, Nothing, Nothing)

            Return True

        Catch Err As Exception
            ' The error is reported without the SQL text that was being run.
            Throw New NTSException(GestError(Err, Me, String.Empty, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Permette di compiere un inserimento o un aggiornamento riga su una tabella semplice
    ''' </summary>
    ''' <param name="strDitta">Chiave della Ditta</param>
    ''' <param name="strNomeTabella">Chiave della Tabella sull'Arcproc.DALCONF</param>
    ''' <param name="dttTable">Record da scrivere</param>
    Public Overridable Function ScriviTabellaSemplice(ByVal strDitta As String, _
                                                      ByVal strNomeTabella As String, _
                                                      ByRef dttTable As System.Data.DataTable, _
                                                      ByVal strActLogProg As String, _
                                                      ByVal strActLogNomOggLog As String, _
                                                      ByVal strActLogDesLog As String _
                                                      ) As Boolean

        Try
            ' Forwards with no connection, so each Execute in the full overload receives Nothing
            ' for dbConn.
            Return Me.ScriviTabellaSemplice(strDitta, strNomeTabella, dttTable, strActLogProg, strActLogNomOggLog, strActLogDesLog, Nothing)
        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, String.Empty, oApp.InfoError))
        End Try

    End Function
#End Region

End Class
