' Configures log4net from an XML file embedded in the given assembly. The resource name joins
' namespace and file with a dot, so MyApp and log4net.config give MyApp.log4net.config. A missing
' resource raises ArgumentException, and the stream is closed after configuring.
Imports log4net
Imports System.Reflection
Namespace IO
Public Class LoggingHelper
    Friend Sub New()
    End Sub
    Public Shared Sub LoadEmbeddedConfig(ByVal assemblyNamespace As String, ByVal configFileName As String, ByVal asm As Assembly)
        Dim resourceName As String = assemblyNamespace & "." & configFileName
        Dim configResource = asm.GetManifestResourceStream(resourceName)
        If configResource Is Nothing Then Throw New ArgumentException("Embedded resource not found: " & resourceName, "configFileName")
        log4net.Config.XmlConfigurator.Configure(configResource)
        configResource.Close()
    End Sub
End Class
End Namespace
