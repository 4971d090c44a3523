Imports System.Data.Common

''' <summary>
''' A database descriptor: its type, server and release, and how the data layer opens it (the
''' provider factory and connection string that the caller hands in). The data layer fills the
''' in-memory copies of dalconf (process database) and ordertbl (company database) when it opens it.
''' </summary>
Public Class CLA__DBAS
    Public Tipo As String = ""
    Public ServerDB As String = ""
    Public Release As String = "00.00"
    Public Factory As DbProviderFactory
    Public ConnectionString As String = ""
    Public dttDalconf As DataTable
    Public dttOrderTbl As DataTable

    Public Sub New(strTipo As String, strServerDB As String, strRelease As String, oFactory As DbProviderFactory, strConnectionString As String)
        Tipo = strTipo
        ServerDB = strServerDB
        Release = strRelease
        Factory = oFactory
        ConnectionString = strConnectionString
    End Sub
End Class
