' Settings that the program reads from appSettings, and the response codes whose descriptions the
' database holds (table ErrorDescription). Relative paths are taken from the program's own folder.
Public Class clsStaticParameter

    ''' <summary>
    ''' 0 Stub, 1 Testing, 2 Production; read again on each access.
    ''' </summary>
    Public Shared ReadOnly Property DeploymentMode() As Integer
        Get
            Return ConfigurationManager.AppSettings("DeploymentMode")
        End Get
    End Property

    ''' <summary>
    ''' The folder of stub reply files; the callers append the file name to it, so it ends with a
    ''' path separator.
    ''' </summary>
    Public Shared ReadOnly Property PathReqRespFolder_Stub() As String
        Get
            Return Path.Combine(AppContext.BaseDirectory, ConfigurationManager.AppSettings("PathReqRespFolder_Stub"))
        End Get
    End Property

    Public Shared ReadOnly Property ErrorRespCodeCommunicationFailed() As String = "CommunicationFailed"

    Public Shared ReadOnly Property ErrorRespCodeXMLTransformation() As String = "XMLTransformation"

    Friend Shared ReadOnly Property ConnectionString() As String
        Get
            Return ConfigurationManager.AppSettings("ConnectionString")
        End Get
    End Property

    Friend Shared ReadOnly Property LogFilePath() As String
        Get
            Return Path.Combine(AppContext.BaseDirectory, ConfigurationManager.AppSettings("LogFilePath"))
        End Get
    End Property

End Class
