''' <summary>
''' A script engine: the caller hands in its implementation through CLDLBBASE.oScriptE, and the
''' class calls the named hook with the row it is writing.
''' </summary>
Public Interface INT__SCRIPT
    Function Exec(strNome As String, oApp As CLE__APP, oCaller As Object, drRow As DataRow) As Object
End Interface
