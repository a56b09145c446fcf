' Saves and restores order templates as XML under an OrderTemplates element, holding them in a
' single shared manager instance. LoadSettings and SaveSettings walk two lists: system templates
' (reverse and flatten position) and user order submission templates. Each template's settings go
' through ConfigUtil with the manager's ConfigContext, and order templates also write one Leg
' child per leg. The config context must have its editors, encoders and formatter registered
' before any save or restore, which the private constructor does. Update events from the template
' list are raised again from the manager.
Imports System.Xml
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.Configuration.GridEditors
Imports DALLEDEX.T4Grid.UserEdit
Imports DALLEDEX.T4Grid.UserEdit.Editors

Namespace OrderTemplates
Public NotInheritable Class OrderTemplateManager
    Implements IDisposable


    ''' <summary>
    ''' Eagerly created singleton. The constructor is private, so this is the only instance, and it
    ''' is built during type initialization.
    ''' </summary>
    Public Shared ReadOnly Instance As New OrderTemplateManager
    ''' <summary>
    ''' Verifies whether or not this singleton has an instance
    ''' </summary>
    ''' <value>True if an instance, false if not</value>
    Public Shared ReadOnly Property HasInstance As Boolean
        Get
            ' Instance is a read-only field set at type initialization, so this branch is the one
            ' normally taken.
            If Instance IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' These system templates are built with the list itself; loading only restores settings into
    ''' the ReversePositionTemplate and FlattenPositionTemplate instances it already holds.
    ''' </summary>
    Private moSystemTemplates As New SystemTemplateList
    ''' <summary>
    ''' The same context is passed to every ConfigUtil save and restore call below, so the
    ''' registrations made in the constructor apply to all template serialization.
    ''' </summary>
    Private moConfigContext As New ConfigContext
    Private mbIsDisposed As Boolean = False


    'raised whenever there is an adjustment
    Public Event OrderTemplateUpdate(sender As Object, e As EventArgs.OrderTemplateEventArgs)

    ''' <summary>
    ''' WithEvents lets moTemplates_OrderTemplateUpdate relay this list's update events to the
    ''' manager's subscribers.
    ''' </summary>
    Private WithEvents moTemplates As New OrderTemplateList

    Private Sub New()
        ' Editors are registered under string keys and created by factory functions, so each
        ' request gets a fresh editor instance.
        moConfigContext.RegisterEditor("CommitOnlyTxt", Function() New CommitOnlyEditorContainer(New TextEditor, True))
        moConfigContext.RegisterEditor("TimeOfDayEditor", Function() New TimeOfDayEditor())
        moConfigContext.RegisterEditor("TimeSpanEditor", Function() New TimeSpanEditor())

        ' Each pair converts a value to its XML string through Encode and back through the type's
        ' string constructor. Without these, TimeOfDay and TimeSpanValue settings could not
        ' round-trip through ConfigUtil.
        moConfigContext.RegisterXMLEncoder(Of TimeOfDay)(Function(obj) obj.Encode, Function(value) New TimeOfDay(value))
        moConfigContext.RegisterXMLEncoder(Of TimeSpanValue)(Function(obj) obj.Encode, Function(value) New TimeSpanValue(value))
        ' An empty TimeOfDay is shown as "(current time)" instead of its ToString text.
        moConfigContext.RegisterTypeFormatter(GetType(TimeOfDay), Function(value)
                                                                      Dim tod = DirectCast(value, TimeOfDay)
                                                                      If tod.IsEmpty Then
                                                                          Return "(current time)"
                                                                      Else
                                                                          Return tod.ToString()
                                                                      End If
                                                                  End Function)

    End Sub


    ''' <summary>
    ''' Clear the tree for a reset
    ''' </summary>
    Public Sub Clear()
        ' Both lists are cleared, but the system template list keeps its own reversal and flatten
        ' instances as far as this code relies on them; later loads restore into whatever those
        ' properties return.
        Try
            moTemplates.Clear()
            moSystemTemplates.Clear()

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public ReadOnly Property ConfigContext As ConfigContext
        Get
            Return moConfigContext
        End Get
    End Property


    Public ReadOnly Property SystemTemplates As SystemTemplateList
        Get
            Return moSystemTemplates
        End Get
    End Property

    Public ReadOnly Property Templates As OrderTemplateList
        Get
            Return moTemplates
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not mbIsDisposed Then
                mbIsDisposed = True
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Load settings from a node. 
    ''' </summary>
    Public Sub LoadSettings(host As Host, Optional ByVal poNode As XmlNode = Nothing)
        Try
            ' Nothing is loaded unless both host and node are given.
            If host IsNot Nothing AndAlso poNode IsNot Nothing Then

                ' The descendant-or-self path finds OrderTemplates elements at the given node or
                ' anywhere below it, then takes their SystemTemplate children. A caller can
                ' therefore pass either the OrderTemplates element or any ancestor of it.
                Dim scollection As XmlNodeList = poNode.SelectNodes("descendant-or-self::OrderTemplates/SystemTemplate")
                If scollection IsNot Nothing AndAlso scollection.Count > 0 Then
                    For Each scontractnode As XmlNode In scollection
                        Dim stemplate As APIPlus.OrderTemplates.Templates.OrderTemplateBase = Nothing
                        ' System templates are not added to a list; their settings are restored in
                        ' place into the existing instances.
                        TryUpdateSystemTemplateFromNode(scontractnode)
                    Next
                End If

                ' Order templates are loaded after system templates. Each node that parses into a
                ' template is passed to AddUpdate, and nodes that fail are skipped without
                ' stopping the loop.
                Dim collection As XmlNodeList = poNode.SelectNodes("descendant-or-self::OrderTemplates/OrderTemplate")
                If collection IsNot Nothing AndAlso collection.Count > 0 Then
                    For Each sourcenode As XmlNode In collection
                        Dim template As APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase = Nothing
                        If TryUpdateTemplateFromNode(sourcenode, template) Then
                            moTemplates.AddUpdate(template)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Save settings to a node
    ''' </summary>
    ''' <param name="poNode"></param>
    Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False)
        Try
            If poNode IsNot Nothing Then
                'Delete any prior nodes
                Dim collection As XmlNodeList = poNode.SelectNodes("OrderTemplates")
                ' The relative path only matches direct OrderTemplates children of poNode, while
                ' loading searches all descendants.
                For Each xnode As XmlNode In collection
                    poNode.RemoveChild(xnode)
                Next

                ' A new OrderTemplates element is built first and appended at the end, so a
                ' failure partway leaves poNode without the old section.
                Dim oparentnode As XmlNode = poNode.OwnerDocument.CreateElement("OrderTemplates")

                For Each stemplate As APIPlus.OrderTemplates.Templates.OrderTemplateBase In moSystemTemplates
                    Dim onode As XmlNode = poNode.OwnerDocument.CreateElement("SystemTemplate")
                    ' System templates are written before order templates, matching the order
                    ' LoadSettings reads them in.
                    If TryGetNodeFromSystemTemplate(stemplate, onode) Then
                        oparentnode.AppendChild(onode)
                    End If
                Next


                For Each template As APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase In moTemplates
                    Dim onode As XmlNode = poNode.OwnerDocument.CreateElement("OrderTemplate")
                    If TryGetNodeFromTemplate(template, onode) Then
                        oparentnode.AppendChild(onode)
                    End If

                Next

                ' The section is appended only when Util reports it as non-empty, so saving with
                ' no templates leaves no OrderTemplates element behind.
                If Not Util.IsEmptyXMLElement(oparentnode) Then poNode.AppendChild(oparentnode)
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub moTemplates_OrderTemplateUpdate(sender As Object, e As EventArgs.OrderTemplateEventArgs) Handles moTemplates.OrderTemplateUpdate
        ' The original sender is passed on, so handlers receive the template list or template as
        ' sender, not the manager.
        RaiseEvent OrderTemplateUpdate(sender, e)
    End Sub

    ''' <summary>
    ''' Builds a template from a node. It needs a non-blank UniqueID and a template type that parses
    ''' as OrderTemplateType; otherwise it returns False and leaves template unchanged. It still
    ''' returns True when no Leg node parses.
    ''' </summary>
    Public Function TryUpdateTemplateFromNode(nodetemplate As XmlNode, ByRef template As APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase) As Boolean
        Dim blnReturn As Boolean = False
        Try
            If nodetemplate IsNot Nothing Then
                'Template type is read
                Dim uniqueid As String = XMLUtil.GetAttribute(nodetemplate, "UniqueID", "")
                Dim stemplatetype As String = XMLUtil.GetAttribute(nodetemplate, "TemplateType", "")
                If String.IsNullOrWhiteSpace(stemplatetype) Then
                    ' The type can also come from the OrderLink attribute. TryGetNodeFromTemplate
                    ' writes both attributes with the same value, so either one reads back the
                    ' same type.
                    stemplatetype = XMLUtil.GetAttribute(nodetemplate, "OrderLink", "")
                End If
                Dim ptemplatetype As OrderTemplateType = Nothing
                Dim pbuysell As BuySell = Nothing
                ' Enum.TryParse accepts a member name or any integer string, so a numeric
                ' TemplateType also passes this check.
                If Not String.IsNullOrWhiteSpace(uniqueid) AndAlso [Enum].TryParse(Of OrderTemplateType)(stemplatetype, ptemplatetype) Then
                    Dim pomanager As APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase = Nothing
                    If APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase.TryCreateOrderTemplate(ptemplatetype, uniqueid, pomanager) Then
                        ' The name, short name and group name are set from the collection before
                        ' the saved settings are restored. Any of these stored in the node's
                        ' settings are applied on top of them.
                        pomanager.SetNameFromCollection(moTemplates)
                        pomanager.SetShortNameFromCollection(moTemplates)
                        pomanager.SetGroupName()
                        ConfigUtil.RestoreConfigSettings(pomanager, nodetemplate, False, moConfigContext)

                        ' The descendant-or-self path collects every Leg element under the
                        ' template node. Legs are applied through Update in document order.
                        Dim legnodes As XmlNodeList = nodetemplate.SelectNodes("descendant-or-self::Leg")
                        For Each legnode As XmlNode In legnodes
                            ' Each default here is the value that TryGetNodeFromTemplate leaves
                            ' unwritten. For example, a Leg with only BuySell and Volume="5" reads
                            ' PriceType "-1", TimeType "-1", zero levels and IsTrailing False.
                            Dim sbuysell As String = XMLUtil.GetAttribute(legnode, "BuySell", "0")
                            ' The TimeTicksOffset attribute carries the leg's TimeSecondsOffset
                            ' value and is passed to Update as the seconds offset.
                            Dim strticksoffset As String = XMLUtil.GetAttribute(legnode, "TimeTicksOffset", "0")
                            Dim sistrailing As String = XMLUtil.GetAttribute(legnode, "IsTrailing", "False")
                            Dim spricelevel As String = XMLUtil.GetAttribute(legnode, "PriceLevel", "0")
                            ' "-1" parses because Enum.TryParse accepts undefined numeric values.
                            ' This restores the leg's unset PriceType of -1.
                            Dim spricetype As String = XMLUtil.GetAttribute(legnode, "PriceType", "-1")
                            Dim sstoplimitlevel As String = XMLUtil.GetAttribute(legnode, "StopLimitLevel", "0")
                            Dim stimetype As String = XMLUtil.GetAttribute(legnode, "TimeType", "-1")
                            Dim svolume As String = XMLUtil.GetAttribute(legnode, "Volume", "0")
                            Dim smaxshow As String = XMLUtil.GetAttribute(legnode, "MaxShow", "0")

                            Dim buysell As BuySell = Nothing
                            Dim istrailing As Boolean = False
                            Dim pricelevel As Integer = 0
                            Dim pricetype As PriceType = CType(-1, PriceType)
                            Dim stoplimitlevel As Integer = 0
                            Dim timetype As TimeType = Nothing
                            Dim volume As Integer = 0
                            Dim ticksoffset As Integer = 0
                            Dim maxshow As Integer = 0

                            ' Every field must parse. If any one fails, for example Volume="abc",
                            ' the whole leg is silently skipped, while the other legs and the
                            ' template are still accepted.
                            If [Enum].TryParse(Of BuySell)(sbuysell, buysell) AndAlso
                                Boolean.TryParse(sistrailing, istrailing) AndAlso
                                Integer.TryParse(spricelevel, pricelevel) AndAlso
                                [Enum].TryParse(Of PriceType)(spricetype, pricetype) AndAlso
                                Integer.TryParse(sstoplimitlevel, stoplimitlevel) AndAlso
                                [Enum].TryParse(Of TimeType)(stimetype, timetype) AndAlso
                                Integer.TryParse(svolume, volume) AndAlso
                                Integer.TryParse(strticksoffset, ticksoffset) AndAlso
                                Integer.TryParse(smaxshow, maxshow) Then
                                pomanager.Update(volume, buysell, pricelevel, ticksoffset, pricetype, timetype, stoplimitlevel, istrailing, maxshow)
                            End If
                        Next

                        template = pomanager
                        blnReturn = True
                    End If

                End If

            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return blnReturn
    End Function

    Private Function TryUpdateSystemTemplateFromNode(nodetemplate As XmlNode) As Boolean
        Dim blnReturn As Boolean = False
        Try
            If nodetemplate IsNot Nothing Then
                'Template type is read
                Dim uniqueid As String = XMLUtil.GetAttribute(nodetemplate, "UniqueID", "")
                Dim stemplatetype As String = XMLUtil.GetAttribute(nodetemplate, "TemplateType", "")
                Dim ptemplatetype As OrderTemplateType = Nothing
                Dim pbuysell As BuySell = Nothing
                If Not String.IsNullOrWhiteSpace(uniqueid) AndAlso [Enum].TryParse(Of OrderTemplateType)(stemplatetype, ptemplatetype) Then
                    Dim ptemplate As APIPlus.OrderTemplates.Templates.OrderTemplateBase = Nothing
                    ' Only ReversePosition and FlattenPosition map to a system template. Any other
                    ' parsed type leaves ptemplate Nothing, and the node is ignored.
                    Select Case ptemplatetype
                        Case OrderTemplateType.ReversePosition
                            ptemplate = moSystemTemplates.ReversePositionTemplate
                        Case OrderTemplateType.FlattenPosition
                            ptemplate = moSystemTemplates.FlattenPositionTemplate
                    End Select
                    If ptemplate IsNot Nothing Then
                        ' Settings are restored into the shared instance held by
                        ' moSystemTemplates, so a second matching node overwrites the first one's
                        ' values.
                        ConfigUtil.RestoreConfigSettings(ptemplate, nodetemplate, False, moConfigContext)
                    End If
                End If
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Function

    Public Function TryGetNodeFromTemplate(template As APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase, ByRef node As XmlNode) As Boolean
        Dim blnReturn As Boolean = False
        Try
            ' Both template and node must be non-null. The node is filled in place, and the caller
            ' decides whether to append it.
            If template IsNot Nothing AndAlso node IsNot Nothing Then
                ConfigUtil.SaveConfigSettings(template, node, False, False, moConfigContext, True)
                XMLUtil.SaveAttribute(node, "UniqueID", template.UniqueID)
                ' The same type name is written as OrderLink and TemplateType, so a reader that
                ' checks either attribute gets the same value.
                XMLUtil.SaveAttribute(node, "OrderLink", template.TemplateType.ToString())
                XMLUtil.SaveAttribute(node, "TemplateType", template.TemplateType.ToString())
                'Now add child leg nodes
                For Each leg As OrderTemplateLeg In template
                    Dim xmllegnode As XmlElement = node.OwnerDocument.CreateElement("Leg")
                    ' Each attribute is written only when it differs from the default that
                    ' TryUpdateTemplateFromNode uses when the attribute is missing. For example, a
                    ' leg with Volume 0 gets no Volume attribute and reads back as "0".
                    If Not leg.BuySell.Equals(CType(Nothing, BuySell)) Then XMLUtil.SaveAttribute(xmllegnode, "BuySell", leg.BuySell.ToString())
                    If Not leg.IsTrailing.Equals(False) Then XMLUtil.SaveAttribute(xmllegnode, "IsTrailing", leg.IsTrailing.ToString())
                    If Not leg.PriceLevel.Equals(0) Then XMLUtil.SaveAttribute(xmllegnode, "PriceLevel", leg.PriceLevel.ToString())
                    If Not leg.PriceType.Equals(CType(-1, PriceType)) Then XMLUtil.SaveAttribute(xmllegnode, "PriceType", leg.PriceType.ToString())
                    If Not leg.StopLimitLevel.Equals(0) Then XMLUtil.SaveAttribute(xmllegnode, "StopLimitLevel", leg.StopLimitLevel.ToString())
                    ' TimeType is omitted only at -1, matching the reader's "-1" default. A
                    ' TimeType of 0 is therefore written out explicitly.
                    If Not leg.TimeType.Equals(CType(-1, TimeType)) Then XMLUtil.SaveAttribute(xmllegnode, "TimeType", leg.TimeType.ToString())
                    If Not leg.Volume.Equals(0) Then XMLUtil.SaveAttribute(xmllegnode, "Volume", leg.Volume.ToString())
                    ' TimeSecondsOffset is stored under the attribute name TimeTicksOffset, which
                    ' is the name TryUpdateTemplateFromNode reads.
                    If Not leg.TimeSecondsOffset.Equals(0) Then XMLUtil.SaveAttribute(xmllegnode, "TimeTicksOffset", leg.TimeSecondsOffset.ToString())
                    If Not leg.MaxShow.Equals(0) Then XMLUtil.SaveAttribute(xmllegnode, "MaxShow", leg.MaxShow.ToString())
                    node.AppendChild(xmllegnode)
                Next
                blnReturn = True
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return blnReturn
    End Function

    Private Function TryGetNodeFromSystemTemplate(template As APIPlus.OrderTemplates.Templates.OrderTemplateBase, ByRef node As XmlNode) As Boolean
        Dim blnReturn As Boolean = False
        Try
            If template IsNot Nothing AndAlso node IsNot Nothing Then
                ' System templates save only their settings, UniqueID and TemplateType. No Leg nodes are
                ' written.
                ConfigUtil.SaveConfigSettings(template, node, False, False, moConfigContext, True)
                XMLUtil.SaveAttribute(node, "UniqueID", template.UniqueID)
                ' The type is found by reference identity with the list's two instances. A
                ' template that is neither gets no TemplateType attribute, so on load its enum
                ' parse fails and the node is skipped.
                If template Is moSystemTemplates.ReversePositionTemplate Then
                    XMLUtil.SaveAttribute(node, "TemplateType", OrderTemplateType.ReversePosition.ToString())
                ElseIf template Is moSystemTemplates.FlattenPositionTemplate Then
                    XMLUtil.SaveAttribute(node, "TemplateType", OrderTemplateType.FlattenPosition.ToString())
                End If
                blnReturn = True
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return blnReturn
    End Function

End Class
End Namespace
