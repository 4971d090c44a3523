Imports System.Data.Common

''' <summary>
''' The data layer: runs SQL on the company database (DBAZI) or on the process database (DBPRC)
''' through the provider that each CLA__DBAS carries. A call that passes a connection runs on it;
''' with Nothing, on the open transaction's connection when it belongs to that database, else on
''' the database's own connection.
''' </summary>
Public Class CLD__BASE

    Private oApp As CLE__APP
    Private dbConnAzi As DbConnection
    Private dbConnPrc As DbConnection
    Private oCldLBBase As CLDLBBASE
    Public traDb As DbTransaction

    ''' <summary>The header-to-rows joins of warehouse and order documents.</summary>
    Public ReadOnly strJoinTestmagMovmag As String = "testmag INNER JOIN movmag ON testmag.codditt = movmag.codditt AND testmag.tm_tipork = movmag.mm_tipork AND testmag.tm_anno = movmag.mm_anno AND testmag.tm_serie = movmag.mm_serie AND testmag.tm_numdoc = movmag.mm_numdoc"
    Public ReadOnly strJoinTestordMovord As String = "testord INNER JOIN movord ON testord.codditt = movord.codditt AND testord.td_tipork = movord.mo_tipork AND testord.td_anno = movord.mo_anno AND testord.td_serie = movord.mo_serie AND testord.td_numord = movord.mo_numord"

    ''' <summary>
    ''' Opens the company and process databases of oApp, loads their ordertbl and dalconf, and
    ''' initialises the CLDLBBASE that serves LegNuma, AggNuma, GetQueryUpdate and ResetTblInstId.
    ''' </summary>
    Public Sub New(Applic As CLE__APP)
        oApp = Applic
        dbConnAzi = Apri(oApp.Db)
        dbConnPrc = Apri(oApp.DbAp)
        oApp.Db.dttOrderTbl = OpenRecordset("SELECT * FROM ordertbl", CLE__APP.DBTIPO.DBAZI)
        oApp.DbAp.dttDalconf = OpenRecordset("SELECT * FROM dalconf", CLE__APP.DBTIPO.DBPRC)
        oCldLBBase = New CLDLBBASE
        oCldLBBase.Init(oApp, Me)
    End Sub

    Private Function Apri(oDbas As CLA__DBAS) As DbConnection
        Dim dbConn As DbConnection = oDbas.Factory.CreateConnection()
        dbConn.ConnectionString = oDbas.ConnectionString
        dbConn.Open()
        Return dbConn
    End Function

    Public ReadOnly Property IsInTrans As Boolean
        Get
            Return traDb IsNot Nothing AndAlso traDb.Connection IsNot Nothing
        End Get
    End Property

    ''' <summary>The database's own connection, or the open transaction's when it is on the same database.</summary>
    Public Function GetConnection(tipoDb As CLE__APP.DBTIPO) As DbConnection
        Dim dbConn As DbConnection = If(tipoDb = CLE__APP.DBTIPO.DBPRC, dbConnPrc, dbConnAzi)
        If IsInTrans AndAlso traDb.Connection.ConnectionString = dbConn.ConnectionString Then Return traDb.Connection
        Return dbConn
    End Function

    ''' <summary>A command on dbConn, or on the connection GetConnection gives, in the open transaction when it is on it.</summary>
    Public Function CreaComando(strSql As String, tipoDb As CLE__APP.DBTIPO, dbConn As DbConnection) As DbCommand
        If dbConn Is Nothing Then dbConn = GetConnection(tipoDb)
        Dim dbCmd As DbCommand = dbConn.CreateCommand()
        dbCmd.CommandText = strSql
        If IsInTrans AndAlso traDb.Connection Is dbConn Then dbCmd.Transaction = traDb
        Return dbCmd
    End Function

    ''' <summary>Runs a query and returns its rows as a DataTable.</summary>
    Public Function OpenRecordset(strSql As String, Optional tipoDb As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZI, Optional dbConn As DbConnection = Nothing) As DataTable
        Dim ds As DataSet = OpenRecordset(strSql, tipoDb, "Table", Nothing, dbConn)
        Dim dtt As DataTable = ds.Tables("Table")
        ds.Tables.Remove(dtt)
        Return dtt
    End Function

    ''' <summary>
    ''' Runs a query and fills its rows into the table strTabella of dsOut (a new DataSet when Nothing).
    ''' strSql and strTabella are typed Object so that a call without a table name binds to the
    ''' DataTable form.
    ''' </summary>
    Public Function OpenRecordset(strSql As Object, Optional tipoDb As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZI, Optional strTabella As Object = "", Optional dsOut As DataSet = Nothing, Optional dbConn As DbConnection = Nothing) As DataSet
        If dsOut Is Nothing Then dsOut = New DataSet
        Using dbCmd As DbCommand = CreaComando(CStr(strSql), tipoDb, dbConn)
            Dim dbAdapter As DbDataAdapter = If(tipoDb = CLE__APP.DBTIPO.DBPRC, oApp.DbAp, oApp.Db).Factory.CreateDataAdapter()
            dbAdapter.SelectCommand = dbCmd
            dbAdapter.Fill(dsOut, CStr(strTabella))
            If Not dsOut.Tables.Contains(CStr(strTabella)) Then dsOut.Tables.Add(CStr(strTabella))
        End Using
        Return dsOut
    End Function

    ''' <summary>Runs a statement and returns the rows it affected.</summary>
    Public Function Execute(strSql As String, Optional tipoDb As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZI, Optional dbConn As DbConnection = Nothing) As Integer
        Using dbCmd As DbCommand = CreaComando(strSql, tipoDb, dbConn)
            Return dbCmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function LegNuma(strDitta As String, strTipo As String, strSerie As String, lCodl As Integer, bCrea As Boolean, ByRef dbConn As DbConnection) As Integer
        Return oCldLBBase.LegNuma(strDitta, strTipo, strSerie, lCodl, bCrea, dbConn)
    End Function

    Public Function AggNuma(strDitta As String, strTipo As String, strSerie As String, lCodl As Integer, lNewProg As Integer, bControlla As Boolean, bVisMsg As Boolean,
                            Optional ByRef strReturnMessage As String = "", Optional dbConn As DbConnection = Nothing) As Integer
        Return oCldLBBase.AggNuma(strDitta, strTipo, strSerie, lCodl, lNewProg, bControlla, bVisMsg, strReturnMessage, dbConn)
    End Function

    Public Function GetQueryUpdate(dttTabella As DataTable, drRow As DataRow, strPrefissoCampo As String, strColonnaCounter As String) As String
        Return oCldLBBase.GetQueryUpdate(dttTabella, drRow, strPrefissoCampo, strColonnaCounter)
    End Function

    Public Function ResetTblInstId(strNomtab As String, bArcproc As Boolean, lInstid As Integer) As Boolean
        Return oCldLBBase.ResetTblInstId(strNomtab, bArcproc, lInstid)
    End Function

End Class
