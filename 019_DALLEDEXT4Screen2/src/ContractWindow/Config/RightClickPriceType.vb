' Gives right-click price choices with display text, using explicit values -1, 2 and 7.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

Namespace ContractWindow.Config
    ''' <summary>
    ''' The attribute arguments name value order, ascending; by value, None (-1) precedes StopMarket
    ''' (2) and StopSameLimit (7).
    ''' </summary>
    <ValueSort(ValueSortAttribute.SortBy.Value, ValueSortAttribute.SortDirection.Ascending)>
    Public Enum RightClickPriceType
        <Description("None")> Undefined = -1
        <Description("Stop Market")> StopMarket = 2
        <Description("Stop Same Limit")> StopSameLimit = 7
    End Enum
End Namespace
