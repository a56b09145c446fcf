' Computes an underlying price level, called AFC here, for each slide interval by offsetting a
' seed cash price by that interval's step. It stores the numbers through the base class and keeps
' a parallel array of formatted display strings. The shared factory sizes the results from the
' slide intervals and then runs the calculation. The display lookup and ToString read what
' Calculate filled, and all index through GetInternalIndex.
Imports System.Collections.Immutable
Imports System.ComponentModel
Imports System.Security
Imports DALLEDEX.T4Screen2.Portfolio
Imports DALLEDEX.T4Screen2.Portfolio.Views
Imports DALLEDEX.T4Screen2.Portfolio.Content

Namespace Portfolio.Reports
Friend Class AFCResults
    Inherits ResultsBase

#Region "Declarations"

    Private mblnIsEmpty As Boolean = False

    ''' <summary>
    ''' Cash price that every interval is offset from, chosen by analyzer mode in Calculate. It
    ''' stays Nothing if that step throws.
    ''' </summary>
    Private mdblSeedAFC As Double? = Nothing
    ''' <summary>
    ''' Starts empty, so TryGetValueDisplay returns False for every index until Calculate resizes it
    ''' to Length.
    ''' </summary>
    Private mstrAFCDisplay() As String = {}

#End Region

    Public ReadOnly Property SeedAFC As Double?
        Get
            Return mdblSeedAFC
        End Get
    End Property

    Protected Friend Sub New()

    End Sub

    Public Sub New(lowerbound As Integer, length As Integer)
        MyBase.New(lowerbound, length)
    End Sub

    Public Shared Function CreateAFCResults(slideintervals As SlideIntervalResults, marketinfo As MarketInfo, undmarketinfo As UndMarketInfo, config As Portfolio.Config.AnalyzerFormConfig) As AFCResults
        ' The results take the intervals' LowerBound and Length, so the same interval number
        ' addresses both.
        Dim objAFCResults As New AFCResults(slideintervals.LowerBound, slideintervals.Length)
        Try
            ' Failures are traced and swallowed, and the caller still gets the object with
            ' whatever was filled before the error.
            objAFCResults.Calculate(slideintervals, marketinfo, undmarketinfo, config)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return objAFCResults
    End Function

    Public Overrides Function TryGetValueDisplay(field As String, index As Integer, ByRef value As String) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim dblValue As Double? = Nothing
            Dim intInternalIndex = GetInternalIndex(index)
            ' An out-of-range index, or a result never calculated, leaves value untouched and
            ' returns False. An interval with no AFC still returns True with a Nothing string.
            If intInternalIndex >= 0 AndAlso intInternalIndex < mstrAFCDisplay.Length Then
                value = mstrAFCDisplay(intInternalIndex)
                blnReturn = True
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return blnReturn
    End Function

    Private Sub Calculate(slideintervals As SlideIntervalResults, marketinfo As MarketInfo, undmarketinfo As UndMarketInfo, config As Portfolio.Config.AnalyzerFormConfig)
        Try
            ' Preliminary settlement seeds from the held settlement price and settlement from the
            ' settlement price. Every other mode seeds from the at-the-money cash price.
            Select Case config.AnalyzerMode
                Case Portfolio.Config.AnalyzerFormConfig.AnalyzerModeType.PrelimSettlement
                    mdblSeedAFC = Price.ToCash(undmarketinfo.uMarket, undmarketinfo.uMarket.GetSettlement.HeldPrice)
                Case Portfolio.Config.AnalyzerFormConfig.AnalyzerModeType.Settlement
                    mdblSeedAFC = Price.ToCash(undmarketinfo.uMarket, undmarketinfo.uMarket.GetSettlement.Price)
                Case Else
                    mdblSeedAFC = GetAtTheMoneyCash(undmarketinfo.uMarket)
            End Select
            ' Without slide intervals or market info only the seed is set, and the display array
            ' stays empty.
            If slideintervals IsNot Nothing AndAlso marketinfo IsNot Nothing Then
                ReDim mstrAFCDisplay(Length - 1)
                Dim dblStepInterval As Double? = Nothing
                Dim dblExtendStep As Double? = Nothing
                Dim dblAFC As Double? = Nothing
                For intInterval = slideintervals.LowerBound To slideintervals.HigherBound
                    If slideintervals.TryGetValue(intInterval, dblStepInterval) Then
                        Dim intSlideIntervalType = undmarketinfo.uContract.UserData.SlideIntervalType
                        ' A Percentage override makes every step a percentage, whatever interval
                        ' type the contract carries.
                        If config.StepIntervalOverrideType = Portfolio.Config.AnalyzerFormConfig.StepIntervalOverrideModeType.Percentage Then intSlideIntervalType = SlideIntervalType.Percent
                        ' Tick steps are converted from increments to cash and Price steps are
                        ' used as cash directly. Percent steps scale the seed: a seed of 100 with
                        ' a step of 0.05 gives 5, so the AFC is 105.
                        Select Case intSlideIntervalType
                            Case SlideIntervalType.Tick
                                dblExtendStep = Price.IncrementsToCash(undmarketinfo.uConvDef, dblStepInterval)
                            Case SlideIntervalType.Price
                                dblExtendStep = dblStepInterval
                            Case SlideIntervalType.Percent
                                dblExtendStep = SeedAFC.GetValueOrDefault * dblStepInterval
                        End Select
                        ' Nullable addition yields Nothing when the seed is Nothing, so that
                        ' interval gets neither a value nor a display string.
                        dblAFC = dblExtendStep + SeedAFC
                        If dblAFC.HasValue Then
                            SetValue("AFC", intInterval, dblAFC)
                            ' The cash value is converted back to price units before formatting,
                            ' so the display matches the contract's own price notation.
                            mstrAFCDisplay(GetInternalIndex(intInterval)) = Price.ToDisplay(undmarketinfo.uConvDef, Price.FromCash(undmarketinfo.uConvDef, dblAFC.GetValueOrDefault))
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Overrides Function ToString() As String
        ' Returned unchanged if reading the middle value throws.
        Dim strReturn = "AFCResults = Error"
        Try
            ' The middle position is half of Length - 1, rounded down: Length 5 gives 2, Length 7
            ' gives 3.
            Dim intMidIndex As Integer = (Length - 1) \ 2
            Dim dblAFC As Double? = Nothing
            ' The success flag is ignored, so a missing middle value prints as 0.
            TryGetValue("AFC", LowerBound + intMidIndex, dblAFC)
            strReturn = $"AFCResults = AFC: {dblAFC.GetValueOrDefault}"
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return strReturn
    End Function
End Class
End Namespace
