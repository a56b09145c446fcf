Imports DALLEDEX.APIPlus

Partial Public Class ContractTicket : Inherits ctlCoreBase : Implements ISettings
#Region "declares"
    'buttons

#End Region

End Class
