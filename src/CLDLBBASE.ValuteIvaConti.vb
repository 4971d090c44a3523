Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP

Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

    Public Overridable Function CercaCambioDiOggi(ByVal nCodVal As Integer, ByVal dtDataValidita As String) As Decimal
        '------------------------------------------------------------------------------------
        ' Ritorna il cambio del giorno odierno sul File Storico Cambi
        ' Se non è stato valorizzato ritorna zero (da gestire a seconda degli esigenze)
        ' Se è la moneta base ritorna UNO
        '------------------------------------------------------------------------------------
        Dim strSQL As String, Dset As DataSet, dDataInizioMese As Date
        Dim sTb_Cambmens As String, dblCambio As Decimal

        Try
            strSQL = "SELECT * FROM tabvalu WHERE tb_codvalu = " & nCodVal
            Dset = Me.oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "TABVALU")
            ' An unknown currency code returns 0. Currencies flagged tb_ue = "S" return 1 without
            ' reading CAMBI.
            If Dset.Tables("TABVALU").Rows.Count = 0 Then
                Return 0
            Else
                If Dset.Tables("TABVALU").Rows(0).Item("tb_ue").ToString() = "S" Then
                    Return 1
                End If
                sTb_Cambmens = Dset.Tables("TABVALU").Rows(0).Item("tb_cambmens").ToString()
            End If
            Dset.Tables.Clear()

            If sTb_Cambmens = "S" Then
                ' The first of the month is built from a "01/MM/yyyy" string taken from the given
                ' date.
                dDataInizioMese = IntSetDate("01/" & NTSCDate(dtDataValidita).Month.ToString("00") & "/" & NTSCDate(dtDataValidita).Year.ToString)
                ' For a monthly-rate currency the newest rate from the first of the month up to
                ' the date wins, since rows come newest first and only row 0 is read.
                ' AggiornaCambio stores these rates dated the first of the month, which this range
                ' always includes.
                strSQL = "SELECT wx_cambio FROM CAMBI " & _
                         "WHERE wx_codvalu = " & nCodVal.ToString() & _
                         " AND wx_dtvalid <= " & CDataSQL(dtDataValidita) & _
                         " AND wx_dtvalid >= " & CDataSQL(dDataInizioMese) & _
                         " ORDER BY wx_dtvalid DESC"
            Else
                ' Other currencies need a rate stored on exactly this date, otherwise 0 is
                ' returned.
                strSQL = "SELECT wx_cambio FROM CAMBI " & _
                         "WHERE wx_codvalu = " & nCodVal.ToString() & _
                         " AND wx_dtvalid = " & CDataSQL(dtDataValidita)
            End If

            Dset = Me.oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "CAMBI")

            If Dset.Tables("CAMBI").Rows.Count = 0 Then
                dblCambio = 0
            Else
                dblCambio = NTSCDec(Dset.Tables("CAMBI").Rows(0).Item("wx_cambio"))
            End If
            Dset.Tables.Clear()
            Dset.Dispose()

            ' Gives smaller rates more decimals, so rates up to 9999.99 keep six significant
            ' digits: 0.000456789 keeps 9 decimals, 1.2345678 keeps 5 and 456.7891 keeps 3. From
            ' 10000 upward only 2 decimals are kept. A missing rate (0) falls into the first case.
            Select Case dblCambio
                Case Is < NTSCDec(0.001)    'non si può ottenere cambio minore di 0.001, stesse cifre dec di 1000
                    Return ArrDbl(dblCambio, 9)
                Case Is < NTSCDec(0.01)
                    Return ArrDbl(dblCambio, 8)
                Case Is < NTSCDec(0.1)
                    Return ArrDbl(dblCambio, 7)
                Case Is < NTSCDec(1)
                    Return ArrDbl(dblCambio, 6)
                Case Is < NTSCDec(10)
                    Return ArrDbl(dblCambio, 5)
                Case Is < NTSCDec(100)
                    Return ArrDbl(dblCambio, 4)
                Case Is < NTSCDec(1000)
                    Return ArrDbl(dblCambio, 3)
                Case Else
                    Return ArrDbl(dblCambio, 2)
            End Select
        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, "", Me.oApp.InfoError))
        End Try
    End Function

    Public Overridable Sub AggiornaCambio(ByVal nCodVal As Integer, ByVal dtDataValidita As String, _
                                   ByVal dCambio As Decimal, ByVal bSovrascrivi As Boolean)
        '------------------------------------------------------------------------------------
        ' Aggiorna o inserisce un cambio sul File Storico Cambi
        '------------------------------------------------------------------------------------
        Dim strSQL As String, Dset As DataSet
        Dim bEsiste As Boolean, sTb_Cambmens As String

        Try
            strSQL = "SELECT * FROM tabvalu WHERE tb_codvalu = " & nCodVal
            Dset = Me.oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "TABVALU")
            ' Unknown currencies and those flagged tb_ue = "S" never get a CAMBI row.
            If Dset.Tables("TABVALU").Rows.Count = 0 Then
                Exit Sub
            Else
                If Dset.Tables("TABVALU").Rows(0).Item("tb_ue").ToString() = "S" Then
                    Exit Sub
                End If
                sTb_Cambmens = Dset.Tables("TABVALU").Rows(0).Item("tb_cambmens").ToString()
            End If
            Dset.Tables.Clear()

            If sTb_Cambmens = "S" Then
                ' Monthly-rate currencies keep one row per month, dated the first, so any date in
                ' the month reads and writes that same row.
                dtDataValidita = IntSetDate("01/" & NTSCDate(dtDataValidita).Month.ToString("00") & "/" & NTSCDate(dtDataValidita).Year.ToString).ToShortDateString
            End If

            bEsiste = False
            strSQL = "SELECT top 1 * FROM CAMBI WHERE wx_codvalu = " & _
                nCodVal & " AND wx_dtvalid = " & CDataSQL(dtDataValidita)

            Dset = Me.oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "CAMBI")
            If Dset.Tables("CAMBI").Rows.Count <> 0 Then
                bEsiste = True
            End If
            Dset.Tables.Clear()

            ' An existing rate is left unchanged unless bSovrascrivi is True.
            If bEsiste = True And Not bSovrascrivi Then Exit Sub

            If bEsiste = True Then
                'è valido un solo cambio per valuta per ogni data
                strSQL = "UPDATE cambi SET wx_cambio = " & _
                    CDblSQL(dCambio) & _
                    " WHERE wx_codvalu = " & nCodVal & " AND wx_dtvalid = " & CDataSQL(dtDataValidita)
            Else
                strSQL = "INSERT INTO cambi (wx_codvalu, wx_dtvalid, wx_cambio) " & _
                  "VALUES (" & nCodVal & ", " & CDataSQL(dtDataValidita) & ", " & CDblSQL(dCambio) & ")"
            End If
            Me.oCldBase.Execute(strSQL, DBTIPO.DBAZI)
        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, "", Me.oApp.InfoError))
        End Try
    End Sub

    Public Overridable Function AliquotaIva(ByVal nCodiceIva As Integer) As Decimal
        '------------------------------------------------------------------------------------
        ' Funzione che ritorna l'aliquota IVA rispetto al codice IVA passato in input
        '------------------------------------------------------------------------------------
        Dim strSQL As String, Dset As DataSet

        Try
            strSQL = "SELECT tb_aliq FROM TABCIVA WHERE tb_codciva = " + nCodiceIva.ToString()
            Dset = Me.oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "TMP")

            ' An unknown VAT code gives rate 0 rather than an error.
            If Dset.Tables("TMP").Rows.Count = 0 Then
                Return 0
            Else
                Return NTSCDec(Dset.Tables("TMP").Rows(0).Item("tb_aliq"))
            End If

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, , Me.oApp.InfoError))
        End Try
    End Function

    Public Overridable Function GetEmailBusUser(ByVal strDitta As String, ByVal strUser As String) As String
        '------------------------------------------------------------------------------------
        'Ritorna l'indirizzo e-mail dell'utente di Business Solution
        '------------------------------------------------------------------------------------
        Dim Dtbl As New DataTable, strSQL As String
        Dim StrEmail As String

        Try
            StrEmail = ""

            strSQL = "SELECT og_email FROM organig WHERE codditt = " & CStrSQL(strDitta) & " AND og_tipork = 'I' AND og_coperat = " & CStrSQL(strUser)
            Dtbl = Me.oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI)

            ' Returns "" when the company has no internal (og_tipork = 'I') organig row for the
            ' user.
            If Dtbl.Rows.Count > 0 Then
                StrEmail = NTSCStr(Dtbl.Rows(0).Item("og_email"))
            Else
                StrEmail = ""
            End If

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, , Me.oApp.InfoError))
        Finally
            Dtbl.Clear()
        End Try

        Return StrEmail
    End Function

    Public Overridable Function CalcolaIva(ByVal dImponibile As Decimal, ByVal CodiceIva As Integer, Optional ByVal nDec As Integer = 2) As Decimal
        '------------------------------------------------------------------------------------
        ' calcolo imposta dato imponibile e codice iva
        ' Gestita possibilità di arrotondare al centesimo superiore (lira all'euro)
        '------------------------------------------------------------------------------------
        Dim bGestito As Boolean = False

        Try
            ' The plain ArrDbl path is taken only with 2 decimals and rounding type "M". Any other
            ' decimal count always goes through ArrDblEcc.
            If nDec = 2 AndAlso Me.oApp.oGvar.strTipoArrotondamentoIvaEuro = "M" Then bGestito = True

            If Not bGestito Then
                ' For any non-zero taxable amount, positive or negative, 1e-10 is subtracted
                ' before ArrDblEcc. An exact product such as 100 * 22 / 100 = 22 is therefore
                ' passed as 21.9999999999. Only a zero amount is passed unchanged.
                Return ArrDblEcc((dImponibile * AliquotaIva(CodiceIva) / 100) - NTSCDec(IIf(dImponibile > 0, 0.0000000001, IIf(dImponibile = 0, 0, 0.0000000001))), nDec)

            Else 'il calcolo algebrico coincide con quella che è la gestione delle lirette in vendite personal.exe
                Return ArrDbl(dImponibile * AliquotaIva(CodiceIva) / 100, nDec)
            End If

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, , Me.oApp.InfoError))
        End Try
    End Function

    Public Overridable Sub Scorporo(ByVal dIvaInclusa As Decimal, ByVal nCodiceIva As Integer, _
                        ByRef dImponibile As Decimal, ByRef dImposta As Decimal, Optional ByVal nDec As Integer = -1)
        '------------------------------------------------------------------------------------
        ' funzione per effettura lo scorporo dell'iva di un importo con iva inclusa
        'Aggiornato per la lira all'euro.
        '------------------------------------------------------------------------------------
        Dim dPerciva As Decimal, Dset As DataSet
        Dim strSQL As String

        Try
            ' -1 means the application's decimals for amounts, NDecImporti.
            If nDec = -1 Then nDec = Me.oApp.NDecImporti
            '---------------------------------------------------------------------------------

            strSQL = "SELECT tb_aliq FROM TABCIVA WHERE tb_codciva = " & nCodiceIva.ToString
            Dset = Me.oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "TMP")

            If Dset.Tables("TMP").Rows.Count = 0 Then
                dPerciva = 0
            Else
                dPerciva = NTSCDec(Dset.Tables("TMP").Rows(0).Item("tb_aliq"))
            End If

            'per aliquota pari a zero quindi non effettuo il calcolo normale che comporterebbe una 
            'divisione per zero e mi ritorna errore.
            If dPerciva = 0 Then
                ' With rate 0, also when the VAT code is not in TABCIVA, the gross amount becomes
                ' the taxable amount without being rounded to nDec.
                dImponibile = dIvaInclusa
                dImposta = 0
            Else
                dIvaInclusa = ArrDbl(dIvaInclusa, nDec)
                dImponibile = ArrDbl(dIvaInclusa * 100 / (100 + dPerciva), nDec)
                ' Tax is taken as the difference rather than rounded again, so dImponibile +
                ' dImposta equals the rounded gross exactly. For example, 100.00 at 22% gives 100
                ' * 100 / 122 = 81.967..., so taxable is 81.97 at 2 decimals and tax is 18.03.
                dImposta = dIvaInclusa - dImponibile
            End If
            '---------------------------------------------------------------------------------

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, , Me.oApp.InfoError))
        End Try
    End Sub

    Public Overridable Function ConvImpValuta(ByVal strDitta As String, ByVal bPrzun As Boolean, ByVal dImpval As Decimal, _
                                 ByVal nCodVal As Integer, ByVal dtDataValidita As Date, ByVal dCambioOut As Decimal, _
                                 Optional ByRef bCancel As Boolean = False) As Decimal
        '------------------------------------------------------------------------------------
        'Funzione che converte un importo in Euro nella valuta specificata da nCodVal.
        ' Parametri:
        '   1° INPUT: Importo in Euro da convertire
        '   2° INPUT: Codice della valuta
        '   3° INPUT: Data di riferimento per il cambio
        '   4° INPUT: Setmet anche calcoli per Giacenza Prezzo Un.
        '   5° OTPUT: Cambio utilizzato. Il parametro viene compilato solo se passato.
        '------------------------------------------------------------------------------------
        Dim dImpval2 As Decimal = 0
        Dim Dset As DataSet, oRow As DataRow
        'UE Per le valute UE, tutti gli importi derivati da ricavi o spese, o comunque
        ' con decimali, vanno troncati alla seconda cifra. Il tipo UE identifica una
        ' moneta UE. (ref 3408)
        Dim strUE As String = "D"
        Dim strSQL As String
        Dim dPerqtav As Decimal = 1

        Try
            ' Code 0 is the base currency and is returned unconverted and unrounded.
            If nCodVal = 0 Then
                'se è la moneta base
                dImpval2 = dImpval
            Else
                strSQL = "SELECT * FROM tabvalu WHERE tb_codvalu = " & nCodVal
                Dset = Me.oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "TABVALU")

                If Dset.Tables("TABVALU").Rows.Count = 0 Then
                    ' An unknown currency code yields 0.
                    dImpval2 = 0

                Else
                    oRow = Dset.Tables("TABVALU").Rows(0)

                    ' Currencies flagged tb_ue = "S" use the fixed rate tb_cambeuro from tabvalu,
                    ' never the rate passed in.
                    If oRow("tb_ue").ToString = "S" Then
                        If NTSCDec(oRow("tb_cambeuro")) > 0 Then
                            If bPrzun Then
                                dImpval2 = ArrDbl(dImpval / NTSCDec(oRow("tb_cambeuro")), Me.oApp.NDecPrzUn)
                            Else
                                dImpval2 = ArrDbl(dImpval / NTSCDec(oRow("tb_cambeuro")), 2)
                            End If

                        Else
                            ' A non-positive fixed rate yields 0 and sets bCancel, which the
                            ' caller sees because it is ByRef.
                            dImpval2 = 0
                            bCancel = True
                        End If

                    Else
                        strUE = oRow("tb_moltdiv").ToString
                        dPerqtav = NTSCDec(oRow("tb_perqtav"))
                        Err.Clear()

                        ' dCambioOut is the rate the caller passes. A zero rate yields 0 instead
                        ' of a division by zero. For example,
                        ' 100 at rate 1.1 with tb_moltdiv "D" gives 100 / 1.1 = 90.909..., which
                        ' is 90.91 at 2 decimals; any other tb_moltdiv multiplies.
                        If dCambioOut <> 0 Then
                            If strUE = "D" Then
                                If bPrzun Then
                                    dImpval2 = ArrDbl((dImpval / dCambioOut), Me.oApp.NDecPrzUn)
                                Else
                                    dImpval2 = ArrDbl((dImpval / dCambioOut), 2)
                                End If
                            Else
                                If bPrzun Then
                                    dImpval2 = ArrDbl((dImpval * dCambioOut), Me.oApp.NDecPrzUn)
                                Else
                                    dImpval2 = ArrDbl((dImpval * dCambioOut), 2)
                                End If
                            End If
                        Else
                            dImpval2 = 0
                        End If
                    End If

                End If
                Dset.Tables.Clear()
                Dset.Dispose()
            End If

            Return dImpval2

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, , Me.oApp.InfoError))
        End Try
    End Function

    Public Overridable Function ConvImpEur(ByVal bPrzun As Boolean, ByVal dImportoin As Decimal, _
                                    ByVal nCodVal As Integer, ByVal dtDataValidita As Date, ByRef dCambioOut As Decimal, _
                                    Optional ByRef bCancel As Boolean = False) As Decimal
        '------------------------------------------------------------------------------------
        'Ho preso spunto da questa funzione e la ho trasformata in multivaluta
        'Dovrebbe essere identica a 'valuta_euro'.
        'Funzione che converte un dImportoin in valuta nCodVal in Euro.
        ' Parametri:
        ' 1° Parametro: Tipo dell'importo da convertire
        ' 2° Parametro: Importo da convertire
        ' 3° Parametro: Codice valuta in cui è espresso l'importo
        ' 4° Parametro: Data di riferimento per la ricerca del cambio
        ' 5° Parametro: Cambio utilizzato per la conversione. Viene ritornato solo se
        '               richiesto all'atto della chiamata.
        ' La funzione ritorna l'importo convertito in Euro.
        '------------------------------------------------------------------------------------
        Dim dImporto As Decimal, dMoltiplicatore As Decimal = 0
        Dim Dset As DataSet, oRow As DataRow, strUE As String, strSQL As String
        Dim dCambioApp As Decimal = 0

        Try
            bCancel = False

            '---------------------------------------------------------------------------------
            ' Code 0 is the base currency and is returned unconverted and unrounded.
            Select Case nCodVal
                Case 0      'se è la moneta base
                    dImporto = dImportoin

                Case Else
                    strSQL = "SELECT  * FROM tabvalu WHERE tb_codvalu = " & nCodVal
                    Dset = Me.oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "TABVALU")

                    If Dset.Tables("TABVALU").Rows.Count = 0 Then
                        Dset.Tables.Clear()
                        ' Leaving here for an unknown currency returns the function's default
                        ' value 0.
                        Exit Function

                    Else
                        oRow = Dset.Tables("TABVALU").Rows(0)

                        If oRow("tb_ue").ToString = "S" Then
                            If NTSCDec(oRow("tb_cambeuro")) > 0 Then
                                dCambioApp = NTSCDec(oRow("tb_cambeuro"))
                                If bPrzun Then
                                    ' Decimals follow the currency passed in, through
                                    ' TrovaNdecSuPrzUn for unit prices and TrovaNdec otherwise.
                                    dImporto = ArrDbl(dImportoin * NTSCDec(oRow("tb_cambeuro")), TrovaNdecSuPrzUn(nCodVal))
                                Else
                                    dImporto = ArrDbl(dImportoin * NTSCDec(oRow("tb_cambeuro")), TrovaNdec(nCodVal))
                                End If

                            Else
                                dImporto = 0
                                bCancel = True
                                dCambioApp = 0
                            End If
                        End If

                        ' This branch and the tb_ue = "S" branch above exclude each other.
                        If oRow("tb_ue").ToString <> "S" Then
                            dCambioApp = dCambioOut
                            strUE = "D"
                            dMoltiplicatore = 1
                            strUE = oRow("tb_moltdiv").ToString

                            ' The direction is the reverse of ConvImpValuta: tb_moltdiv "D"
                            ' multiplies here and any other value divides. So 90.91 at rate 1.1
                            ' gives 100.001, which is 100.00 when TrovaNdec returns 2. A zero rate
                            ' yields 0, and dMoltiplicatore is always 1.
                            If dCambioOut <> 0 Then
                                If strUE = "D" Then
                                    If bPrzun Then
                                        dImporto = ArrDbl((dImportoin * dCambioOut) * dMoltiplicatore, TrovaNdecSuPrzUn(nCodVal))
                                    Else
                                        dImporto = ArrDbl((dImportoin * dCambioOut) * dMoltiplicatore, TrovaNdec(nCodVal))
                                    End If

                                Else
                                    If bPrzun Then
                                        dImporto = ArrDbl((dImportoin / dCambioOut) * dMoltiplicatore, TrovaNdecSuPrzUn(nCodVal))
                                    Else
                                        dImporto = ArrDbl((dImportoin / dCambioOut) * dMoltiplicatore, TrovaNdec(nCodVal))
                                    End If
                                End If

                            Else
                                dImporto = 0
                            End If
                        End If
                        dCambioOut = dCambioApp
                    End If

                    Dset.Tables.Clear()
                    Dset.Dispose()
            End Select
            '---------------------------------------------------------------------------------
            ConvImpEur = dImporto

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, , Me.oApp.InfoError))
        End Try
    End Function

    Public Overridable Function TrovaNdec(ByVal nCodvaluta As Integer) As Integer
        '------------------------------------------------------------------------------------
        'Funzione che serve a trovare il numero di decimali relativi alla valuta che gli
        'viene passata.
        ' INPUT: 1° Parametro: Codice della valuta di cui cercare i decimali
        ' OUTPUT: 1° Parametro: Numero di decimali trovati 
        '------------------------------------------------------------------------------------
        Dim Dset As DataSet, strSQL As String
        Dim nNdec As Integer = 0

        Try
            ' Codes 0, 99 and 100 have fixed decimals and never read tabvalu.
            Select Case nCodvaluta
                Case 0      'ID Codice Euro
                    nNdec = 2

                Case 99     'ID Codice Lira Vecchia
                    nNdec = 2

                Case 100    'ID Codice Lira Nuova
                    nNdec = 0

                Case Else
                    ' Other codes use 2 decimals unless NdecDaTabvalu is set. A code missing from
                    ' tabvalu also gives 2.
                    If (Not Me.oApp.NdecDaTabvalu) Then
                        nNdec = 2

                    Else
                        strSQL = "SELECT tb_ndec FROM tabvalu WHERE tb_codvalu = " & nCodvaluta
                        Dset = Me.oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "TABVALU")
                        If Dset.Tables("TABVALU").Rows.Count = 0 Then
                            nNdec = 2

                        Else
                            nNdec = NTSCInt(Dset.Tables("TABVALU").Rows(0).Item("tb_ndec"))
                        End If
                    End If
            End Select

            Return nNdec

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, , Me.oApp.InfoError))
        End Try
    End Function

    Public Overridable Function TrovaNdecSuPrzUn(ByVal nCodvalu As Integer) As Integer
        '------------------------------------------------------------------------------------
        'Funzione che recupera il numero di decimali a seconda che si tratti di identificare
        'il numero di decimali su Prezzo unitario o su Totale Documento
        '------------------------------------------------------------------------------------

        If nCodvalu = 0 Then    'ID Codice Euro Non ancora usato
            ' Only code 0 uses NDecPrzUn. Every other code gets NDecPrzUnVal without looking at
            ' tabvalu.
            Return Me.oApp.NDecPrzUn

        Else
            Return Me.oApp.NDecPrzUnVal
        End If
    End Function

    Public Overridable Function TrovaContoCFDaPivaCodfisAnagen(ByVal strDitta As String, ByVal strTipoconto As String, ByVal strPiva As String, _
                            ByVal strCodfisc As String, ByVal lCodAnagen As Integer) As Integer
        '--------------------------------------------------------------------------------------------
        'Questa funzione ritorna il codice del conto (cliente o, a seconda del parametro tipoConto, fornitore)
        'dalla P.IVA o dal codice fiscale o dal codice dell'anagrafica generale.
        'Specificare strTipoconto = "F" se si chiede il conto del fornitore
        'Passare come parametri "" o 0 per il codice che non si utilizza
        'Valorizzare almeno un parametro sui tre.
        '--------------------------------------------------------------------------------------------
        Dim strSql As String = "", Rs As DataSet = Nothing, lConto As Integer = 0
        Try
            'Controllo parametri
            If strPiva = "" And strCodfisc = "" And lCodAnagen = 0 Then
                ' At least one of the three identifiers is required, since the company and account
                ' type alone would match any account.
                Throw New NTSException(Me.oApp.Tr(Me, 127791221374687500, "Indicare almeno la Partita IVA o il Codice Fiscale o il codice di Anagrafica Generale"))
            End If

            strSql = "SELECT an_conto FROM anagra " & _
                        " WHERE codditt = " & CStrSQL(strDitta)

            'Se è passato il tipo conto va messo in condizione
            If strTipoconto <> "" Then
                ' Given filters are combined with AND. An empty strTipoconto matches customers and
                ' suppliers alike.
                strSql &= " AND an_tipo = " & CStrSQL(strTipoconto)
            End If

            'Se è passata la piva va messa in condizione
            If strPiva <> "" Then
                strSql &= " AND an_pariva = " & CStrSQL(strPiva)
            End If

            'Se è passato il codice fiscale va messo in condizione
            If strCodfisc <> "" Then
                strSql &= " AND an_codfis = " & CStrSQL(strCodfisc)
            End If

            'Se è passato il codice anagrafica va messo in condizione
            If lCodAnagen <> 0 Then
                strSql &= " AND an_codanag = " & lCodAnagen
            End If


            Rs = Me.oCldBase.OpenRecordset(strSql, DBTIPO.DBAZI, "ANAGRA")
            ' With several matches the first returned row is used. The query has no ORDER BY, so
            ' which row that is isn't fixed. No match returns 0.
            If Rs.Tables("ANAGRA").Rows.Count > 0 Then
                lConto = NTSCInt(Rs.Tables("ANAGRA").Rows(0).Item("an_conto"))
            End If
            Rs.Tables.Clear()

            'Ritorno il conto
            Return lConto

        Catch ex As Exception
            ' The query text is passed to GestError with the error.
            Throw New NTSException(GestError(ex, Me, strSql, Me.oApp.InfoError))
        End Try


    End Function

    Public Overridable Function TrovaContoDaCodcontr(ByVal strCodditt As String, ByVal nCodcovg As Integer) As Integer
        '------------------------------------------------------------------------------------
        'Ritorna, partendo dal CODCOVE, il CODICE DEL CONTO CLIENTE CORRISPONDENTE
        'Viene tenuto conto anche dell'ass. ec. del tipo causale
        '------------------------------------------------------------------------------------
        Dim Dset As DataSet = Nothing, lConto As Integer = 0
        Dim strSQL As String = "", strPconto As String = ""
        Dim arrRighecove() As DataRow, arrRighecovp() As DataRow

        Try
            '------------------------------------------------------------------
            If nCodcovg < 1 Or nCodcovg > 9999 Then
                Return 0
            End If

            '------------------------------------------------------------------
            If Me.oApp.bDSShared And Me.oApp.DSShared.Tables.Contains("TABCOVE") Then

                'Determino il conto dal Piano dei Conti relativo al codice contropartita passato
                arrRighecove = Me.oApp.DSShared.Tables("TABCOVE").Select("codditt = " & CStrSQL(strCodditt) & " AND tb_codcove = " & nCodcovg.ToString)

                ' A company-level entry in tabcove takes precedence over the chart-of-accounts
                ' entry in tabcovp below. When bDSShared is set and the shared dataset holds a
                ' table, only that copy is searched, and the database is not queried for it even
                ' when no row matches.
                If arrRighecove.Length > 0 Then
                    'Cerca il Codice di Behavior in base a quello del Piano dei conti specifico
                    Return NTSCInt(arrRighecove(0).Item("tb_concove"))
                End If

            Else
                'Determino il conto dal Piano dei Conti relativo al codice contropartita passato
                strSQL = "SELECT tb_concove FROM tabcove WHERE tb_codcove = " & nCodcovg.ToString & _
                         " and codditt = " & CStrSQL(strCodditt)
                Dset = Me.oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "TABCOVE")

                If Dset.Tables("TABCOVE").Rows.Count > 0 Then
                    lConto = NTSCInt(Dset.Tables("TABCOVE").Rows(0).Item("tb_concove").ToString)
                    Dset.Tables.Clear()
                    'Cerca il Codice di Behavior in base a quello del Piano dei conti specifico
                    Return lConto
                End If
            End If
            '------------------------------------------------------------------

            If Me.oApp.bDSShared And Me.oApp.DSShared.Tables.Contains("TABANAZ") Then
                'Ricerca il Piano Conti nel Dataset
                strPconto = NTSCStr(Me.oApp.DSShared.Tables("TABANAZ").Select("codditt = " & CStrSQL(strCodditt))(0).Item("tb_azcodpcon"))
            Else
                'Senza Dataset
                strSQL = "SELECT tb_azcodpcon FROM tabanaz WHERE codditt = " & CStrSQL(strCodditt)
                Dset = Me.oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "TABANAZ")

                ' The company must have a tabanaz row. A missing row raises an exception here, and
                ' also in the shared-dataset lookup, which is rethrown as NTSException.
                strPconto = Dset.Tables("TABANAZ").Rows(0).Item("tb_azcodpcon").ToString
                Dset.Tables.Clear()
            End If

            '------------------------------------------------------------------
            If Me.oApp.bDSShared And Me.oApp.DSShared.Tables.Contains("TABCOVP") Then

                'Determino il conto dal Piano dei Conti relativo al codice contropartita passato
                arrRighecovp = Me.oApp.DSShared.Tables("TABCOVP").Select("tb_codpcon = " & CStrSQL(strPconto) & " AND tb_codcovp = " & nCodcovg.ToString)

                If arrRighecovp.Length > 0 Then
                    'Cerca il Codice di Behavior in base a quello del Piano dei conti specifico
                    Return NTSCInt(arrRighecovp(0).Item("tb_concove"))
                End If

            Else
                'Determino il conto dal Piano dei Conti relativo al codice contropartita passato
                strSQL = "SELECT tb_concove FROM tabcovp WHERE tb_codcovp = " & nCodcovg.ToString & _
                         " and tb_codpcon = " & CStrSQL(strPconto)
                Dset = Me.oCldBase.OpenRecordset(strSQL, DBTIPO.DBAZI, "TABCOVP")

                If Dset.Tables("TABCOVP").Rows.Count > 0 Then
                    lConto = NTSCInt(Dset.Tables("TABCOVP").Rows(0).Item("tb_concove").ToString)
                    Dset.Tables.Clear()
                    'Cerca il Codice di Behavior in base a quello del Piano dei conti specifico
                    Return lConto
                End If
            End If

            ' 0 means no offset account was found at either level.
            Return 0

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try

    End Function

    Public Overridable Function TrovaContoDaContrEConto(ByVal strCodditt As String, ByVal nCodcovg As Integer, ByVal lConto As Integer) As Integer
        '----------------------------------------------------------------------
        ' Ritorna il conto a seconda del codice contropartita (deriva dalla
        ' tabella INPREG e dal codice pdc), o in subordine il codice conto 
        ' inserito manualmente.
        ' Parametri: 1. in input: ditta. (string)
        '            2. in input: codice contropartita del pdc. (int)
        '            2. in input: codice conto. (int)
        '            4. output: codice conto. (int)
        '----------------------------------------------------------------------
        Dim outCodConto As Integer = 0

        Try
            ' For an Integer, Nothing is 0, so only code 0 skips the offset lookup.
            If nCodcovg <> Nothing Then     'se c'è il codice contropartita...
                'Conto dalla tabtarga
                outCodConto = TrovaContoDaCodcontr(strCodditt, nCodcovg)
            End If

            'Se conto vale ancora 0, vuol dire che in tabtarga non esiste la contropartita
            If outCodConto = 0 Then
                ' The manual account is also used when the code is outside 1 to 9999 or has no
                ' entry, because TrovaContoDaCodcontr returns 0 in those cases.
                outCodConto = lConto
                'se no, uso il conto digitato nel detaglio ordine
            End If

            Return outCodConto
        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, , Me.oApp.InfoError))
        End Try
    End Function


    Public Overridable Function LegAggRegcDitt(ByVal strCodditt As String, ByVal strData As String) As Integer
        ' Overload that passes Nothing as the third argument.
        Return LegAggRegcDitt(strCodditt, strData, Nothing)
    End Function

End Class
