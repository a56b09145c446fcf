' Exposes two order toggles, GTC and queued, as a configurable object for the grid configuration
' framework. The framework can identify it through ObjectName, ObjectId and Category, and read
' each property's caption, user level and default from its attributes. It also asks FilterProperty
' and IsEnabled about each property. FilterProperty's answer follows the global keyboard ticket
' setting.
Imports System.Drawing.Design
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

Imports T4.DrawingFramework.Excel
Imports T4.DrawingFramework.DrawingElements
Imports T4.DrawingFramework.Drawing
Imports T4.DrawingFramework.Pointers
Imports T4.DrawingFramework.Themes
Imports T4.DrawingFramework.PlugInFactory
Imports T4.DrawingFramework.Blocks
Imports T4.DrawingFramework.SymbolFeeders
Imports T4.DrawingFramework.SymbolFeeders.ActiveSymbols
Imports T4.Markets
Imports T4.T4MiniMarket

Imports System.Globalization.CultureInfo

Namespace QuoteBoard.Config
<DALLEDEX.T4Grid.Configuration.Configurable("Keyboard Ticket Config", "Order ticket settings.")>
Public Class KeyboardTicketConfig
    Implements DALLEDEX.T4Grid.Configuration.IConfigurable

#Region " Members "
    ''' <summary>
    ''' Gets a new Guid for each instance, so ObjectId differs between instances and between runs
    ''' rather than staying fixed.
    ''' </summary>
    Private mConfigId As Guid = System.Guid.NewGuid
#End Region

#Region " Properties "
    ReadOnly Property ObjectName As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectName
        Get
            Return "KeyboardTicketConfig"
        End Get
    End Property
    ReadOnly Property ObjectId As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectId
        Get
            Return mConfigId.ToString
        End Get
    End Property

    ReadOnly Property Category As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.Category
        Get
            Return "Keyboard Ticket"
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("GTC", "The next order submitted will be a GTC.")>
    <UserLevel(UserLevelAttribute.ConfigUserLevel.TraderExtended)>
    <DefaultValue(False)>
    Property GTCChecked As Boolean

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Queued", "The next order submitted will be queued.")>
    <UserLevel(UserLevelAttribute.ConfigUserLevel.TraderExtended)>
    <DefaultValue(False)>
    Property QueuedChecked As Boolean

#End Region

#Region " Functions "
	''' <summary>
	''' Ignores propertyname and returns True only when the global KeyboardTicket setting is off, so
	''' both properties always get the same answer.
	''' </summary>
	Function FilterProperty(propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.FilterProperty
		Return Not GlobalCore.Settings.OrderTicketSettings.KeyboardTicket
	End Function

	''' <summary>
	''' Every property is reported as enabled, whatever its name.
	''' </summary>
	Function IsEnabled(propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.IsEnabled
		Return True
	End Function
#End Region

End Class
End Namespace
