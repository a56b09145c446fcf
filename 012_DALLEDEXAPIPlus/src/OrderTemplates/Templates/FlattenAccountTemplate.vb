' Defines the fixed system template that flattens a whole account, with pulling working orders
' first as its only setting. Its identity and labels are constants. The enum name serves as
' UniqueID, and Name and ShortName ignore assignments, so any two instances compare Equal and none
' can be renamed. PullOnFlatten is the one property for which FilterProperty returns False and
' IsEnabled returns True, the reverse of what every other property gets here and in the base
' defaults.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

Namespace OrderTemplates.Templates

    <Global.DALLEDEX.T4Grid.Configuration.Configurable("Flatten Account Template")>
    Public Class FlattenAccountTemplate
        Inherits OrderTemplateBase

        Public Sub New()
            ' Passing the enum name means the base constructor keeps it instead of generating a
            ' GUID, which matches the UniqueID override below.
            MyBase.New(OrderTemplateType.FlattenAccountNode.ToString)
            ' Starts off, in line with the DefaultValue(False) attribute on the property.
            Me.PullOnFlatten = False
        End Sub

        Dim msShortName As String = ""

        Public Overrides ReadOnly Property UniqueID As String
            Get
                Return OrderTemplateType.FlattenAccountNode.ToString
            End Get
        End Property

        Public Overrides ReadOnly Property TemplateType As OrderTemplateType
            Get
                Return OrderTemplateType.FlattenAccountNode
            End Get
        End Property

        Public Overrides Function IsSystemTemplate() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The setter discards its value, so the name stays constant whatever a caller assigns.
        ''' </summary>
        Public Overrides Property Name As String
            Get
                Return ("Flatten Account")
            End Get
            Set(value As String)

            End Set
        End Property

        Public Overrides Property ShortName As String
            Get
                Return "Flatten Act"
            End Get
            Set(value As String)

            End Set
        End Property

        <Global.DALLEDEX.T4Grid.Configuration.PropertyConfig("Pull On Flatten", "<h4>Pull On Flatten</h4><hr><p>Attempts to pull all working orders in an account prior to flattening positions using the flatten tool.</p>", CustomGroup:="Pull"),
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


        ''' <summary>
        ''' This is the same category string that FlattenPositionTemplate returns, so both templates
        ''' report one category.
        ''' </summary>
        Public Overrides ReadOnly Property Category As String
            Get
                Return "Order Entry.Flatten Position"
            End Get
        End Property
    End Class
End Namespace
