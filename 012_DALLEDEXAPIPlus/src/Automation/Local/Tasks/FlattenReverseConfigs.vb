' Two read-only settings holders, one tied to an Account and one to a Position, each carrying the
' Host, order source, prompt owner and location, trade-confirmation choice and pull flags. Each
' class's shared TryCreate makes an instance and calls its private Init, which is the only code
' that assigns the fields. The properties therefore expose values that passed Init's checks. Init
' requires a host, a non-Nothing order source and the account or position, and stores the
' remaining arguments as given. An instance made directly with New keeps the field defaults.
Imports System.Drawing
Imports System.Windows.Forms
Imports T4.Serialization
Imports T4.Orders
Imports T4.Shapes

Namespace Automation.Local.Tasks

  ''' <summary>
  ''' Every property only returns its backing field, and only Init writes those fields, so values
  ''' never change after creation.
  ''' </summary>
  Public Class AccountFlattenReverseConfigs
    Private moHost As Host
    Private mblnIsPrimaryUser As Boolean = False
    Private meOrderSource As OrderSource = Nothing
    Private moAccount As Account = Nothing
    Private moPromptOwner As Form
    Private moPromptLocation As Point
    ''' <summary>
    ''' Starts as -1 cast to TradeConfirm; Init overwrites it with whatever the caller passed,
    ''' without checking the value.
    ''' </summary>
    Private meTradeConfirm As TradeConfirm = CType(-1, TradeConfirm)
    ''' <summary>
    ''' Assigning Nothing to a plain Boolean gives False.
    ''' </summary>
    Private mblnTradeConfirmThenPull As Boolean = Nothing
    ''' <summary>
    ''' Nullable, so HasValue stays False when the caller passes Nothing, letting readers tell an
    ''' absent override from an explicit True or False.
    ''' </summary>
    Private mblnPullOnTaskOverride As Boolean? = Nothing

    Public ReadOnly Property Host As Host
      Get
        Return moHost
      End Get
    End Property
    Public ReadOnly Property IsPrimaryUser As Boolean
      Get
        Return mblnIsPrimaryUser
      End Get
    End Property
    Public ReadOnly Property OrderSource As OrderSource
      Get
        Return meOrderSource
      End Get
    End Property
    Public ReadOnly Property Account As Account
      Get
        Return moAccount
      End Get
    End Property
    Public ReadOnly Property PromptOwner As Form
      Get
        Return moPromptOwner
      End Get
    End Property
    Public ReadOnly Property PromptLocation As Point
      Get
        Return moPromptLocation
      End Get
    End Property
    Public ReadOnly Property TradeConfirmations As TradeConfirm
      Get
        Return meTradeConfirm
      End Get
    End Property
    Public ReadOnly Property TradeConfirmThenPull As Boolean
      Get
        Return mblnTradeConfirmThenPull
      End Get
    End Property
    Public ReadOnly Property PullOnTaskOverride As Boolean?
      Get
        Return mblnPullOnTaskOverride
      End Get
    End Property

    ''' <summary>
    ''' Returns True and sets configs only when Init accepts the arguments; otherwise the implicit
    ''' return value stays False and configs keeps whatever the caller passed in. Example: account =
    ''' Nothing makes Init return False, so TryCreate returns False with configs unchanged.
    ''' </summary>
    Public Shared Function TryCreate(host As Host,
                                     promptowner As Form, promptlocation As Point, tradeconfirm As TradeConfirm, tradeconfirmthenpull As Boolean,
                                     account As Account,
                                     isprimaryuser As Boolean, ordersource As OrderSource,
                                     pullontaskoverride As Boolean?,
                                     ByRef configs As AccountFlattenReverseConfigs) As Boolean
      Dim mInstance As New AccountFlattenReverseConfigs
      If mInstance.Init(host, promptowner, promptlocation, tradeconfirm, tradeconfirmthenpull, account, isprimaryuser, ordersource, pullontaskoverride) Then
        configs = mInstance
        TryCreate = True
      End If
    End Function

    ''' <summary>
    ''' Validates first, then copies every argument into its field; when validation fails, no field
    ''' is touched.
    ''' </summary>
    Private Function Init(host As Host, promptowner As Form, promptlocation As Point, tradeconfirm As TradeConfirm, tradeconfirmthenpull As Boolean, account As Account, isprimaryuser As Boolean, ordersource As OrderSource, pullontaskoverride As Boolean?) As Boolean
      Dim mblnTasksCreated As Boolean = False

      ' Only these three are required: promptowner may be Nothing, and promptlocation,
      ' tradeconfirm and the flags are stored unchecked. ordersource is compared with <> rather
      ' than IsNot, so a value equal to Nothing (the default for a value type) is rejected.
      If host IsNot Nothing _
      AndAlso ordersource <> Nothing _
      AndAlso account IsNot Nothing Then

        Dim mInstance As New PositionFlattenReverseConfigs

        moHost = host
        mblnIsPrimaryUser = isprimaryuser
        meOrderSource = ordersource
        moAccount = account
        moPromptLocation = promptlocation
        moPromptOwner = promptowner
        meTradeConfirm = tradeconfirm
        mblnTradeConfirmThenPull = tradeconfirmthenpull
        mblnPullOnTaskOverride = pullontaskoverride

        mblnTasksCreated = True

      End If

      ' True exactly when the three checks passed and all fields were assigned.
      Return mblnTasksCreated
    End Function
  End Class

  ''' <summary>
  ''' Same pattern as the account class, with a Position in place of the Account and an extra
  ''' IsSpreaderContract flag.
  ''' </summary>
  Public Class PositionFlattenReverseConfigs
    Private moHost As Host
    Private mblnIsPrimaryUser As Boolean = False
    Private mblnIsSpreaderContract As Boolean = False
    Private meOrderSource As OrderSource = Nothing
    Private moPosition As Position = Nothing
    Private moPromptOwner As Form
    Private moPromptLocation As Point
    ''' <summary>
    ''' Same -1 starting value as the account class, replaced unchecked by Init.
    ''' </summary>
    Private meTradeConfirm As TradeConfirm = CType(-1, TradeConfirm)
    Private mblnTradeConfirmThenPull As Boolean = Nothing
    Private mblnPullOnTaskOverride As Boolean? = Nothing

    Public ReadOnly Property Host As Host
      Get
        Return moHost
      End Get
    End Property
    Public ReadOnly Property IsPrimaryUser As Boolean
      Get
        Return mblnIsPrimaryUser
      End Get
    End Property
    Public ReadOnly Property IsSpreaderContract As Boolean
      Get
        Return mblnIsSpreaderContract
      End Get
    End Property
    Public ReadOnly Property OrderSource As OrderSource
      Get
        Return meOrderSource
      End Get
    End Property
    Public ReadOnly Property Position As Position
      Get
        Return moPosition
      End Get
    End Property
    Public ReadOnly Property PromptOwner As Form
      Get
        Return moPromptOwner
      End Get
    End Property
    Public ReadOnly Property PromptLocation As Point
      Get
        Return moPromptLocation
      End Get
    End Property
    Public ReadOnly Property TradeConfirmations As TradeConfirm
      Get
        Return meTradeConfirm
      End Get
    End Property
    Public ReadOnly Property TradeConfirmThenPull As Boolean
      Get
        Return mblnTradeConfirmThenPull
      End Get
    End Property
    Public ReadOnly Property PullOnTaskOverride As Boolean?
      Get
        Return mblnPullOnTaskOverride
      End Get
    End Property

    ''' <summary>
    ''' As in the account class, configs is assigned only on success, and the result defaults to
    ''' False otherwise; for example, position = Nothing gives False and leaves configs as passed.
    ''' </summary>
    Public Shared Function TryCreate(host As Host,
                                     promptowner As Form, promptlocation As Point, tradeconfirm As TradeConfirm, tradeconfirmthenpull As Boolean,
                                     position As Position,
                                     isprimaryuser As Boolean, isspreadercontract As Boolean, ordersource As OrderSource,
                                     pullontaskoverride As Boolean?,
                                     ByRef configs As PositionFlattenReverseConfigs) As Boolean
      Dim mInstance As New PositionFlattenReverseConfigs
      If mInstance.Init(host, promptowner, promptlocation, tradeconfirm, tradeconfirmthenpull, position, isprimaryuser, isspreadercontract, ordersource, pullontaskoverride) Then
        configs = mInstance
        TryCreate = True
      End If
    End Function

    Private Function Init(host As Host, promptowner As Form, promptlocation As Point, tradeconfirm As TradeConfirm, tradeconfirmthenpull As Boolean, position As Position, isprimaryuser As Boolean, isspreadercontract As Boolean, ordersource As OrderSource, pullontaskoverride As Boolean?) As Boolean
      Dim mblnTasksCreated As Boolean = False

      ' Requires host, a non-Nothing ordersource and position; isspreadercontract and the other
      ' arguments are accepted as given.
      If host IsNot Nothing _
      AndAlso ordersource <> Nothing _
      AndAlso position IsNot Nothing Then

        Dim mInstance As New PositionFlattenReverseConfigs

        moHost = host
        mblnIsPrimaryUser = isprimaryuser
        ' Only this class records the spreader-contract flag; the account class has no such field.
        mblnIsSpreaderContract = isspreadercontract
        meOrderSource = ordersource
        moPosition = position
        moPromptLocation = promptlocation
        moPromptOwner = promptowner
        meTradeConfirm = tradeconfirm
        mblnTradeConfirmThenPull = tradeconfirmthenpull
        mblnPullOnTaskOverride = pullontaskoverride

        mblnTasksCreated = True

      End If

      Return mblnTasksCreated
    End Function
  End Class

End Namespace
