' Base class for business objects that read and write numbering counters and registry settings
' through the database helper oCldBase. Init stores the application context and that helper. When
' a database server is configured, Init also throws if the company database release is older than
' the minimum recorded by SetDbVersionNeeded, so that call must come before Init. LegNuma/LegNumg
' return the next number of a counter in tabnuma (per company) or tabnumg (no company column);
' AggNuma/AggNumg store the number actually used, and DelNuma steps a counter back. The
' GetSettingBus overloads resolve REGDIR/REGPROP properties for a company, the current user and a
' document type. The numbering and settings methods wrap any failure in an NTSException built by
' CLN__STD.GestError, with the SQL text where one was built.
Imports System.Data
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class CLDLBBASE
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Database helper set by Init; every query and command in this class goes through it.
    ''' </summary>
    Public oCldBase As CLD__BASE
    Public oScriptE As INT__SCRIPT = Nothing
    Public fQuery As StreamWriter
    ''' <summary>
    ''' Application context, set only by Init and exposed through oApp. Company, user, connection
    ''' types, translation and the shared cache all come from it, so the other methods need Init to
    ''' have run first.
    ''' </summary>
    Private oApp_P As CLE__APP
    Public CustomClass As Boolean = False
    ''' <summary>
    ''' Minimum company database release, raised by SetDbVersionNeeded and checked by Init. Left at
    ''' 0.0, the check passes for any release from 00.00 upward.
    ''' </summary>
    Private lDbVersionNeededMajor As Integer = 0
    Private lDbVersionNeededMinor As Integer = 0
    ''' <summary>
    ''' Public and compared by EsclusioneDefault, so a subclass can add further defaults that mark a
    ''' column as filled by the database.
    ''' </summary>
    Public strEsclusioniDefaultDB As String() = {"newid()"}

    <DllImport("NPAccess.dll", EntryPoint:="NPConnect")>
    Private Shared Function NPConnect(szHost As String, lPort As Integer) As Integer
    End Function

    <DllImport("NPAccess.dll", EntryPoint:="NPGetError")>
    Private Shared Function NPGetError(ByRef lErr As Integer) As Integer
    End Function

    <DllImport("NPAccess.dll", EntryPoint:="NPSetLog")>
    Private Shared Function NPSetLog(ByRef strFile As String) As Integer
    End Function

    <DllImport("NPAccess.dll", EntryPoint:="NPLogOn")>
    Private Shared Function NPLogOn(strUser As String, strPwd As String) As Integer
    End Function

    <DllImport("NPAccess.dll", EntryPoint:="NPSend")>
    Private Shared Function NPSend(trxCode As String, params As String) As Integer
    End Function

    <DllImport("NPAccess.dll", EntryPoint:="NPLogOff")>
    Private Shared Function NPLogOff() As Integer
    End Function

    <DllImport("NPAccess.dll", EntryPoint:="NPClose")>
    Private Shared Function NPClose() As Integer
    End Function

    ''' <summary>
    ''' True when a column's database default is one of strEsclusioniDefaultDB (such as newid()):
    ''' the database fills such a column, so INSERT and UPDATE leave it out.
    ''' </summary>
    Public Overridable Function EsclusioneDefault(strDefault As String) As Boolean
        ' The default is trimmed and lowercased, but each entry is only lowercased, so entries
        ' must be stored without surrounding spaces. For example, " NEWID() " matches "newid()".
        For Each strEscl As String In strEsclusioniDefaultDB
            If strDefault.Trim.ToLower = strEscl.ToLower Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' After a table was written, reloads its copy in the shared cache (DSShared) from the company
    ''' database and stamps the date of the reload in the copy's DBCacheDate property.
    ''' </summary>
    Public Overridable Sub DBCacheAggDBCacheDate(strNomeTabella As String)
        ' Only tables already held in DSShared are refreshed; a table not yet cached is not added
        ' here.
        If Not oApp.DSShared.Tables.Contains(strNomeTabella) Then Exit Sub
        oApp.DSShared.Tables(strNomeTabella).Clear()
        ' The whole table is read from the company database (DBAZI) into the DSShared table of the
        ' same name that was emptied just above.
        oCldBase.OpenRecordset("SELECT * FROM " & strNomeTabella, CLE__APP.DBTIPO.DBAZI, strNomeTabella, oApp.DSShared)
        oApp.DSShared.Tables(strNomeTabella).ExtendedProperties("DBCacheDate") = Now
    End Sub

    Public ReadOnly Property oApp() As CLE__APP
        Get
            Return oApp_P
        End Get
    End Property

    ''' <summary>
    ''' Keeps the highest requirement ever passed. After (3,5), a call with (2,9) or (3,2) is
    ''' ignored, while (3,7) or (4,0) replaces it. The requirement is only enforced by Init.
    ''' </summary>
    Public Sub SetDbVersionNeeded(lMajor As Integer, lMinor As Integer)
        If lDbVersionNeededMajor > lMajor Then Exit Sub
        If lDbVersionNeededMajor = lMajor And lDbVersionNeededMinor > lMinor Then Exit Sub
        lDbVersionNeededMajor = lMajor
        lDbVersionNeededMinor = lMinor
    End Sub

    Public ReadOnly Property DbVersionNeededMajor() As Integer
        Get
            Return lDbVersionNeededMajor
        End Get
    End Property

    Public ReadOnly Property DbVersionNeededMinor() As Integer
        Get
            Return lDbVersionNeededMinor
        End Get
    End Property

    Public Overridable Sub Init(Applic As CLE__APP, cldBase As CLD__BASE)
        oApp_P = Applic
        oCldBase = cldBase

        ' With no server configured, the release check is skipped entirely.
        If oApp.Db.ServerDB.Trim() <> "" Then
            Dim lDbVersionMajor As Integer = 0
            Dim lDbVersionMinor As Integer = 0
            ' Release is read as "major.minor" and both parts are converted with NTSCInt, so the
            ' string must contain a dot.
            lDbVersionMajor = CLN__STD.NTSCInt(oApp.Db.Release.Split("."c)(0))
            lDbVersionMinor = CLN__STD.NTSCInt(oApp.Db.Release.Split("."c)(1))
            ' Worked case with 3.05 needed: release 4.00 exits at the first test and 3.07 exits at
            ' the second, while 3.02 reaches the throw. Parts compare as integers, so 3.10 counts
            ' as newer than 3.09.
            If lDbVersionNeededMajor < lDbVersionMajor Then Exit Sub
            If lDbVersionNeededMajor = lDbVersionMajor And lDbVersionNeededMinor <= lDbVersionMinor Then Exit Sub

            'LANCIO MESSAGGIO BLOCCANTE PER AVVERTIRE DI NON POTER CONTINUARE
            Throw New NTSException(oApp.Tr(Me, 129796687221992703, "ATTENZIONE: la DLL |'" & Me.GetType().ToString & "'| (o una sua ereditata) richiede un database azienda di versione almeno |'" & lDbVersionNeededMajor.ToString("00") & "." & lDbVersionNeededMinor.ToString("00") & "'|"))
        End If

    End Sub

    ''' <summary>
    ''' Returns the stored tb_numprog plus one without writing it; the counter only moves when
    ''' AggNuma stores the number used. The counter is identified by company, type, series and
    ''' lCodl. With no row, bCrea inserts one and returns 1; without bCrea it returns 0, which marks
    ''' a missing counter.
    ''' </summary>
    Public Overridable Function LegNuma(strDitta As String, strTipo As String, strSerie As String, lCodl As Integer, bCrea As Boolean, ByRef dbConn As Common.DbConnection) As Integer
        Dim strSql As String = ""
        Dim n As Integer = 0
        Try
            strSql = "SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = " & CLN__STD.CStrSQL(strTipo) & " AND tb_numserie = " & CLN__STD.CStrSQL(strSerie) & " AND tb_numcodl = " & lCodl & " AND codditt = " & CLN__STD.CStrSQL(strDitta)
            ' Passing dbConn runs the read on the caller's connection rather than a new one.
            Dim ds As DataSet = oCldBase.OpenRecordset(strSql, CLE__APP.DBTIPO.DBAZI, "TABNUMA", , dbConn)
            If ds.Tables("TABNUMA").Rows.Count > 0 Then
                n = CLN__STD.NTSCInt(ds.Tables("TABNUMA").Rows(0).Item("tb_numprog")) + 1
            ElseIf bCrea Then
                ' The new row starts at 0, so the number handed out is 1, consistent with the +1
                ' applied to an existing row. The other columns start at zero or null.
                strSql = ("INSERT INTO tabnuma " +
                    "(codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog, tb_numprog2, " +
                    "tb_numdata, tb_numdata2, tb_numflag, tb_numflag2, tb_numval, tb_numval2 ) " +
                    " VALUES " +
                    "(" + CLN__STD.CStrSQL(strDitta) + ", " + CLN__STD.CStrSQL(strTipo) + ", " + CLN__STD.CStrSQL(strSerie) + ", " & lCodl & ", " +
                    "0, 0, null, null, null, null, 0, 0)")
                oCldBase.Execute(strSql, CLE__APP.DBTIPO.DBAZI, dbConn)
                n = 1
            End If
            Return n
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Writes lNewProg into the counter and returns the number actually stored. A missing counter
    ''' raises no exception: it sets strReturnMessage, writes nothing and returns lNewProg
    ''' unchanged, so callers must check the message.
    ''' </summary>
    Public Overridable Function AggNuma(strDitta As String, strTipo As String, strSerie As String, lCodl As Integer, lNewProg As Integer, bControlla As Boolean, bVisMsg As Boolean,
                                         ByRef strReturnMessage As String, Optional dbConn As Common.DbConnection = Nothing) As Integer
        Dim strSql As String = ""
        Try
            strReturnMessage = ""
            strSql = "SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = " & CLN__STD.CStrSQL(strTipo) & " AND tb_numserie = " & CLN__STD.CStrSQL(strSerie) & " AND tb_numcodl = " & lCodl & " AND codditt = " & CLN__STD.CStrSQL(strDitta)
            Dim ds As DataSet = oCldBase.OpenRecordset(strSql, CLE__APP.DBTIPO.DBAZI, "TABNUMA", , dbConn)
            If ds.Tables("TABNUMA").Rows.Count = 0 Then
                strReturnMessage = oApp.Tr(Me, 127792249782812500, "Attenzione: impossibile aggiornare il numero progressivo." & vbCrLf & "Numerazione |'" + CLN__STD.TraduciTipoNumerazione(strTipo) + "', serie '" + strSerie + "', cod. " + lCodl.ToString + "| mancante.")
            ElseIf bControlla Then
                ' Detects a number taken by someone else since LegNuma. For example, the caller
                ' read 40 and wants 41, but 41 is already stored: 41+1 = 42 > 41, so 42 is written
                ' and returned. The message is set only when bVisMsg is true.
                If CLN__STD.NTSCInt(ds.Tables("TABNUMA").Rows(0).Item("tb_numprog")) + 1 > lNewProg Then
                    lNewProg = CLN__STD.NTSCInt(ds.Tables("TABNUMA").Rows(0).Item("tb_numprog")) + 1
                    If bVisMsg Then strReturnMessage = oApp.Tr(Me, 129100919179511719, "Attenzione: il numero progressivo attribuito in precedenza è già stato utilizzato da un altro utente. Il nuovo numero assegnato è |" & lNewProg & "|")
                End If
                strSql = "UPDATE TABNUMA SET  tb_numprog = " + lNewProg.ToString + " WHERE tb_numtipo = " + CLN__STD.CStrSQL(strTipo) + " AND tb_numserie = " + CLN__STD.CStrSQL(strSerie) + " AND tb_numcodl= " + lCodl.ToString() + " AND codditt = " + CLN__STD.CStrSQL(strDitta)
                oCldBase.Execute(strSql, CLE__APP.DBTIPO.DBAZI, dbConn)
            Else
                ' Without bControlla, lNewProg is written as given, even if it is lower than the
                ' stored value.
                strSql = "UPDATE TABNUMA SET  tb_numprog = " + lNewProg.ToString + " WHERE tb_numtipo = " + CLN__STD.CStrSQL(strTipo) + " AND tb_numserie = " + CLN__STD.CStrSQL(strSerie) + " AND tb_numcodl= " + lCodl.ToString() + " AND codditt = " + CLN__STD.CStrSQL(strDitta)
                oCldBase.Execute(strSql, CLE__APP.DBTIPO.DBAZI, dbConn)
            End If
            Return lNewProg
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Steps the counter back only when lProg is the last number stored, so removing an older
    ''' document leaves it alone. For example, stored 57 with lProg 57 becomes 56, while lProg 55
    ''' changes nothing. Returns True whenever no error is raised.
    ''' </summary>
    Public Overridable Function DelNuma(strDitta As String, strTipo As String, strSerie As String, lCodl As Integer, lProg As Integer, ByRef dbConn As Common.DbConnection) As Boolean
        Dim strSql As String = ""
        Try
            strSql = "SELECT tb_numprog FROM tabnuma WHERE tb_numtipo = " & CLN__STD.CStrSQL(strTipo) & " AND tb_numserie = " & CLN__STD.CStrSQL(strSerie) & " AND tb_numcodl = " & lCodl & " AND codditt = " & CLN__STD.CStrSQL(strDitta)
            Dim ds As DataSet = oCldBase.OpenRecordset(strSql, CLE__APP.DBTIPO.DBAZI, "TABNUMA", , dbConn)
            If ds.Tables("TABNUMA").Rows.Count > 0 Then
                If CLN__STD.NTSCInt(ds.Tables("TABNUMA").Rows(0).Item("tb_numprog")) = lProg Then
                    strSql = "UPDATE tabnuma SET tb_numprog = tb_numprog -1  WHERE tb_numtipo = " + CLN__STD.CStrSQL(strTipo) + " AND tb_numserie = " + CLN__STD.CStrSQL(strSerie) + " AND tb_numcodl = " + lCodl.ToString() + " AND codditt = " + CLN__STD.CStrSQL(strDitta)
                    oCldBase.Execute(strSql, CLE__APP.DBTIPO.DBAZI, dbConn)
                    If strTipo = "T" Then ' Esiste anche tabnuma con tb_numtipo = "U" e numero fattura uguale 
                        ' The paired U row is decremented without checking that it holds lProg; if
                        ' it does not exist, the UPDATE affects no rows.
                        strSql = "UPDATE tabnuma SET tb_numprog = tb_numprog -1  WHERE tb_numtipo = 'U' AND tb_numserie = " & CLN__STD.CStrSQL(strSerie) & " AND tb_numcodl = " + lCodl.ToString() + " AND codditt = " & CLN__STD.CStrSQL(strDitta)
                        oCldBase.Execute(strSql, CLE__APP.DBTIPO.DBAZI, dbConn)
                    End If
                    If strTipo = "H" Then ' Esiste anche tabnuma con tb_numtipo = "Y" e numero fattura uguale 
                        ' Same rule for the Y row paired with type H.
                        strSql = "UPDATE tabnuma SET tb_numprog = tb_numprog -1  WHERE tb_numtipo = 'Y' AND tb_numserie = " & CLN__STD.CStrSQL(strSerie) & " AND tb_numcodl = " & lCodl.ToString() & " AND codditt = " & CLN__STD.CStrSQL(strDitta)
                        oCldBase.Execute(strSql, CLE__APP.DBTIPO.DBAZI, dbConn)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Same rules as LegNuma, applied to tabnumg. That table is keyed by type, series and lCodl
    ''' only, so its counters are not separated by company.
    ''' </summary>
    Public Overridable Function LegNumg(strTipo As String, strSerie As String, lCodl As Integer, bCrea As Boolean, ByRef dbConn As Common.DbConnection) As Integer
        Dim strSql As String = ""
        Dim n As Integer = 0
        Try
            strSql = "SELECT * FROM tabnumg WHERE tb_numtipog = " & CLN__STD.CStrSQL(strTipo) & " AND tb_numserieg = " & CLN__STD.CStrSQL(strSerie) & " AND tb_numcodlg = " & lCodl
            Dim ds As DataSet = oCldBase.OpenRecordset(strSql, CLE__APP.DBTIPO.DBAZI, "TABNUMG", , dbConn)
            If ds.Tables("TABNUMG").Rows.Count > 0 Then
                n = CLN__STD.NTSCInt(ds.Tables("TABNUMG").Rows(0).Item("tb_numprogg")) + 1
            ElseIf bCrea Then

                strSql = "INSERT INTO TABNUMG " +
                    "(tb_numtipog, tb_numserieg, tb_numcodlg, tb_numprogg) " +
                    " VALUES " +
                    "(" + CLN__STD.CStrSQL(strTipo) + ", " + CLN__STD.CStrSQL(strSerie) + ", " & lCodl & ", " + "0)"
                oCldBase.Execute(strSql, CLE__APP.DBTIPO.DBAZI, dbConn)
                n = 1
            End If
            Return n
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError, "", False))
        End Try
    End Function


    ''' <summary>
    ''' Same rules as AggNuma on tabnumg, with one difference: when the counter row is missing, the
    ''' message is set and 0 is returned, because n keeps its initial value.
    ''' </summary>
    Public Overridable Function AggNumg(strTipo As String, strSerie As String, lCodl As Integer, lNewProg As Integer, bControlla As Boolean, bVisMsg As Boolean, ByRef strReturnMessage As String, Optional dbConn As Common.DbConnection = Nothing) As Integer
        Dim strSql As String = ""
        Dim n As Integer = 0
        Try
            strReturnMessage = ""
            strSql = "SELECT * FROM tabnumg WHERE tb_numtipog = " & CLN__STD.CStrSQL(strTipo) & " AND tb_numserieg = " & CLN__STD.CStrSQL(strSerie) & " AND tb_numcodlg = " & lCodl.ToString
            Dim ds As DataSet = oCldBase.OpenRecordset(strSql, CLE__APP.DBTIPO.DBAZI, "TABNUMG", , dbConn)
            If ds.Tables("TABNUMG").Rows.Count = 0 Then
                strReturnMessage = oApp.Tr(Me, 129100919246396485, "Attenzione: impossibile aggiornare il numero progressivo." & vbCrLf & "Numerazione |'" + CLN__STD.TraduciTipoNumerazione(strTipo) + "', serie '" + strSerie + "', cod. " + lCodl.ToString + "| mancante.")
            ElseIf bControlla Then
                ' For example, with 40 stored and 41 requested but 41 already stored by another
                ' user, 42 is written and returned.
                If CLN__STD.NTSCInt(ds.Tables("TABNUMG").Rows(0).Item("tb_numprogg")) + 1 > lNewProg Then
                    lNewProg = CLN__STD.NTSCInt(ds.Tables("TABNUMG").Rows(0).Item("tb_numprogg")) + 1
                    If bVisMsg Then strReturnMessage = oApp.Tr(Me, 127792250102656250, "Attenzione: il numero progressivo attribuito in precedenza è già stato utilizzato da un altro utente. Il nuovo numero assegnato è |" & lNewProg & "|")
                End If
                strSql = "UPDATE TABNUMG SET tb_numprogg = " + lNewProg.ToString + " WHERE tb_numtipog = " + CLN__STD.CStrSQL(strTipo) + " AND tb_numserieg = " + CLN__STD.CStrSQL(strSerie) + " AND tb_numcodlg = " + lCodl.ToString()
                oCldBase.Execute(strSql, CLE__APP.DBTIPO.DBAZI, dbConn)
                n = lNewProg
            Else
                strSql = "UPDATE TABNUMG SET tb_numprogg = " + lNewProg.ToString + " WHERE tb_numtipog = " + CLN__STD.CStrSQL(strTipo) + " AND tb_numserieg = " + CLN__STD.CStrSQL(strSerie) + " AND tb_numcodlg = " + lCodl.ToString()
                oCldBase.Execute(strSql, CLE__APP.DBTIPO.DBAZI, dbConn)
                n = lNewProg
            End If
            Return n
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Single-value lookup for the current company (oApp.Ditta); see GetSettingBusDitt.
    ''' </summary>
    Public Overridable Function GetSettingBus(strLiv1 As String, strLiv2 As String, strLiv3 As String, strNomProp As String, strOut As String, strTipoDoc As String, strDefault As String) As String
        Try
            GetSettingBus = GetSettingBusDitt(oApp.Ditta, strLiv1, strLiv2, strLiv3, strNomProp, strOut, strTipoDoc, strDefault)
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of one property. When no matching property exists it returns strDefault,
    ''' but when no registry database type is configured it returns an empty string instead. Each of
    ''' user, company and document type counts only where the directory row flags the key as
    ''' dependent on it ('S'); otherwise the property row must hold a single space in that column.
    ''' </summary>
    Public Overridable Function GetSettingBusDitt(
            strDitta As String,
            strLiv1 As String,
            strLiv2 As String,
            strLiv3 As String,
            strNomProp As String,
            strOut As String,
            strTipoDoc As String,
            strDefault As String) As String
        Dim strSql As String = ""
        Dim strRis As String = strDefault
        Dim ds As DataSet = New DataSet
        Dim bRead As Boolean = False
        Dim lRetry As Integer = 0

        Try

            If oApp.DbAp.Tipo = "" Then Return ""
            Do
                ' The levels are uppercased to match the upper(rp_liv1..3) comparisons in the
                ' query text.
                strLiv1 = strLiv1.ToUpper()
                strLiv2 = strLiv2.ToUpper()
                strLiv3 = strLiv3.ToUpper()
                ' SQL Server resolves the lookup in the stored procedure bussp_getsettingbus.
                ' Other databases run the equivalent join, where each CASE picks either the real
                ' value or a single space from the directory flag.
                If oApp.DbAp.Tipo = "SQLServer" Then
                    strSql = "bussp_getsettingbus " & CLN__STD.CStrSQL(strLiv1) & ", " & CLN__STD.CStrSQL(strLiv2) & ", " & CLN__STD.CStrSQL(strLiv3) & ", " & CLN__STD.CStrSQL(strNomProp) & ", " & CLN__STD.CStrSQL(oApp.User.Nome) & ", " & CLN__STD.CStrSQL(strDitta) & ", " & CLN__STD.CStrSQL(strTipoDoc)
                Else
                    strSql = "SELECT rp_nomprop, rp_valprop " & _
                             " FROM REGDIR INNER JOIN REGPROP ON rd_liv1 = rp_liv1 " & _
                             " AND rd_liv2 = rp_liv2 AND rd_liv3 = rp_liv3 " & _
                             " WHERE upper(rp_liv1) = " & CLN__STD.CStrSQL(strLiv1) & " " & _
                             " AND upper(rp_liv2) = " & CLN__STD.CStrSQL(strLiv2) & " " & _
                             " AND upper(rp_liv3) = " & CLN__STD.CStrSQL(strLiv3) & " " & _
                             " AND rp_idut = CASE WHEN rd_diput = 'S' THEN " & CLN__STD.CStrSQL(oApp.User.Nome) & " ELSE ' ' END " & _
                             " AND rp_idaz = CASE WHEN rd_dipaz = 'S' THEN " & CLN__STD.CStrSQL(strDitta) & " ELSE ' ' END " & _
                             " AND rp_idtdoc = CASE WHEN rd_diptdoc = 'S' THEN " & CLN__STD.CStrSQL(strTipoDoc) & " ELSE ' ' END " & _
                             " AND rp_nomprop = " & CLN__STD.CStrSQL(strNomProp)
                End If

                ds.Tables.Clear()

                ' Option keys (OPZIONI in level 1 or 2) are answered from the cached BS__GREG
                ' table when the shared cache is enabled and holds it, with no database query.
                If oApp.bDSShared AndAlso (strLiv1.IndexOf("OPZIONI") > -1 OrElse strLiv2.IndexOf("OPZIONI") > -1) AndAlso oApp.DSShared.Tables.Contains("BS__GREG") Then
                    ' The cache filter matches levels and property name only; company and document
                    ' type are checked row by row below, and rp_idut is not checked on this path.
                    Dim dtrs() As DataRow = oApp.DSShared.Tables("BS__GREG").Select(" rp_liv1 =  '" & strLiv1 & "' " & _
                                                                                                          " AND rp_liv2 = '" & strLiv2 & "' " & _
                                                                                                          " AND rp_liv3 = '" & strLiv3 & "' " & _
                                                                                                          " AND rp_nomprop = '" & strNomProp & "'")
                    If dtrs.Length = 0 Then
                        Return strRis
                    End If

                    For i As Integer = 0 To dtrs.Length - 1
                        Dim dtrRiga As DataRow = dtrs(i)
                        ' The four tests mirror the query's CASE rules. A flag of 'S' requires the
                        ' row's value to equal the one asked for (compared uppercase); 'N'
                        ' requires a single space; any other flag value passes. For example, with
                        ' rd_dipaz 'S', a row whose rp_idaz is X1 is skipped when asking for
                        ' company X2. The first row passing all four tests gives the result.
                        If CLN__STD.NTSCStr(dtrRiga("rd_dipaz")).ToUpper() = "S" And CLN__STD.NTSCStr(dtrRiga("rp_idaz")).ToUpper() <> strDitta.ToUpper() Then Continue For
                        If CLN__STD.NTSCStr(dtrRiga("rd_dipaz")).ToUpper() = "N" And CLN__STD.NTSCStr(dtrRiga("rp_idaz")).ToUpper() <> " " Then Continue For
                        If CLN__STD.NTSCStr(dtrRiga("rd_diptdoc")).ToUpper() = "S" And CLN__STD.NTSCStr(dtrRiga("rp_idtdoc")).ToUpper() <> strTipoDoc.ToUpper() Then Continue For
                        If CLN__STD.NTSCStr(dtrRiga("rd_diptdoc")).ToUpper() = "N" And CLN__STD.NTSCStr(dtrRiga("rp_idtdoc")).ToUpper() <> " " Then Continue For
                        Return dtrRiga.Item("rp_valprop").ToString()
                    Next
                    ' No cached row qualified, so the default is returned without querying the
                    ' database.
                    Return strRis
                Else
                    Try
                        ' A successful read from the DBPRC connection leaves the loop; any failure
                        ' goes to the deadlock check below.
                        ds = oCldBase.OpenRecordset(strSql, CLE__APP.DBTIPO.DBPRC, "REGPROP", , Nothing)
                        Exit Do
                    Catch ex As Exception
                        ' Deadlocks are recognised by SQL Server's message text. The first failure
                        ' sets lRetry to 1 and retries after 50 ms, so at most ten attempts are
                        ' made, and the tenth deadlock is rethrown. Any other error is rethrown at
                        ' once, and the outer Catch wraps it.
                        If ex.ToString.ToLower.Contains("was deadlocked on lock resources") Then
                            lRetry += 1

                            If lRetry < 10 Then
                                Thread.Sleep(50)
                                Continue Do
                            Else
                                Throw ex
                            End If
                        Else
                            Throw ex
                        End If
                    End Try
                End If
            Loop


            ' Only the first returned row is used, so the stored procedure's result must expose an
            ' rp_valprop column like the join does.
            If ds.Tables("REGPROP").Rows.Count = 0 Then Return strRis

            strRis = ds.Tables("REGPROP").Rows(0).Item("rp_valprop").ToString()

            Return strRis
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError, "", False))
        Finally
            ' Runs on every exit, including the cache path, where ds is still the empty DataSet
            ' created above.
            ds.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Table-returning lookup for the current company (oApp.Ditta); see GetSettingBusDitt.
    ''' </summary>
    Public Overridable Function GetSettingBus(strLiv1 As String, strLiv2 As String, strLiv3 As String, strTipoDoc As String, ByRef dttOut As DataTable) As Boolean
        Try
            GetSettingBus = GetSettingBusDitt(oApp.Ditta, strLiv1, strLiv2, strLiv3, strTipoDoc, dttOut)
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Reads every property under one key (rp_nomprop, rp_valprop) for the given company, the
    ''' current user and the document type, each taken into account where the directory marks the
    ''' key as dependent on it. True when at least one property is found.
    ''' </summary>
    Public Overridable Function GetSettingBusDitt(strDitta As String, strLiv1 As String, strLiv2 As String, strLiv3 As String, strTipoDoc As String, ByRef dttOut As DataTable) As Boolean
        ' Values are passed as command parameters rather than concatenated into the text. ORDER BY
        ' returns the properties sorted by name.
        Dim strSql As String = "SELECT rp_nomprop, rp_valprop FROM REGDIR INNER JOIN REGPROP ON rd_liv1 = rp_liv1 AND rd_liv2 = rp_liv2 AND rd_liv3 = rp_liv3 " &
                               " WHERE upper(rp_liv1) = @liv1 AND upper(rp_liv2) = @liv2 AND upper(rp_liv3) = @liv3 " &
                               " AND rp_idut = CASE WHEN rd_diput = 'S' THEN @idut ELSE ' ' END " &
                               " AND rp_idaz = CASE WHEN rd_dipaz = 'S' THEN @idaz ELSE ' ' END " &
                               " AND rp_idtdoc = CASE WHEN rd_diptdoc = 'S' THEN @idtdoc ELSE ' ' END ORDER BY rp_nomprop"
        Try
            Using dbCmd As Common.DbCommand = oCldBase.CreaComando(strSql, CLE__APP.DBTIPO.DBPRC, Nothing)
                ' strValori and strNomi pair by index. Only the three levels are uppercased; user,
                ' company and document type are passed as given, so their case must match the
                ' stored values.
                Dim strValori As String() = {strLiv1.ToUpper, strLiv2.ToUpper, strLiv3.ToUpper, oApp.User.Nome, strDitta, strTipoDoc}
                Dim strNomi As String() = {"@liv1", "@liv2", "@liv3", "@idut", "@idaz", "@idtdoc"}
                For i As Integer = 0 To strNomi.Length - 1
                    Dim dbPar As Common.DbParameter = dbCmd.CreateParameter()
                    dbPar.ParameterName = strNomi(i)
                    dbPar.Value = strValori(i)
                    dbCmd.Parameters.Add(dbPar)
                Next
                ' dttOut is always replaced by a new table named REGPROP, even when nothing is
                ' found; a table passed in by the caller is not filled. The Using blocks dispose
                ' the reader and the command once it is loaded.
                dttOut = New DataTable("REGPROP")
                Using dbReader As Common.DbDataReader = dbCmd.ExecuteReader()
                    dttOut.Load(dbReader)
                End Using
            End Using
            Return dttOut.Rows.Count > 0
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError, "", False))
        End Try
    End Function
End Class
