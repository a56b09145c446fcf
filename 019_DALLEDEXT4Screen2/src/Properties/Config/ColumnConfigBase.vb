' Carries an account and an order together in read-only fields that are set once, in the
' constructor.
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration

Namespace Properties.Config

<ConfigurableAttribute("Column Config", "User configurable settings.")> _
Public Class ColumnConfigBase
    Implements IConfigurable

    ''' <summary>
    ''' A new Guid is made for each instance, so ObjectId differs between config objects and changes
    ''' each time one is built.
    ''' </summary>
    Private mConfigId As Guid = Guid.NewGuid()


    Private moLayoutColumns As PerfGridLayout.PerfGridColumnList

    Public Sub SetLayoutColumns(ByVal columns As PerfGridLayout.PerfGridColumnList)
        moLayoutColumns = columns
    End Sub

#Region "IConfigurable"
    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Columns"
        End Get
    End Property

    Public Overridable Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        ' Until SetLayoutColumns has supplied a list, every property is hidden.
        If moLayoutColumns Is Nothing Then
            Return True
        End If

        Dim objPropInfo As System.Reflection.PropertyInfo
        Dim objAttributes() As Object
        Dim objAttrib As PropertyAliasAttribute
        Dim objObject As Object
        Dim strName As String

        objPropInfo = Me.GetType.GetProperty(propertyname)
        objAttributes = objPropInfo.GetCustomAttributes(GetType(PropertyAliasAttribute), True)

        'In case alias not specified, use property name
        strName = objPropInfo.Name

        ' Exit For stops after the first attribute, so at most one alias is used, and with none
        ' strName keeps the property name. Example: a property tagged with alias X is shown only
        ' when the layout contains X, whatever the property is called.
        For Each objObject In objAttributes
            objAttrib = TryCast(objObject, PropertyAliasAttribute)
            If Not objAttrib Is Nothing Then
                strName = objAttrib.Value
            End If
            Exit For
        Next

        'Return False if we want to show the column
        If moLayoutColumns.Contains(strName) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Overridable Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return mConfigId.ToString
        End Get
    End Property

    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Columns"
        End Get
    End Property
#End Region

End Class

End Namespace
