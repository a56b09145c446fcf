' Exposes one volatility profile's settings as a property sheet object, forwarding most properties
' to the profile's Config and keeping a few values (the auto-properties) on this object itself.
' Changes to the knot creation or interpolation method trigger a rebuild of the profile's
' volatility calculator. An alias region maps older property names (DrawSkew, ThruPointsMethod,
' SmoothVolatilityPointsMethod) onto KnotInterpolationMethod. Those alias setters can arrive in
' either order, so values are stashed in private fields until DrawSkew says which alias applies.
' The IConfigurable members give the sheet a name, category, per-instance id and per-property
' filter and enable flags.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports T4.T4Definitions.BaseComponents
Imports T4.T4Definitions.Option
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.ModelManagement

Namespace OptionSheet.Config
	<Configurable("Profile", "User configurable settings.")>
	Class ProfileGeneralConfig
		Implements IConfigurable
		''' <summary>
		''' Every Config-backed property dereferences moProfile, so a missing profile is rejected
		''' here rather than failing later on first property access.
		''' </summary>
		Public Sub New(ByVal profile As VolatilityProfileBase)
			If profile Is Nothing Then Throw New Exception("VolatilityProfileGeneralConfig::New() Profile can not be nothing.")
			moProfile = profile
		End Sub

		Private moProfile As VolatilityProfileBase

		''' <summary>
		''' Remembers the last DrawSkew value while it is still waiting to be matched with a
		''' ThruPointsMethod or SmoothVolatilityPointsMethod value; Undefined means nothing is
		''' pending.
		''' </summary>
		Private meLoadedDrawSkewMethodType As modOptions.DrawSkewMethodType = modOptions.DrawSkewMethodType.Undefined
		''' <summary>
		''' Holds a ThruPointsMethod value that arrived before DrawSkew. The literal 0 means nothing
		''' is stashed, which is why DrawSkew's setter checks for a non-zero value before applying
		''' it.
		''' </summary>
		Private meLoadedThruPointsMethod As KnotInterpolationMethodType = 0&
		''' <summary>
		''' Same role as meLoadedThruPointsMethod, but for a SmoothVolatilityPointsMethod value that
		''' arrived before DrawSkew.
		''' </summary>
		Private meLoadedSmoothVolatilityPointsMethod As KnotInterpolationMethodType = 0&


#Region "Alias properties"

		''' <summary>
		''' Alias of ExpiryDate; reads and writes pass straight through, so both names always show
		''' the same value.
		''' </summary>
		<Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.", False)>
		<PropertyConfigAttribute("Expiry Date Alias", "")>
		Public Property Expiry As Integer
			Get
				Return Me.ExpiryDate
			End Get
			Set(value As Integer)
				Me.ExpiryDate = value
			End Set
		End Property

		''' <summary>
		''' Alias of KnotCreateMethod that writes Config directly, so unlike KnotCreateMethod it
		''' neither clears CruxCash nor refreshes the volatility calculator.
		''' </summary>
		<Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.", False)>
		<PropertyConfigAttribute("KnotCreateMethod Alias", "")>
		Public Property BuildSkewMethod As KnotCreateMethodType
			Get
				Return moProfile.Config.KnotCreateMethod
			End Get
			Set(value As KnotCreateMethodType)
				moProfile.Config.KnotCreateMethod = value
			End Set
		End Property

		<Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.", False)>
		<PropertyConfigAttribute("DrawSkewMethod Alias", "")>
		Public Property DrawSkew As modOptions.DrawSkewMethodType
			Get
				' Derives the draw type from the current interpolation method. Lagrange and the
				' polyfit orders 2 to 4 map to ThruPoints, the smooth method maps to SmoothPoints,
				' and anything else maps to Undefined.
				Select Case Me.KnotInterpolationMethod
					Case KnotInterpolationMethodType.lagrange, KnotInterpolationMethodType.polyfit_order_2, KnotInterpolationMethodType.polyfit_order_3, KnotInterpolationMethodType.polyfit_order_4
						Return modOptions.DrawSkewMethodType.ThruPoints
					Case KnotInterpolationMethodType.Smooth_PolyOrder_Config_MaxCurves
						Return modOptions.DrawSkewMethodType.SmoothPoints
					Case Else
						Return modOptions.DrawSkewMethodType.Undefined
				End Select
			End Get
			Set(value As modOptions.DrawSkewMethodType)
				' Records the requested draw type first, because the ThruPointsMethod and
				' SmoothVolatilityPointsMethod setters only write through to Config while this
				' field matches their own draw type.
				meLoadedDrawSkewMethodType = value

				' Applies a smooth method stashed by an earlier SmoothVolatilityPointsMethod
				' assignment. The IsDefined and non-zero checks skip the call when nothing was
				' stashed.
				If (meLoadedDrawSkewMethodType = modOptions.DrawSkewMethodType.SmoothPoints AndAlso [Enum].IsDefined(GetType(KnotInterpolationMethodType), meLoadedSmoothVolatilityPointsMethod) AndAlso meLoadedSmoothVolatilityPointsMethod <> 0) Then
					SmoothVolatilityPointsMethod = meLoadedSmoothVolatilityPointsMethod 'need this setter to run set the KnotInterpolationMethod if SmoothVolatilityPointsMethod was set first
					meLoadedSmoothVolatilityPointsMethod = Nothing 'make sure it will not be run again
					meLoadedDrawSkewMethodType = modOptions.DrawSkewMethodType.Undefined 'make sure it will not be run again
				End If

				' Example: ThruPointsMethod = lagrange arrives first and is stashed because the
				' draw type is Undefined. DrawSkew = ThruPoints then sees a defined, non-zero
				' stash and re-runs the ThruPointsMethod setter, which now writes lagrange to
				' Config. Resetting the draw type afterwards means a later ThruPointsMethod
				' assignment is stashed again rather than applied.
				If (meLoadedDrawSkewMethodType = modOptions.DrawSkewMethodType.ThruPoints AndAlso [Enum].IsDefined(GetType(KnotInterpolationMethodType), meLoadedThruPointsMethod) AndAlso meLoadedThruPointsMethod <> 0) Then
					ThruPointsMethod = meLoadedThruPointsMethod 'need this setter to run to set the KnotInterpolationMethod if ThruPointsMethod was set first
					meLoadedThruPointsMethod = Nothing 'make sure it will not be run again
					meLoadedDrawSkewMethodType = modOptions.DrawSkewMethodType.Undefined 'make sure it will not be run again
				End If
			End Set
		End Property

		''' <summary>
		''' Alias for KnotInterpolationMethod, limited to the through-points methods.
		''' </summary>
		<Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.", False)>
		<PropertyConfigAttribute("KnotInterpolationMethod Alias", "")>
		Public Property ThruPointsMethod As KnotInterpolationMethodType
			Get
				' Reports Nothing (0) while the smooth method is active, so only one of the two
				' aliases carries a value at a time.
				If Me.KnotInterpolationMethod = KnotInterpolationMethodType.Smooth_PolyOrder_Config_MaxCurves Then Return Nothing
				Return moProfile.Config.KnotInterpolationMethod
			End Get
			Set(value As KnotInterpolationMethodType)
				' Writes to Config only when DrawSkew has already chosen ThruPoints, and only for
				' lagrange or polyfit orders 2 to 4; any other value is dropped. Writes go
				' straight to Config, bypassing RefreshVolatilityCalculator.
				If meLoadedDrawSkewMethodType = modOptions.DrawSkewMethodType.ThruPoints Then
					Select Case value
						Case KnotInterpolationMethodType.lagrange, KnotInterpolationMethodType.polyfit_order_2, KnotInterpolationMethodType.polyfit_order_3, KnotInterpolationMethodType.polyfit_order_4
							moProfile.Config.KnotInterpolationMethod = value
						Case Else
							Exit Property
					End Select
				Else
					' DrawSkew has not yet chosen ThruPoints, so the value is kept for DrawSkew's
					' setter to apply later.
					meLoadedThruPointsMethod = value
				End If
			End Set
		End Property

		''' <summary>
		''' Alias for KnotInterpolationMethod, limited to the smooth method.
		''' </summary>
		<Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.", False)>
		<PropertyConfigAttribute("KnotInterpolationMethod Alias", "")>
		Public Property SmoothVolatilityPointsMethod As KnotInterpolationMethodType
			Get
				' Mirrors ThruPointsMethod: gives Nothing (0) unless the smooth method is active.
				If Me.KnotInterpolationMethod <> KnotInterpolationMethodType.Smooth_PolyOrder_Config_MaxCurves Then Return Nothing
				Return moProfile.Config.KnotInterpolationMethod
			End Get
			Set(value As KnotInterpolationMethodType)
				If meLoadedDrawSkewMethodType = modOptions.DrawSkewMethodType.SmoothPoints Then
					' Only the smooth method is accepted. Any other value is silently ignored, and
					' like the other aliases this skips the calculator refresh.
					If value = KnotInterpolationMethodType.Smooth_PolyOrder_Config_MaxCurves Then moProfile.Config.KnotInterpolationMethod = value
				Else
					' DrawSkew has not yet chosen SmoothPoints, so the value waits in the stash
					' until DrawSkew's setter applies it.
					meLoadedSmoothVolatilityPointsMethod = value
				End If
			End Set
		End Property

#End Region

		''' <summary>
		''' Stored on the profile's Config; the Expiry alias reads and writes the same value.
		''' </summary>
		<PropertyConfigAttribute("Expiry Date", "", Restorable:=False)>
		<DefaultValue(0)>
		Public Property ExpiryDate As Integer
			Get
				Return moProfile.Config.ExpiryDate
			End Get
			Set(ByVal value As Integer)
				moProfile.Config.ExpiryDate = value
			End Set
		End Property


		<PropertyConfigAttribute("Base Skew's Futures Price", "<h4>BASE SKEW'S FUTURES PRICE</h4><hr> The futures price with which the base vols associate. <h5><u>Also Known As:</u></h5><ul><li> Vols = Volatility</li></ul>", CustomEditor:="ReferenceCash", Restorable:=False)>
		<SeriesChange(SeriesChange.Profile)>
		Public Property ReferenceCash As Double?
			Get
				Return moProfile.Config.ReferenceCash
			End Get
			Set(ByVal value As Double?)
				moProfile.Config.ReferenceCash = value
			End Set
		End Property


		''' <summary>
		''' Auto-property kept on this object, not on the profile's Config, so its value lives only
		''' as long as this instance.
		''' </summary>
		<PropertyConfigAttribute("Disable Auto Update Base Skew's Futures Price",
			"<h4>DISABLE THE AUTOMATIC UPDATE OF THE BASE SKEW'S FUTURES PRICE</h4><hr> Disable the base futures price form being automatically updated when using any of the fit or adpats methods")>
		<SeriesChange(SeriesChange.Profile)>
		<DefaultValue(False)>
		Public Property DisableReferenceCashUpdate As Boolean = False


		<PropertyConfigAttribute("Float Rate", "<h4>FLOAT RATE</h4><hr>The volatility skew float rate.  This describes the rate at which the skew moves relative to the futures movement.<h5><u>Details:</u></h5><ul><li> 0 = fixed</li><li> 1 = 100% float</li><li> Max = 2 (200% float)</li><li> Float rate can be set negative</li>  </ul><h5><u>Also Known As:</u></h5><ul><li>Sliding Crux</li><li>Slide Rate</li><li>Swim rate</li><li>Moving crux</li></ul>", CustomEditor:="CommitOnlyNullNumSpin", MinValue:=-3, MaxValue:=3, DisplayDecimals:=4, ValueIncrement:=0.01, Restorable:=False)>
		<SeriesChange(SeriesChange.Profile)>
		Public Property FloatRate As Decimal?
			Get
				Return moProfile.Config.FloatRate
			End Get
			Set(ByVal value As Decimal?)
				moProfile.Config.FloatRate = value
			End Set
		End Property

		''' <summary>
		''' Changing this resets CruxCash and refreshes the calculator; see the setter.
		''' </summary>
		<PropertyConfigAttribute("Volatility Creation Method",
			"<h4>STRIKES' VOLATILITY CREATION METHOD</h4><hr> Choose the method for creating volatilities.   <h5><u>Descriptions:</u></h5>  <ul><li>Volatility per Strike: Input a volatility on a per strike basis.</li>  <li>Multiple Slopes: Create multiple skews between multiple strikes.</li>  <li> Standard Deviation: Uses a DTE standard deviation skewing method. Input volatlity at standard deviation points.  </li></ul>  <h5><u>Details:</u></h5><ul>    <li>Changing this value and committing with the OK button will swipe out the volatilities.</li>  </ul>        <h5><u>Comments:</u></h5> <ul>   <li>Volatility per Strike: Select a fit method to build or rebuild the skew.</li>  <li>Multiple Slopes: Select an adapt method to rebuild the skew.</li>  <li> Standard Deviation: It is pro-rated based on the DTE.  The adapt method can be used to build and manage the skew.</li> <li>Both the fit and adapt methods are found on the right hand side of the window under the fit category and be used to build and manage the skew.</li></ul>" _
			, Restorable:=False, CustomEditor:="KnotCreateMethodEditor")>
		<SeriesChange(SeriesChange.Profile)>
		<DefaultValue(GetType(KnotCreateMethodType), "0")>
		Public Property KnotCreateMethod As KnotCreateMethodType
			Get
				Return moProfile.Config.KnotCreateMethod
			End Get
			Set(ByVal value As KnotCreateMethodType)
				' Assigning the current value again does nothing, which avoids clearing CruxCash
				' and rebuilding the calculator for no change.
				If value.Equals(moProfile.Config.KnotCreateMethod) = False Then
					moProfile.Config.KnotCreateMethod = value
					' A crux set under the previous creation method is cleared so it is not reused
					' with the new method.
					moProfile.Config.CruxCash = Nothing
					moProfile.RefreshVolatilityCalculator()
				End If
			End Set
		End Property

		<PropertyConfigAttribute("Skew Method", "<h4>SKEW METHOD</h4><hr>Choose the method of how the strikes' volatility points will be connected. <h5><u>Comments:</u></h5> The curve method will smooth all points.  For all other methods the skew will go through all strikes' volatility." _
			 , Restorable:=False)>
		<SeriesChange(SeriesChange.Profile)>
		<DefaultValue(GetType(KnotInterpolationMethodType), "0")>
		Public Property KnotInterpolationMethod As KnotInterpolationMethodType
			Get
				Return moProfile.Config.KnotInterpolationMethod
			End Get
			Set(ByVal value As KnotInterpolationMethodType)
				' Only a real change updates Config and refreshes the calculator. Unlike
				' KnotCreateMethod, CruxCash is kept.
				If value.Equals(moProfile.Config.KnotInterpolationMethod) = False Then
					moProfile.Config.KnotInterpolationMethod = value
					moProfile.RefreshVolatilityCalculator()
				End If
			End Set
		End Property

		''' <summary>
		''' Hands the whole profile to the KnotsEditor custom editor. The setter does nothing, so
		''' edits happen on the returned profile object itself.
		''' </summary>
		<PropertyConfigAttribute("Strikes Volatilities",
			"<h4>MANAGE STRIKE VOLATILITIES</h4><hr> Add, edit and remove strike volatility points.  Volatility is expressed in decimal form.  A volatility of 30.25% would be entered as 0.3025<h5><u>Also Known As:</u></h5><ul><li>Strike = Exercise Price</li><li>Strike = K</li><li>Vols = Volatility</li> <li> Base Vols = These are the strike volatility points from which the base skew is created.  It uses the base skew future's price as a reference. of what the volatility for the strike at the base skew's futures price.</li></ul>" _
			, CustomEditor:="KnotsEditor", Restorable:=False)>
		Public Property KnotsEditor As VolatilityProfileBase
			Get
				Return Me.moProfile
			End Get
			Set(ByVal value As VolatilityProfileBase)

			End Set
		End Property

		<PropertyConfigAttribute("Max Curves", "<h4>SET MAXIMUM NUMBER OF CURVES ALLOWED</h4><hr>The amount of smoothing to be applied.  <h5><u>Example:</u></h5><ul><li> 2 =  max of 2 curves (applies a 3rd order polynomial)</li><li>  3 =  max of 3 curves (applies a 4th order polynomial) </li></ul>",
													DisplayDecimals:=0, MaxValue:=100, MinValue:=1, ValueIncrement:=1, Restorable:=False)>
		<SeriesChange(SeriesChange.Profile)>
		<DefaultValue(4)>
		Public Property MaxCurves As Integer
			Get
				Return moProfile.Config.MaxCurves
			End Get
			Set(ByVal value As Integer)
				moProfile.Config.MaxCurves = value
			End Set
		End Property


		''' <summary>
		''' Auto-property stored on this object, not on the profile's Config.
		''' </summary>
		<PropertyConfigAttribute("Smoothing Rate", "The amount of smoothing to be applied.  <h5><u>Details:</u></h5><ul><li> 0 =  none</li><li> 100 = Flat line </li></ul>", DisplayDecimals:=0, MaxValue:=100, MinValue:=0, ValueIncrement:=1)>
		<SeriesChange(SeriesChange.Profile)>
		<DefaultValue(10)>
		Public Property SmoothRate As Integer = 10

		<PropertyConfigAttribute("Crux Cash", "The crux of the skew in cash.", Restorable:=False)>
		<SeriesChange(SeriesChange.Profile)>
		Public Property CruxCash As Double?
			Get
				Return moProfile.Config.CruxCash
			End Get
			Set(ByVal value As Double?)
				moProfile.Config.CruxCash = value
			End Set
		End Property

		''' <summary>
		''' Auto-property stored on this object, defaulting to 1.0, and grouped under Fit in the
		''' sheet.
		''' </summary>
		<PropertyConfigAttribute("Min Ticks", "<h4>MINIMUM TICKS</h4><hr>Set the number of ticks to ignore when using a fit method.", MinValue:=0, MaxValue:=50, ValueIncrement:=0.5, DisplayDecimals:=2, CustomEditor:="CommitOnlyNumSpin", CustomGroup:="Fit")>
		<DefaultValue(1.0#)>
		<SeriesChange(SeriesChange.Profile)>
		Public Property FitMinOptionInPrice As Double = 1.0#

		<PropertyConfigAttribute("Change with Vol change", "<h4>CHANGING MIN AND MAX VOLATILITY WITH VOLATILITY CHANGE</h4><hr>Change the minimum and maximum volatility when all volatilities are changed.", CustomGroup:="Max/Min")>
		<DefaultValue(False)>
		<SeriesChange(SeriesChange.Profile)>
		Property MaxMinChangeWithVolChange As Boolean
			Get
				Return moProfile.Config.MaxMinShiftOnVolIncrement
			End Get
			Set(ByVal value As Boolean)
				moProfile.Config.MaxMinShiftOnVolIncrement = value
			End Set
		End Property


		<PropertyConfigAttribute("Max Volatility", "<h4>MAXIMUM VOLATILITY</h4><hr>Set the maximum volatlity for this month.", DisplayDecimals:=4, MaxValue:=9999.9999, MinValue:=0.01, ValueIncrement:=0.001, CustomEditor:="CommitOnlyNumSpin", CustomGroup:="Max/Min")>
		<DefaultValue(9999.9999)>
		<SeriesChange(SeriesChange.Profile)>
		Public Property MaxVolatilityUserDefined As Double
			Get
				Return moProfile.Config.MaxVolatility
			End Get
			Set(ByVal value As Double)
				moProfile.Config.MaxVolatility = value
			End Set
		End Property

		<PropertyConfigAttribute("Min Volatility", "<h4>MINIMUM VOLATILITY</h4><hr>Set the minimum volatlity for this month", DisplayDecimals:=4, MaxValue:=0.98, MinValue:=0.0001, ValueIncrement:=0.001, CustomEditor:="CommitOnlyNumSpin", CustomGroup:="Max/Min")>
		<DefaultValue(0.0001)>
		<SeriesChange(SeriesChange.Profile)>
		Public Property MinVolatilityUserDefined As Double
			Get
				Return moProfile.Config.MinVolatility
			End Get
			Set(ByVal value As Double)
				moProfile.Config.MinVolatility = value
			End Set
		End Property

#Region "IConfigurable"
		''' <summary>
		''' A new Guid is made for each instance, so ObjectId differs between two wrappers of the
		''' same profile.
		''' </summary>
		Private mConfigId As Guid = Guid.NewGuid
		ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
			Get
				Return "Volatility"
			End Get
		End Property
		ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
			Get
				Return mConfigId.ToString
			End Get
		End Property
		ReadOnly Property Category As String Implements IConfigurable.Category
			Get
				Return "Volatility"
			End Get
		End Property
		''' <summary>
		''' Returns True for the alias property names plus StandardDevTIY and SmoothPointsMethod,
		''' and False for every other name; the meaning of True is decided by the IConfigurable
		''' consumer.
		''' </summary>
		Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
			Select Case propertyname
				Case "StandardDevTIY", "Expiry", "BuildSkewMethod", "DrawSkew", "ThruPointsMethod", "SmoothPointsMethod", "SmoothVolatilityPointsMethod"
					Return True
				Case Else
					Return False
			End Select
		End Function

		''' <summary>
		''' Every property is reported as enabled, whatever its name.
		''' </summary>
		Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
			Return True
		End Function
#End Region

	End Class
End Namespace
