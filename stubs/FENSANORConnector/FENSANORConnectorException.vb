' Stand-in for the bank's FENSANOR connector (see clsFENSANORServiceConnector.vb): the failure it
' raises when the bank cannot be reached.
Public Class FENSANORConnectorException
    Inherits Exception

    Public Sub New(ByVal strMessage As String, ByVal objInner As Exception)
        MyBase.New(strMessage, objInner)
    End Sub

End Class
