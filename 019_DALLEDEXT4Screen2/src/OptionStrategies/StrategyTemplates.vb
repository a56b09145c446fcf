' Holds one shared registry of option strategy templates, built once when the shared constructor
' creates Instance, and answers which template fits a set of legs. Templates sit in two
' dictionaries keyed by name, one for the T4 kind and one for the CME kind. Each dictionary holds
' the plain templates followed by covered wrappers around fresh copies of them. Callers pick a
' dictionary with TemplateType, then either look a template up by name or ask each template's
' IsApplicable whether a list of loaded legs fits it. A single CustomTemplate, kept out of both
' dictionaries, is the fallback when nothing matches; for CME legs that are not all options, a
' covered wrapper around that same instance is used instead. The name and leg lookups trace
' exceptions rather than rethrowing them.
Option Explicit On

Imports T4.Utils
Imports T4API.Interfaces
Imports T4.Api
Imports DALLEDEX.T4Screen2.OptionStrategies.Templates

Namespace OptionStrategies
Friend Class StrategyTemplates
    Implements IDisposable

    ''' <summary>
    ''' Set once by the shared constructor, so every caller reaches the same dictionaries and the
    ''' same fallback template through this field.
    ''' </summary>
    Public Shared ReadOnly Instance As StrategyTemplates

    ''' <summary>
    ''' Runs before any shared member is first used, so Instance is already built when HasInstance
    ''' or Instance is first read.
    ''' </summary>
    Shared Sub New()
        Instance = New StrategyTemplates
    End Sub

    Public Shared ReadOnly Property HasInstance() As Boolean
        Get
            Return Not Instance Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Selects the dictionary a lookup searches: T4 uses moTemplates and CME uses moCMETemplates.
    ''' </summary>
    Public Enum TemplateType
        T4
        CME
    End Enum

    ''' <summary>
    ''' Private, so only the shared constructor can build the registry; the field initializers for
    ''' moCustomTemplate and moCoveredCustomTemplate have already run when CreateTemplates is
    ''' called.
    ''' </summary>
    Private Sub New()
        CreateTemplates()
    End Sub

    'IsDisposed Flag.
    Private mbIsDisposed As Boolean = False

    ''' <summary>
    ''' Only marks the flag; the templates and dictionaries stay in place and the lookups do not
    ''' consult it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If (Not mbIsDisposed) Then
            mbIsDisposed = True
        End If
    End Sub

    ''' <summary>
    ''' Keyed by each template's name property, so two templates returning the same name cannot both
    ''' be registered; filled only by CreateTemplates.
    ''' </summary>
    Private moTemplates As Dictionary(Of String, StrategyTemplateBase)
    Private moCMETemplates As Dictionary(Of String, StrategyTemplateBase)
    ''' <summary>
    ''' Fallback returned as DefaultTemplate; CreateTemplates never adds it to either dictionary.
    ''' </summary>
    Private moCustomTemplate As CustomTemplate = New CustomTemplate()
    ''' <summary>
    ''' Wraps the very moCustomTemplate instance, which is why it is declared after it: field
    ''' initializers run in textual order, so moCustomTemplate is already assigned here.
    ''' </summary>
    Private moCoveredCustomTemplate As CME.CoveredStrategyTemplate = New CME.CoveredStrategyTemplate(moCustomTemplate)

    Public ReadOnly Property DefaultTemplate As StrategyTemplateBase
        Get
            Return moCustomTemplate
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list on every read, with one item per T4 template in dictionary enumeration
    ''' order, each carrying the name twice and the template object, then appends the default
    ''' template, which moTemplates never contains.
    ''' </summary>
    Public ReadOnly Property T4TemplateCheckList As T4Grid.UserEdit.Editors.CheckListEditPopupForm.CheckList
        Get
            Dim loCheckList As New T4Grid.UserEdit.Editors.CheckListEditPopupForm.CheckList
            For Each loTemplate In moTemplates.Values
                loCheckList.Add(New T4Grid.UserEdit.Editors.CheckListEditPopupForm.CheckListItem(loTemplate.name, loTemplate.name, "", True, loTemplate))
            Next

            'make sure the default template id in there.
            loCheckList.Add(New T4Grid.UserEdit.Editors.CheckListEditPopupForm.CheckListItem(DefaultTemplate.name, DefaultTemplate.name, "", True, DefaultTemplate))

            Return loCheckList
        End Get
    End Property

    ''' <summary>
    ''' Same construction as T4TemplateCheckList but over the CME dictionary, again ending with the
    ''' shared default template.
    ''' </summary>
    Public ReadOnly Property CMETemplateCheckList As T4Grid.UserEdit.Editors.CheckListEditPopupForm.CheckList
        Get
            Dim loCheckList As New T4Grid.UserEdit.Editors.CheckListEditPopupForm.CheckList
            For Each loTemplate In moCMETemplates.Values
                loCheckList.Add(New T4Grid.UserEdit.Editors.CheckListEditPopupForm.CheckListItem(loTemplate.name, loTemplate.name, "", True, loTemplate))
            Next

            'make sure the default template id in there.
            loCheckList.Add(New T4Grid.UserEdit.Editors.CheckListEditPopupForm.CheckListItem(DefaultTemplate.name, DefaultTemplate.name, "", True, DefaultTemplate))

            Return loCheckList
        End Get
    End Property

    ''' <summary>
    ''' Returns the dictionary's verdict for the chosen kind; a Nothing name makes TryGetValue
    ''' throw, which is traced and leaves the function returning False, as does a type matching
    ''' neither case.
    ''' </summary>
    Public Function TryGetTemplate(ByVal name As String, ByVal type As TemplateType, ByRef template As StrategyTemplateBase) As Boolean
        Try
            Select Case type
                Case TemplateType.T4
                    Return moTemplates.TryGetValue(name, template)
                Case TemplateType.CME
                    Return moCMETemplates.TryGetValue(name, template)
            End Select
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Function

    ''' <summary>
    ''' Never returns Nothing: a miss for the chosen kind, a type matching neither case, or a traced
    ''' exception all yield moCustomTemplate.
    ''' </summary>
    Public Function GetTemplate(ByVal name As String, ByVal type As TemplateType) As StrategyTemplateBase
        Dim loTemplate As StrategyTemplateBase = moCustomTemplate
        Try
            Select Case type
                Case TemplateType.T4
                    ' TryGetValue sets loTemplate to Nothing on a miss, so the fallback has to be
                    ' assigned again.
                    If Not moTemplates.TryGetValue(name, loTemplate) Then
                        loTemplate = moCustomTemplate
                    End If
                Case TemplateType.CME
                    If Not moCMETemplates.TryGetValue(name, loTemplate) Then
                        loTemplate = moCustomTemplate
                    End If
            End Select

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return loTemplate
    End Function

    ''' <summary>
    ''' Picks the best fit for concrete legs, with sides checked because checkbuysell is True.
    ''' Example: loaded option legs that only one template accepts return that template. A CME set
    ''' that is not all option legs and matches no CME template returns moCoveredCustomTemplate,
    ''' while the same set under T4 returns the custom template.
    ''' </summary>
    Public Function GetTemplate(ByVal legs As List(Of IStrategyLeg), ByVal type As TemplateType) As StrategyTemplateBase
        Dim loTemplate As StrategyTemplateBase = DefaultTemplate
        Try
            ' Unloaded or empty legs give an empty list, so they drop to the fallback below; when
            ' several templates fit, the first in dictionary enumeration wins.
            Dim loTemplates = Instance.GetApplicableTemplates(legs, type, True)
            If loTemplates.Count > 0 Then
                loTemplate = loTemplates(0)
            Else
                'we don't support standalone covered options in CME so we try to fit them in the covered strategy template
                If type = TemplateType.CME AndAlso Not DefaultTemplate.AllOptionLegs(legs) Then
                    loTemplate = moCoveredCustomTemplate
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return loTemplate
    End Function

    ''' <summary>
    ''' Structural match only: it passes False for checkbuysell, so, as BoxTemplate shows, leg sides
    ''' are not compared.
    ''' </summary>
    Public Function GetApplicableTemplates(legs As List(Of IStrategyLeg), type As TemplateType) As List(Of StrategyTemplateBase)
        Return GetApplicableTemplates(legs, type, False)
    End Function

    ''' <summary>
    ''' True only when legs is non-empty and every leg reports IsLoaded; Nothing or an empty list
    ''' gives False, so IsApplicable is never handed a Nothing or empty list from this class.
    ''' </summary>
    Private Function CheckLegsLoaded(legs As List(Of IStrategyLeg)) As Boolean
        Dim llRet As Boolean = False
        Try
            If Not legs Is Nothing AndAlso legs.Count > 0 Then
                llRet = True
                For Each leg As IStrategyLeg In legs
                    If Not leg.IsLoaded Then
                        llRet = False
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return llRet

    End Function

    ''' <summary>
    ''' Scans every template of the chosen kind and keeps, in dictionary enumeration order, those
    ''' whose IsApplicable accepts the legs.
    ''' </summary>
    Private Function GetApplicableTemplates(legs As List(Of IStrategyLeg), type As TemplateType, ByVal checkbuysell As Boolean) As List(Of StrategyTemplateBase)
        Dim loApplicableTemplates As New List(Of StrategyTemplateBase)
        Try
            ' Starts as an empty dictionary, so a type matching neither case produces an empty
            ' result instead of Nothing.
            Dim loTemplates As Dictionary(Of String, StrategyTemplateBase) = New Dictionary(Of String, StrategyTemplateBase)()
            Select Case type
                Case TemplateType.T4
                    loTemplates = moTemplates
                Case TemplateType.CME
                    loTemplates = moCMETemplates
            End Select

            If CheckLegsLoaded(legs) Then
                If loTemplates IsNot Nothing Then
                    ' An exception from one template's IsApplicable ends the scan; the templates
                    ' gathered before it are still returned.
                    For Each template As StrategyTemplateBase In loTemplates.Values
                        If template.IsApplicable(legs, checkbuysell) Then
                            loApplicableTemplates.Add(template)
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return loApplicableTemplates
    End Function

    ''' <summary>
    ''' Registers each template under its name property; a duplicate name makes Add throw, the
    ''' exception is traced, and every template after that point stays unregistered.
    ''' </summary>
    Private Sub CreateTemplates()
        Try
            ' Both dictionaries exist before any Add, so they are never Nothing even if
            ' registration stops early.
            moTemplates = New Dictionary(Of String, StrategyTemplateBase)
            moCMETemplates = New Dictionary(Of String, StrategyTemplateBase)
            Dim templateBase As StrategyTemplateBase

            'individual templates
            templateBase = New OutrightTemplate
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New SpreadTemplate
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New StupidTemplate
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New StrangleTemplate
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New StraddleTemplate
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New RiskReversalTemplate
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New FlyTemplate
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New TreeTemplate
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New ThreeWayTemplate
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CondorTemplate
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New IronCondorTemplate
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New IronFlyTemplate
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New BoxTemplate
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New StraddleSwapTemplate
            moTemplates.Add(templateBase.name, templateBase)

            'covered strategies
            templateBase = New CoveredStrategyTemplate(New OutrightTemplate)
            ' Each covered template wraps its own new instance of the base template, not the one
            ' registered above.
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CoveredStrategyTemplate(New SpreadTemplate)
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CoveredStrategyTemplate(New StupidTemplate)
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CoveredStrategyTemplate(New StrangleTemplate)
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CoveredStrategyTemplate(New StraddleTemplate)
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CoveredStrategyTemplate(New RiskReversalTemplate)
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CoveredStrategyTemplate(New FlyTemplate)
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CoveredStrategyTemplate(New TreeTemplate)
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CoveredStrategyTemplate(New ThreeWayTemplate)
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CoveredStrategyTemplate(New CondorTemplate)
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CoveredStrategyTemplate(New IronCondorTemplate)
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CoveredStrategyTemplate(New IronFlyTemplate)
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CoveredStrategyTemplate(New BoxTemplate)
            moTemplates.Add(templateBase.name, templateBase)

            templateBase = New CoveredStrategyTemplate(New StraddleSwapTemplate)
            moTemplates.Add(templateBase.name, templateBase)

            'The CME templates
            templateBase = New CME.BoxTemplate
            ' CME templates go only into moCMETemplates and are reached only with
            ' TemplateType.CME.
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.ButterflyTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CalendarDiagonalTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CalendarHorizontalTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CondorTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.StraddleTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.StrangleTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.VerticalTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.DoubleTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.HorizontalStraddleTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.IronCondorTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.Ratio1x2Template
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.Ratio1x3Template
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.Ratio2x3Template
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.StripTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.RiskReversalTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.StraddleStripsTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.XmasTreeTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.ThreeWayTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.IronButterflyTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.JellyRollTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.GutsTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.ThreeWayStraddlevsCallTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.ThreeWayStraddlevsPutTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredOptionTemplate
            moCMETemplates.Add(templateBase.name, templateBase)

            'covered strategies - CME
            templateBase = New CME.CoveredStrategyTemplate(New CME.VerticalTemplate)
            ' Like the T4 wrappers, each covered CME template gets a new inner template; its name
            ' must differ from the plain CME names for Add to succeed.
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.DoubleTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.StrangleTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.StraddleTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.RiskReversalTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.ButterflyTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.XmasTreeTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.ThreeWayTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.CondorTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.IronCondorTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.IronButterflyTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.BoxTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.HorizontalStraddleTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.Ratio1x2Template)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.Ratio1x3Template)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.Ratio2x3Template)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.StripTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.StraddleStripsTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.JellyRollTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.GutsTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.ThreeWayStraddlevsCallTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.ThreeWayStraddlevsPutTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.CalendarDiagonalTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

            templateBase = New CME.CoveredStrategyTemplate(New CME.CalendarHorizontalTemplate)
            moCMETemplates.Add(templateBase.name, templateBase)

        Catch ex As Exception
            ' Traced rather than rethrown, so the shared constructor still completes and Instance
            ' holds whatever was registered.
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub
End Class
End Namespace
