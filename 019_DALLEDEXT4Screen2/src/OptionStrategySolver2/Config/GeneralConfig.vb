' Saves the general settings object to an XML settings tree and loads it back, using one element
' named OptionStrategySolver2GeneralConfig. LoadSettings finds that element in the given node or
' below it and passes it to ConfigUtil, which restores the property values. SaveSettings removes
' older copies, reuses or creates the element, and has ConfigUtil write the values into it. Both
' methods log exceptions through TraceException instead of rethrowing them, so a bad tree leaves
' the object's current values in place.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX
Imports System.Xml
Imports DALLEDEX.T4Grid

Namespace OptionStrategySolver2.Config
    <Configurable("General Configurations")>
    Public Class GeneralConfig : Implements IConfigurable, DALLEDEX.APIPlus.ISettings

        ''' <summary>
        ''' Each instance generates a new GUID, so ObjectId differs between instances and between
        ''' runs. It is not stored with the settings.
        ''' </summary>
        Private msConfigID As String = Guid.NewGuid.ToString

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "General"
            End Get
        End Property

        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        End Function

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "General Tab"
            End Get
        End Property

        Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements DALLEDEX.APIPlus.ISettings.LoadSettings
            Try
                If Not poNode Is Nothing Then
                    ' Only the first matching element is used. If none exists, nothing is restored
                    ' and the current property values are kept.
                    Dim oNode As XmlNode = poNode.SelectSingleNode("descendant-or-self::OptionStrategySolver2GeneralConfig")
                    If Not oNode Is Nothing Then
                        ConfigUtil.RestoreConfigSettings(Me, oNode, False, ConfigContext.Default)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements DALLEDEX.APIPlus.ISettings.SaveSettings
            Try
                If Not poNode Is Nothing Then
                    For Each oNode As XmlNode In poNode.SelectNodes("descendant-or-self::OptionStrategySolver2GeneralConfig")
                        ' Every matching element below poNode is removed, but poNode itself is
                        ' kept. This leaves exactly one config element after the save.
                        If oNode IsNot poNode Then oNode.ParentNode.RemoveChild(oNode)
                    Next
                    ' Saved into poNode itself when it is the config element, so it is not read back stale.
                    Dim newNode As XmlNode = poNode
                    If poNode.Name = "OptionStrategySolver2GeneralConfig" Then
                        poNode.RemoveAll()
                    Else
                        newNode = poNode.OwnerDocument.CreateElement("OptionStrategySolver2GeneralConfig")
                        poNode.AppendChild(newNode)
                    End If
                    ConfigUtil.SaveConfigSettings(Me, newNode, False, False, ConfigContext.Default, True)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

    End Class

End Namespace
