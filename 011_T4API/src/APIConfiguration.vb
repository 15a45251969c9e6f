' Turns the T4API configuration section into an APIConfiguration object. The section handler
' passes the section's XML node to the constructor. The constructor reads the URL, Connections and
' DynamicConnection attributes, then the child elements that hold the server lists and the
' NewVersion settings. Values are exposed only through read-only properties, so they are fixed
' once parsing ends. Brand separately holds a name set from inside the assembly and records
' whether it was set.
Option Explicit On

Imports T4.Connections
Imports T4.Messages
Imports System.Xml
Imports System.Configuration

Public Class APIConfigurationSectionHandler
    Implements IConfigurationSectionHandler
    ''' <summary>
    ''' Ignores the parent and context arguments, so nothing is merged from a parent section; each
    ''' call builds a new object from this node alone.
    ''' </summary>
    Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As XmlNode) As Object Implements IConfigurationSectionHandler.Create
        Return New APIConfiguration(section)
    End Function
End Class

Public Class APIConfiguration

    ''' <summary>
    ''' Each server list starts as an empty-named configuration, so its property returns an object
    ''' rather than Nothing when the section has no matching child element; only NewVersion stays
    ''' Nothing in that case.
    ''' </summary>
    Dim moConnections As ConnectionSvrConfiguration = New ConnectionSvrConfiguration("")
    Dim moAdminConnections As ConnectionSvrConfiguration = New ConnectionSvrConfiguration("")
    Dim moExecOnlyConnections As ConnectionSvrConfiguration = New ConnectionSvrConfiguration("")
    Dim moQuoteOnlyConnections As ConnectionSvrConfiguration = New ConnectionSvrConfiguration("")
    Dim moChartDataConnections As ConnectionSvrConfiguration = New ConnectionSvrConfiguration("")
    Dim moNewVersion As System.Collections.IDictionary
    Dim msURL As String
    Dim msConnectionFile As String
    Dim mbDynamicConnection As Boolean
    Dim mdServerDate As Date

    Friend Sub New(ByVal poNode As XmlNode)
        ' URL is required: when the attribute is absent the indexer yields Nothing and reading
        ' Value throws, so the section fails to load.
        msURL = poNode.Attributes("URL").Value
        Try
            ' Connections is optional; any exception while reading it, including a missing
            ' attribute, leaves an empty string.
            msConnectionFile = poNode.Attributes("Connections").Value
        Catch ex As Exception
            msConnectionFile = ""
        End Try
        Try
            ' The attribute text is converted to Boolean by Visual Basic's implicit conversion, so
            ' "True" or "false" both work; a missing attribute or text that does not convert falls
            ' back to False.
            mbDynamicConnection = poNode.Attributes("DynamicConnection").Value
        Catch ex As Exception
            mbDynamicConnection = False
        End Try

        ProcessConnectionFile(poNode)

    End Sub

    ''' <summary>
    ''' Reads the server lists and NewVersion of a T4API element: the section itself, and then the
    ''' connections file that the server names.
    ''' </summary>
    Friend Sub ProcessConnectionFile(ByVal poNode As XmlNode)
        Dim oSTH As IConfigurationSectionHandler = New SingleTagSectionHandler
        ' Only element children are read, in document order, so comments and whitespace are
        ' skipped; a repeated name replaces the earlier element's result, and unknown names are
        ' ignored.
        For Each oXmlNode As XmlNode In poNode.ChildNodes
            If oXmlNode.NodeType = XmlNodeType.Element Then
                Select Case oXmlNode.Name
                    Case "NewVersion"
                        ' SingleTagSectionHandler returns the element's attributes as name/value
                        ' pairs, which NewVerion exposes as an IDictionary.
                        moNewVersion = oSTH.Create(Nothing, Nothing, oXmlNode)
                    Case "Connections"
                        moConnections = New ConnectionSvrConfiguration(oXmlNode)
                    Case "AdminConnections"
                        moAdminConnections = New ConnectionSvrConfiguration(oXmlNode)
                    Case "ExecOnlyConnections"
                        moExecOnlyConnections = New ConnectionSvrConfiguration(oXmlNode)
                    Case "QuoteOnlyConnections"
                        moQuoteOnlyConnections = New ConnectionSvrConfiguration(oXmlNode)
                    Case "ChartDataConnections"
                        moChartDataConnections = New ConnectionSvrConfiguration(oXmlNode)
                End Select
            End If
        Next
    End Sub

    ReadOnly Property ConnectionFile() As String
        Get
            Return msConnectionFile
        End Get
    End Property

    ReadOnly Property DynamicConnection() As Boolean
        Get
            Return mbDynamicConnection
        End Get
    End Property


    ReadOnly Property NewVerion() As System.Collections.IDictionary
        Get
            Return moNewVersion
        End Get
    End Property

    ReadOnly Property Connections() As ConnectionSvrConfiguration
        Get
            Return moConnections
        End Get
    End Property

    ReadOnly Property AdminConnections() As ConnectionSvrConfiguration
        Get
            Return moAdminConnections
        End Get
    End Property

    ReadOnly Property ExecOnlyConnections() As ConnectionSvrConfiguration
        Get
            Return moExecOnlyConnections
        End Get
    End Property

    ReadOnly Property QuoteOnlyConnections() As ConnectionSvrConfiguration
        Get
            Return moQuoteOnlyConnections
        End Get
    End Property

    ReadOnly Property ChartDataConnections() As ConnectionSvrConfiguration
        Get
            Return moChartDataConnections
        End Get
    End Property

    ReadOnly Property URL() As String
        Get
            Return msURL
        End Get
    End Property

    ReadOnly Property ServerDate() As Date
        Get
            Return mdServerDate
        End Get
    End Property

End Class


Public Class Brand

    Dim msBrandName As String
    Dim mbLoaded As Boolean = False

    Public ReadOnly Property Loaded() As Boolean
        Get
            Return mbLoaded
        End Get
    End Property

    Public ReadOnly Property BrandName() As String
        Get
            Return msBrandName
        End Get
    End Property

    ''' <summary>
    ''' Marks the brand as loaded on any call, even with an empty or Nothing value, so Loaded means
    ''' the name was set, not that it is non-empty.
    ''' </summary>
    Friend Sub SetBrandName(ByVal value As String)
        mbLoaded = True
        msBrandName = value
    End Sub

End Class
