' Stand-in for ClickOnce's System.Deployment, which Mono ships empty and which is not to be had
' here. A program started here is never a network deployment: IsNetworkDeployed is False and
' CurrentDeployment throws, as it does for any program that ClickOnce did not install.
Namespace System.Deployment.Application

    Public Class InvalidDeploymentException
        Inherits Global.System.Exception

        Public Sub New(strMessage As String)
            MyBase.New(strMessage)
        End Sub
    End Class

    Public NotInheritable Class ApplicationDeployment
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property IsNetworkDeployed As Boolean
            Get
                Return False
            End Get
        End Property

        Public Shared ReadOnly Property CurrentDeployment As ApplicationDeployment
            Get
                Throw New InvalidDeploymentException("Application identity is not set.")
            End Get
        End Property

        Public ReadOnly Property CurrentVersion As Global.System.Version
            Get
                Return New Global.System.Version()
            End Get
        End Property
    End Class

End Namespace
