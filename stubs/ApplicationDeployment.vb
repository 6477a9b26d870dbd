' Stand-in for ClickOnce's System.Deployment.Application.ApplicationDeployment, which Mono lacks.
' It holds only the members that ClientApplication calls and always says that the launcher is not
' network deployed. The .vbproj compiles it into the launcher only where the framework lacks the
' class (not on Windows); a Windows build uses the real System.Deployment.
Namespace Global.System.Deployment.Application

    Public NotInheritable Class ApplicationDeployment

        Public Shared ReadOnly Property IsNetworkDeployed() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Shared ReadOnly Property CurrentDeployment() As ApplicationDeployment
            Get
                Throw New InvalidOperationException("Application is not network deployed.")
            End Get
        End Property

        Public ReadOnly Property ActivationUri() As Uri
            Get
                Return Nothing
            End Get
        End Property

        Private Sub New()
        End Sub

    End Class

End Namespace
