Imports System.Configuration
Imports System.Xml
Imports DALLEDEX.TraceListener

Namespace T4.TraceListener
    ''' <summary>
    ''' Reads the trace settings element (from a configuration section, or built by the host) into
    ''' the configuration that every T4TraceListener made with no init data uses. The settings are
    ''' fixed once read, so a second call throws.
    ''' </summary>
    Public Class TraceConfigurationSectionHandler
        Implements IConfigurationSectionHandler

        Private Shared moConfiguration As TraceConfiguration

        Friend Shared ReadOnly Property Configuration As TraceConfiguration
            Get
                Return moConfiguration
            End Get
        End Property

        Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As XmlNode) As Object Implements IConfigurationSectionHandler.Create
            If moConfiguration IsNot Nothing Then
                Throw New ConfigurationErrorsException("TraceConfigurationSectionHandler::Create The trace configuration has already been read.")
            End If
            moConfiguration = New TraceConfiguration(section)
            Return moConfiguration
        End Function
    End Class
End Namespace
