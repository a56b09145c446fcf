' Defines the built-in template that reverses the position in one market. It has the same fixed
' identity fields and the same three editable settings as the account version, BlockNextSeconds
' (3), ExpiresSeconds (5) and PullOnReverse (off). Only its type, name, category and the pull help
' text differ. FilterProperty and IsEnabled give opposite answers, False and True, for those three
' names and the reverse answers for every other property. IsSystemTemplate is True, which lets
' SystemTemplateList register this template.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.Languages.Validation
Imports DALLEDEX.T4Grid
Imports DALLEDEX.Serialization
Imports System.ComponentModel

Namespace OrderTemplates.Templates
  <Configurable("Reverse Position Template")>
  Public Class ReversePositionTemplate
    Inherits OrderTemplateBase

    Private msName As String = ""
    Private msShortName As String = ""
    ''' <summary>
    ''' The field starting values agree with the DefaultValue attributes, 3 and 5 seconds.
    ''' </summary>
    Private miBlockNextSeconds As Integer = 3
    Private miExpireSeconds As Integer = 5

    Sub New()
      ' The enum name passed to the base is the same string UniqueID reports.
      MyBase.New(OrderTemplateType.ReversePosition.ToString)
      PullOnReverse = False
    End Sub

    Public Overrides ReadOnly Property UniqueID() As String
      Get
        ' ReversePosition is the key under which SystemTemplateList stores this instance.
        Return OrderTemplateType.ReversePosition.ToString
      End Get
    End Property

    Public Overrides ReadOnly Property TemplateType() As OrderTemplateType
      Get
        Return OrderTemplateType.ReversePosition
      End Get
    End Property

    Public Overrides Function IsSystemTemplate() As Boolean
      Return True
    End Function

    ''' <summary>
    ''' A fixed display name. Assignments are ignored, so a value read from stored settings cannot
    ''' rename the template.
    ''' </summary>
    Public Overrides Property Name() As String
      Get
        Return "Reverse Position"
      End Get
      Set(value As String)

      End Set
    End Property

    Public Overrides Property ShortName() As String
      Get
        Return "Reverse"
      End Get
      Set(value As String)

      End Set
    End Property

    ''' <summary>
    ''' The setter takes any integer without range checks, so zero or negative values are kept as
    ''' given.
    ''' </summary>
    <PropertyConfig("Block Next Reverse Seconds", "How long to block before the next reversal can be sent for the same account and market.")>
    <DefaultValue(3)>
    Public Property BlockNextSeconds() As Integer
      Get
        Return miBlockNextSeconds
      End Get
      Set(value As Integer)
        miBlockNextSeconds = value
      End Set
    End Property

    <PropertyConfig("Expire Reverse Seconds", "Only give specified amount of time for the task to complete.  If it doesn't then end dispose of the task.")>
    <DefaultValue(5)>
    Public Property ExpiresSeconds() As Integer
      Get
        Return miExpireSeconds
      End Get
      Set(value As Integer)
        miExpireSeconds = value
      End Set
    End Property

    <PropertyConfig("Pull On Reverse", "<h4>Pull On Reverse</h4><hr><p>Attempts to pull all working orders in a particular market prior to flattening an open position using the flatten tool.</p>", CustomGroup:="Pull")>
    Public Property PullOnReverse As Boolean

    ''' <summary>
    ''' Names are matched exactly, and anything outside the three settings, Nothing included, gets
    ''' True.
    ''' </summary>
    Public Overrides Function FilterProperty(propertyname As String) As Boolean
      Select Case propertyname
        Case "BlockNextSeconds", "ExpiresSeconds", "PullOnReverse"
          Return False
      End Select
      Return True
    End Function

    ''' <summary>
    ''' Mirrors FilterProperty: True exactly where it gave False.
    ''' </summary>
    Public Overrides Function IsEnabled(propertyname As String) As Boolean
      Select Case propertyname
        Case "BlockNextSeconds", "ExpiresSeconds", "PullOnReverse"
          Return True
      End Select
      Return False
    End Function

    Public Overrides ReadOnly Property Category() As String
      Get
        Return "Order Entry.Reverse Position"
      End Get
    End Property
  End Class
End Namespace
