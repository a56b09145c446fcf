Imports System.Reflection
Imports System.Xml
Imports DALLEDEX.T4Grid.Configuration

''' <summary>
''' What the option-sheet, portfolio and FaST board views share: a name, an id the windows keep
''' to find their view again, the copy of every setting into another view, and the XML form.
''' </summary>
Public MustInherit Class ViewConfigBase
    Implements IConfigurable, APIPlus.ISettings

    Private mstrId As String
    Private mstrViewName As String

    ''' <summary>A new view with a new id.</summary>
    Protected Sub New(viewname As String)
        Me.New(Guid.NewGuid.ToString, viewname)
    End Sub

    ''' <summary>A view rebuilt from its saved id (empty for a default view saved by name only).</summary>
    Protected Sub New(id As String, viewname As String)
        mstrId = If(id, "")
        mstrViewName = viewname
    End Sub

    <PropertyConfig("View Name", "The name of the view, shown in the window's list of views.")>
    Public Property ViewName As String
        Get
            Return mstrViewName
        End Get
        Set(value As String)
            mstrViewName = value
        End Set
    End Property

    ''' <summary>The id under which windows save the view they show.</summary>
    Public Overridable Property id As String
        Get
            Return mstrId
        End Get
        Set(value As String)
            mstrId = value
        End Set
    End Property

    Public Overridable ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return mstrId
        End Get
    End Property

    ''' <summary>True for a built-in preset, which is saved by name and rebuilt from its class.</summary>
    Public Overridable Function IsDefaultView() As Boolean
        Return False
    End Function

    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return mstrViewName
        End Get
    End Property

    Public MustOverride ReadOnly Property Category As String Implements IConfigurable.Category

    Public Overridable Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    Public Overridable Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' Copies every setting of this view into another view of the same kind; the target keeps its
    ''' own name and id.
    ''' </summary>
    Public Overridable Sub CopyTo(target As ViewConfigBase)
        If target Is Nothing Then Exit Sub
        For Each pi As PropertyInfo In Me.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
            If pi.Name = "ViewName" OrElse pi.Name = "id" Then Continue For
            If Not pi.CanRead OrElse Not pi.CanWrite OrElse pi.GetIndexParameters.Length > 0 Then Continue For
            If pi.GetCustomAttributes(GetType(PropertyConfigAttribute), True).Length = 0 Then Continue For
            Dim tpi As PropertyInfo = target.GetType.GetProperty(pi.Name, BindingFlags.Public Or BindingFlags.Instance)
            If tpi Is Nothing OrElse Not tpi.CanWrite Then Continue For
            tpi.SetValue(target, pi.GetValue(Me, Nothing), Nothing)
        Next
    End Sub

    Public Overridable Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
        If poNode IsNot Nothing Then
            ConfigUtil.RestoreConfigSettings(Me, poNode, False, ConfigContext.Default)
        End If
    End Sub

    Public Overridable Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        If poNode IsNot Nothing Then
            ConfigUtil.SaveConfigSettings(Me, poNode, False, False, ConfigContext.Default, True)
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return mstrViewName
    End Function
End Class
