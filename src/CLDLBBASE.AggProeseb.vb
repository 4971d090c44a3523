' Keeps the execution-work table PROESEB in step with cost-analysis rows from priana or priana2.
' AggProeseb compares each row the caller holds in dttPriana with the stored row of the same
' pa_progr. For every changed, new or removed row it calls AggProesebDaPrianaDao. That method
' re-reads one row, gets a new execution id and derives quantities and amounts from the row's
' origin and the task's cost mode. It then inserts one PROESEB row signed +1 or -1.
' TrovaEsecIdDaMovmag is a separate lookup that returns the highest pes_esecid linked to one
' document line.
Imports System.Data
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLS__STD
Imports SytaVan.CLE__APP
Imports System.Math

Partial Public Class CLDLBBASE
    Inherits MarshalByRefObject

    ' *******************************************************************************
    '   AggProesebDaPrianaDao
    ' *******************************************************************************
    Public Overridable Function AggProesebDaPrianaDao(ByVal strDitta As String, ByVal nOperaz As Integer, ByVal strNomtabTT As String, ByVal lII As Integer, ByVal strNomtabPes As String, ByVal lIIpes As Integer, ByVal lPaprogr As Integer, ByVal dbconn As DbConnection, ByRef dttPriana As DataTable) As Boolean

        ' Receives the number returned by AggNuma and is written as pes_esecid of the inserted
        ' row.
        Dim lProgrSele As Integer
        Dim strDestask As String = ""
        Dim strDarave As String = ""
        Dim strTipoTask As String = ""
        ' Filled by LegTaskGr. When it is "2" every quantity value below is forced to 0 and only
        ' amounts are posted.
        Dim strGestcost As String = ""
        Dim strPrevGrup As String = ""
        Dim strSummary As String = ""
        Dim strSql As String = ""
        Dim rowSelected As DataRow = Nothing
        ' Starts as an empty table so the Clear in Finally works even on the TTPRIANA path, which
        ' never queries the database.
        Dim dttSelected As New DataTable

        Dim dPaimporv As Decimal
        Dim dPaimporld As Decimal
        Dim dPaqtanaz As Decimal
        Dim dPaqtanld As Decimal
        Dim dPaimpavanr As Decimal
        Dim dPaimpavanrld As Decimal
        Dim dPaqtaavanr As Decimal
        Dim dPaqtaavldr As Decimal
        Dim dPaimprem As Decimal
        ' -1 when pa_darave is "A" and 1 for any other value. It sets the sign of the
        ' already-distributed quantity and value subtracted below.
        Dim dPasegno As Decimal

        Try

            'verifico se le variazioni sono gestite a livello di  voci ( disciplinare ) o a livello di criterio ( lavoro )

            If strNomtabTT = "TTPRIANA" And lII = 0 Then

                ' In dttPriana ci deve essere solo la variazione da trattare
                Dim RowFind() As DataRow
                ' With TTPRIANA and no instance the row comes from the caller's in-memory table,
                ' so dttPriana must not be Nothing here. Only rows with nonzero pa_pmtaskid and
                ' pa_commeca qualify.
                RowFind = dttPriana.Select("pa_pmtaskid <> 0 AND pa_commeca <> 0 AND pa_progr = " & lPaprogr.ToString)
                ' A row without task or pa_commeca is not an error. The method reports success and
                ' inserts nothing.
                If RowFind.Length = 0 Then Return True
                rowSelected = RowFind(0)

            Else

                ' priana2 holds the task id in pa2_idwbs, so that column is filtered instead of
                ' pa_pmtaskid.
                If strNomtabTT = "PRIANA2" Then
                    strSql = " SELECT * FROM priana2 WHERE codditt = " & CStrSQL(strDitta) & " AND pa2_progr = " & lPaprogr & " AND pa2_idwbs <> 0  AND pa2_commeca <> 0 "
                Else
                    strSql = " SELECT * FROM " & strNomtabTT & " WHERE codditt = " & CStrSQL(strDitta) & " AND pa_progr = " & lPaprogr & " AND pa_pmtaskid <> 0  AND pa_commeca <> 0 "
                    ' A nonzero lII restricts the read to one instance of an instance-keyed table
                    ' such as TTPRIANAX.
                    If lII <> 0 Then strSql = strSql & " AND instid = " & lII & " "
                End If

                dttSelected = oCldBase.OpenRecordset(strSql, , dbconn)
                ' No qualifying stored row means nothing to post, so the method returns True.
                If dttSelected.Rows.Count = 0 Then Return True

                'devo verificare qua se è priana2 con idwbs per ricavare pa_pmtaskid e pa_commeca
                If strNomtabTT = "PRIANA2" Then
                    ' pa2_idwbs is renamed first, then every other pa2_ column loses its prefix,
                    ' so the code below reads priana2 with priana names. For example, pa2_quantda
                    ' becomes pa_quantda. Without the first rename the loop would produce pa_idwbs
                    ' and pa_pmtaskid would be missing.
                    dttSelected.Columns("pa2_idwbs").ColumnName = "pa_pmtaskid"
                    For Each cColumn As DataColumn In dttSelected.Columns
                        If cColumn.ColumnName.StartsWith("pa2_") Then
                            cColumn.ColumnName = "pa_" & cColumn.ColumnName.Substring(4)
                        End If
                    Next
                End If
                ' The query already filtered on this pa_progr, so this takes the first of the
                ' returned rows.
                rowSelected = dttSelected.Select("pa_progr = " & lPaprogr.ToString)(0)

            End If

            'vado in aggnumas e trovo il numero di variazione da scrivere 
            lProgrSele = oCldBase.LegNuma(strDitta, "PE", " ", CLN__STD.NTSCInt(rowSelected("pa_commeca")), True, dbconn)
            lProgrSele = oCldBase.AggNuma(strDitta, "PE", " ", CLN__STD.NTSCInt(rowSelected("pa_commeca")), lProgrSele, False, True, "", dbconn)
            ' --------------- TIPO:  P previsto  --------------------
            If CLN__STD.NTSCStr(rowSelected("pa_darave")) = "A" Then dPasegno = -1 Else dPasegno = 1

            'chiamo LegTaskGr che mi torna i valori di lavoro esecutivo e quindi anche il fatto che sia nuovo
            LegTaskGr(strDitta, CLN__STD.NTSCInt(rowSelected("pa_commeca")).ToString, CLN__STD.NTSCInt(rowSelected("pa_pmtaskid")).ToString, "TASKS", 0, False, strDestask, strDarave, strTipoTask, strGestcost, strPrevGrup, strSummary, Nothing)

            ' scrive solo quantità o importo in base all'origine dati

            If CLN__STD.NTSCStr(rowSelected("pa_origine")) = "O" Then
                ' se preistanza con origine ordini
                dPaqtanaz = 0
                ' Origin "O": the requested quantity goes to pes_workesec and its difference to
                ' pes_diffwork, while pes_qtaesec stays 0.
                If strGestcost = "2" Then
                    dPaimporv = 0
                Else
                    dPaimporv = CLN__STD.NTSCDec(rowSelected("pa_quantda"))
                End If
                dPaimporld = CLN__STD.NTSCDec(rowSelected("pa_importoda"))
                dPaqtanld = 0
                dPaimpavanrld = 0
                dPaimprem = 0
                dPaqtaavldr = 0
                If strGestcost = "2" Then
                    dPaqtaavanr = 0
                Else
                    ' Example: pa_quantda 10 and pa_pmqtadis 4. With pa_darave "A" the result is
                    ' 10 - (-1 × 4) = 14; otherwise it is 10 - 4 = 6.
                    dPaqtaavanr = CLN__STD.NTSCDec(rowSelected("pa_quantda")) - dPasegno * CLN__STD.NTSCDec(rowSelected("pa_pmqtadis"))
                End If
                ' The amount difference uses the same formula for both origins. For example,
                ' pa_importoda 100, pa_pmvaldis 30 and sign 1 give 70 in pes_diffcost.
                dPaimpavanr = CLN__STD.NTSCDec(rowSelected("pa_importoda")) - dPasegno * CLN__STD.NTSCDec(rowSelected("pa_pmvaldis"))
            Else
                ' se preistanza non da ordini 
                If strGestcost = "2" Then
                    ' Any other origin puts the quantity in pes_qtaesec and its difference in
                    ' pes_diffqta. pes_workesec and pes_diffwork stay 0.
                    dPaqtanaz = 0
                Else
                    dPaqtanaz = CLN__STD.NTSCDec(rowSelected("pa_quantda"))
                End If
                dPaimporv = 0
                dPaimporld = CLN__STD.NTSCDec(rowSelected("pa_importoda"))
                dPaqtanld = 0
                dPaimpavanrld = 0
                dPaimprem = 0
                If strGestcost = "2" Then
                    dPaqtaavldr = 0
                Else
                    dPaqtaavldr = CLN__STD.NTSCDec(rowSelected("pa_quantda")) - dPasegno * CLN__STD.NTSCDec(rowSelected("pa_pmqtadis"))
                End If
                dPaqtaavanr = 0
                dPaimpavanr = CLN__STD.NTSCDec(rowSelected("pa_importoda")) - dPasegno * CLN__STD.NTSCDec(rowSelected("pa_pmvaldis"))
            End If

            'Insert into PROESEB lavoro esecutivo 
            If lIIpes <> 0 Then strSql = "INSERT INTO " & strNomtabPes & " ( codditt, instid , " Else strSql = "INSERT INTO " & strNomtabPes & " ( codditt, "

            ' The column order must match the VALUES list built next. For example, dPaqtaavanr
            ' goes to pes_diffwork, dPaqtaavldr to pes_diffqta, dPaimporld to pes_costesec and
            ' dPaimpavanr to pes_diffcost.
            strSql = strSql & " pes_commeca,  pes_esecid,  pes_taskid,  pes_qtaesec,  pes_workesec,  pes_salcon,  pes_pctworkcomp,  pes_diffwork,  pes_remworkdop,  pes_diffqta,  pes_remqtadop,  pes_costesec, pes_data,  pes_diffcost,  pes_remcostdop,  pes_note, pes_opnome,  pes_segno,  pes_tipork,  pes_ortipork,  pes_oranno,  pes_orserie,  pes_ornum,  pes_orriga,  pes_mmtipork,  pes_mmanno, pes_mmserie, pes_mmnum,  pes_mmriga,  pes_paprogr,  pes_olprogr ) VALUES "
            ' instid is added to the VALUES list only when lIIpes is nonzero, mirroring the column
            ' list above.
            If lIIpes <> 0 Then strSql = strSql & " ( " & CStrSQL(strDitta) & ", " & lIIpes & " , " Else strSql = strSql & " ( " & CStrSQL(strDitta) & ", "
            ' The note is cut to 255 characters by the database's LEFT function, not in code.
            strSql = strSql & "  " & NTSCInt(rowSelected("pa_commeca")) & ", " & lProgrSele & ", " & rowSelected("pa_pmtaskid").ToString & ", " & CDblSQL(dPaqtanaz) & "," & CDblSQL(dPaimporv) & "," & CStrSQL(rowSelected("pa_pmsalcon").ToString) & ", 0, " & CDblSQL(dPaqtaavanr) & "," & CDblSQL(dPaimpavanrld) & "," & CDblSQL(dPaqtaavldr) & "," & CDblSQL(dPaqtanld) & "," & CDblSQL(dPaimporld) & "," & CDataSQL(NTSCDate(rowSelected("pa_datreg"))) & "," & CDblSQL(dPaimpavanr) & "," & CDblSQL(dPaimprem) & ", LEFT(" & CStrSQL(rowSelected("pa_note")) & ", 255),"
            ' pes_segno is 1 when nOperaz is 0 and -1 otherwise. pes_tipork is 'P', the order and
            ' movement keys are null or 0, and pes_paprogr links back to the source row.
            strSql = strSql & CStrSQL(oApp.User.Nome) & "," & IIf(nOperaz = 0, 1, -1).ToString & ", 'P', Null,0,null,  0,0,null,0,null,0,0, " & NTSCInt(rowSelected("pa_progr")).ToString & ", 0 ) "

            oCldBase.Execute(strSql, , dbconn)

            Return True

        Catch ex As Exception
            ' Any failure, including the insert, is rethrown as NTSException with the SQL text
            ' being built at that moment.
            Throw New NTSException(GestError(ex, Me, strSql, Me.oApp.InfoError, "", False))
        Finally
            Call dttSelected.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Funzione che genera le attivita che devono essere presenti nel lavoro esecutivo.
    ''' </summary>
    Public Overridable Function AggProeseb(ByVal strChiamante As String, ByRef dbConn As DbConnection, ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByRef dttPriana As DataTable, ByVal strState As String) As Boolean

        Dim strSQL As String = ""
        Dim dttTmp As New DataTable
        Dim datarowTmp, datarowDb, datarow As DataRow
        ' Builds a list such as "12, 15, " of the pa_progr values handled in the loop. The
        ' trailing separator is cut later and the list is used as a NOT IN filter.
        Dim strListaProgr As String = ""
        ' Collects rows present in dttPriana but absent from the database. They are posted after
        ' the loop.
        Dim strListaSenzaProgr As String = ""

        Try

            ' In deletion mode there is no comparison. The placeholder "0" keeps the later NOT IN
            ' clause syntactically valid, so every stored row of the registration is reversed.
            If strState = "D" Then
                'se la procedura è chiamata in cancellazione ( popolo una lista di pa_progr di prianax su cui devo cancellare le attività )
                strListaProgr = "0"
                strListaSenzaProgr = ""
            Else
                'scorro tutte le righe del datatable e confronto le quantità e gli importi
                For Each datarow In dttPriana.Rows

                    ' priana2 rows without a task are skipped entirely and not added to either
                    ' list.
                    If dttPriana.TableName = "PRIANA2" AndAlso NTSCInt(datarow("pa_pmtaskid")) = 0 Then Continue For

                    strListaProgr += NTSCInt(datarow("pa_progr")).ToString & ", "
                    If dttPriana.TableName = "PRIANA2" Then
                        ' Aliases priana2 columns to pa_ names so the same comparison works for
                        ' both tables.
                        strSQL = "SELECT pa2_progr as pa_progr, pa2_commeca as pa_commeca, pa2_idwbs as pa_pmtaskid, " & _
                                     " pa2_quantda as pa_quantda, pa2_importoda as pa_importoda, pa2_pmvaldis as pa_pmvaldis, " & _
                                     " pa2_pmsalcon as pa_pmsalcon, pa2_pmqtadis as pa_pmqtadis" & _
                                     " FROM priana2 " & _
                                     " WHERE codditt = " & CStrSQL(strDitta) & " AND pa2_progr = " & NTSCInt(datarow("pa_progr")).ToString & _
                                     " AND pa2_idwbs <> 0"
                    Else
                        strSQL = "SELECT pa_progr, pa_commeca, pa_pmtaskid, pa_quantda, pa_importoda, pa_pmvaldis, " & _
                                     " pa_pmsalcon, pa_pmqtadis" & _
                                     " FROM priana " & _
                                     " WHERE codditt = " & CStrSQL(strDitta) & " AND pa_progr = " & datarow("pa_progr").ToString
                    End If
                    dttTmp = oCldBase.OpenRecordset(strSQL, , dbConn)

                    ' No stored row means the caller's row is new. It is posted after the loop
                    ' from the in-memory table.
                    If dttTmp.Rows.Count = 0 Then
                        strListaSenzaProgr += NTSCInt(datarow("pa_progr")).ToString & ", "
                    End If

                    For Each datarowDb In dttTmp.Rows
                        ' Fires when any of the seven fields differs and at least one side has a
                        ' task. Example: same task, stored quantity 5, caller quantity 7. The
                        ' stored row is posted with nOperaz 1 (sign -1) and the caller's row with
                        ' nOperaz 0 (sign +1), so the difference nets out.
                        If Not (NTSCInt(datarow("pa_commeca")) = NTSCInt(datarowDb("pa_commeca")) And _
                            NTSCInt(datarow("pa_pmtaskid")) = NTSCInt(datarowDb("pa_pmtaskid")) And _
                            NTSCDec(datarow("pa_quantda")) = NTSCDec(datarowDb("pa_quantda")) And _
                            NTSCDec(datarow("pa_importoda")) = NTSCDec(datarowDb("pa_importoda")) And _
                            NTSCDec(datarow("pa_pmvaldis")) = NTSCDec(datarowDb("pa_pmvaldis")) And _
                            NTSCStr(datarow("pa_pmsalcon")) = NTSCStr(datarowDb("pa_pmsalcon")) And _
                            NTSCDec(datarow("pa_pmqtadis")) = NTSCDec(datarowDb("pa_pmqtadis"))) And _
                            (Not NTSCInt(datarow("pa_pmtaskid")) = 0 Or Not NTSCInt(datarowDb("pa_pmtaskid")) = 0) Then
                            ' inserisco un nuovo esecutivo
                            If Not NTSCInt(datarowDb("pa_pmtaskid")) = 0 Then
                                'inserisco nel lavoro esecutivo
                                AggProesebDaPrianaDao(strDitta, 1, IIf(dttPriana.TableName = "PRIANA2", "PRIANA2", "PRIANA").ToString, 0, _
                                                      "PROESEB", 0, NTSCInt(datarowDb("pa_progr")), dbConn, Nothing)
                            End If
                            ' aggiorno un esecutivo
                            If Not NTSCInt(datarow("pa_pmtaskid")) = 0 Then
                                ' BSCIPRIA reads the new values from TTPRIANAX instance lNumreg.
                                ' Other callers read them from dttPriana.
                                If strChiamante = "BSCIPRIA" Then
                                    ' faccio trattamento di prianax solo se chiamata da bsciprianax altrimenti non è necessario
                                    AggProesebDaPrianaDao(strDitta, 0, "TTPRIANAX", lNumreg, "PROESEB", 0, NTSCInt(datarow("pa_progr")), dbConn, Nothing)
                                Else
                                    AggProesebDaPrianaDao(strDitta, 0, "TTPRIANA", 0, "PROESEB", 0, NTSCInt(datarow("pa_progr")), dbConn, dttPriana)
                                End If
                            End If
                        End If
                    Next

                    dttTmp.Clear()

                Next

                If strListaProgr.Length > 0 Then
                    ' Removes the trailing ", " so the list is usable inside IN.
                    strListaProgr = strListaProgr.Substring(0, strListaProgr.Length - 2)
                End If
            End If

            ' For BSCIPRIA, strDatreg must already be a parenthesised list of pa_progr. The query
            ' finds priana rows with a task that have no TTPRIANAX row at all. Those are reversed
            ' below.
            If strChiamante = "BSCIPRIA" Then
                strSQL = "SELECT priana.pa_progr FROM priana LEFT JOIN TTPRIANAX ON priana.codditt = ttprianax.codditt and " & _
                         "priana.pa_progr = ttprianax.pa_progr WHERE priana.codditt = " & CStrSQL(strDitta) & _
                         " AND priana.pa_progr IN " & strDatreg & " AND ttprianax.instid IS NULL " & _
                         " AND priana.pa_pmtaskid <> 0"
            Else
                If dttPriana.TableName = "PRIANA2" Then
                    strSQL = "SELECT pa2_progr as pa_progr FROM priana2 " & _
                             " WHERE codditt = " & CStrSQL(strDitta) & " AND pa2_idwbs <> 0"
                    ' The "***" marker makes lNumreg be treated as a single pa2_progr instead of a
                    ' registration number. The priana branch has no such case.
                    If strDatreg = "***" Then
                        strSQL = strSQL & " AND pa2_progr = " & lNumreg.ToString
                    Else
                        strSQL = strSQL & " AND pa2_datreg = " & CDataSQL(strDatreg) & _
                                          " AND pa2_numreg = " & lNumreg.ToString
                    End If
                    ' Stored rows of the registration not handled in the loop are those the caller
                    ' no longer has. They are reversed below.
                    If strListaProgr.Length > 0 Then strSQL = strSQL & " AND pa2_progr NOT IN (" & strListaProgr & ")"
                Else
                    strSQL = "SELECT pa_progr FROM priana " & _
                             " WHERE codditt = " & CStrSQL(strDitta) & " AND pa_pmtaskid <> 0"
                    strSQL = strSQL & " AND pa_datreg = " & CDataSQL(strDatreg) & _
                                      " AND pa_numreg = " & lNumreg.ToString
                    If strListaProgr.Length > 0 Then strSQL = strSQL & " AND pa_progr NOT IN (" & strListaProgr & ")"
                End If
            End If

            ' With a blank strDatreg no query runs. dttTmp was cleared above, so nothing is
            ' reversed.
            If Not strDatreg.Trim = "" Then
                dttTmp = oCldBase.OpenRecordset(strSQL, , dbConn)
            End If

            ' Each row found is posted from its stored values with nOperaz 1, giving sign -1.
            For Each datarowTmp In dttTmp.Rows
                'aggiungo le attività nel lavoro esecutivo
                AggProesebDaPrianaDao(strDitta, 1, IIf(dttPriana.TableName = "PRIANA2", "PRIANA2", "PRIANA").ToString, 0, _
                                    "PROESEB", 0, NTSCInt(datarowTmp("pa_progr")), dbConn, Nothing)

            Next

            dttTmp.Clear()

            If strChiamante = "BSCIPRIA" Then
                ' The right join with priana.pa_numreg IS NULL keeps TTPRIANAX rows of this
                ' instance that have no priana row. These are new and are posted with sign +1.
                strSQL = "SELECT TTPRIANAX.* FROM priana RIGHT JOIN TTPRIANAX ON priana.codditt = ttprianax.codditt AND priana.pa_progr = ttprianax.pa_progr" & _
                                 " WHERE TTPRIANAX.codditt = " & CStrSQL(strDitta) & " AND priana.pa_numreg IS NULL AND TTPRIANAX.instid = " & lNumreg
                dttTmp = oCldBase.OpenRecordset(strSQL, , dbConn)
                For Each datarowTmp In dttTmp.Rows
                    'modifico le attività nel lavoro esecutivo
                    AggProesebDaPrianaDao(strDitta, 0, "TTPRIANAX", lNumreg, "PROESEB", 0, NTSCInt(datarowTmp("pa_progr")), dbConn, Nothing)
                Next
                dttTmp.Clear()
            Else
                If strListaSenzaProgr.Length > 0 Then
                    strListaSenzaProgr = strListaSenzaProgr.Substring(0, strListaSenzaProgr.Length - 2)

                    Dim datarows() As DataRow
                    ' The filter repeats the task condition, so new rows without pa_pmtaskid are
                    ' not posted.
                    datarows = dttPriana.Select("pa_pmtaskid <> 0 AND pa_progr IN (" & strListaSenzaProgr & ")")
                    For index As Integer = 0 To datarows.Length - 1

                        datarow = datarows(index)

                        'modifico le attività nel lavoro esecutivo
                        AggProesebDaPrianaDao(strDitta, 0, "TTPRIANA", 0, "PROESEB", 0, NTSCInt(datarow("pa_progr")), dbConn, dttPriana)

                    Next
                End If
            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        Finally
            Call dttTmp.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Looks up the execution id linked to one document line identified by type, year, series,
    ''' number and row. It returns 0 when there is none.
    ''' </summary>
    Public Overridable Function TrovaEsecIdDaMovmag(ByVal strDitta As String, _
                                                     ByVal strNometabProesec As String, _
                                                     ByVal lIITtproesec As Integer, _
                                                     ByVal lCommeca As Integer, _
                                                     ByVal strTipork As String, _
                                                     ByVal nAnno As Integer, _
                                                     ByVal strSerie As String, _
                                                     ByVal lNumdoc As Integer, _
                                                     ByVal lMmriga As Integer) As Integer

        Dim str_sql As String = ""

        Dim ds As DataTable = New DataTable

        Dim lEsecid As Integer = 0

        Try

            ' Only rows with pes_tipork 'M' carry the pes_mm document keys.
            str_sql = "SELECT pes_esecid from " & strNometabProesec & " where " & _
                      "codditt = " & CStrSQL(strDitta) & " And pes_tipork='M' and " & _
                      "pes_mmtipork = " & CStrSQL(strTipork) & " and  pes_mmanno = " & nAnno & " and " & _
                      "pes_mmserie =" & CStrSQL(strSerie) & " and pes_mmnum = " & lNumdoc & "  and " & _
                      "pes_mmriga = " & lMmriga & " "

            ' A zero pa_commeca or instance id means that condition is not applied.
            If lCommeca <> 0 Then str_sql &= " and pes_commeca = " & lCommeca

            If lIITtproesec <> 0 Then str_sql &= " and instid = " & lIITtproesec

            ' Descending order makes the first row hold the highest matching pes_esecid.
            str_sql &= " order by pes_esecid DESC"

            ' Unlike the other methods, no connection argument is passed here.
            ds = oCldBase.OpenRecordset(str_sql)

            If ds.Rows.Count > 0 Then
                lEsecid = NTSCInt(ds.Rows(0)("pes_esecid"))
            Else
                lEsecid = 0
            End If

            Return lEsecid

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, str_sql, Me.oApp.InfoError, "", False))
        Finally
            ' The DataTable starts empty, so clearing it in Finally also works when the query
            ' fails.
            ds.Clear()
        End Try

    End Function

End Class
