Imports System.IO
Imports SytaVan
Imports SqlServerStandIn

' Uses the library as a caller would, on two new databases of the SQL Server stand-in: reads and
' saves a document number, then reads a setting.
Module Esempio
    Sub Main()
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "sytavan-esempio")
        Directory.CreateDirectory(strDir)
        Dim strSchema As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema")
        Dim strAzi As String = Path.Combine(strDir, "azienda.db")
        Dim strPrc As String = Path.Combine(strDir, "arcproc.db")
        ' Deleting both files first lets CreateDatabase build each database fresh from its schema
        ' script on every run.
        File.Delete(strAzi)
        File.Delete(strPrc)
        SqlServerStandInFactory.CreateDatabase(strAzi, Path.Combine(strSchema, "dbazi.sql"))
        SqlServerStandInFactory.CreateDatabase(strPrc, Path.Combine(strSchema, "dbprc.sql"))

        Dim oApp As New CLE__APP
        oApp.Ditta = "PROVA"
        oApp.User.Nome = "admin"
        ' Db and DbAp point at the two new files; the seed rows below go to DbAp through
        ' DBTIPO.DBPRC.
        oApp.Db = New CLA__DBAS("SQLServer", "localhost", "21.04", SqlServerStandInFactory.Instance, "Data Source=" & strAzi)
        oApp.DbAp = New CLA__DBAS("SQLServer", "localhost", "21.04", SqlServerStandInFactory.Instance, "Data Source=" & strPrc)
        Dim oCldBase As New CLD__BASE(oApp)
        Dim oLB As New CLDLBBASE
        oLB.Init(oApp, oCldBase)

        oCldBase.Execute("INSERT INTO regdir VALUES ('BSVEBOLL', 'OPZIONI', '.', 'N', 'S', 'N')", CLE__APP.DBTIPO.DBPRC)
        oCldBase.Execute("INSERT INTO regprop VALUES ('BSVEBOLL', 'OPZIONI', '.', ' ', 'PROVA', ' ', 'NumeroCopie', '3')", CLE__APP.DBTIPO.DBPRC)

        Dim strMsg As String = ""
        ' The counter is keyed by company, "B", a blank series and 2026. Nothing is passed as the
        ' connection.
        Dim lNum As Integer = oLB.LegNuma("PROVA", "B", " ", 2026, True, Nothing)
        Console.WriteLine("LegNuma (new counter): " & lNum)
        ' The same number just read is saved. strMsg is passed by reference and receives any
        ' message.
        Console.WriteLine("AggNuma: " & oLB.AggNuma("PROVA", "B", " ", 2026, lNum, True, True, strMsg, Nothing))
        Console.WriteLine("LegNuma (next): " & oLB.LegNuma("PROVA", "B", " ", 2026, True, Nothing))
        ' Saving 1 after a higher number has been saved is the case whose message is printed.
        Console.WriteLine("AggNuma (an older number): " & oLB.AggNuma("PROVA", "B", " ", 2026, 1, True, True, strMsg, Nothing) & " - " & strMsg)
        Console.WriteLine("GetSettingBus NumeroCopie: " & oLB.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "NumeroCopie", "1", " ", "1"))
        ' No regprop row has the property name "Manca".
        Console.WriteLine("GetSettingBus (missing, default): " & oLB.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "Manca", "0", " ", "0"))
    End Sub
End Module
