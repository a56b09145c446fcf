Imports VB = Microsoft.VisualBasic
Imports System.ComponentModel
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports DALLEDEX.T4Grid

Namespace OrderTemplates.Templates

    ''' <summary>
    ''' Combined template that details the submission of one or more orders to a market.
    ''' </summary>
    <Configuration.Configurable("Template")>
    Public MustInherit Class OrderSubmissionTemplateBase
        Inherits OrderTemplateBase
        Implements IEnumerable(Of OrderTemplateLeg), IEquatable(Of OrderSubmissionTemplateBase)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal uniqueid As String)
            MyBase.New(uniqueid)
        End Sub

        'container for sub-order parameters:
        Protected moLegs As Dictionary(Of String, OrderTemplateLeg) = New Dictionary(Of String, OrderTemplateLeg)
        Protected moRefLeg As OrderTemplateLeg = Nothing

        ''' <summary>
        ''' Sets a unique name based on the number of templates with the same type using the speciified template collection.
        ''' </summary>
        ''' <param name="templates"></param>
        ''' <remarks>The system does NOT automatically call this method when changing the template type, it must be
        ''' explicitly called if the name is to be correlated to the new type.</remarks>
        Public Sub SetNameFromCollection(ByVal templates As IEnumerable(Of OrderTemplateBase))
            msName = CheckTemplateName(templates, TemplateTypeDisplay & " (1)")
        End Sub

        Public Sub SetShortNameFromCollection(ByVal templates As IEnumerable(Of OrderTemplateBase))
            Dim strpre As String = TemplateTypeDisplay.ToString

            ' The short name is set only once a name exists, but the group name is always set.
            If Not String.IsNullOrWhiteSpace(msName) Then
                ' Takes at most the first three characters, so "Batch Order" gives "Bat" with "-1"
                ' appended.
                Dim pre As String = strpre.Substring(0, Math.Min(3, strpre.Length)) 'first 3 characters of type name
                msShortName = CheckTemplateShortName(templates, pre & "-1")
            End If

            'also set group name:
            mstrGroupName = strpre
        End Sub

        Public Sub SetGroupName()
            mstrGroupName = TemplateTypeDisplay.ToString
        End Sub

        Public Overrides Function IsValid(ByRef firstreason As String) As Boolean
            Dim blnret As Boolean = False
            Try
                If MyBase.IsValid(firstreason) Then
                    ' Checks run in order and only the first failing reason is returned.
                    Select Case True
                        ' More than 16 legs fails before any other check.
                        Case moLegs.Count > 16
                            firstreason = GetResourceString(Me.GetType(), "Batch orders must contain 16 or fewer legs.")
                        Case moRefLeg Is Nothing OrElse moRefLeg.BuySell = BuySell.NotSpecified OrElse moRefLeg.Volume = 0
                            firstreason = GetResourceString(Me.GetType(), "A template must have a buy or sell quantity at the zero price level.")
                        ' A template with exactly one leg fails even when that leg is a valid
                        ' reference leg.
                        Case Count = 1
                            firstreason = GetResourceString(Me.GetType(), "A template must contain more then one leg.")
                        Case Else
                            blnret = True
                    End Select
                Else
                    blnret = False
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try

            Return blnret
        End Function

        Public Sub Update(ByVal volume As Integer, ByVal buysell As BuySell, ByVal pricelevel As Integer, ByVal timeticksoffset As Integer, ByVal pricetype As PriceType, Optional ByVal timetype As TimeType = Nothing, Optional ByVal stoplimitlevel As Integer = 0, Optional ByVal istrailing As Boolean = False, Optional ByVal maxshow As Integer = 0)
            ' Only Buy or Sell are accepted. Other values return without adding or removing
            ' anything.
            Select Case buysell
                Case BuySell.Buy, BuySell.Sell
                Case Else
                    Exit Sub 'disallowed
            End Select

            ' The key is side, price level and time offset, for example "Buy_0_0". That allows one
            ' leg per combination, and a later Update with the same key replaces the earlier leg.
            Dim strkey As String = String.Format("{0}_{1}_{2}", buysell, pricelevel, timeticksoffset)

            ' A zero volume or an unspecified price type removes the leg under this key instead of
            ' storing it.
            If volume = 0 OrElse pricetype = PriceType.NotSpecified Then
                moLegs.Remove(strkey)
            Else
                Dim orderleg As OrderTemplateLeg = Nothing

                orderleg = New OrderTemplateLeg(volume, buysell, pricelevel, timeticksoffset, pricetype, timetype, stoplimitlevel, istrailing, maxshow)

                moLegs(strkey) = orderleg
                ' The level-0 leg becomes the reference leg. If both a buy and a sell exist at
                ' level 0, the one updated last is the reference.
                If pricelevel = 0 Then
                    moRefLeg = orderleg
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the number of legs in the order.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property Count As Integer
            Get
                Return moLegs.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns an enumerator for all the legs in the order template.
        ''' </summary>
        ''' <returns></returns>
        Public Function GetEnumerator() As IEnumerator(Of OrderTemplateLeg) Implements IEnumerable(Of OrderTemplateLeg).GetEnumerator
            ' Legs come back in dictionary order, not sorted order. Use GetSortedLegs when order
            ' matters.
            Return moLegs.Values.GetEnumerator
        End Function

        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return moLegs.Values.GetEnumerator
        End Function

        ''' <summary>
        ''' Returns the buy/sell orientation of the order template which is based on the QUANTITY LEG with a 0 price level.
        ''' </summary>
        ''' <remarks>A value of Nothing is returned if the template does not contain a 0 price level leg.</remarks>
        ''' <returns></returns>
        Public Overridable ReadOnly Property BuySell As BuySell 'buy/sell is determined by leg 0
            Get
                ' With no reference leg, this is the zero value of BuySell.
                Dim bs As BuySell = Nothing

                If moRefLeg IsNot Nothing Then
                    bs = moRefLeg.BuySell
                End If

                Return bs
            End Get
        End Property

        ''' <summary>
        ''' Returns the reference leg used to calculate all other legs in the template.  This leg will always be the one with a 0 price level.
        ''' </summary>
        ''' <remarks>The leg is available to read only, you cannot modify the returned leg.  Use the Update method to change leg values.</remarks>
        ''' <returns></returns>
        Public ReadOnly Property RefLeg As OrderTemplateLeg
            Get
                Return moRefLeg
            End Get
        End Property

        ''' <summary>
        ''' Returns a dictionary containing a collection of legs that makeup the template.
        ''' </summary>
        ''' <returns></returns>
        Public Overridable ReadOnly Property Legs As Dictionary(Of String, OrderTemplateLeg)
            Get
                Return moLegs
            End Get
        End Property

        Public Overrides Function FilterProperty(propertyname As String) As Boolean
            Dim blnshow As Boolean

            Select Case propertyname
                ' These naming and display properties return False here, and every other property
                ' returns True.
                Case "Name", "ShortName", "Show", "GroupName", "QuantityRatio", "TemplateTypeDisplay"
                    blnshow = False
                Case Else
                    blnshow = True
            End Select

            Return blnshow
        End Function

        Public Overrides Function IsEnabled(propertyname As String) As Boolean
            Dim blnenabled As Boolean

            Select Case propertyname
                ' TemplateTypeDisplay is read-only, so it is reported as not enabled.
                Case "TemplateTypeDisplay"
                    blnenabled = False
                Case Else
                    blnenabled = True
            End Select

            Return blnenabled
        End Function
#Region "Public Properties"
        Protected mstrGroupName As String = "All"

        <Configuration.PropertyConfig("Group Name", "All templates sharing the same group will appear in the same drop down tab.", CustomGroup:="Name")>
        <System.ComponentModel.DefaultValue("All")>
        Public Property GroupName As String
            Set(value As String)
                ' Blank values are ignored, so the group name is never empty through this setter.
                If Not String.IsNullOrWhiteSpace(value) Then
                    mstrGroupName = value
                End If
            End Set
            Get
                Return mstrGroupName
            End Get
        End Property

        Protected msName As String = ""
        <Configuration.PropertyConfig("Name", "The name of the template.", CustomEditor:="CommitOnlyTxt", CustomGroup:="Name")>
        Public Overrides Property Name As String
            Set(value As String)
                ' A blank name is ignored and the previous name stays.
                If Not String.IsNullOrWhiteSpace(value) Then
                    msName = value
                End If
            End Set
            Get
                Return msName
            End Get
        End Property

        Protected msConfigID As String = Guid.NewGuid.ToString

        Protected msShortName As String = ""
        <Configuration.PropertyConfig("Short Name", "A shortend name that will be used on the tabs to reduce the amount of space required to display a template tab item.", CustomEditor:="CommitOnlyTxt", CustomGroup:="Name")>
        Public Overrides Property ShortName As String
            Set(value As String)
                ' A blank short name is ignored and the previous one stays.
                If Not String.IsNullOrWhiteSpace(value) Then
                    msShortName = value
                End If
            End Set
            Get
                Return msShortName
            End Get
        End Property
        <Configuration.PropertyConfig("Template Type", "The type of the template.", Restorable:=False, CustomGroup:="Name")>
        Public ReadOnly Property TemplateTypeDisplay As String
            Get
                ' The raw enum name is the fallback if the localized description fails.
                Dim strret As String = TemplateType.ToString

                Try
                    Dim ctx As New Configuration.ConfigContext
                    ctx.Localize = Function(s) GetResourceString(GetType(OrderTemplateType), s)
                    strret = Configuration.ConfigUtil.GetEnumValueDescription(TemplateType, ctx)
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex)
                End Try

                Return strret
            End Get
        End Property

        Protected mblnQuantityRatio As Boolean = False
        <Configuration.PropertyConfig("Quantity Ratio", "Each leg is multiplied by the current volume (quantity) prior to order submission.", CustomGroup:="Details")>
        <System.ComponentModel.DefaultValue(False)>
        Public Property QuantityRatio As Boolean
            Set(value As Boolean)
                mblnQuantityRatio = value
            End Set
            Get
                Return mblnQuantityRatio
            End Get
        End Property

        Protected mblnShow As Boolean = True
        <Configuration.PropertyConfig("Show on Tabstrip", "Whether or not the template should be shown on the tabstrip.", CustomGroup:="Details")>
        <DefaultValue(True)>
        Public Property Show As Boolean
            Set(value As Boolean)
                mblnShow = value
            End Set
            Get
                Return mblnShow
            End Get
        End Property
#End Region
        Public Overrides Function Equals(obj As Object) As Boolean 'equality overload
            Dim blnret As Boolean = False
            Try
                If obj IsNot Nothing Then
                    Dim other As OrderSubmissionTemplateBase = TryCast(obj, OrderSubmissionTemplateBase)
                    If other IsNot Nothing Then
                        ' Equality depends only on UniqueID, and legs and names are not compared.
                        If other Is Me OrElse other.UniqueID.Equals(UniqueID) Then
                            blnret = True
                        End If
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try

            Return blnret
        End Function

        Public Function Equals1(ByVal other As OrderSubmissionTemplateBase) As Boolean Implements IEquatable(Of OrderSubmissionTemplateBase).Equals
            Return Equals(CType(other, Object))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' This must stay consistent with Equals, which uses UniqueID alone.
            Return UniqueID.GetHashCode
        End Function

        ''' <summary>
        ''' Returns whether or not the specified leg supports the specified price type.
        ''' </summary>
        ''' <param name="leg"></param>
        ''' <param name="pricetype"></param>
        ''' <returns></returns>
        Public Overridable Function IsLegPriceTypeSupported(ByVal leg As OrderTemplateLeg, ByVal pricetype As PriceType) As Boolean
            Return True 'default implemenation supports all price types
        End Function

        ''' <summary>
        ''' Returns whether or not the specified leg supports displayed volume (MaxShow).
        ''' </summary>
        ''' <returns></returns>
        Public Overridable Function IsLegMaxShowSupported(ByVal leg As OrderTemplateLeg) As Boolean
            Return True 'default implementation supports displayed volume on all legs
        End Function

        ''' <summary>
        ''' Populates the limit price of the supplied leg using the specified price in the context of the target market.
        ''' </summary>
        ''' <param name="market"></param>
        ''' <param name="priceclicked">The agreed price level (specified by the user).</param>
        ''' <param name="leg"></param>
        ''' <param name="reverse">Whether or not to extract the theo from the agreed price level (false) or calculate the agreed price level (true).</param>
        ''' <remarks>All order price calculations go through this method, templates that require custom
        ''' price calculations override it.</remarks>
        Protected Overridable Function TryUpdateLegPrice(ByVal market As Market, ByVal priceclicked As Price?, ByVal leg As OrderTemplateLeg, ByVal reverse As Boolean, ByRef limitprice As Price?, ByRef stopprice As Price?, ByRef trailingprice As Price?) As Boolean
            Dim blnret As Boolean = False

            Try
                ' Without a clicked price or a leg, this returns False and changes no outputs.
                If priceclicked.HasValue AndAlso leg IsNot Nothing Then
                    ' Forward mode derives the leg price from the clicked price, and reverse mode
                    ' recovers the clicked price from a leg price. With an increment of 0.25,
                    ' level 2 on 100.00 gives 100.50 forward and 99.50 in reverse.
                    Dim reverseint = 1 'whether to reverse the increment calculation

                    If reverse Then
                        reverseint = -1
                    End If

                    ' A leg with no price type, or a type not handled below, returns False.
                    If leg.PriceType <> PriceType.NotSpecified Then
                        Dim limit As Price? = Nothing
                        Dim [stop] As Price? = Nothing
                        Dim trailing As Price? = Nothing

                        'BC-4331 - always retrieve the best leg max offer prices as these are used in to convert trailing STOP to TRAILING LIMIT to ensure below bug doesn't occur
                        Dim depth As MarketDepth = market.GetDepth
                        Dim bestmax As Price? = Nothing
                        Dim bestmin As Price? = Nothing

                        If depth IsNot Nothing Then
                            If Not depth.BestBid.IsEmpty Then 'changed for BC-4013, for scaled there is no 0 leg and hence no highest/lowest price
                                bestmax = depth.BestBid.Price
                            End If

                            If Not depth.BestOffer.IsEmpty Then 'changed for BC-4013, for scaled there is no 0 leg and hence no highest/lowest price
                                bestmin = depth.BestOffer.Price
                            End If
                        End If

                        Select Case leg.PriceType
                            Case PriceType.Limit, PriceType.Iceberg
                                limit = priceclicked.Value.AddIncrements(market, leg.PriceLevel * reverseint)

                                If leg.IsTrailing Then
                                    ' Multiplying the side by -1 flips it only if Buy and Sell are
                                    ' stored as opposite numbers, so reverse mode treats a buy leg
                                    ' as a sell here and below.
                                    If leg.BuySell * reverseint = BuySell.Buy Then
                                        If bestmax IsNot Nothing Then
                                            ' For a buy limit, the trailing amount is how far the
                                            ' limit sits below the best bid. A bid of 100.50 and a
                                            ' limit of 100.00 gives 0.50.
                                            trailing = bestmax - limit
                                        End If
                                    Else
                                        If bestmin IsNot Nothing Then
                                            ' For a sell limit, the trailing amount is how far the
                                            ' limit sits above the best offer.
                                            trailing = limit - bestmin
                                        End If
                                    End If
                                End If

                                blnret = True 'the calculations have succeeded
                            Case PriceType.Stop, PriceType.StopClose
                                [stop] = priceclicked.Value.AddIncrements(market, leg.PriceLevel * reverseint)

                                If leg.IsTrailing Then
                                    If leg.BuySell * reverseint = BuySell.Buy Then
                                        'BC-4331
                                        If bestmin IsNot Nothing Then
                                            ' For a buy stop, the trailing amount is measured
                                            ' against the best offer, the opposite side from a buy
                                            ' limit.
                                            trailing = [stop] - bestmin
                                        End If
                                    Else
                                        'BC-4331
                                        If bestmax IsNot Nothing Then
                                            ' For a sell stop, the trailing amount is measured
                                            ' against the best bid.
                                            trailing = bestmax - [stop]
                                        End If
                                    End If
                                End If

                                blnret = True 'the calculations have succeeded
                            Case PriceType.StopLimit
                                [stop] = priceclicked.Value.AddIncrements(market, leg.PriceLevel * reverseint)
                                ' The stop-limit offset is measured from the stop, in a direction
                                ' set by both the side and reverse. A buy stop of 100.00 with
                                ' StopLimitLevel 2 and increment 0.25 gives a limit of 100.50, and
                                ' a sell gives 99.50.
                                limit = [stop].Value.AddIncrements(market, leg.StopLimitLevel * reverseint * leg.BuySell)

                                If leg.IsTrailing Then
                                    If leg.BuySell * reverseint = BuySell.Buy Then
                                        'BC-4331
                                        If bestmin IsNot Nothing Then
                                            trailing = [stop] - bestmin
                                        End If
                                    Else
                                        'BC-4331
                                        If bestmax IsNot Nothing Then
                                            trailing = bestmax - [stop]
                                        End If
                                    End If
                                End If

                                blnret = True 'the calculations have succeeded
                            Case PriceType.Market
                                blnret = True 'the calculations have succeeded, no prices to set
                        End Select

                        ' The ByRef outputs are written only when a value was computed, so a
                        ' Market leg or an empty book side leaves the caller's values as they
                        ' were. All assignments come after the calculations, so an exception also
                        ' leaves them untouched.
                        If limit IsNot Nothing Then
                            limitprice = limit
                        End If

                        If [stop] IsNot Nothing Then
                            stopprice = [stop]
                        End If

                        If trailing IsNot Nothing Then
                            trailingprice = trailing
                        End If
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try

            Return blnret
        End Function

        ''' <summary>
        ''' Returns a list of legs ordered by time offset and price level.
        ''' </summary>
        ''' <returns></returns>
        Protected Overridable Function GetSortedLegs() As List(Of OrderTemplateLeg)
            Dim legs As New List(Of OrderTemplateLeg)

            Try
                legs.AddRange(moLegs.Values)
                ' The order is time offset, then absolute price level, then signed price level.
                ' Levels 5, 3, 0 and -3 at one offset sort as 0, -3, 3, 5.
                legs.Sort(Function(x, y)
                              Dim intret As Integer = 0
                              Try
                                  If x IsNot Nothing AndAlso y IsNot Nothing Then
                                      intret = x.TimeSecondsOffset.CompareTo(y.TimeSecondsOffset) 'sort by time first to ensure quantity leg is always sent before bracketing orders (important in resolving differences in quantities with exchanges upon rejects - bracketing order may be completed fully and hence remaining quantity maybe larger then desired - BC-1799)
                                      If intret = 0 Then
                                          intret = Math.Abs(x.PriceLevel).CompareTo(Math.Abs(y.PriceLevel)) 'when times are equal, sort by absolute price level ascending (0 leg first then a bracketing leg, this is quantity and retreat legs - BC-1856)
                                          If intret = 0 Then
                                              intret = x.PriceLevel.CompareTo(y.PriceLevel) 'when times are equal and price levels are bracketed, sort by price level ascending (negative lower bracket leg first then positive higher bracket leg)
                                          End If
                                      End If
                                  ElseIf x IsNot Nothing Then
                                      ' A non-null leg compares greater than a null one, so null
                                      ' entries sort first.
                                      intret = 1
                                  ElseIf y IsNot Nothing Then
                                      intret = -1
                                  Else
                                      intret = 0
                                  End If
                              Catch ex As Exception
                                  ' If a comparison throws, the pair is treated as equal.
                                  TraceException(TraceLevel.Error, ex)
                              End Try

                              Return intret
                          End Function)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try

            Return legs
        End Function

        Public Shared Function TryCreateOrderTemplate(ByVal ordertemplatetype As OrderTemplateType, ByVal uniqueid As String, ByRef ordertemplate As OrderSubmissionTemplateBase) As Boolean
            Dim blnret As Boolean = False
            Try
                Select Case ordertemplatetype
                    Case OrderTemplateType.AutoOCOmOrder
                        ordertemplate = New AutoOCOmOrderTemplate(uniqueid)
                    Case OrderTemplateType.Spark2Order
                        ordertemplate = New Spark2OrderTemplate(uniqueid)
                    Case OrderTemplateType.BatchOrder
                        ordertemplate = New BatchOrderTemplate(uniqueid)
                    Case OrderTemplateType.SlicerOrder
                        ordertemplate = New SlicerOrderTemplate(uniqueid)
                End Select

                ' Types not listed above leave ordertemplate as passed in, so this reports True
                ' for any non-Nothing object given by the caller.
                If ordertemplate IsNot Nothing Then
                    blnret = True
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
            Return blnret
        End Function

        Public Overridable Sub CopyTo(ByRef template As OrderSubmissionTemplateBase)
            'create a new base template to move contents of the source template to the clone:
            Dim copy As OrderSubmissionTemplateBase = Nothing

            Try
                ' The copy keeps this UniqueID, so it compares Equal to the source and has the
                ' same hash code.
                If TryCreateOrderTemplate(TemplateType, UniqueID, copy) Then

                    ' The setters ignore blank values, so a blank source name leaves the copy's
                    ' own default.
                    copy.Name = Name
                    copy.QuantityRatio = QuantityRatio
                    copy.ShortName = ShortName
                    copy.Show = Show
                    copy.GroupName = GroupName

                    'copy each leg to the clone:
                    For Each leg As OrderTemplateLeg In Me
                        ' Re-adding through Update gives the copy its own leg objects and its own
                        ' reference leg. The time offset goes into the timeticksoffset parameter.
                        copy.Update(leg.Volume, leg.BuySell, leg.PriceLevel, leg.TimeSecondsOffset, leg.PriceType, leg.TimeType, leg.StopLimitLevel, leg.IsTrailing, leg.MaxShow)
                    Next

                    ' If creation fails, template keeps whatever it referred to before.
                    template = copy 'template has now become a clone of this template instance
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        Public Function IsValidForMarket(ByVal market As Market, ByRef validationmessage As String) As Boolean
            ' With a market, an empty template is valid. A null market is invalid.
            Dim blnret As Boolean = True 'assume valid

            Try
                If market IsNot Nothing Then
                    For Each leg In Me
                        ' This stops at the first invalid leg, so validationmessage describes that
                        ' leg only.
                        If Not leg.IsValidForMarket(market, validationmessage) Then
                            blnret = False
                            Exit For
                        End If
                    Next
                Else
                    blnret = False
                End If
            Catch ex As Exception
                ' An exception is logged and the current result, possibly True, is returned.
                TraceException(TraceLevel.Error, ex)
            End Try

            Return blnret
        End Function
    End Class

End Namespace
