Imports SytaVan.CLN__STD

Partial Public Class CLDLBBASE
    Inherits MarshalByRefObject

#Region " Dichiarazioni "
#End Region

#Region " Stringhe di Accesso ai Database "
    ''' <summary>Creazione delle Campo delle Istruzioni di INSERT</summary>
    ''' <param name="dttTabella">Tabella di Lavoro</param>
    ''' <param name="strPrefissoCampo">Prefisso Campi</param>
    ''' <param name="strColonnaCounter">Colonna da NON Valorizzare</param>
    ''' <returns>Stringa di Definizione delle Campo</returns>
    ''' <remarks>
    ''' http://localhost/DocNet/Context/NTSDocNetCtxHelpRedirect.aspx?id=/Distribuita/doc/development/Distribuita/Servers/DLBB/LBB.GetQueryInsertField.htm
    ''' </remarks>
    Public Overridable Function GetQueryInsertField(ByRef dttTabella As DataTable, ByVal strPrefissoCampo As String, Optional ByVal strColonnaCounter As String = "") As String
        Const NTSMethod As String = ""

        Try

            'Ritorna la Stringa SQL ...
            Return GetQueryInsertField(dttTabella, strPrefissoCampo, strColonnaCounter, "", Nothing)

        Catch ex As Exception
            'Gestione dell'Errore ...
            Throw New NTSException(GestError(ex, Me, NTSMethod, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>Creazione delle Campo delle Istruzioni di INSERT</summary>
    ''' <param name="dttTabella">Tabella di Lavoro</param>
    ''' <param name="strPrefissoCampo">Prefisso Campi</param>
    ''' <param name="strColonnaCounter">Colonna da NON Valorizzare</param>
    ''' <param name="strAliasPrefissoCampo">Prefisso Campi Logico</param>
    ''' <returns>Stringa di Definizione delle Campo</returns>
    ''' <remarks>
    ''' http://localhost/DocNet/Context/NTSDocNetCtxHelpRedirect.aspx?id=/Distribuita/doc/development/Distribuita/Servers/DLBB/LBB.GetQueryInsertField.htm
    ''' </remarks>
    Public Overridable Function GetQueryInsertField(ByRef dttTabella As DataTable, ByVal strPrefissoCampo As String, ByVal strColonnaCounter As String, ByVal strAliasPrefissoCampo As String) As String
        Const NTSMethod As String = ""

        Try

            'Punto di Ingresso Personalizzato per l'Utente
            Dim InvParams As New ArrayList(New Object() {dttTabella, strPrefissoCampo, strColonnaCounter, strAliasPrefissoCampo})
            Dim InvReturn As Object = Nothing
            ' Only the table is written back, since the other arguments are passed by value.
            If CheckInvokeCustomFunction(Me.CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), InvParams, InvReturn) Then
                dttTabella = CType(InvParams(0), DataTable)
                Return NTSCStr(InvReturn)
            End If

            'Richiama il Nuovo Metodo con la Tabella degli Alias
            Return GetQueryInsertField(dttTabella, strPrefissoCampo, strColonnaCounter, strAliasPrefissoCampo, Nothing)

        Catch ex As Exception
            'Gestione dell'Errore Personalizzato
            Throw New NTSException(GestError(ex, Me, NTSMethod, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>Creazione delle Campo delle Istruzioni di INSERT</summary>
    ''' <param name="dttTabella">Tabella di Lavoro</param>
    ''' <param name="strPrefissoCampo">Prefisso Campi</param>
    ''' <param name="strColonnaCounter">Colonna da NON Valorizzare</param>
    ''' <param name="strAliasPrefissoCampo">Prefisso Campi Logico</param>
    ''' <param name="dttFieldAlias">Tabella delle Colonne da Selezionare</param>
    ''' <returns>Lista delle Campo da Inserire</returns>
    ''' <remarks>
    ''' http://localhost/DocNet/Context/NTSDocNetCtxHelpRedirect.aspx?id=/Distribuita/doc/development/Distribuita/Servers/DLBB/LBB.GetQueryInsertField.htm
    ''' </remarks>
    Public Overridable Function GetQueryInsertField(ByRef dttTabella As DataTable, ByVal strPrefissoCampo As String, ByVal strColonnaCounter As String, ByVal strAliasPrefissoCampo As String, ByRef dttFieldAlias As DataTable) As String
        'Funzione che ritorna la Stringa delle Campo da Inserire
        Dim strFields As New System.Text.StringBuilder
        Dim strSqlString As String = ""
        Dim dtrRows() As DataRow = Nothing
        Dim blnFindField As Boolean = False

        Try

            'Punto di Ingresso Personalizzato per l'Utente
            Dim InvParams As New ArrayList(New Object() {dttTabella, strPrefissoCampo, strColonnaCounter, strAliasPrefissoCampo, dttFieldAlias})
            Dim InvReturn As Object = Nothing
            ' If an extension handles the call, its result is returned as is. The ByRef tables are
            ' copied back from InvParams so the extension can replace them, which means the
            ' indices must match the array order above.
            If CheckInvokeCustomFunction(Me.CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), InvParams, InvReturn) Then
                dttTabella = CType(InvParams(0), DataTable)
                ' Index 4 is dttFieldAlias in the array built above.
                dttFieldAlias = CType(InvParams(4), DataTable)
                Return NTSCStr(InvReturn)
            End If

            'Trasforma in Minuscolo
            strPrefissoCampo = strPrefissoCampo.ToLower
            ' Column names are compared lower-cased, so the prefix and counter name match
            ' regardless of case, and the field names produced are lower-case.
            strColonnaCounter = strColonnaCounter.ToLower

            'Valorizza il Prefisso del Campo Logico
            If strAliasPrefissoCampo = "" Then
                ' With no alias, the logical prefix equals the physical one, so the prefix mapping
                ' leaves names unchanged.
                strAliasPrefissoCampo = strPrefissoCampo
            Else
                strAliasPrefissoCampo = strAliasPrefissoCampo.ToLower
            End If

            ' Columns shorter than this are skipped before the instid and codditt checks, so a
            ' long enough prefix also drops those two. Columns starting with the alias prefix get
            ' the physical prefix instead: with alias "xx_" and prefix "tm_", "xx_codart" becomes
            ' "tm_codart". Columns starting with hh_, qq_ and pers_ keep their name.
            Dim nAliasPrefixLength As Integer = strAliasPrefissoCampo.Length

            Dim dtcColonna As DataColumn
            Dim strColonna As String
            ' The skip rules and their order must match GetQueryInsertValue exactly, since values
            ' are paired with these names by position in the table's column order.
            For Each dtcColonna In dttTabella.Columns
                'Ricava il Nome della Colonna
                strColonna = dtcColonna.ColumnName.ToLower
                'Tratta i Campi
                If strColonna = "ts" Then
                    'Lascia il Campo Vuoto
                ElseIf dtcColonna.AutoIncrement Then
                    'Lascia il Campo Vuoto
                ElseIf (dtcColonna.ExtendedProperties.Count > 0 AndAlso EsclusioneDefault(NTSCStr(dtcColonna.ExtendedProperties("NTSDefault")))) Then
                    'Lascia il Campo Vuoto
                ElseIf strColonna = strColonnaCounter Then
                    'Lascia il Campo Vuoto
                ElseIf (dtcColonna.ColumnName.Length < nAliasPrefixLength) Then
                    'Lascia il Campo Vuoto
                ElseIf strColonna = "instid" Then
                    'Aggiunge il Campo alla Stringa
                    strFields.Append(strColonna & ", ")
                ElseIf strColonna = "codditt" Then
                    'Aggiunge il Campo alla Stringa
                    strFields.Append(strColonna & ", ")
                ElseIf strColonna.Substring(0, nAliasPrefixLength) = strAliasPrefissoCampo OrElse strColonna.Substring(0, 3) = "hh_" OrElse strColonna.Substring(0, 3) = "qq_" OrElse strColonna.PadRight(5).Substring(0, 5) = "pers_" Then
                    'Determina il Nome del Campo da selezionare
                    blnFindField = False
                    ' The alias row for the column decides the name. A non-empty database name
                    ' replaces the column name, and an empty one leaves the column out. Only
                    ' columns without a row fall back to the prefix mapping below.
                    If Not dttFieldAlias Is Nothing Then
                        '   lettura Dataview x determinare se c'è il campo
                        dtrRows = dttFieldAlias.Select("datatable = '" & strColonna & "'")
                        ' When several rows match the same column, only the first is used.
                        If dtrRows.Length > 0 Then
                            'Se la Tabella Database è valorizzata aggiunge il relativo campo ...
                            If dtrRows(0).Item("database").ToString().ToLower().Trim() <> "" Then
                                ' The physical name from the alias table is written lower-cased,
                                ' like the other field names.
                                strFields.Append(dtrRows(0).Item("database").ToString().ToLower() & ", ")
                            End If
                            'Indica che ha definito il contenuto del record
                            blnFindField = True
                        End If
                    End If
                    'Se non ho trovato il campo, aggiungilo
                    If Not blnFindField Then
                        'Controlla se inserire la colonna con il nome logico o con quello fisico ...
                        If strColonna.Substring(0, nAliasPrefixLength) = strAliasPrefissoCampo Then
                            'Aggiunge il Prefisso sulla Base del Campo Logico
                            strFields.Append(strPrefissoCampo & strColonna.Substring(nAliasPrefixLength) & ", ")
                        Else
                            'Aggiunge il Campo alla Stringa
                            strFields.Append(strColonna & ", ")
                        End If
                    End If
                End If
            Next

            'Prepara la Stringa SQL da Ritornare
            strSqlString = strFields.ToString
            ' Each entry ends with ", ", so the last two characters are dropped and the list is
            ' wrapped: "a, b, " becomes " ( a, b ) ". When no column is included, the result is an
            ' empty string, not empty parentheses.
            If strSqlString.Length > 2 Then
                strSqlString = " ( " & strSqlString.Remove(strSqlString.Length - 2) & " ) "
            End If

            'Ritorna la Stringa delle Campo da Inserire
            Return strSqlString

        Catch ex As Exception
            'Gestione dell'Errore Personalizzato
            Throw New NTSException(GestError(ex, Me, strSqlString, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>Creazione delle Istruzioni di INSERT da una Tabella di Lavoro</summary>
    ''' <param name="dttTabella">Tabella di Lavoro</param>
    ''' <param name="dtrRiga">Riga da Utilizzare</param>
    ''' <param name="strPrefissoCampo">Prefisso Campi</param>
    ''' <param name="strColonnaCounter">Colonna da NON Valorizzare</param>
    ''' <returns>Stringa di Definizione delle Campo</returns>
    ''' <remarks>
    ''' http://localhost/DocNet/Context/NTSDocNetCtxHelpRedirect.aspx?id=/Distribuita/doc/development/Distribuita/Servers/DLBB/LBB.GetQueryInsertValue.htm
    ''' </remarks>
    Public Overridable Function GetQueryInsertValue(ByRef dttTabella As DataTable, ByRef dtrRiga As DataRow, ByVal strPrefissoCampo As String, Optional ByVal strColonnaCounter As String = "") As String
        Const NTSMethod As String = ""

        Try

            'Ritorna la Stringa SQL ...
            Return GetQueryInsertValue(dttTabella, dtrRiga, strPrefissoCampo, strColonnaCounter, "", Nothing)

        Catch ex As Exception
            'Gestione dell'Errore ...
            Throw New NTSException(GestError(ex, Me, NTSMethod, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>Creazione delle Istruzioni di INSERT da una Tabella di Lavoro</summary>
    ''' <param name="dttTabella">Tabella di Lavoro</param>
    ''' <param name="dtrRiga">Riga da Utilizzare</param>
    ''' <param name="strPrefissoCampo">Prefisso Campi</param>
    ''' <param name="strColonnaCounter">Colonna da NON Valorizzare</param>
    ''' <param name="strAliasPrefissoCampo">Prefisso Campi Logico</param>
    ''' <returns>Stringa di Definizione delle Campo</returns>
    ''' <remarks>
    ''' http://localhost/DocNet/Context/NTSDocNetCtxHelpRedirect.aspx?id=/Distribuita/doc/development/Distribuita/Servers/DLBB/LBB.GetQueryInsertValue.htm
    ''' </remarks>
    Public Overridable Function GetQueryInsertValue(ByRef dttTabella As DataTable, ByRef dtrRiga As DataRow, ByVal strPrefissoCampo As String, ByVal strColonnaCounter As String, ByVal strAliasPrefissoCampo As String) As String
        Const NTSMethod As String = ""

        Try

            'Punto di Ingresso Personalizzato per l'Utente
            Dim InvParams As New ArrayList(New Object() {dttTabella, dtrRiga, strPrefissoCampo, strColonnaCounter, strAliasPrefissoCampo})
            Dim InvReturn As Object = Nothing
            ' Only the table and the row are ByRef, so only they are read back from InvParams.
            If CheckInvokeCustomFunction(Me.CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), InvParams, InvReturn) Then
                dttTabella = CType(InvParams(0), DataTable)
                dtrRiga = CType(InvParams(1), DataRow)
                Return NTSCStr(InvReturn)
            End If

            'Richiama il Nuovo Metodo con la Tabella degli Alias
            Return GetQueryInsertValue(dttTabella, dtrRiga, strPrefissoCampo, strColonnaCounter, strAliasPrefissoCampo, Nothing)

        Catch ex As Exception
            'Gestione dell'Errore Personalizzato
            Throw New NTSException(GestError(ex, Me, NTSMethod, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>Creazione delle Istruzioni di INSERT da una Tabella di Lavoro</summary>
    ''' <param name="dttTabella">Tabella di Lavoro</param>
    ''' <param name="dtrRiga">Riga da Utilizzare</param>
    ''' <param name="strPrefissoCampo">Prefisso Campi</param>
    ''' <param name="strColonnaCounter">Colonna da NON Valorizzare</param>
    ''' <param name="strAliasPrefissoCampo">Prefisso Campi Logico</param>
    ''' <param name="dttFieldAlias">Tabella delle Colonne da Selezionare</param>
    ''' <returns>Lista delle Campo da Inserire</returns>
    ''' <remarks>
    ''' http://localhost/DocNet/Context/NTSDocNetCtxHelpRedirect.aspx?id=/Distribuita/doc/development/Distribuita/Servers/DLBB/LBB.GetQueryInsertValue.htm
    ''' </remarks>
    Public Overridable Function GetQueryInsertValue(ByRef dttTabella As DataTable, ByRef dtrRiga As DataRow, ByVal strPrefissoCampo As String, ByVal strColonnaCounter As String, ByVal strAliasPrefissoCampo As String, ByRef dttFieldAlias As DataTable) As String
        'Funzione che ritorna la Stringa delle Campo da Inserire
        Dim strFields As New System.Text.StringBuilder
        Dim strSqlString As String = ""
        Dim dtrRows() As DataRow = Nothing
        Dim blnFindField As Boolean = False
        Dim strTableName As String = dttTabella.TableName

        Try

            'Gestione Tabelle Temporanee
            If strTableName = "TESTA" Then
                ' The real table name is needed only for the nvarchar lookup below. The prefix
                ' test runs before lowercasing, so only a lower-case "td_" selects TESTORD.
                strTableName = "TESTMAG"
                If strPrefissoCampo = "td_" Then strTableName = "TESTORD"
            ElseIf strTableName = "TESTAC" Then
                strTableName = "TESTMAGC"
            ElseIf strTableName = "CORPO" Then
                strTableName = "MOVMAG"
                ' As above, only a lower-case "mo_" selects MOVORD instead of MOVMAG.
                If strPrefissoCampo = "mo_" Then strTableName = "MOVORD"
            End If

            'Punto di Ingresso Personalizzato per l'Utente
            Dim InvParams As New ArrayList(New Object() {dttTabella, dtrRiga, strPrefissoCampo, strColonnaCounter, strAliasPrefissoCampo, dttFieldAlias})
            Dim InvReturn As Object = Nothing
            ' The hook receives the table but not the mapped table name, which only the default
            ' path uses.
            If CheckInvokeCustomFunction(Me.CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), InvParams, InvReturn) Then
                dttTabella = CType(InvParams(0), DataTable)
                dtrRiga = CType(InvParams(1), DataRow)
                ' Here index 5 is dttFieldAlias and index 1 is the row.
                dttFieldAlias = CType(InvParams(5), DataTable)
                Return NTSCStr(InvReturn)
            End If

            'Trasforma in Minuscolo
            strPrefissoCampo = strPrefissoCampo.ToLower
            ' Lowercasing happens after the table mapping above, so that mapping compares the
            ' prefix as it was passed.
            strColonnaCounter = strColonnaCounter.ToLower

            'Valorizza il Prefisso del Campo Logico
            If strAliasPrefissoCampo = "" Then
                ' This is the same default as in GetQueryInsertField, so both lists apply the same
                ' prefix.
                strAliasPrefissoCampo = strPrefissoCampo
            Else
                strAliasPrefissoCampo = strAliasPrefissoCampo.ToLower
            End If

            Dim nAliasPrefixLength As Integer = strAliasPrefissoCampo.Length

            Dim dtcColonna As DataColumn
            Dim strColonna As String
            ' These rules and their order are the same as in GetQueryInsertField. A change here
            ' must be mirrored there, or values shift under the wrong column names.
            For Each dtcColonna In dttTabella.Columns
                'Ricava il Nome della Colonna
                strColonna = dtcColonna.ColumnName.ToLower
                'Tratta i Campi
                If strColonna = "ts" Then
                    'Lascia il Campo Vuoto
                ElseIf dtcColonna.AutoIncrement Then
                    'Lascia il Campo Vuoto
                ElseIf (dtcColonna.ExtendedProperties.Count > 0 AndAlso EsclusioneDefault(NTSCStr(dtcColonna.ExtendedProperties("NTSDefault")))) Then
                    'Lascia il Campo Vuoto
                ElseIf strColonna = strColonnaCounter Then
                    'Lascia il Campo Vuoto
                ElseIf (dtcColonna.ColumnName.Length < nAliasPrefixLength) Then
                    'Lascia il Campo Vuoto
                ElseIf strColonna = "instid" Then
                    'Aggiunge il Campo alla Stringa
                    strFields.Append(CDblSQL(dtrRiga.Item(dtcColonna.ColumnName).ToString) & ", ")
                ElseIf strColonna = "codditt" Then
                    'Aggiunge il Campo alla Stringa
                    strFields.Append(CStrSQL(dtrRiga.Item(dtcColonna.ColumnName).ToString) & ", ")
                ElseIf strColonna.Substring(0, nAliasPrefixLength) = strAliasPrefissoCampo OrElse strColonna.Substring(0, 3) = "hh_" OrElse strColonna.Substring(0, 3) = "qq_" OrElse strColonna.PadRight(5).Substring(0, 5) = "pers_" Then
                    'Determina il Nome del Campo da selezionare
                    blnFindField = False
                    ' An alias row with an empty database column drops the value, just as
                    ' GetQueryInsertField drops the field name for that row. Every other case adds
                    ' a value, found or not, so both lists keep the same length and order.
                    If Not dttFieldAlias Is Nothing Then
                        '   lettura Dataview x determinare se c'è il campo
                        dtrRows = dttFieldAlias.Select("datatable = '" & strColonna & "'")
                        If dtrRows.Length > 0 Then
                            'Se la Colonna Database non è valorizzata, il campo non va inserito
                            If dtrRows(0).Item("database").ToString().ToLower().Trim() = "" Then blnFindField = True
                        End If
                    End If
                    'Se non ho trovato il campo, aggiungilo
                    If Not blnFindField Then
                        'Aggiunge il Campo alla Stringa
                        If Not dtcColonna.AllowDBNull OrElse dtrRiga.Item(dtcColonna.ColumnName).ToString <> "" Then
                            'Determina il Tipo di Aggiunta
                            Select Case dtcColonna.DataType.ToString
                                ' This is reached only for non-nullable columns or non-empty
                                ' values. A nullable column whose text is empty gets the literal
                                ' null instead, but still keeps its place in the list.
                                Case "System.String"
                                    ' The lookup uses the mapped table name and the physical
                                    ' column name that GetQueryInsertField writes. This lets the
                                    ' work tables TESTA, TESTAC and CORPO and the views find the
                                    ' entries of their real tables.
                                    Dim strCampoDb As String = If(dtrRows IsNot Nothing AndAlso dtrRows.Length > 0, dtrRows(0).Item("database").ToString, If(strColonna.Substring(0, nAliasPrefixLength) = strAliasPrefissoCampo, strPrefissoCampo & strColonna.Substring(nAliasPrefixLength), strColonna))
                                    If oApp.DTTNvarchar.Select("tabella = '" & strTableName & "' AND colonna = '" & strCampoDb & "'").Length > 0 Then
                                        ' A match means the column is listed as nvarchar, so the
                                        ' literal gets the N prefix to keep Unicode text.
                                        strFields.Append("N" & CStrSQL(dtrRiga.Item(dtcColonna.ColumnName)))
                                    Else
                                        strFields.Append(CStrSQL(dtrRiga.Item(dtcColonna.ColumnName)))
                                    End If
                                ' Columns whose name contains ultagg, _start, _stop, dtor or
                                ' dataora may keep their time. Every other date column is written
                                ' as a date only.
                                Case "System.DateTime"
                                    Dim dtoDato As DateTime
                                    'Formattazione di Date e Time
                                    If strColonna.IndexOf("ultagg") > -1 OrElse strColonna.IndexOf("_start") > -1 OrElse strColonna.IndexOf("_stop") > -1 OrElse strColonna.IndexOf("dtor") > -1 OrElse strColonna.IndexOf("dataora") > -1 Then
                                        'Ricava il Dato
                                        dtoDato = NTSCDate(NTSCStr(dtrRiga.Item(dtcColonna.ColumnName)))
                                        ' Only the time of day decides the format. 14:30:00 is
                                        ' written with CDataOraSQL. Midnight is written as a date
                                        ' only with CDataSQL, and so is 00:00:00.500, since
                                        ' milliseconds are not checked.
                                        If dtoDato.Hour > 0 OrElse dtoDato.Minute > 0 OrElse dtoDato.Second > 0 Then
                                            'Formattazione Datetime
                                            strFields.Append(CDataOraSQL(dtrRiga.Item(dtcColonna.ColumnName).ToString))
                                        Else
                                            'Formattazione Date
                                            strFields.Append(CDataSQL(dtrRiga.Item(dtcColonna.ColumnName).ToString))
                                        End If
                                    Else
                                        'Formattazione Date
                                        strFields.Append(CDataSQL(dtrRiga.Item(dtcColonna.ColumnName).ToString))
                                    End If
                                ' Every other type is written through CDblSQL from its string
                                ' form.
                                Case Else
                                    'Formattazione Generica
                                    strFields.Append(CDblSQL(dtrRiga.Item(dtcColonna.ColumnName).ToString))
                            End Select
                        Else
                            'Inserisci NULL in quella colonna
                            strFields.Append("null")
                        End If
                        'Aggiunge il Separatore di Lista
                        strFields.Append(", ")
                    End If
                End If
            Next

            'Prepara la Stringa SQL da Ritornare
            strSqlString = strFields.ToString
            ' The trimming is the same as in GetQueryInsertField: "'x', 3, " becomes " ( 'x', 3 )
            ' ", and no column gives an empty string.
            If strSqlString.Length > 2 Then
                strSqlString = " ( " & strSqlString.Remove(strSqlString.Length - 2) & " ) "
            End If

            'Ritorna la Stringa delle Campo da Inserire
            Return strSqlString

        Catch ex As Exception
            'Gestione dell'Errore Personalizzato
            Throw New NTSException(GestError(ex, Me, strSqlString, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>Creazione delle Istruzioni di UPDATE da una Tabella di Lavoro</summary>
    ''' <param name="dttTabella">Tabella di Lavoro</param>
    ''' <param name="dtrRiga">Riga da Utilizzare</param>
    ''' <param name="strPrefissoCampo">Prefisso Campi</param>
    ''' <param name="strColonnaCounter">Colonna da NON Valorizzare</param>
    ''' <returns>Stringa di Definizione delle Campo</returns>
    ''' <remarks>
    ''' http://localhost/DocNet/Context/NTSDocNetCtxHelpRedirect.aspx?id=/Distribuita/doc/development/Distribuita/Servers/DLBB/LBB.GetQueryUpdate.htm
    ''' </remarks>
    Public Overridable Function GetQueryUpdate(ByRef dttTabella As DataTable, ByRef dtrRiga As DataRow, ByVal strPrefissoCampo As String, Optional ByVal strColonnaCounter As String = "") As String
        Const NTSMethod As String = ""

        Try

            'Ritorna la Stringa SQL ...
            Return GetQueryUpdate(dttTabella, dtrRiga, strPrefissoCampo, strColonnaCounter, "", Nothing)

        Catch ex As Exception
            'Gestione dell'Errore ...
            Throw New NTSException(GestError(ex, Me, NTSMethod, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>Creazione delle Condizioni di UPDATE da una Tabella di Lavoro</summary>
    ''' <param name="dttTabella">Tabella di Lavoro</param>
    ''' <param name="dtrRiga">Riga da Utilizzare</param>
    ''' <param name="strPrefissoCampo">Prefisso Campi</param>
    ''' <param name="strColonnaCounter">Colonna da NON Valorizzare</param>
    ''' <param name="strAliasPrefissoCampo">Prefisso Campi Logico</param>
    ''' <returns>Stringa di Definizione delle Campo</returns>
    ''' <remarks>
    ''' http://localhost/DocNet/Context/NTSDocNetCtxHelpRedirect.aspx?id=/Distribuita/doc/development/Distribuita/Servers/DLBB/LBB.GetQueryUpdate.htm
    ''' </remarks>
    Public Overridable Function GetQueryUpdate(ByRef dttTabella As DataTable, ByRef dtrRiga As DataRow, ByVal strPrefissoCampo As String, ByVal strColonnaCounter As String, ByVal strAliasPrefissoCampo As String) As String
        Const NTSMethod As String = ""

        Try

            'Punto di Ingresso Personalizzato per l'Utente
            Dim InvParams As New ArrayList(New Object() {dttTabella, dtrRiga, strPrefissoCampo, strColonnaCounter, strAliasPrefissoCampo})
            Dim InvReturn As Object = Nothing
            ' The table and row are written back the same way as in GetQueryInsertValue.
            If CheckInvokeCustomFunction(Me.CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), InvParams, InvReturn) Then
                dttTabella = CType(InvParams(0), DataTable)
                dtrRiga = CType(InvParams(1), DataRow)
                Return NTSCStr(InvReturn)
            End If

            'Richiama la Funzione Completa
            Return GetQueryUpdate(dttTabella, dtrRiga, strPrefissoCampo, strColonnaCounter, strAliasPrefissoCampo, Nothing)

        Catch ex As Exception
            'Gestione dell'Errore ...
            Throw New NTSException(GestError(ex, Me, NTSMethod, oApp.InfoError, "", False))

        End Try

    End Function

#End Region

End Class
