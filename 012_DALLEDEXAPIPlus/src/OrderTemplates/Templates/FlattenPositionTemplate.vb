' Defines the fixed system template for flattening the open position in one market, optionally
' pulling that market's working orders first. It mirrors the account-level flatten template. The
' enum name doubles as UniqueID, Name and ShortName are constants whose setters do nothing, and
' PullOnFlatten alone gets False from FilterProperty and True from IsEnabled. Because UniqueID is
' constant, any two instances of this class are Equal under OrderTemplateBase.Equals and share one
' hash code.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

Namespace OrderTemplates.Templates

    <Global.DALLEDEX.T4Grid.Configuration.Configurable("Flatten Position Template")>
    Public Class FlattenPositionTemplate
        Inherits OrderTemplateBase

        Public Sub New()
            ' A non-blank ID skips the base GUID fallback, so msUniqueID and the overridden
            ' UniqueID agree.
            MyBase.New(OrderTemplateType.FlattenPositionNode.ToString)
            ' Starts off, in line with the DefaultValue(False) attribute on the property.
            Me.PullOnFlatten = False
        End Sub
        
        Dim msShortName As String = ""
        Public Overrides ReadOnly Property UniqueID As String
            Get
                Return OrderTemplateType.FlattenPositionNode.ToString
            End Get
        End Property

        Public Overrides ReadOnly Property TemplateType As OrderTemplateType
            Get
                Return OrderTemplateType.FlattenPositionNode
            End Get
        End Property

        Public Overrides Function IsSystemTemplate() As Boolean
            Return True
        End Function

        Public Overrides Property Name As String
            Get
                Return ("Flatten Position")
            End Get
            Set(value As String)

            End Set
        End Property

        ''' <summary>
        ''' Returns a constant regardless of assignment, so a suffixed short name assigned to this
        ''' template is dropped.
        ''' </summary>
        Public Overrides Property ShortName As String
            Get
                Return "Flatten"
            End Get
            Set(value As String)

            End Set
        End Property
        

        <Global.DALLEDEX.T4Grid.Configuration.PropertyConfig("Pull On Flatten", "<h4>Pull On Flatten</h4><hr><p>Attempts to pull all working orders in a particular market prior to flattening an open position using the flatten tool.</p>", CustomGroup:="Pull"),
        DefaultValue(False)>
        Public Property PullOnFlatten As Boolean
        
        Public Overrides Function FilterProperty(propertyname As String) As Boolean
            Select Case propertyname
                Case "PullOnFlatten"
                    Return False 

            End Select
            Return True
        End Function

        Public Overrides Function IsEnabled(ByVal propertyname As String) As Boolean
            Select Case propertyname
                Case "PullOnFlatten"
                    Return True
            End Select
            Return False

        End Function
        
        
        Public Overrides ReadOnly Property Category As String
            Get
                Return "Order Entry.Flatten Position"
            End Get
        End Property
    End Class
End Namespace
