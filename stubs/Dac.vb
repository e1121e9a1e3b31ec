' Stand-in for DacFx (Microsoft.SqlServer.Dac), whose DacServices needs a live SQL Server: the
' members the program calls.
Option Strict On

Namespace Microsoft.SqlServer.Dac

    Public Enum DacSchemaModelStorageType
        File = 0
        Memory = 1
    End Enum

    Public Enum DacMessageType
        Message = 0
        Warning = 1
        [Error] = 2
    End Enum

    Public Class DacMessage
        Public ReadOnly Property MessageType As DacMessageType
        Public ReadOnly Property Message As String

        Public Sub New(messageType As DacMessageType, message As String)
            Me.MessageType = messageType
            Me.Message = message
        End Sub
    End Class

    Public Class DacMessageEventArgs
        Inherits EventArgs
        Public ReadOnly Property Message As DacMessage

        Public Sub New(message As DacMessage)
            Me.Message = message
        End Sub
    End Class

    Public Class DacProgressEventArgs
        Inherits EventArgs
        Public ReadOnly Property Message As String

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class DacDeployOptions
        Public Property CreateNewDatabase As Boolean
        Public Property VerifyDeployment As Boolean
        Public Property DropDmlTriggersNotInSource As Boolean
        Public Property BlockOnPossibleDataLoss As Boolean
        Public Property IncludeCompositeObjects As Boolean
        Public Property GenerateSmartDefaults As Boolean
        Public Property AdditionalDeploymentContributors As String
        Public Property AdditionalDeploymentContributorArguments As String
    End Class

    Public Class DacPackage
        Public Shared Function Load(fileName As String, modelStorageType As DacSchemaModelStorageType) As DacPackage
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class DacServices
        Public Event ProgressChanged As EventHandler(Of DacProgressEventArgs)
        Public Event Message As EventHandler(Of DacMessageEventArgs)

        Public Sub New(connectionString As String)
            Throw New NotImplementedException()
        End Sub

        Public Function GenerateDeployScript(package As DacPackage, targetDatabaseName As String, options As DacDeployOptions) As String
            Throw New NotImplementedException()
        End Function

        Public Sub Deploy(package As DacPackage, targetDatabaseName As String, upgradeExisting As Boolean, options As DacDeployOptions)
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
