' Initialises a skew builder from a sample strike market and optional time and ATM values.
Namespace ModelManagement.GridEditors
    Interface ISkewBuildingMethod

        Sub Init(samplestrike As DALLEDEX.APIPlus.Market, timeinyears As Double?, atmcash As Double?, atmstrikecash As Double?)


    End Interface
End Namespace
