' Reads an API configuration element into read-only values: the URL attribute, a server date, an
' optional NewVersion attribute dictionary, two connection-server configurations and the support
' details. Load walks the element's child elements once and replaces the default instances created
' with the fields, so any section that is absent keeps its empty default, and NewVersion stays
' Nothing. LoadSupportDetails runs only after the whole walk, so it sees the Support section
' wherever it appears among the children.
Imports System
Imports System.Xml
Imports T4.Utils
Imports T4.Settings
Imports DALLEDEX.Connections

Partial Public Class APIConfiguration

  Private moConnections As New DALLEDEX.Connections.ConnectionSvrConfiguration
  Private moChartDataConnections As New DALLEDEX.Connections.ConnectionSvrConfiguration
  Private moSupportDetails As New SupportConfiguration
  Private moNewVersion As Collections.IDictionary
  Private msURL As String
  Private mdServerDate As Date

  Friend Sub New()

  End Sub

  Friend Sub Load(poSettings As Settings, node As Xml.XmlNode)

    Me.msURL = XMLUtil.GetAttribute(node, "URL", "")
    'Parse the UTCDate
    Try
      ' UTCDate is expected as three space-separated integers in the order year, month, day. A
      ' missing attribute, too few fields or a non-number throws and falls to the Catch.
      Dim asDateFields() As String = XMLUtil.GetAttribute(node, "UTCDate", "").Split(" "c)
      Dim utcTime As Date = New Date(CInt(asDateFields(0)), CInt(asDateFields(1)), CInt(asDateFields(2)))
      ' The constructed Date has Unspecified kind, which ToLocalTime treats as UTC before it
      ' shifts the value to the local zone.
      mdServerDate = utcTime.ToLocalTime()
    Catch e As Exception
      ' Zero ticks, the minimum Date, marks a server date that could not be read.
      mdServerDate = New Date(0)
    End Try

    Dim oSection As System.Configuration.IConfigurationSectionHandler = New System.Configuration.SingleTagSectionHandler
    For Each child As Xml.XmlNode In node.ChildNodes
      If child.NodeType = Xml.XmlNodeType.Element Then

        Select Case child.Name

          Case "NewVersion"
            ' SingleTagSectionHandler turns the element's attributes into a name-to-value
            ' dictionary. A repeated NewVersion element replaces the earlier one, and repeats of
            ' the other sections do the same.
            moNewVersion = CType(oSection.Create(Nothing, Nothing, child), Collections.IDictionary)

          Case "Connections"
            Trace.WriteLine("APIConfiguration::New Loading Connections", "T4APIPlus")
            moConnections = New DALLEDEX.Connections.ConnectionSvrConfiguration(child)

          Case "ChartDataConnections"
            Trace.WriteLine("APIConfiguration::New Loading ChartDataConnections", "T4APIPlus")
            moChartDataConnections = New DALLEDEX.Connections.ConnectionSvrConfiguration(child)

          Case "Support"
            moSupportDetails = New SupportConfiguration(child)

        End Select
      End If
    Next
    moSupportDetails.LoadSupportDetails(poSettings)
  End Sub

  Public ReadOnly Property NewVersion() As Collections.IDictionary
    Get
      Return moNewVersion
    End Get
  End Property
  Public ReadOnly Property Connections() As DALLEDEX.Connections.ConnectionSvrConfiguration
    Get
      Return moConnections
    End Get
  End Property

  Public ReadOnly Property ChartDataConnections() As DALLEDEX.Connections.ConnectionSvrConfiguration
    Get
      Return moChartDataConnections
    End Get
  End Property

  Public ReadOnly Property SupportDetails() As SupportConfiguration
    Get
      Return moSupportDetails
    End Get
  End Property

  Public ReadOnly Property URL() As String
    Get
      Return msURL
    End Get
  End Property

  Public ReadOnly Property ServerDate() As Date
    Get
      Return mdServerDate
    End Get
  End Property
End Class
