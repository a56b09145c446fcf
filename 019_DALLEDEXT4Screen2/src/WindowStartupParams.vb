' Holds the parameters for opening a client window as a set of public fields that callers read
' after construction. Each constructor sets Window plus one combination of settings XML, contract,
' account, view type, market list or expiry data. Every field a constructor does not touch keeps
' its declared default, so a reader can only tell which overload was used by which fields differ
' from their defaults. The fields are public and mutable, so a change made to the shared Empty
' instance is seen by every reader of it.
Option Strict On

Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.AccountBoard
Imports DALLEDEX.T4Screen2.OrderBook
Public Class WindowStartupParams
    ''' <summary>
    ''' Built by the private parameterless constructor, so Window is Undefined and every other field
    ''' keeps its default.
    ''' </summary>
    Public Shared ReadOnly Empty As New WindowStartupParams
    Public Window As T4ClientWindow = T4ClientWindow.Undefined
    Public Settings As XmlNode = Nothing
    Public Contract As DALLEDEX.APIPlus.Contract = Nothing
    Public ContractExpiryList As List(Of ContractExpiry)
    Public ContractList As List(Of Contract)
    Public Account As DALLEDEX.APIPlus.Account = Nothing
    ''' <summary>
    ''' These start as empty strings; of them, only AccountID is set by any constructor.
    ''' </summary>
    Public MarketID As String = ""
    Public ExpiryMonth As String = ""
    Public AccountID As String = ""
    ''' <summary>
    ''' Nullable, so Nothing means no override and stays distinct from a volume of zero.
    ''' </summary>
    Public VolumeOverride As Integer? = Nothing
    Public AccountView As AccountBoard.Definitions.AccountViewType = AccountBoard.Definitions.AccountViewType.Undefined
    Public FirmView As Definitions.FirmViewType = Definitions.FirmViewType.Undefined
    Public OrderView As OrderBookGrid.OrderViewType = OrderBookGrid.OrderViewType.Undefined
    ''' <summary>
    ''' With no initializer this takes the enum's zero value; only the account-activity overload
    ''' sets it.
    ''' </summary>
    Public ActivityView As AccountActivity.AccountActivityGrid.ActivityViewType
    Public Markets As List(Of APIPlus.Market)
    Public ExpiryDate As Integer?
    Public ProfileUse As ProfileUseType = Nothing
    ''' <summary>
    ''' No constructor sets this, so callers assign it directly after construction.
    ''' </summary>
    Public OwnerForm As Windows.Forms.Form
    ''' <summary>
    ''' Private, so outside code cannot build an instance without choosing a Window.
    ''' </summary>
    Private Sub New()
    End Sub
    Public Sub New(ByVal penWindow As T4ClientWindow, ByVal poSettings As XmlNode)
        Window = penWindow
        Settings = poSettings
    End Sub
    Public Sub New(ByVal penWindow As T4ClientWindow, ByVal poContract As APIPlus.Contract, ByVal poSettings As XmlNode)
        Window = penWindow
        Settings = poSettings
        Contract = poContract
    End Sub
    Public Sub New(ByVal penWindow As T4ClientWindow, ByVal poSettings As XmlNode, ByVal poAccount As APIPlus.Account)
        Window = penWindow
        Settings = poSettings
        Account = poAccount
    End Sub
    Public Sub New(ByVal penWindow As T4ClientWindow, ByVal poSettings As XmlNode, ByVal poContract As APIPlus.Contract, ByVal poAccount As APIPlus.Account)
        Window = penWindow
        Settings = poSettings
        Contract = poContract
        Account = poAccount
    End Sub
    Public Sub New(ByVal penWindow As T4ClientWindow, ByVal poSettings As XmlNode, ByVal poAccount As APIPlus.Account, ByVal pActivityView As AccountActivity.AccountActivityGrid.ActivityViewType)
        Window = penWindow
        Settings = poSettings
        Account = poAccount
        ActivityView = pActivityView
    End Sub
    ''' <summary>
    ''' This and the firm-view overload take the same leading arguments, so overload resolution
    ''' depends only on which enum type is passed third.
    ''' </summary>
    Public Sub New(ByVal penWindow As T4ClientWindow, ByVal poSettings As XmlNode, ByVal peAccountView As AccountBoard.Definitions.AccountViewType)
        Window = penWindow
        Settings = poSettings
        AccountView = peAccountView
    End Sub
    Public Sub New(ByVal penWindow As T4ClientWindow, ByVal poSettings As XmlNode, ByVal peFirmView As Definitions.FirmViewType)
        Window = penWindow
        Settings = poSettings
        FirmView = peFirmView
    End Sub
    ''' <summary>
    ''' Differs from the next overload only by the trailing view type, so passing just an account ID
    ''' leaves OrderView Undefined.
    ''' </summary>
    Public Sub New(ByVal penWindow As T4ClientWindow, ByVal poSettings As XmlNode, ByVal pstrAccountID As String, ByVal peStandardView As OrderBook.OrderBookGrid.OrderViewType)
        Window = penWindow
        Settings = poSettings
        AccountID = pstrAccountID
        OrderView = peStandardView
    End Sub
    Public Sub New(ByVal penWindow As T4ClientWindow, ByVal poSettings As XmlNode, ByVal pstrAccountID As String)
        Window = penWindow
        Settings = poSettings
        AccountID = pstrAccountID
    End Sub
    ''' <summary>
    ''' Markets comes before settings here, and the list is stored by reference, so later changes by
    ''' the caller are visible through this field.
    ''' </summary>
    Public Sub New(ByVal penWindow As T4ClientWindow, ByVal poMarkets As List(Of Market), ByVal poSettings As XmlNode)
        Window = penWindow
        Markets = poMarkets
        Settings = poSettings
    End Sub
    Public Sub New(ByVal penWindow As T4ClientWindow)
        Window = penWindow
    End Sub

    ''' <summary>
    ''' Friend, so it can only be called within this assembly; ExpiryDate may be passed as Nothing.
    ''' </summary>
    Friend Sub New(ByVal penWindow As T4ClientWindow, ByVal poContract As APIPlus.Contract, ByVal piExpiryDate As Integer?, ByVal peProfileUseType As ProfileUseType, ByVal poSettings As XmlNode)
        Window = penWindow
        Contract = poContract
        ProfileUse = peProfileUseType
        ExpiryDate = piExpiryDate
        Settings = poSettings
    End Sub

    ''' <summary>
    ''' Stores the expiry list without copying it and leaves Contract and ExpiryDate at Nothing.
    ''' </summary>
    Friend Sub New(ByVal penWindow As T4ClientWindow, ByVal oContractExpiries As List(Of ContractExpiry), ByVal peProfileUseType As ProfileUseType, ByVal poSettings As XmlNode)
        Window = penWindow
        ContractExpiryList = oContractExpiries
        ProfileUse = peProfileUseType
        Settings = poSettings
    End Sub

End Class
