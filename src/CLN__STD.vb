Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices

''' <summary>
''' Standard helpers of the framework: conversions that treat Nothing, DBNull and empty text as
''' zero or empty, SQL literals, rounding, error texts and the customisation hook.
''' </summary>
Public Module CLN__STD

    Private ReadOnly ciIt As CultureInfo = CultureInfo.GetCultureInfo("it-IT")

    Private Function IsVuoto(oValue As Object) As Boolean
        Return oValue Is Nothing OrElse IsDBNull(oValue) OrElse (TypeOf oValue Is String AndAlso CStr(oValue).Trim = "")
    End Function

    Public Function NTSCStr(oValue As Object) As String
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        Return oValue.ToString
    End Function

    Public Function NTSCDec(oValue As Object) As Decimal
        If IsVuoto(oValue) Then Return 0
        If TypeOf oValue Is Boolean Then Return CDec(CBool(oValue))
        If TypeOf oValue Is String Then
            Dim dRet As Decimal
            If Decimal.TryParse(CStr(oValue), NumberStyles.Float, CultureInfo.CurrentCulture, dRet) Then Return dRet
            If Decimal.TryParse(CStr(oValue), NumberStyles.Float, CultureInfo.InvariantCulture, dRet) Then Return dRet
            Return 0
        End If
        Return Convert.ToDecimal(oValue, CultureInfo.InvariantCulture)
    End Function

    Public Function NTSCInt(oValue As Object) As Integer
        Return CInt(NTSCDec(oValue))
    End Function

    ''' <summary>
    ''' Empty values give Date.MinValue; text is read in the current culture, in which dates are
    ''' turned into text, else as an Italian date (dd/MM/yyyy) or an invariant one.
    ''' </summary>
    Public Function NTSCDate(oValue As Object) As Date
        If IsVuoto(oValue) Then Return Date.MinValue
        If TypeOf oValue Is Date Then Return CDate(oValue)
        Dim dtRet As Date
        For Each ci As CultureInfo In {CultureInfo.CurrentCulture, ciIt, CultureInfo.InvariantCulture}
            If Date.TryParse(oValue.ToString, ci, DateTimeStyles.None, dtRet) Then Return dtRet
        Next
        Return Date.MinValue
    End Function

    ''' <summary>A date written as dd/MM/yyyy, as the code writes it, turned into a date.</summary>
    Public Function IntSetDate(strData As String) As Date
        Return Date.ParseExact(strData, "dd/MM/yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A quoted SQL text literal: 'O''Brien'.</summary>
    Public Function CStrSQL(oValue As Object) As String
        Return "'" & NTSCStr(oValue).Replace("'", "''") & "'"
    End Function

    <Extension()>
    Public Function CStrSQL(strValue As String) As String
        Return CStrSQL(CObj(strValue))
    End Function

    ''' <summary>A number as SQL writes it: invariant, with a dot.</summary>
    Public Function CDblSQL(oValue As Object) As String
        Return NTSCDec(oValue).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A date literal. Every date literal has the one text form 'yyyy-MM-dd HH:mm:ss', which sorts
    ''' as it compares; CDataSQL keeps the day only.
    ''' </summary>
    Public Function CDataSQL(oValue As Object) As String
        If IsVuoto(oValue) Then Return "null"
        Return "'" & NTSCDate(oValue).ToString("yyyy-MM-dd 00:00:00", CultureInfo.InvariantCulture) & "'"
    End Function

    <Extension()>
    Public Function CDataSQL(dtValue As Date) As String
        Return CDataSQL(CObj(dtValue))
    End Function

    Public Function CDataOraSQL(oValue As Object) As String
        If IsVuoto(oValue) Then Return "null"
        Return "'" & NTSCDate(oValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>Rounds half away from zero to nDec decimals.</summary>
    Public Function ArrDbl(dValue As Decimal, nDec As Integer) As Decimal
        Return Math.Round(dValue, nDec, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>Rounds up, toward plus infinity, to nDec decimals: any excess moves to the next unit above.</summary>
    Public Function ArrDblEcc(dValue As Decimal, nDec As Integer) As Decimal
        Dim dFatt As Decimal = CDec(Math.Pow(10, nDec))
        Return Math.Ceiling(dValue * dFatt) / dFatt
    End Function

    ''' <summary>
    ''' The text of an error (an Exception, or VB's Err), with the SQL that caused it. With bLog it
    ''' is also appended to the file strLogFile when one is named.
    ''' </summary>
    Public Function GestError(oErr As Object, oSender As Object, Optional strSql As String = "", Optional strInfoError As String = "", Optional strLogFile As String = "", Optional bLog As Boolean = False) As String
        Dim strErr As String = If(TypeOf oErr Is ErrObject, CType(oErr, ErrObject).Description, CType(oErr, Exception).Message)
        If strSql <> "" Then strErr &= vbCrLf & "SQL: " & strSql
        If strInfoError <> "" Then strErr &= vbCrLf & strInfoError
        If bLog AndAlso strLogFile <> "" Then
            File.AppendAllText(strLogFile, Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & If(oSender Is Nothing, "", oSender.GetType.Name) & ": " & strErr & vbCrLf)
        End If
        Return strErr
    End Function

    ''' <summary>
    ''' The customisation hook: a custom extension of the class may take over a method. No extension is
    ''' loaded by this framework, so the answer is False and the method's own code runs.
    ''' </summary>
    Public Function CheckInvokeCustomFunction(bCustomClass As Boolean, oSender As Object, oMethod As MethodBase, oParams As ArrayList, ByRef oReturn As Object) As Boolean
        Return False
    End Function

    ''' <summary>The name of a numbering type, for messages.</summary>
    Public Function TraduciTipoNumerazione(strTipo As String) As String
        Return strTipo
    End Function

    ''' <summary>True when the process runs as a web application (hosted by ASP.NET).</summary>
    Public Function IsWebApp() As Boolean
        Return AppDomain.CurrentDomain.GetData(".appVPath") IsNot Nothing
    End Function

End Module
