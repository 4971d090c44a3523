''' <summary>The error the framework throws, with the text that GestError made.</summary>
Public Class NTSException
    Inherits Exception

    Public Sub New(strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class

''' <summary>The error of the jobs that work on registry and documents (SOL), with its text.</summary>
Public Class SOLNONEXException
    Inherits NTSException

    Public Sub New(strMessage As String)
        MyBase.New(strMessage)
    End Sub
End Class
