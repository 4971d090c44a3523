' Rolls up the figures of every row tied to one commessa into a single summary row.
' RicalcolaCommessa first calls AggiornaPadri, then reads the matching rows of PREVENT (or
' TTPREVENT when a nonzero instance id is given). It has EseguiRicalcolo recalculate each row that
' passes a status test, sums the per-row results, and writes the totals plus a markup percentage
' with one UPDATE. All reads and writes go through oCldBase on the caller's dbConn, and errors are
' handed to CLN__STD.GestError.
Partial Public Class CLDLBBASE
    Inherits System.MarshalByRefObject

    ''' <summary>
    ''' Returns True once the UPDATE has run. The Decimal total parameters are passed ByVal, so the
    ''' caller sees the sums only through what this method writes to the database, not through its
    ''' arguments.
    ''' </summary>
    Public Overridable Function RicalcolaCommessa(ByVal lInstidTTTasks0 As Integer, ByVal lComm As Integer, ByVal lInstidTTprevent As Integer, ByVal dCostototalecommessa As Decimal _
     , ByVal dPrezzototalecommessa As Decimal, ByVal dPrezzoconcordatocommessa As Decimal, ByVal dCostoeffettivocommessa As Decimal, ByVal dCostorimanentecommessa As Decimal _
     , ByVal dCostoprogrammatocommessa As Decimal, ByVal dCostodifferenzecommessa As Decimal, ByVal dCostototaleeffettivocommessa As Decimal, ByVal dCostototalerimanentecommessa As Decimal _
     , ByVal dCostototaleprogrammatocommessa As Decimal, ByVal dCostototaledifferenzecommessa As Decimal, ByVal dCostoindirettototalecommessa As Decimal _
     , ByVal dCostoindirettoeffettivocommessa As Decimal, ByVal dCostoindirettoprogrammatocommessa As Decimal, ByVal dRicavodefinitivoprevistocommessa As Decimal _
     , ByVal dRicavodefinitivoeffettivocommessa As Decimal, ByVal dRicavodefinitivorimanentecommessa As Decimal, ByVal dRicavodefinitivodifferenzecommessa As Decimal _
     , ByVal dRicavoaccontoprevistocommessa As Decimal, ByVal dRicavoaccontoeffettivocommessa As Decimal, ByVal dRicavoaccontorimanentecommessa As Decimal _
     , ByVal dRicavoaccontodifferenzecommessa As Decimal, ByVal strDitta As String, ByRef dbConn As System.Data.Common.DbConnection) As Boolean
        Dim strSQL As String = ""
        Dim strTabRoles As String = "tasks"
        Dim strTabPrevent As String = "PREVENT"
        Dim rs As System.Data.DataSet = Nothing
        Dim CostoTotale As Decimal = 0
        Dim Prezzototale As Decimal = 0
        Dim CostoEffettivo As Decimal = 0
        Dim CostoRimanente As Decimal = 0
        Dim CostoProgrammato As Decimal = 0
        Dim Differenza As Decimal = 0
        Dim CostoTotaleEffettivo As Decimal = 0
        Dim CostoTotaleRimanente As Decimal = 0
        Dim CostoTotaleProgrammato As Decimal = 0
        Dim CostoTotaleDifferenza As Decimal = 0
        Dim CostoIndirettoTotale As Decimal = 0
        Dim CostoIndirettoEffettivo As Decimal = 0
        Dim CostoIndirettoProgrammato As Decimal = 0
        Dim RicavoDefinitivoPrevisto As Decimal = 0
        Dim RicavoDefinitivoEffettivo As Decimal = 0
        Dim RicavoDefinitivoRimanente As Decimal = 0
        Dim RicavoDefinitivoDifferenza As Decimal = 0
        Dim RicavoAccontoPrevisto As Decimal = 0
        Dim RicavoAccontoEffettivo As Decimal = 0
        Dim RicavoAccontoRimanente As Decimal = 0
        Dim RicavoAccontoDifferenza As Decimal = 0
        Dim i As Integer = 0
        Dim dRicarico As Decimal

        Try

            ' A nonzero task instance id switches the tasks table name to its TT variant; zero
            ' keeps the plain table.
            If lInstidTTTasks0 <> 0 Then
                strTabRoles = "tttasks"
            End If

            ' A nonzero lInstidTTprevent also adds an instid filter to both the SELECT and the
            ' UPDATE, so a TT run reads and writes only rows of that instance.
            If lInstidTTprevent <> 0 Then
                strTabPrevent = "TTPREVENT"
            End If

            ' Runs before any figure is read, so the SELECT and the recalculation below see
            ' whatever AggiornaPadri has written through the same connection.
            Call AggiornaPadri(lInstidTTTasks0, lComm, lInstidTTprevent, strDitta, dbConn)

            ' The totals start from zero whatever values the caller passed in, because they are
            ' built only by the += steps in the loop.
            dCostototalecommessa = 0
            dPrezzototalecommessa = 0
            dPrezzoconcordatocommessa = 0
            dCostoeffettivocommessa = 0
            dCostorimanentecommessa = 0
            dCostoprogrammatocommessa = 0
            dCostodifferenzecommessa = 0
            dCostototaleeffettivocommessa = 0
            dCostototalerimanentecommessa = 0
            dCostototaleprogrammatocommessa = 0
            dCostototaledifferenzecommessa = 0
            dCostoindirettototalecommessa = 0
            dCostoindirettoeffettivocommessa = 0
            dCostoindirettoprogrammatocommessa = 0
            dRicavodefinitivoprevistocommessa = 0
            dRicavodefinitivoeffettivocommessa = 0
            dRicavodefinitivorimanentecommessa = 0
            dRicavodefinitivodifferenzecommessa = 0
            dRicavoaccontoprevistocommessa = 0
            dRicavoaccontoeffettivocommessa = 0
            dRicavoaccontorimanentecommessa = 0
            dRicavoaccontodifferenzecommessa = 0

            ' Rows come back in pre_prevnum, pre_prevrev, pre_varid order. With no matching rows
            ' the loop is skipped, and the UPDATE writes zeros and a zero markup.
            strSQL = "SELECT pre_prevnum, pre_prevrev, pre_varid, pre_przconc, pre_intest, pre_stato FROM " & strTabPrevent & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND pre_commeca = " & lComm _
            & IIf(lInstidTTprevent <> 0, " AND instid = " & lInstidTTprevent, "").ToString & " ORDER BY pre_prevnum, pre_prevrev, pre_varid"

            ' The rows are read from the table named TEMP inside the returned DataSet.
            rs = oCldBase.OpenRecordset(strSQL, , "TEMP", , dbConn)

            For i = 0 To rs.Tables("TEMP").Rows.Count - 1
                With rs.Tables("TEMP").Rows(i)
                    ' The per-row figures are cleared on every pass. Without this, a row that
                    ' skips EseguiRicalcolo would add the previous row's values to the totals a
                    ' second time instead of adding zero.
                    CostoTotale = 0
                    Prezzototale = 0
                    CostoEffettivo = 0
                    CostoRimanente = 0
                    CostoProgrammato = 0
                    Differenza = 0
                    CostoTotaleEffettivo = 0
                    CostoTotaleRimanente = 0
                    CostoTotaleProgrammato = 0
                    CostoTotaleDifferenza = 0
                    CostoIndirettoTotale = 0
                    CostoIndirettoEffettivo = 0
                    CostoIndirettoProgrammato = 0
                    RicavoDefinitivoPrevisto = 0
                    RicavoDefinitivoEffettivo = 0
                    RicavoDefinitivoRimanente = 0
                    RicavoDefinitivoDifferenza = 0
                    RicavoAccontoPrevisto = 0
                    RicavoAccontoEffettivo = 0
                    RicavoAccontoRimanente = 0
                    RicavoAccontoDifferenza = 0

                    ' Only rows with pre_intest "I" and pre_stato "3" or "6" are recalculated.
                    ' Every other row still passes through the sums below, but with its cleared
                    ' zero values.
                    If CLN__STD.NTSCStr(.Item("pre_intest")) = "I" And (CLN__STD.NTSCStr(.Item("pre_stato")) = "3" Or CLN__STD.NTSCStr(.Item("pre_stato")) = "6") Then

                        ' Passes the row's key, the run's ids and the row's agreed price, followed
                        ' by the per-row variables in the same order as the commessa totals they
                        ' feed.
                        Call EseguiRicalcolo(CLN__STD.NTSCInt(.Item("pre_prevnum")), CLN__STD.NTSCInt(.Item("pre_prevrev")), CLN__STD.NTSCInt(.Item("pre_varid")), _
                        lInstidTTTasks0, lComm, lInstidTTprevent, CLN__STD.NTSCDec(.Item("pre_przconc")), CostoTotale, Prezzototale, CostoEffettivo, CostoRimanente, CostoProgrammato, Differenza, CostoTotaleEffettivo _
                        , CostoTotaleRimanente, CostoTotaleProgrammato, CostoTotaleDifferenza, CostoIndirettoTotale, CostoIndirettoEffettivo, CostoIndirettoProgrammato, RicavoDefinitivoPrevisto, RicavoDefinitivoEffettivo, RicavoDefinitivoRimanente, RicavoDefinitivoDifferenza _
                        , RicavoAccontoPrevisto, RicavoAccontoEffettivo, RicavoAccontoRimanente, RicavoAccontoDifferenza, strDitta, dbConn)

                        ' The agreed price counts only for a recalculated row, so the markup below
                        ' compares the agreed prices and the costs of the same rows.
                        dPrezzoconcordatocommessa += CLN__STD.NTSCDec(.Item("pre_przconc"))
                    End If

                    ' Every row is summed here, including rows that skipped the recalculation and
                    ' so contribute zero.
                    dCostototalecommessa += CostoTotale
                    dPrezzototalecommessa += Prezzototale
                    dCostoeffettivocommessa += CostoEffettivo
                    dCostorimanentecommessa += CostoRimanente
                    dCostoprogrammatocommessa += CostoProgrammato
                    dCostodifferenzecommessa += Differenza
                    dCostototaleeffettivocommessa += CostoTotaleEffettivo
                    dCostototalerimanentecommessa += CostoTotaleRimanente
                    dCostototaleprogrammatocommessa += CostoTotaleProgrammato
                    dCostototaledifferenzecommessa += CostoTotaleDifferenza
                    dCostoindirettototalecommessa += CostoIndirettoTotale
                    dCostoindirettoeffettivocommessa += CostoIndirettoEffettivo
                    dCostoindirettoprogrammatocommessa += CostoIndirettoProgrammato
                    dRicavodefinitivoprevistocommessa += RicavoDefinitivoPrevisto
                    dRicavodefinitivoeffettivocommessa += RicavoDefinitivoEffettivo
                    dRicavodefinitivorimanentecommessa += RicavoDefinitivoRimanente
                    dRicavodefinitivodifferenzecommessa += RicavoDefinitivoDifferenza
                    dRicavoaccontoprevistocommessa += RicavoAccontoPrevisto
                    dRicavoaccontoeffettivocommessa += RicavoAccontoEffettivo
                    dRicavoaccontorimanentecommessa += RicavoAccontoRimanente
                    dRicavoaccontodifferenzecommessa += RicavoAccontoDifferenza

                End With
            Next


            ' A zero total cost gives a markup of 0, which avoids the exception that Decimal
            ' division by zero would throw.
            If dCostototalecommessa = 0 Then
                dRicarico = 0
            Else
                ' The markup is a percentage of cost. For example, an agreed price of 1200 and a
                ' cost of 1000 give ((1200 - 1000) / 1000) * 100 = 20.
                dRicarico = ((dPrezzoconcordatocommessa - dCostototalecommessa) / dCostototalecommessa) * 100
            End If

            ' All totals go to the single row whose number, revision and variant are the fixed
            ' values 999999999, 999 and 999, with the computed markup stored in pre_ricar. Because
            ' the company and commessa filters match the SELECT, that row can also appear in the
            ' loop above if it matches them.
            strSQL = "UPDATE " & strTabPrevent & " SET pre_costotot = " & CLN__STD.CDblSQL(dCostototalecommessa) & ", pre_prztot = " & CLN__STD.CDblSQL(dPrezzototalecommessa) & ", pre_ricar = " & CLN__STD.CDblSQL(dRicarico) & ", pre_actcost = " & CLN__STD.CDblSQL(dCostoeffettivocommessa) & ", pre_remcost = " & CLN__STD.CDblSQL(dCostorimanentecommessa) & ", pre_cost = " & CLN__STD.CDblSQL(dCostoprogrammatocommessa) & ", pre_diffcost = " & CLN__STD.CDblSQL(dCostodifferenzecommessa) & ", pre_totactcost = " & CLN__STD.CDblSQL(dCostototaleeffettivocommessa) & ", pre_totremcost = " & CLN__STD.CDblSQL(dCostototalerimanentecommessa) & ", pre_totcost = " & CLN__STD.CDblSQL(dCostototaleprogrammatocommessa) & ", pre_totdiffcost = " & CLN__STD.CDblSQL(dCostototaledifferenzecommessa) & ", pre_basecostind = " & CLN__STD.CDblSQL(dCostoindirettototalecommessa) & ", pre_actcostind = " & CLN__STD.CDblSQL(dCostoindirettoeffettivocommessa) & ", pre_costind = " & CLN__STD.CDblSQL(dCostoindirettoprogrammatocommessa) & ", pre_basefattdef = " & CLN__STD.CDblSQL(dRicavodefinitivoprevistocommessa) & ", pre_actfattdef = " & CLN__STD.CDblSQL(dRicavodefinitivoeffettivocommessa) & ", pre_remfattdef = " & CLN__STD.CDblSQL(dRicavodefinitivorimanentecommessa) & ", pre_difffattdef = " & CLN__STD.CDblSQL(dRicavodefinitivodifferenzecommessa) & ", pre_basefattacc = " & CLN__STD.CDblSQL(dRicavoaccontoprevistocommessa) & ", pre_actfattacc = " & CLN__STD.CDblSQL(dRicavoaccontoeffettivocommessa) & ", pre_remfattacc = " & CLN__STD.CDblSQL(dRicavoaccontorimanentecommessa) & ", pre_difffattacc = " & CLN__STD.CDblSQL(dRicavoaccontodifferenzecommessa) & " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND pre_commeca = " & lComm _
             & " AND pre_prevnum = 999999999 AND pre_prevrev = 999 AND pre_varid = 999" _
             & IIf(lInstidTTprevent <> 0, " AND instid = " & lInstidTTprevent, "").ToString

            ' The UPDATE runs on the same dbConn that the reads used.
            oCldBase.Execute(strSQL, , dbConn)

            Return True
        Catch ex As System.Exception
            ' After GestError, execution leaves the Catch and reaches End Function without a
            ' Return, so the Boolean result is its default value, False.
            CLN__STD.GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)

        End Try
    End Function

End Class
