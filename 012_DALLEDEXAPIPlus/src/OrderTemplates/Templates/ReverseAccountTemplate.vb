' Defines the built-in template that reverses a whole account. Its type, unique ID, name, short
' name and category are fixed, and three settings can be edited: BlockNextSeconds (3 by default),
' ExpiresSeconds (5 by default) and PullOnReverse (off by default). FilterProperty answers False
' and IsEnabled answers True for exactly those three property names, and both give the opposite
' answer for every other name. IsSystemTemplate returns True, so SystemTemplateList accepts this
' template.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.Languages.Validation
Imports DALLEDEX.T4Grid
Imports DALLEDEX.Serialization
Imports System.ComponentModel

Namespace OrderTemplates.Templates
  <Configurable("Reverse Account Template")>
  Public Class ReverseAccountTemplate
    Inherits OrderTemplateBase

    Private msName As String = ""
    Private msShortName As String = ""
    ''' <summary>
    ''' These starting values equal the DefaultValue attributes on the properties below, so a new
    ''' instance already holds its declared defaults.
    ''' </summary>
    Private miBlockNextSeconds As Integer = 3
    Private miExpireSeconds As Integer = 5

    Sub New()
      ' The base receives the enum name, which is the same string that UniqueID returns.
      MyBase.New(OrderTemplateType.ReverseAccount.ToString)
      ' PullOnReverse is an auto-property, so it is set here explicitly to start switched off.
      PullOnReverse = False
    End Sub

    Public Overrides ReadOnly Property UniqueID() As String
      Get
        Return OrderTemplateType.ReverseAccount.ToString
      End Get
    End Property

    Public Overrides ReadOnly Property TemplateType() As OrderTemplateType
      Get
        Return OrderTemplateType.ReverseAccount
      End Get
    End Property

    Public Overrides Function IsSystemTemplate() As Boolean
      Return True
    End Function

    ''' <summary>
    ''' The name is a constant and the setter discards any assignment, so a loaded or edited value
    ''' never changes what is shown.
    ''' </summary>
    Public Overrides Property Name() As String
      Get
        Return "Reverse Account"
      End Get
      Set(value As String)

      End Set
    End Property

    ''' <summary>
    ''' The short name is the same text as on the position reverse template, so only Name and
    ''' Category tell the two apart.
    ''' </summary>
    Public Overrides Property ShortName() As String
      Get
        Return "Reverse"
      End Get
      Set(value As String)

      End Set
    End Property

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

    <PropertyConfig("Pull On Reverse", "<h4>Pull On Reverse</h4><hr><p>Attempts to pull all working orders in an account prior to flattening open positions using the flatten tool.</p>", CustomGroup:="Pull")>
    Public Property PullOnReverse As Boolean

    ''' <summary>
    ''' Only these three exact names get False. Any other name, including Nothing, falls through to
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
    ''' Gives the opposite answer to FilterProperty for the same three names.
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
        ' The dotted category differs from the position template only in its last part.
        Return "Order Entry.Reverse Account"
      End Get
    End Property
  End Class
End Namespace
