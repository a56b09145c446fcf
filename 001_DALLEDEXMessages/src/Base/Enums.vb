<Flags()>
Public Enum MessageCategory
  Misc = 0
  Order = 1
  Account = 2
  Depth = 4
  RTD = 8
  AccountVenue = 16
End Enum

''' <summary>
''' The width WriteInt and ReadInt use for an integer.
''' </summary>
Public Enum IntSize
  [Byte] = 1
  [Short] = 2
  [Integer] = 4
End Enum

''' <summary>
''' The program at the other end of a connection (sent in MsgConnectionSettings).
''' </summary>
Public Enum Application
  None = 0
  Unknown = 1
  T4 = 2
  T4APIPlus = 3
End Enum

Public Enum APISystem
  None = 0
  T4Plus = 1
End Enum

''' <summary>
''' The answer to a login. Sent as Int32.
''' </summary>
Public Enum LoginResult
  Success = 0
  LOGIN_RESULT_OK = Success
  ConnectFail = 1
  LoginFailCannotConnect = 2
  Disconnected = 3
  Disconnect = 4
  Offline = 5
  Reconnect = 6
  ServerTimeOut = 7
  NewVersionRequired = 8
  IncorrectVersion = 9
  InvalidVersion = 10
  PasswordExpired = 11
  LOGIN_RESULT_PASSWORD_EXPIRED = PasswordExpired
  UnacceptablePwdMatchOldPwd = 12
  LOGIN_RESULT_PASSWORD_ALREADY_USED = UnacceptablePwdMatchOldPwd
  UnacceptablePwdFormat = 13
  LOGIN_RESULT_PASSWORD_REQUIREMENTS_NOT_MET = UnacceptablePwdFormat
  UserLockedOut = 14
  BadPasswordLockedOut = 15
  FirmNotConfigured = 16
  FirmDisabled = 17
  UserDisabled = 18
  TwoFactorAuthCodeNotEntered = 19
  TwoFactorAuthCodeInvalid = 20
  BadApp = 21
  BadLogin = 22
  DoubleLogin = 23
  OnssOnline = 24
End Enum

''' <summary>
''' What an order update reports. Sent as Int32.
''' </summary>
Public Enum OrderChange
  None = 0
  SubmitSuccess
  SubmitLive
  SubmitActive
  SubmitChange
  SubmitReject
  SubmitHistoric
  RevisionSuccess
  RevisionVolume
  RevisionPrice
  RevisionRejected
  RevisionFailure
  RevisionRollover
  RevisioncancelCancel
  RevisioncancelFail
  RevisioncancelPartial
  DeleteSuccess
  DeleteFailure
  DeleteFailed
  DeleteHistoric
  ModifyHistoric
  ReviseFailed
  TrailAccept
  TrailModifyRejected
  TrailRemoveSuccess
  TrailRemoveFailure
  PartialFill
  PartialFillActive
  PartialFilling
  PartiallyFilled
  Filled
  FullyFilled
  OrderFilled
  Cancelled
  CancelReject
  CancelledRejected
  ClosedRemainder
  Changed
  ChangeFailed
  ChangeRejected
  ChangedRejected
  Complete
  Working
  NewStatus
  Restated
  Recover
  RecievedOrder
  Pull
  StaleCancel
  Expired
  SecurityExpired
  SecurityLocked
  Failure
  Failed
  DriverReject
  DriverRemoved
  ExchangeReject
  ExchangeSubmitCancel
  ExchangeSubmitFail
  SystemReject
  SystemicDeactivate
  OrderReject
  OrderRejectSoft
  Rejected
  HistoricReject
  HistoricReplace
  FillBusted
  TradeBusted
  BustReceived
  Busted
  Drop
  NoFill
  NoService
  Violation
  Uncertain
  Volume
  Local
End Enum

''' <summary>
''' What an order is waiting for from the server.
''' </summary>
Public Enum ResponsePending
  None = 0
  Submission
  SubmissionPending
  Revision
  RevisionPending
  Pull
  Cancel
  DeletePending
  StatusRequestPending
  StatusRequestFailed
  [New]
  EndBatchReponse
  Last
End Enum

Public Enum Deleted
  None = 0
  DeletedNone = None
  Active = None
  NotDeleted = None
  Not_Deleted = None
  Yes = 1
End Enum

''' <summary>
''' A setting that may be on, off, or left as it is. Sent as Int32.
''' </summary>
Public Enum ThreeState
  Unknown = -1
  [False] = 0
  [True] = 1
End Enum

Public Enum RiskDebugType
  Unknown = 0
  None = 1
  Verbose = 2
End Enum

Public Enum CreateMarketResult
  Success = 0
  Failed = 1
End Enum

''' <summary>
''' Which parts of a market a contract snapshot or quote carries (sent as Int32).
''' </summary>
<Flags()>
Public Enum SnapshotInclude
  None = 0
  Trades = 1
  Bids = 2
  Asks = 4
  BidOffer = Bids Or Asks
  Implieds = 8
  Implied = Implieds
  Settlement = 16
  OpenInterest = 32
  HighLow = 64
  Volume = 128
  Cleared = 256
  Depth = 512
  DepthMode = 1024
  Mode = DepthMode
  LastTrade = 2048
End Enum

''' <summary>
''' What an automation task update reports (sent as Int32).
''' </summary>
Public Enum AutomationChange
  None = 0
  Submitted = 1
  Started = 2
  Triggered = 3
  Paused = 4
  Stopped = 5
  Finished = 6
  Failed = 7
End Enum

''' <summary>
''' What a user asks of a running automation task (sent as Int32).
''' </summary>
Public Enum AutomationControl
  None = 0
  Run = 1
  Pause = 2
  [Stop] = 3
  Dismiss = 4
End Enum

''' <summary>
''' The state of a server link reported in a port status trace (sent as Int32).
''' </summary>
Public Enum PortStatus
  Unknown = 0
  Up = 1
  Down = 2
  Degraded = 3
End Enum
