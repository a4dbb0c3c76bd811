''' <summary>Stand-in for the host framework's exception.</summary>
Public Class NTSException
    Inherits Exception

    Public Sub New(ByVal strMessaggio As String)
        MyBase.New(strMessaggio)
    End Sub

End Class
