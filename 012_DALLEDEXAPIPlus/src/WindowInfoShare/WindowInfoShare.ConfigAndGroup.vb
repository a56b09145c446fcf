' User-configurable settings that decide whether a window joins a sharing group and which way
' market and account information flows. WindowInfoShareConfig holds an enabled flag, two direction
' values and a WindowInfoShareGroup of color and shape, and each setter raises Changed only when
' the value differs. The Allows functions turn each direction into send and receive permissions.
' Two shared filter functions answer member-visibility questions for configuration: one keeps six
' shape choices, the other hides the account-direction property. WindowInfoShareEventArgs pairs a
' config with share info, and WindowInfoShareGroup compares groups by ARGB color and shape.
Imports DALLEDEX.T4Grid.Configuration
Imports System.ComponentModel
Imports System.Reflection
Imports System.Drawing

Namespace WindowInfoShare

    ''' <summary>
    ''' The attributes describe the object to the configuration framework, and IConfigurable
    ''' supplies its category, name, ID and per-property enabled and filter answers.
    ''' </summary>
    <Configurable("Window Info Share Config", "User configurable settings.")>
    Public Class WindowInfoShareConfig : Implements IConfigurable

        ''' <summary>
        ''' Raised by a setter after the stored value changes, and never by the constructor.
        ''' </summary>
        Public Event Changed(sender As Object, e As EventArgs)

        ''' <summary>
        ''' Fields are written directly, bypassing the setters, so construction raises no Changed
        ''' event. White and Both here agree with the DefaultValue attributes on Color and on both
        ''' direction properties.
        ''' </summary>
        Public Sub New()
            'We don't want to set initial Configuration so Changed event can't be raised
            moShareGroup.Color = Color.White
            moShareGroup.Shape = SpecialButtonType.ButtonGreen
            moShareDirectionMarketInfo = WindowLinkInfoShareDirection.Both
            moShareDirectionAccountInfo = WindowLinkInfoShareDirection.Both
        End Sub

        <PropertyConfig("Enabled", "", CustomGroup:="Share")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <DefaultValue(False)>
        Public Property Enabled As Boolean
            Get
                Return mblnEnabled
            End Get
            Set(ByVal value As Boolean)
                ' The equality guard prevents redundant events. For example, setting Enabled to
                ' False on a new instance raises nothing.
                If Not mblnEnabled.Equals(value) Then
                    mblnEnabled = value
                    RaiseEvent Changed(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Color and Shape read and write straight through to the object exposed by Group, so code
        ''' that changes Group's public fields directly raises no Changed event.
        ''' </summary>
        <PropertyConfig("Color", "", CustomGroup:="Share")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <DefaultValue(GetType(Color), "White")>
        Public Property Color As Color
            Get
                Return moShareGroup.Color
            End Get
            Set(ByVal value As Color)
                ' Color.Equals also compares names, so assigning Color.FromArgb with White's ARGB
                ' still raises Changed here, although WindowInfoShareGroup.Equals would treat the
                ' two as equal.
                If Not moShareGroup.Color.Equals(value) Then
                    moShareGroup.Color = value
                    RaiseEvent Changed(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        <PropertyConfig("Shape", "", CustomGroup:="Share")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <DefaultValue(GetType(SpecialButtonType), "13")>
        Public Property Shape As SpecialButtonType
            Get
                Return moShareGroup.Shape
            End Get
            Set(ByVal value As SpecialButtonType)
                If Not moShareGroup.Shape.Equals(value) Then
                    moShareGroup.Shape = value
                    RaiseEvent Changed(Me, EventArgs.Empty)
                End If
            End Set
        End Property



        ''' <summary>
        ''' Gets or sets the window info direction
        ''' </summary>
        <PropertyConfig("Account Info Direction", "", CustomGroup:="Share")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <DefaultValue(WindowLinkInfoShareDirection.Both)>
        Overridable Property ShareDirectionAccountInfo As WindowLinkInfoShareDirection
            Get
                Return moShareDirectionAccountInfo
            End Get
            Set(ByVal value As WindowLinkInfoShareDirection)
                If Not moShareDirectionAccountInfo.Equals(value) Then

                    moShareDirectionAccountInfo = value
                    RaiseEvent Changed(Me, EventArgs.Empty)

                End If
            End Set
        End Property

        ''' <summary>
        ''' Both or Recieve permits receiving. Example: Send gives AllowsRecieveAccountInfo False
        ''' and AllowsSendAccountInfo True.
        ''' </summary>
        Overridable Function AllowsRecieveAccountInfo() As Boolean
            Return moShareDirectionAccountInfo = WindowLinkInfoShareDirection.Both OrElse moShareDirectionAccountInfo = WindowLinkInfoShareDirection.Recieve
        End Function

        Overridable Function AllowsSendAccountInfo() As Boolean
            Return moShareDirectionAccountInfo = WindowLinkInfoShareDirection.Both OrElse moShareDirectionAccountInfo = WindowLinkInfoShareDirection.Send
        End Function


        ''' <summary>
        ''' Gets or sets the window info direction
        ''' </summary>
        <PropertyConfig("Market Info Direction", "", CustomGroup:="Share")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <DefaultValue(WindowLinkInfoShareDirection.Both)>
        Public Overridable Property ShareDirectionMarketInfo As WindowLinkInfoShareDirection
            Get
                Return moShareDirectionMarketInfo
            End Get
            Set(ByVal value As WindowLinkInfoShareDirection)
                If Not moShareDirectionMarketInfo.Equals(value) Then
                    moShareDirectionMarketInfo = value
                    RaiseEvent Changed(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same mapping as the account-info pair, applied to the market direction.
        ''' </summary>
        Overridable Function AllowsRecieveMarketInfo() As Boolean
            Return moShareDirectionMarketInfo = WindowLinkInfoShareDirection.Both OrElse moShareDirectionMarketInfo = WindowLinkInfoShareDirection.Recieve
        End Function

        Overridable Function AllowsSendMarketInfo() As Boolean
            Return moShareDirectionMarketInfo = WindowLinkInfoShareDirection.Both OrElse moShareDirectionMarketInfo = WindowLinkInfoShareDirection.Send
        End Function

        ''' <summary>
        ''' Enabled always reports editable. Every other property reports editable only while
        ''' Enabled is True, so switching sharing off disables color, shape and both directions
        ''' together.
        ''' </summary>
        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled

            If propertyname = NameOf(Enabled) Then
                Return True
            End If

            If Not Enabled Then
                Return False
            End If

            Return True

        End Function

        Private moShareGroup As New WindowInfoShareGroup
        Private moShareDirectionMarketInfo As WindowLinkInfoShareDirection
        Private moShareDirectionAccountInfo As WindowLinkInfoShareDirection
        Private mblnEnabled As Boolean = False
        ''' <summary>
        ''' A new GUID is made for each instance, so two configs with identical settings still
        ''' report different ObjectId values.
        ''' </summary>
        Private mConfigId As Guid = Guid.NewGuid
        Public ReadOnly Property Group As WindowInfoShareGroup
            Get
                Return moShareGroup
            End Get
        End Property

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Window"
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "WindowInfoConfig"
            End Get
        End Property

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigId.ToString
            End Get
        End Property

        ''' <summary>
        ''' Returns False for every name, so no property of this object is filtered by name.
        ''' </summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        ''' <summary>
        ''' Only fields declared on the SpecialButtonType enum, which are its values, are judged.
        ''' The six listed shapes stay visible and every other enum value is hidden. Non-field
        ''' members and fields of other types get None, and filterreason is not consulted.
        ''' </summary>
        Shared Function WindowShapeFilter(ByVal memberinfo As MemberInfo, ByVal filterreason As FilterReason) As ConfigFilter
            Dim oFilter = ConfigFilter.None
            If memberinfo.MemberType = MemberTypes.Field Then
                Dim field = TryCast(memberinfo, FieldInfo)
                If field.DeclaringType Is GetType(SpecialButtonType) Then
                    ' The enum value is read through reflection from the static field, hence the
                    ' Nothing instance.
                    Dim shape As SpecialButtonType = DirectCast(field.GetValue(Nothing), SpecialButtonType)
                    Select Case shape
                        Case SpecialButtonType.ButtonGreen, SpecialButtonType.ArrowDownYellow, SpecialButtonType.ArrowRightYellow, SpecialButtonType.ButtonRed, SpecialButtonType.ArrowUpGreen, SpecialButtonType.ArrowLeftRed
                            oFilter = ConfigFilter.None
                        Case Else
                            oFilter = ConfigFilter.Hide
                    End Select
                End If

            End If
            Return oFilter
        End Function


        Shared Function AccountInfoFilter(ByVal memberinfo As MemberInfo, ByVal filterreason As FilterReason) As ConfigFilter
            Dim oFilter = ConfigFilter.None
            ' Hides only ShareDirectionAccountInfo as declared on this class. The market direction
            ' and all other members stay visible.
            If memberinfo.DeclaringType = GetType(WindowInfoShareConfig) Then
                If memberinfo.Name = NameOf(WindowInfoShareConfig.ShareDirectionAccountInfo) Then
                    Return ConfigFilter.Hide
                End If
            End If
            Return oFilter
        End Function

    End Class

    ''' <summary>
    ''' Class for sharing window info
    ''' </summary>
    Public Class WindowInfoShareEventArgs : Inherits EventArgs


        Public Sub New(ByVal config As WindowInfoShareConfig, ByVal info As WindowInfoShare)
            Me.Config = config
            Me.Info = info
        End Sub

        ''' <summary>
        ''' Get the mutable config 
        ''' </summary>
        Public ReadOnly Property Config() As WindowInfoShareConfig

        Public ReadOnly Property Info() As WindowInfoShare

    End Class

    ''' <summary>
    ''' Class used to share window info
    ''' </summary>
    Public Class WindowInfoShareGroup : Implements IEquatable(Of WindowInfoShareGroup)

        ''' <summary>
        ''' Empty if the color is unset or the shape is 0. A new group is empty, because Color
        ''' starts as Empty and Shape defaults to 0.
        ''' </summary>
        Public Function IsEmpty() As Boolean
            Return Color.IsEmpty OrElse Shape = 0
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean

            Dim oOther = TryCast(obj, WindowInfoShareGroup)

            ' Only ARGB values are compared, so Color.White and Color.FromArgb(255, 255, 255, 255)
            ' match here even though Color.Equals treats them as different.
            If oOther IsNot Nothing _
                AndAlso Color.ToArgb.Equals(oOther.Color.ToArgb) AndAlso Shape.Equals(oOther.Shape) Then
                Return True
            End If

            Return False

        End Function

        ''' <summary>
        ''' The typed IEquatable entry routes to the Object override, so both follow one rule.
        ''' </summary>
        Public Function Equals1(other As WindowInfoShareGroup) As Boolean Implements IEquatable(Of WindowInfoShareGroup).Equals
            Return Equals(other)
        End Function

        ''' <summary>
        ''' Only this instance is tested for emptiness. Two new groups are Equal, yet
        ''' EqualsAndNotEmpty returns False for them.
        ''' </summary>
        Public Function EqualsAndNotEmpty(ByVal other As WindowInfoShareGroup) As Boolean
            Return Equals(other) AndAlso Not IsEmpty()
        End Function

        ''' <summary>
        '''  The color make up of the group
        ''' </summary>
        Public Color As Color = Drawing.Color.Empty

        ''' <summary>
        ''' The shape of the group
        ''' </summary>
        Public Shape As SpecialButtonType

    End Class

End Namespace
