' Holds the user-editable market history settings, a volume filter, and exposes them through
' IConfigurable. The class attribute supplies the title shown to the user, and the property
' attributes give the editor its range, step, level and default.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

Namespace MarketHistory.Config

    ''' <summary>
    ''' Configuration class to include any instance properties that should be user configurable.
    ''' All properties which are decorated with PropertyConfig will be exposed to the user 
    ''' so that they can be changed.
    ''' </summary>
    <Configurable("Market History Config", "User configurable settings.")>
    Public Class MarketHistoryConfig
        Implements DALLEDEX.T4Grid.Configuration.IConfigurable

        ''' <summary>
        ''' A fresh GUID is made for each instance, so ObjectId differs between objects.
        ''' </summary>
        Private mConfigId As System.Guid = System.Guid.NewGuid()

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Whole numbers from 1 to 99999 in steps of 1, shown with no decimals. DefaultValue(1)
        ''' matches the initializer.
        ''' </summary>
        <PropertyConfig("Volume Filter", "", MaxValue:=CDbl(99999), MinValue:=CDbl(1), ValueIncrement:=CDbl(1), DisplayDecimals:=0), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(1)>
        Public Property VolumeFilter As Integer = 1

#Region "IConfigurable"
        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Other"
            End Get
        End Property

        ''' <summary>
        ''' Returns False for every property name, whatever is passed.
        ''' </summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        ''' <summary>
        ''' Every property name reports True.
        ''' </summary>
        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        ''' <summary>
        ''' This is the per-instance GUID text, not a fixed name.
        ''' </summary>
        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigId.ToString
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "MarketHistoryConfig"
            End Get
        End Property
#End Region


    End Class

End Namespace
