Imports System.IO
Imports SqlServerStandIn

''' <summary>
''' A caller's set-up on new stand-in databases built from the schema files: CLE__APP, CLD__BASE and
''' an initialised CLDLBBASE, with helpers to insert and read rows.
''' </summary>
Public Class Ambiente
    Public ReadOnly oApp As CLE__APP
    Public ReadOnly oCldBase As CLD__BASE
    Public ReadOnly oLB As CLDLBBASE

    Public Sub New(Optional strRelease As String = "21.04", Optional strServerDB As String = "localhost")
        ' Each instance gets a new folder under the temp path, named by a new GUID, so no two
        ' tests share database files; nothing in this class deletes them.
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "sytavan-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strDir)
        Dim strSchema As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema")
        ' Both files are built from the scripts in the schema folder under the test's base
        ' directory, before any CLA__DBAS connects to them.
        SqlServerStandInFactory.CreateDatabase(Path.Combine(strDir, "azi.db"), Path.Combine(strSchema, "dbazi.sql"))
        SqlServerStandInFactory.CreateDatabase(Path.Combine(strDir, "prc.db"), Path.Combine(strSchema, "dbprc.sql"))
        oApp = New CLE__APP
        oApp.Ditta = "PROVA"
        oApp.User.Nome = "mario"
        oApp.Db = New CLA__DBAS("SQLServer", strServerDB, strRelease, SqlServerStandInFactory.Instance, "Data Source=" & Path.Combine(strDir, "azi.db"))
        oApp.DbAp = New CLA__DBAS("SQLServer", strServerDB, strRelease, SqlServerStandInFactory.Instance, "Data Source=" & Path.Combine(strDir, "prc.db"))
        oCldBase = New CLD__BASE(oApp)
        oLB = New CLDLBBASE
        ' Init is handed the oApp and oCldBase that are already built, so it comes last.
        oLB.Init(oApp, oCldBase)
    End Sub

    Public Sub Esegui(strSql As String, Optional tipoDb As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZI)
        oCldBase.Execute(strSql, tipoDb)
    End Sub

    Public Function Leggi(strSql As String, Optional tipoDb As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZI) As DataTable
        Return oCldBase.OpenRecordset(strSql, tipoDb)
    End Function
End Class
