' Holds portfolio report refresh options and moves them to and from XML inside a PortfolioConfig
' element, with ConfigUtil doing the actual property reading and writing. SaveSettings first
' clears every existing PortfolioConfig at or below the given node so only one copy remains, then
' writes this object's settings. LoadSettings reads the first PortfolioConfig it finds and
' restores it into the instance held by SharedSettingsHost. Both methods trace and swallow any
' exception, so a failure is reported only through modTrace.
Imports System.ComponentModel
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports T4.Core
Imports DALLEDEX.T4Grid.Configuration

Namespace Settings.Config

    <ConfigurableAttribute("General")>
    <SharedSettingsChangedAttribute(SharedSettingsChangedCategory.PortfolioSettings)>
    Friend Class PortfolioSettings
        Implements IConfigurable, ISettings

#Region "Variables"

        Private mstrViewid As String

#End Region

#Region "Properties"


        ''' <summary>
        ''' Defaults to one second; the editor limits the value to 1 through 3600.
        ''' </summary>
        <PropertyConfig("Update Buffer Seconds", "The number of seconds between report updates.", MaxValue:=3600, MinValue:=1, ValueIncrement:=1, DisplayDecimals:=0)>
        <DefaultValue(1)>
        Public Property UpdateBufferSeconds As Integer = 1

        <PropertyConfig("Suppress Market Data Updates", "Reports will not be refreshed solely based on market data changes.  Refreshes will still occur in response to changes to position and series configurations.", MaxValue:=3600, MinValue:=1, ValueIncrement:=1, DisplayDecimals:=0)>
        <DefaultValue(False)>
        Public Property SuppressMarketDataUpdate As Boolean = False

#End Region

#Region "IConfigurable"

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Options.Portfolio Analysis.General"
            End Get
        End Property

        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        Private msConfigID As String = Guid.NewGuid.ToString

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "General"
            End Get
        End Property

#End Region

#Region "File Save + Restore"

        Public Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
            Try
                If poNode IsNot Nothing Then
                    ' descendant-or-self matches poNode itself if it is a PortfolioConfig element;
                    ' otherwise it matches the first such element beneath it in document order.
                    Dim loNode As XmlNode = poNode.SelectSingleNode("descendant-or-self::PortfolioConfig")
                    If loNode IsNot Nothing Then ConfigUtil.RestoreConfigSettings(SharedSettingsHost.Instance.PortfolioSettings, loNode, False, ConfigContext.Default)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
            Try
                If poNode IsNot Nothing Then
                    Dim loExistingNodes As XmlNodeList = poNode.SelectNodes("descendant-or-self::PortfolioConfig")
                    Dim loSetNode As XmlNode = Nothing
                    ' The matches are copied to a list before the loop because the loop body
                    ' removes nodes from the document.
                    For Each loNode As XmlNode In loExistingNodes.Cast(Of XmlNode)().ToList()
                        ' When poNode itself is a PortfolioConfig, it is emptied with RemoveAll
                        ' (attributes and children) and reused rather than detached from its
                        ' parent.
                        If loNode Is poNode Then
                            poNode.RemoveAll()
                            loSetNode = poNode
                        Else
                            loNode.ParentNode.RemoveChild(loNode)
                        End If
                    Next

                    ' Otherwise a new element is created from poNode's document. Example: a Root
                    ' node with two PortfolioConfig children loses both and gets at most one new
                    ' child.
                    If loSetNode Is Nothing Then loSetNode = poNode.OwnerDocument.CreateElement("PortfolioConfig")
                    ConfigUtil.SaveConfigSettings(Me, loSetNode, False, False, ConfigContext.Default, True)

                    ' Appended only when it is a new element and ConfigUtil wrote something into
                    ' it, so an empty PortfolioConfig is never added.
                    If loSetNode IsNot poNode AndAlso Not IsEmptyXMLElement(loSetNode) Then poNode.AppendChild(loSetNode)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub


#End Region

    End Class

End Namespace
