Partial Class PelneLor
    Inherits System.ServiceProcess.ServiceBase

    Public Sub New()
        ServiceName = "PelneLor"
    End Sub

End Class
