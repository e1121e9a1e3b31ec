' Stand-in for System.Web.Configuration's mapped Web.config opening, which Mono doesn't honour
' (OpenMappedWebConfiguration ignores the file map and returns machine.config). It hands on to
' ConfigurationManager.OpenMappedExeConfiguration, which reads and saves the mapped Web.config.
Option Strict On
Imports System.Collections.Generic
Imports System.Configuration
Imports System.IO

Namespace System.Web.Configuration

    Public NotInheritable Class WebConfigurationManager
        ''' <summary>Opens the Web.config that the map gives for path.</summary>
        Public Shared Function OpenMappedWebConfiguration(fileMap As WebConfigurationFileMap, path As String) As Global.System.Configuration.Configuration
            Dim vdm As VirtualDirectoryMapping = fileMap.VirtualDirectories(path)
            Dim exeMap As New ExeConfigurationFileMap With {.ExeConfigFilename = IO.Path.Combine(vdm.PhysicalDirectory, vdm.ConfigFileBaseName)}
            Return ConfigurationManager.OpenMappedExeConfiguration(exeMap, ConfigurationUserLevel.None)
        End Function
    End Class

    Public NotInheritable Class WebConfigurationFileMap
        Public ReadOnly Property VirtualDirectories As New Dictionary(Of String, VirtualDirectoryMapping)(StringComparer.OrdinalIgnoreCase)
    End Class

    Public NotInheritable Class VirtualDirectoryMapping
        Public ReadOnly Property PhysicalDirectory As String
        Public ReadOnly Property IsAppRoot As Boolean
        Public ReadOnly Property ConfigFileBaseName As String

        Public Sub New(physicalDirectory As String, isAppRoot As Boolean, configFileBaseName As String)
            Me.PhysicalDirectory = physicalDirectory
            Me.IsAppRoot = isAppRoot
            Me.ConfigFileBaseName = configFileBaseName
        End Sub
    End Class

End Namespace
