' Holds the legs of a multi-leg order template, keyed by side, price level and time offset, and
' derives the template's side, validity, per-leg prices and sending order from them. Callers build
' legs through Update, which also records the leg at price level zero as the reference leg that
' BuySell and IsValid read. TryUpdateLegPrice turns a clicked price into limit, stop and trailing
' prices using the market's best bid and offer, and GetSortedLegs orders the legs for submission.
' TryCreateOrderTemplate and CopyTo rebuild a template of the same concrete type with the same
' UniqueID, and equality and hashing rest on UniqueID alone.
Imports DALLEDEX.T4Grid.Configuration

Namespace OrderTemplates.Templates
  ''' <summary>
  ''' Abstract, so concrete templates come from TryCreateOrderTemplate by OrderTemplateType.
  ''' Enumerating a template yields its legs in dictionary value order, not the order GetSortedLegs
  ''' produces.
  ''' </summary>
  <Configurable("Template")>
  Public MustInherit Class OrderSubmissionTemplateBase
    Inherits OrderTemplateBase
    Implements IEnumerable(Of OrderTemplateLeg)
    Implements IEquatable(Of OrderSubmissionTemplateBase)

    Public Sub New()
    End Sub

    Public Sub New(uniqueid As String)
      MyBase.New(uniqueid)
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Returns the live dictionary, not a copy, so entries added or removed through it skip Update
    ''' and leave moRefLeg unchanged.
    ''' </summary>
    Public Overridable ReadOnly Property Legs As Dictionary(Of String, OrderTemplateLeg)
      Get
        Return moLegs
      End Get
    End Property

    Public ReadOnly Property Count As Integer
      Get
        Return moLegs.Count
      End Get
    End Property

    ''' <summary>
    ''' Enumerates moLegs.Values directly, so changing moLegs while a For Each over the template is
    ''' running makes the enumerator throw.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of OrderTemplateLeg) Implements IEnumerable(Of OrderTemplateLeg).GetEnumerator
      Return moLegs.Values.GetEnumerator
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return moLegs.Values.GetEnumerator
    End Function

    Public Overridable ReadOnly Property BuySell As BuySell
      Get
        ' Stays Undefined until a leg has been written at price level zero through Update.
        Dim lenum As BuySell = BuySell.Undefined
        If moRefLeg IsNot Nothing Then _
          lenum = moRefLeg.BuySell
        Return lenum
      End Get
    End Property

    Public ReadOnly Property RefLeg As OrderTemplateLeg
      Get
        Return moRefLeg
      End Get
    End Property

#Region " Type Properties "
#Region " Name "
    Public Overrides Function FilterProperty(propertyname As String) As Boolean
      ' Returns False for the six name and detail properties listed here and True for any other
      ' property name.
      Select Case propertyname
        Case NameOf([Name]),
        NameOf(ShortName),
        NameOf([Show]),
        NameOf(GroupName),
        NameOf(QuantityRatio),
        NameOf(TemplateTypeDisplay)
          Return False

        Case Else
      End Select

      Return True
    End Function

    Public Overrides Function IsEnabled(propertyname As String) As Boolean
      ' Only TemplateTypeDisplay is reported as disabled, since it is read-only and derived from
      ' TemplateType.
      Select Case propertyname
        Case NameOf(TemplateTypeDisplay)
          Return False
        Case Else
      End Select

      Return True
    End Function

    <PropertyConfigAttribute("Group Name", "All templates sharing the same group will appear in the same drop down tab.", CustomGroup:="Name")>
    <ComponentModel.DefaultValue("All")>
    Public Property GroupName As String
      Get
        Return mstrGroupName
      End Get
      Set(value As String)
        ' Blank or whitespace input is ignored, so the group keeps its previous value (initially
        ' "All") rather than becoming empty.
        If Not String.IsNullOrWhiteSpace(value) Then _
        mstrGroupName = value
      End Set
    End Property

    ''' <summary>
    ''' SetNameFromCollection writes this field directly, so it bypasses the whitespace guard in the
    ''' Name setter.
    ''' </summary>
    Protected Friend msName As String = ""
    <PropertyConfigAttribute("Name", "The name of the template.", CustomEditor:="CommitOnlyTxt", CustomGroup:="Name")>
    Public Overrides Property Name As String
      Get
        Return msName
      End Get
      Set(value As String)
        If Not String.IsNullOrWhiteSpace(value) Then _
          msName = value
      End Set
    End Property

    ''' <summary>
    ''' Each instance gets a new GUID string when it is constructed.
    ''' </summary>
    Protected Friend msConfigID As String = Guid.NewGuid.ToString()

    Protected Friend mstrGroupName As String = "All"

    Protected Friend msShortName As String = ""
    <PropertyConfigAttribute("Short Name", "A shortend name that will be used on the tabs to reduce the amount of space required to display a template tab item.", CustomEditor:="CommitOnlyTxt", CustomGroup:="Name")>
    Public Overrides Property ShortName As String
      Get
        Return msShortName
      End Get
      Set(value As String)
        If Not String.IsNullOrWhiteSpace(value) Then _
          msShortName = value
      End Set
    End Property

    <PropertyConfigAttribute("Template Type", "The type of the template.", Restorable:=False, CustomGroup:="Name")>
    Public ReadOnly Property TemplateTypeDisplay As String
      Get
        ' Starts from the enum's ToString, so the template still gets a readable type name if the
        ' description lookup fails.
        Dim lret As String = TemplateType.ToString
        Try
          'Prefer display name, if any
          lret = ConfigUtil.GetEnumValueDescription(TemplateType, New ConfigContext With {.Localize = Function(s) ResourceManager.GetResourceString(GetType(OrderTemplateType), s)})
        Catch ex As Exception
          ' On failure the enum name from the first step is returned unchanged.
          TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return lret
      End Get
    End Property
#End Region 'Name Properties

    Protected Friend mblnQuantityRatio As Boolean = False
    <PropertyConfigAttribute("Quantity Ratio", "Each leg is multiplied by the current volume (quantity) prior to order submission.", CustomGroup:="Details")>
    <ComponentModel.DefaultValue(False)>
    Public Property QuantityRatio As Boolean
      Get
        Return mblnQuantityRatio
      End Get
      Set(value As Boolean)
        mblnQuantityRatio = value
      End Set
    End Property

    Protected Friend mblnShow As Boolean = True
    <PropertyConfigAttribute("Show on Tabstrip", "Whether or not the template should be shown on the tabstrip.", CustomGroup:="Details")>
    <ComponentModel.DefaultValue(True)>
    Public Property Show As Boolean
      Get
        Return mblnShow
      End Get
      Set(value As Boolean)
        mblnShow = value
      End Set
    End Property
#End Region
#End Region

#Region "Public Methods"

    Public Sub SetNameFromCollection(templates As IEnumerable(Of OrderTemplateBase))
      ' Seeds the name with the type's display text plus " (1)" and lets CheckTemplateName adjust
      ' it against the given collection.
      msName = CheckTemplateName(templates, TemplateTypeDisplay & " (1)")
    End Sub

    Public Sub SetShortNameFromCollection(templates As IEnumerable(Of OrderTemplateBase))
      Dim lstrType As String = TemplateTypeDisplay.ToString()
      ' The short name is only derived once a name exists, so call SetNameFromCollection first;
      ' the group name below is set in either case.
      If Not String.IsNullOrWhiteSpace(msName) Then
        ' Math.Min keeps Substring in range for short display names: "Batch" gives the seed
        ' "Bat-1", while a two-letter display "AB" gives "AB-1".
        Dim lstrPrefix As String = lstrType.Substring(0, Math.Min(3, lstrType.Length))
        msShortName = CheckTemplateShortName(templates, lstrPrefix & "-1")
      End If
      mstrGroupName = lstrType
    End Sub

    Public Sub SetGroupName()
      mstrGroupName = TemplateTypeDisplay.ToString()
    End Sub

#Region " Equals/GetHashCode "
    Public Overrides Function Equals(obj As Object) As Boolean
      Dim lblnRet As Boolean = False
      Try
        If Not obj Is Nothing Then
          ' Any OrderSubmissionTemplateBase subtype qualifies, so templates of different concrete
          ' types are equal when their UniqueID values match.
          Dim lobj As OrderSubmissionTemplateBase = TryCast(obj, OrderSubmissionTemplateBase)
          If Not lobj Is Nothing Then
            ' A CopyTo result keeps the source's UniqueID and therefore compares equal to its
            ' source.
            If lobj Is Me OrElse lobj.UniqueID.Equals(Me.UniqueID) Then
              lblnRet = True
            End If
          End If
        End If
      Catch ex As Exception
        ' An exception, for example from a Nothing UniqueID, is logged and the objects are treated
        ' as not equal.
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
      Return lblnRet
    End Function

    Public Overloads Function Equals1(other As OrderSubmissionTemplateBase) As Boolean Implements IEquatable(Of OrderSubmissionTemplateBase).Equals
      ' Routes through Equals(Object), so typed and untyped comparisons give the same answer.
      Return Equals(other)
    End Function

    Public Overrides Function GetHashCode() As Integer
      ' Hashes only UniqueID, the same field Equals compares, so equal templates get equal hash
      ' codes.
      Return Me.UniqueID.GetHashCode
    End Function
#End Region

    ''' <summary>
    ''' The base accepts every price type for every leg; derived templates override this to restrict
    ''' it.
    ''' </summary>
    Public Overridable Function IsLegPriceTypeSupported(leg As OrderTemplateLeg, pricetype As PriceType) As Boolean
      Return True
    End Function

    Public Overridable Function IsLegMaxShowSupported(leg As OrderTemplateLeg) As Boolean
      Return True
    End Function

#End Region 'Public Methods

#Region " Protected "
    ''' <summary>
    ''' Keys have the form "{BuySell}_{pricelevel}_{timeticksoffset}", so each side, level and
    ''' offset combination holds at most one leg.
    ''' </summary>
    Protected Friend moLegs As New Dictionary(Of String, OrderTemplateLeg)
    ''' <summary>
    ''' Points to the last leg that Update wrote at price level zero.
    ''' </summary>
    Protected Friend moRefLeg As OrderTemplateLeg = Nothing

    Public Overrides Function IsValid(ByRef firstreason As String) As Boolean
      Dim lblnRet As Boolean = False
      Try
        If MyBase.IsValid(firstreason) Then

          ' Select Case True runs the checks in order and stops at the first true one, so only the
          ' first failure is reported; for example, 17 legs reports the leg-count message even
          ' when the reference leg is also missing.
          Select Case True
                        'Validate legs count.
            Case moLegs.Count > 16
              firstreason = ResourceManager.GetResourceString(Me.GetType, "Batch orders must contain 16 or fewer legs.")
                        'Validate leg quantity.
            Case moRefLeg Is Nothing OrElse moRefLeg.BuySell = 0 OrElse moRefLeg.Volume = 0
              firstreason = ResourceManager.GetResourceString(Me.GetType, "A template must have a buy or sell quantity at the zero price level.")

            ' A single valid reference leg is still rejected, because a template needs at least
            ' two legs.
            Case Me.Count = 1
              firstreason = ResourceManager.GetResourceString(Me.GetType, "A template must contain more then one leg.")

            Case Else
              lblnRet = True
          End Select
        Else
          lblnRet = False
        End If
      Catch ex As Exception
        ' An exception is logged and the result is False; firstreason keeps whatever was set
        ' before the failure.
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
      Return lblnRet
    End Function

    Public Overloads Sub Update(volume As Integer, buysell As BuySell, pricelevel As Integer, timeticksoffset As Integer, pricetype As PriceType, Optional timetype As TimeType = Nothing, Optional stoplimitlevel As Integer = 0, Optional istrailing As Boolean = False, Optional maxshow As Integer = 0)
      ' Sides other than Buy and Sell are ignored silently, leaving the legs unchanged.
      If buysell = BuySell.Buy OrElse buysell = BuySell.Sell Then
        ' Price type and the other settings are not part of the key, so a second call with the
        ' same side, level and offset replaces the earlier leg. For example, Buy at level -2 with
        ' offset 0 maps to "Buy_-2_0".
        Dim lstrKey As String = String.Format("{0}_{1}_{2}", buysell, pricelevel, timeticksoffset)
        ' Zero volume or an Unknown price type deletes the leg; removing a key that is absent is a
        ' no-op.
        If volume = 0 OrElse pricetype = PriceType.Unknown Then
          moLegs.Remove(lstrKey)
        Else
          Dim loLeg As OrderTemplateLeg = Nothing
          loLeg = New OrderTemplateLeg(volume, buysell, pricelevel, timeticksoffset, pricetype, timetype, stoplimitlevel, istrailing, maxshow)
          moLegs.Item(lstrKey) = loLeg
          ' Writing at level zero makes this leg the reference leg that BuySell and IsValid use.
          If pricelevel = 0 Then _
          moRefLeg = loLeg
        End If
      End If
    End Sub

    ''' <summary>
    ''' Calculates the leg's limit, stop and trailing prices from the clicked price.
    ''' </summary>
    ''' <param name="market"></param>
    ''' <param name="priceclicked"></param>
    ''' <param name="leg"></param>
    ''' <param name="reverse"></param>
    ''' <param name="limitprice"></param>
    ''' <param name="stopprice"></param>
    ''' <param name="trailingprice"></param>
    ''' <returns>Operation success status.</returns>
    Protected Overridable Function TryUpdateLegPrice(market As Market, priceclicked As Price?, leg As OrderTemplateLeg, reverse As Boolean, ByRef limitprice As Price?, ByRef stopprice As Price?, ByRef trailingprice As Price?) As Boolean
      Dim lblnRet As Boolean = False
      Try
        If priceclicked.HasValue AndAlso Not leg Is Nothing Then

          ' Reverse flips the sign of every increment offset: PriceLevel 2 moves the price +2
          ' increments normally and -2 when reversed.
          Dim iBuySell As Integer = 1
          If reverse Then iBuySell = -1

          ' An Unknown price type falls through, returning False and leaving every ByRef output
          ' untouched.
          If leg.PriceType <> PriceType.Unknown Then

            Dim plimit As Price? = Nothing
            Dim pstop As Price? = Nothing
            Dim ptrail As Price? = Nothing

            ' A Nothing market throws here; the exception is caught and the method returns False.
            Dim ldepth As MarketDepth = market.GetDepth()
            Dim bestbid As Price? = Nothing
            Dim bestoffer As Price? = Nothing
            ' Best bid and best offer stay Nothing when depth or one of its sides is empty, and
            ' any trailing calculation that needs that side is then skipped.
            If ldepth IsNot Nothing Then
              If Not ldepth.BestBid.IsEmpty Then _
                bestbid = ldepth.BestBid.Price
              If Not ldepth.BestOffer.IsEmpty Then _
                bestoffer = ldepth.BestOffer.Price
            End If

            Select Case leg.PriceType
                            'plimit type.
              Case PriceType.Limit, PriceType.TrailingLimit
                ' The limit price is the clicked price shifted by PriceLevel increments in the
                ' direction set by reverse.
                plimit = priceclicked.Value.AddIncrements(market, leg.PriceLevel * iBuySell)
                If leg.IsTrailing Then
                  ' When the leg's side value times the reverse factor is 1, trailing equals best
                  ' bid minus limit (bid 99.50, limit 99.00 gives 0.50); otherwise it equals limit
                  ' minus best offer.
                  If CType(leg.BuySell, Integer) * iBuySell = 1 Then
                                      'As leg nears bid trailing stop price nears plimit.
                                      'if the price move past the current bid we dont want to offset the trailingprice... its too late.
                    If bestbid.HasValue Then _
                      ptrail = If(bestbid.HasValue And plimit.HasValue, (bestbid.Value - plimit.Value), CType(Nothing, Price?))
                  Else
                                      'As leg nears offer trailing stop price nears plimit.
                                      'if the price move past the current offer we dont want to offset the trailingprice... its too late.
                    If bestoffer.HasValue Then _
                      ptrail = If(plimit.HasValue And bestoffer.HasValue, (plimit.Value - bestoffer.Value), CType(Nothing, Price?))
                  End If
                End If
                lblnRet = True

                            'pstop type.
              Case PriceType.StopMarket, PriceType.TrailingStopMarket
                ' The stop price uses the same offset rule as a limit price.
                pstop = priceclicked.Value.AddIncrements(market, leg.PriceLevel * iBuySell)
                If leg.IsTrailing Then
                  ' Here the product of 1 measures from the best offer (stop minus offer), and the
                  ' other case measures from the best bid (bid minus stop).
                  If CType(leg.BuySell, Integer) * iBuySell = 1 Then
                                      'As leg nears bid trailing stop price nears pstop.
                                      'if the price move past the current bid we dont want to offset the trailingprice... its too late.
                    If bestoffer.HasValue Then _
                      ptrail = If(pstop.HasValue And bestoffer.HasValue, (pstop.Value - bestoffer.Value), CType(Nothing, Price?))
                  Else
                                      'As leg nears offer trailing stop price nears pstop.
                                      'if the price move past the current offer we dont want to offset the trailingprice... its too late.
                    If bestbid.HasValue Then _
                      ptrail = If(bestbid.HasValue And pstop.HasValue, (bestbid.Value - pstop.Value), CType(Nothing, Price?))
                  End If
                End If
                lblnRet = True

                            'plimit, pstop type.
              Case PriceType.StopLimit
                pstop = priceclicked.Value.AddIncrements(market, leg.PriceLevel * iBuySell)
                ' The limit is offset from the stop by StopLimitLevel increments, and its
                ' direction depends on both the reverse factor and the leg's side value.
                plimit = pstop.Value.AddIncrements(market, leg.StopLimitLevel * iBuySell * CType(leg.BuySell, Integer))
                If leg.IsTrailing Then
                  If CType(leg.BuySell, Integer) * iBuySell = 1 Then
                                      'As leg nears bid trailing stop price nears pstop.
                                      'if the price move past the current bid we dont want to offset the trailingprice... its too late.
                    If bestoffer.HasValue Then _
                      ptrail = If(pstop.HasValue And bestoffer.HasValue, (pstop.Value - bestoffer.Value), CType(Nothing, Price?))
                  Else
                                      'As leg nears offer trailing stop price nears pstop.
                                      'if the price move past the current offer we dont want to offset the trailingprice... its too late.
                    If bestbid.HasValue Then _
                      ptrail = If(bestbid.HasValue And pstop.HasValue, (bestbid.Value - pstop.Value), CType(Nothing, Price?))
                  End If
                End If
                lblnRet = True

              ' Market legs succeed without setting any price.
              Case PriceType.Market
                lblnRet = True

            End Select
            ' Outputs are overwritten only when a value was computed, so values the caller passed
            ' in survive, for example the trailing price when depth lacks the needed side.
            If plimit.HasValue Then
              limitprice = plimit
            End If
            If pstop.HasValue Then
              stopprice = pstop
            End If
            If ptrail.HasValue Then
              trailingprice = ptrail
            End If
          End If
        End If
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
      Return lblnRet
    End Function

    ''' <summary>
    ''' Returns a new list, so sorting it never reorders moLegs.
    ''' </summary>
    Protected Overridable Function GetSortedLegs() As List(Of OrderTemplateLeg)
      Dim loRet As New List(Of OrderTemplateLeg)
      Try
        loRet.AddRange(moLegs.Values)
        loRet.Sort(
          Function(x, y)
            Dim lint As Integer = 0
            Try
              If Not x Is Nothing AndAlso Not y Is Nothing Then
                ' Legs sort by time offset first, then by absolute price level, then by signed
                ' level. At equal times, levels 0, 2, -1, -2 come out as 0, -1, -2, 2.
                lint = x.TimeSecondsOffset.CompareTo(y.TimeSecondsOffset)
                If lint = 0 Then
                  lint = Math.Abs(x.PriceLevel).CompareTo(Math.Abs(y.PriceLevel))
                  If lint = 0 Then
                    lint = x.PriceLevel.CompareTo(y.PriceLevel)
                  End If
                End If
              ElseIf Not x Is Nothing Then
                lint = 1
              ElseIf Not y Is Nothing Then
                lint = -1
              Else
                lint = 0
              End If
            Catch ex As Exception
              ' An exception inside the comparer is logged, and that pair is treated as equal.
              TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lint
          End Function)
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
      Return loRet
    End Function
#End Region 'Protected

#Region "Shared Methods"

    Public Shared Function TryCreateOrderTemplate(ordertemplatetype As OrderTemplateType, uniqueid As String, ByRef ordertemplate As OrderSubmissionTemplateBase) As Boolean
      Dim lblnRet As Boolean = False
      Try
        ' For a type with no matching case, ordertemplate keeps the value passed in, and the
        ' result reports whether that value is Nothing; pass Nothing to learn whether the type is
        ' supported.
        Select Case ordertemplatetype
          Case OrderTemplateType.AutoOCO
            ordertemplate = New AutoOCOmOrderTemplate(uniqueid)
          Case OrderTemplateType.Spark
            ordertemplate = New Spark2OrderTemplate(uniqueid)
          Case OrderTemplateType.Batch
            ordertemplate = New BatchOrderTemplate(uniqueid)
          Case OrderTemplateType.Slicer
            ordertemplate = New SlicerOrderTemplate(uniqueid)
        End Select
        If Not ordertemplate Is Nothing Then _
        lblnRet = True
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
      Return lblnRet
    End Function

    Public Overridable Sub CopyTo(ByRef template As OrderSubmissionTemplateBase)
      Try

        Dim lNew As OrderSubmissionTemplateBase = Nothing
        ' The copy keeps this template's UniqueID, so it equals the source, and template is
        ' assigned only when creation succeeds.
        If TryCreateOrderTemplate(TemplateType, Me.UniqueID, lNew) Then
          ' Settings go through the public setters, so a blank name, short name or group on the
          ' source leaves the copy's defaults in place.
          lNew.Name = Name
          lNew.QuantityRatio = QuantityRatio
          lNew.ShortName = ShortName
          lNew.Show = Show
          lNew.GroupName = GroupName

          ' Legs are replayed through Update so keys and the reference leg are rebuilt; state
          ' added by a subclass is not copied unless CopyTo is overridden.
          For Each loleg As OrderTemplateLeg In Me
            lNew.Update(loleg.Volume, loleg.BuySell, loleg.PriceLevel, loleg.TimeSecondsOffset,
                        loleg.PriceType, loleg.TimeType, loleg.StopLimitLevel, loleg.IsTrailing, loleg.MaxShow)
          Next
          template = lNew
        End If
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
    End Sub

    Public Function IsValidForMarket(market As Market, ByRef validationmessage As String) As Boolean
      ' A template with no legs passes whenever market is not Nothing.
      Dim lvalid As Boolean = True
      Try
        If market IsNot Nothing Then
          For Each leg As OrderTemplateLeg In Me
            ' Checking stops at the first failing leg, and validationmessage holds whatever that
            ' leg set.
            If Not leg.IsValidForMarket(market, validationmessage) Then
              lvalid = False
              Exit For
            End If
          Next
        Else
          ' A Nothing market fails without checking any leg.
          lvalid = False
        End If
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
      Return lvalid
    End Function
#End Region 'Shared Methods

  End Class

End Namespace
