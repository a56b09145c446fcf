' Declares a set of Boolean switches on top of ColumnConfigBase. Each switch carries a caption
' through PropertyConfig, a DefaultValue of False and the beginner user level.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports T4.Core
Imports DALLEDEX.T4Screen2.Properties.Config
Imports DALLEDEX.T4Grid.Configuration

Namespace AccountContract.Config
    ''' <summary>
    ''' Only adds properties; any behaviour comes from ColumnConfigBase. A new switch should follow
    ''' the same three-attribute pattern.
    ''' </summary>
    Public Class ColumnConfig
        Inherits ColumnConfigBase

        ''' <summary>
        ''' An auto-implemented Boolean starts as False, so DefaultValue(False) matches each
        ''' switch's initial state. An initializer of True here would leave the two disagreeing.
        ''' </summary>
        <PropertyConfig("Buys", ""), DefaultValue(False), UserLevel(UserLevelAttribute.ConfigUserLevel.BeginnerUser)>
        Public Property Buys() As Boolean

        <PropertyConfig("Day Buys", ""), DefaultValue(False), UserLevel(UserLevelAttribute.ConfigUserLevel.BeginnerUser)>
        Public Property DayBuys() As Boolean

        <PropertyConfig("Day Net", ""), DefaultValue(False), UserLevel(UserLevelAttribute.ConfigUserLevel.BeginnerUser)>
        Public Property DayNet() As Boolean

        <PropertyConfig("Day Sells", ""), DefaultValue(False), UserLevel(UserLevelAttribute.ConfigUserLevel.BeginnerUser)>
        Public Property DaySells() As Boolean

        <PropertyConfig("Expiry Date", ""), DefaultValue(False), UserLevel(UserLevelAttribute.ConfigUserLevel.BeginnerUser)>
        Public Property ExpiryDate() As Boolean

        <PropertyConfig("Last Trading Date", ""), DefaultValue(False), UserLevel(UserLevelAttribute.ConfigUserLevel.BeginnerUser)>
        Public Property LastTradingDate() As Boolean

        ''' <summary>
        ''' The brackets escape the Visual Basic keyword Long so it can serve as a property name.
        ''' </summary>
        <PropertyConfig("Long", ""), DefaultValue(False), UserLevel(UserLevelAttribute.ConfigUserLevel.BeginnerUser)>
        Public Property [Long]() As Boolean

        <PropertyConfig("Month", ""), DefaultValue(False), UserLevel(UserLevelAttribute.ConfigUserLevel.BeginnerUser)>
        Public Property Month() As Boolean

        <PropertyConfig("Net", ""), DefaultValue(False), UserLevel(UserLevelAttribute.ConfigUserLevel.BeginnerUser)>
        Public Property Net() As Boolean

        <PropertyConfig("Sells", ""), DefaultValue(False), UserLevel(UserLevelAttribute.ConfigUserLevel.BeginnerUser)>
        Public Property Sells() As Boolean

        ''' <summary>
        ''' Brackets escape the keyword Short, as with [Long].
        ''' </summary>
        <PropertyConfig("Short", ""), DefaultValue(False), UserLevel(UserLevelAttribute.ConfigUserLevel.BeginnerUser)>
        Public Property [Short]() As Boolean
    End Class
End Namespace
