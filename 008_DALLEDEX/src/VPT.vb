Option Compare Binary

''' <summary>
''' Variable price-tick table for one market. The spec format is
''' "base;P&gt;limit=inc;P&lt;limit=inc...", with limits given as absolute prices. A bad spec never
''' throws out of the constructor: it is logged and replaced by a flat increment of 1, with IsValid
''' False.
''' </summary>
Public Class VPT

    Private mSpec As String

    Private mIsValid As Boolean

    Private mVPT As VPTLimit

    Private Enum LimitDir
        GreaterThan = 0
        LessThan = 1
    End Enum

    ''' <summary>
    ''' Creates a new VPT 
    ''' </summary>
    ''' <param name="psVPT">The string used to parse prices</param>
    ''' <param name="poMinCabPrice">The minimum CAB price, used to restrict spreading rules</param>
    ''' <remarks></remarks>
    Public Sub New(psVPT As String, psMarketID As String, poMinCabPrice As Price?, poIncrement As Price)
        ' Build order matters: the base band comes first, then the MinCab bands, then the spec
        ' limits, and each later limit splits the bands already in place. With base N and MinCab C
        ' below it, the ladder above zero is 0, C, N, 2N and so on. For example, N 0.25 and C 0.05
        ' give 0, 0.05, 0.25, 0.5, so only C lies between 0 and N. The spec is kept as given even
        ' on fallback, so Spec and IsDifferent reflect the text, not the table in use.
        mSpec = psVPT
        Try
            'default the numerator to the market increment
            Dim oNumerator As Price? = poIncrement
            Dim oParts() As String
            ' The first part is read as the base increment only when a ';' is present. A spec
            ' without one ignores its text and uses poIncrement. A null spec throws here and takes
            ' the fallback.
            oParts = psVPT.Split(";"c)

            'extract the initial numerator from the VPT, if it exists
            If oParts.Length > 1 Then
                oNumerator = Price.FromInvariant(oParts(0))
                If oNumerator Is Nothing Then
                    'not valid
                    mIsValid = False
                    Throw New ArgumentException($"'{oParts(0)}' is an invalid numerator format. VPT: '{psVPT}' [{psMarketID}]")
                End If
            End If

            'Create the VPT, and pass the minimal numerator
            mVPT = New VPTLimit(oNumerator.Value)

            'see if we have a SR boundary from the MinCab
            If poMinCabPrice IsNot Nothing AndAlso poMinCabPrice < oNumerator Then
                'Prices above 0 use the MinCab as the increment
                mVPT.AddLimit(LimitDir.GreaterThan, New Price(0D), poMinCabPrice.Value)

                'Add the SR split between the MinCab and 'default' increment
                mVPT.AddLimit(LimitDir.GreaterThan, poMinCabPrice.Value, oNumerator.Value - poMinCabPrice.Value)

                'Add the rest of the SR range back to the original default increment
                mVPT.AddLimit(LimitDir.GreaterThan, oNumerator.Value, oNumerator.Value)
            End If

            'parse the rest of the VPT spec to build the rest of the price ranges and increments
            For nIndex As Integer = 1 To oParts.Length - 1
                Dim sParts() As String
                sParts = oParts(nIndex).Split("="c)
                ' Parts without exactly one '=' are skipped silently, for example the empty part
                ' after a trailing ';'.
                If sParts.Length = 2 Then
                    'parse the price limit an increment
                    Dim oLimit As Price? = Price.FromInvariant(sParts(0).Substring(2))
                    ' The two-character condition is stripped before parsing and checked only
                    ' afterwards. A part shorter than two characters throws and takes the
                    ' fallback.
                    If oLimit Is Nothing Then
                        mIsValid = False
                        Throw New ArgumentException($"'{sParts(0).Substring(2)}' is an invalid price limit format. VPT: '{psVPT}' [{psMarketID}]")
                    Else
                        oNumerator = Price.FromInvariant(sParts(1))
                        If oNumerator Is Nothing Then
                            'not valid
                            mIsValid = False
                            Throw New ArgumentException($"'{sParts(1)}' is an invalid numerator format. VPT: '{psVPT}' [{psMarketID}]")
                        ElseIf sParts(0).ToUpper.StartsWith("P>") Then
                            mVPT.AddLimit(LimitDir.GreaterThan, oLimit.Value, oNumerator.Value)
                        ElseIf sParts(0).ToUpper.StartsWith("P<") Then
                            mVPT.AddLimit(LimitDir.LessThan, oLimit.Value, oNumerator.Value)
                        Else
                            'not valid format
                            mIsValid = False
                            Throw New ArgumentException($"'{sParts(0)}' is an invalid condition format. Expected 'P>' or 'P<'. VPT: '{psVPT}' [{psMarketID}]")
                        End If
                    End If
                End If
            Next
            'made it out the other side intact, everything checks out
            mIsValid = True
        Catch ex As Exception
            'something went wrong so let the world know, and then fall back to a valid default
            mIsValid = False
            ' Any exception, including one from AddLimit, ends here, and the partially built table
            ' is discarded below.
            Trace.WriteLine($"VPT.New() [{psMarketID}] psVPT: '{psVPT}' Error: {ex.ToString()}", "Error")
        End Try

        If mIsValid = False Then
            'VPT spec didn't parse successfuly so then applied fallback defaults to avoid order by order errors
            Trace.WriteLine($"VPT.New() [{psMarketID}] VPT spec was not parsed sucessfully: psVPT: '{psVPT}', stack: {Environment.StackTrace}", "EMail")
            ' With a flat increment of 1, the tick count equals the price and only whole prices
            ' are valid.
            mVPT = New VPTLimit(New Price(1D))
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return mSpec
    End Function

    Public ReadOnly Property Spec As String
        Get
            Return mSpec
        End Get
    End Property

    Public ReadOnly Property IsValid As Boolean
        Get
            Return mIsValid
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of increments (aka 'Points') that a price
    ''' represents
    ''' </summary>
    ''' <param name="price"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PriceToIncrements(price As Price) As Decimal
        Return mVPT.GetIncrements(price)
    End Function

    Public Function IncrementsToPrice(increments As Decimal) As Price
        Return mVPT.GetPrice(increments)
    End Function

    Public Function GetIncrementForPrice(price As Price) As Price
        Return mVPT.GetincrementForPrice(price)
    End Function

    Public Function GetIncrementForIncrements(increments As Decimal) As Price
        Return mVPT.GetIncrementForIncrements(increments)
    End Function

    ''' <summary>
    ''' Returns True if the price is legitimate in the context of the market's VPT spec.
    ''' </summary>
    ''' <param name="price"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsIncrmentalPrice(price As Price) As Boolean
        ' Validity is checked per band and measured from the band's start, not from zero.
        Return mVPT.IsIncrmentalPrice(price)
    End Function

    ''' <summary>
    ''' Steps across bands by tick count. With base 0.25 and P&gt;10=0.5, 9.75 is 39 ticks; adding 2
    ''' gives 41, which maps to 10.5.
    ''' </summary>
    Public Function AddNums(price As Price, increments As Decimal) As Price
        Return IncrementsToPrice(PriceToIncrements(price) + increments)
    End Function

    ''' <summary>
    ''' Trivial helper to figure out of the VPT specs are different. A null reference is treated as an empty VPT
    ''' </summary>
    ''' <param name="poLeft">The left hand VPT, May be null</param>
    ''' <param name="poRight">The right hand VPT, May be null</param>
    ''' <returns>Returns True if the VPTs are different, False otherwise</returns>
    ''' <remarks></remarks>
    Public Shared Function IsDifferent(poLeft As VPT, poRight As VPT) As Boolean
        If poLeft Is Nothing AndAlso poRight Is Nothing Then
            Return False
        ElseIf poLeft Is Nothing Then
            Return True
        ElseIf poRight Is Nothing Then
            Return True
        Else
            ' This is a text comparison, case-sensitive under Option Compare Binary, so "P>10=0.5"
            ' and "p>10=0.5" count as different although they parse the same.
            Return poLeft.Spec <> poRight.Spec
        End If
    End Function

    ''' <summary>
    ''' A class that represents a VPT limit, or call it a scale (aka Price band).
    ''' </summary>
    ''' <remarks></remarks>
    Private Class VPTLimit

        ''' <summary>
        ''' Each node is one price band with its own increment. mRight chains the bands above
        ''' mRightLimit and mLeft the bands below mLeftLimit, and a child measures prices relative
        ''' to its parent's limit. mRightIncrements and mLeftIncrements count ticks from the node's
        ''' origin to that limit.
        ''' </summary>
        Private mLeft As VPTLimit
        Private mRight As VPTLimit
        Private ReadOnly mMinPriceIncrement As Price
        Private mLeftLimit As Price?
        Private mRightLimit As Price?
        Private mLeftIncrements As Decimal
        Private mRightIncrements As Decimal

        ''' <summary>
        ''' The root band is unbounded. MinValue and MaxValue mark a side with no limit yet, which
        ''' AddLimit tests for.
        ''' </summary>
        Public Sub New(increment As Price)
            'Set the base of the tree
            mLeft = Nothing
            mRight = Nothing
            mMinPriceIncrement = increment
            mLeftLimit = Price.MinValue
            mRightLimit = Price.MaxValue
            mLeftIncrements = Decimal.MinValue
            mRightIncrements = Decimal.MaxValue
            Return
        End Sub

        ''' <summary>
        ''' A child starts at its parent's limit and grows only in dir, since AddLimit passes the
        ''' same dir down.
        ''' </summary>
        Private Sub New(dir As LimitDir, increment As Price)
            'Recursively create a new section of the tree
            mLeft = Nothing
            mRight = Nothing
            mMinPriceIncrement = increment
            If dir = LimitDir.GreaterThan Then
                mLeftLimit = Nothing
                mRightLimit = Price.MaxValue
                mLeftIncrements = 1D
                mRightIncrements = Decimal.MaxValue
            Else
                mLeftLimit = Price.MinValue
                mRightLimit = Nothing
                mLeftIncrements = Decimal.MinValue
                mRightIncrements = 1D
            End If
        End Sub

        Public Sub AddLimit(dir As LimitDir, limit As Price, increment As Price)
            If dir = LimitDir.GreaterThan Then
                ' This is the outermost band on this side: the limit closes it and the new child
                ' takes everything beyond.
                If mRightLimit = Price.MaxValue Then
                    mRightLimit = limit
                    ' For example, a limit of 10 at increment 0.25 gives 40.
                    mRightIncrements = mRightLimit.GetValueOrDefault() \ mMinPriceIncrement
                    'Add a new 'child' to the right with the rest of the range
                    '^ eh? That makes iterating, particularly searching the right-hand VPTs to be an order n-squared operation.
                    '^ sure, but there are only a few VPTs per market, maybe 4 at most, so n-squared of that is trivial.
                    mRight = New VPTLimit(dir, increment)
                ElseIf limit > mRightLimit Then
                    'AddLimit to the right subtree, using current limit to make an offset to the right subtree 
                    mRight.AddLimit(dir, limit - mRightLimit.GetValueOrDefault(), increment)
                Else
                    'insert the limit in between the current node and it's child, spliting the range
                    Dim oNextRight As VPTLimit = mRight
                    ' The limit falls inside this band. The new node covers the range from limit
                    ' to the old limit with the new increment, stores that width as its limit, and
                    ' takes over the old child. A repeated limit makes a zero-width band.
                    mRight = New VPTLimit(dir, increment)
                    mRight.mRightLimit = mRightLimit - limit
                    mRight.mRightIncrements = mRight.mRightLimit.GetValueOrDefault() \ mRight.mMinPriceIncrement
                    mRightLimit = limit
                    mRightIncrements = mRightLimit.GetValueOrDefault() \ mMinPriceIncrement
                    mRight.mRight = oNextRight
                End If
            Else
                ' Mirror of the GreaterThan branch. Offsets here are negative because child prices
                ' lie below the limit.
                If mLeftLimit = Price.MinValue Then
                    mLeftLimit = limit
                    mLeftIncrements = mLeftLimit.GetValueOrDefault() \ mMinPriceIncrement
                    mLeft = New VPTLimit(dir, increment)
                ElseIf limit < mLeftLimit Then
                    mLeft.AddLimit(dir, limit - mLeftLimit.GetValueOrDefault(), increment)
                Else
                    Dim oNextLeft As VPTLimit = mLeft
                    mLeft = New VPTLimit(dir, increment)
                    mLeft.mLeftLimit = mLeftLimit - limit
                    mLeft.mLeftIncrements = mLeft.mLeftLimit.GetValueOrDefault() \ mLeft.mMinPriceIncrement
                    mLeftLimit = limit
                    mLeftIncrements = mLeftLimit.GetValueOrDefault() \ mMinPriceIncrement
                    mLeft.mLeft = oNextLeft
                End If
            End If
        End Sub

        ''' <summary>
        ''' The test is strict &gt;, so a price on a limit belongs to the inner band. With base 0.25
        ''' and P&gt;10=0.5, 10 gives 40 and 12 gives 40 + 4 = 44. GetPrice inverts this only when
        ''' each limit is a whole number of the inner band's ticks.
        ''' </summary>
        Public Function GetIncrements(price As Price) As Decimal
            If mRight IsNot Nothing AndAlso price > mRightLimit Then
                Return mRightIncrements + mRight.GetIncrements(price - mRightLimit.GetValueOrDefault())
            ElseIf mLeft IsNot Nothing AndAlso price < mLeftLimit Then
                Return mLeftIncrements + mLeft.GetIncrements(price - mLeftLimit.GetValueOrDefault())
            Else
                Return price \ mMinPriceIncrement
            End If
        End Function

        ''' <summary>
        ''' Inverse of GetIncrements: 44 gives 10 + 0.5 * 4 = 12.
        ''' </summary>
        Public Function GetPrice(increments As Decimal) As Price
            If mRight IsNot Nothing AndAlso increments > mRightIncrements Then
                Return mRightLimit.GetValueOrDefault() + mRight.GetPrice(increments - mRightIncrements)
            ElseIf mLeft IsNot Nothing AndAlso increments < mLeftIncrements Then
                Return mLeftLimit.GetValueOrDefault() + mLeft.GetPrice(increments - mLeftIncrements)
            Else
                Return mMinPriceIncrement * increments
            End If
        End Function

        ''' <summary>
        ''' On a limit, the inner band's increment is returned.
        ''' </summary>
        Public Function GetincrementForPrice(price As Price) As Price
            If mRight IsNot Nothing AndAlso price > mRightLimit Then
                Return mRight.GetincrementForPrice(price - mRightLimit.GetValueOrDefault())
            ElseIf mLeft IsNot Nothing AndAlso price < mLeftLimit Then
                Return mLeft.GetincrementForPrice(price - mLeftLimit.GetValueOrDefault())
            Else
                Return mMinPriceIncrement
            End If
        End Function

        Public Function GetIncrementForIncrements(increments As Decimal) As Price
            If mRight IsNot Nothing AndAlso increments > mRightIncrements Then
                Return mRight.GetIncrementForIncrements(increments - mRightIncrements)
            ElseIf mLeft IsNot Nothing AndAlso increments < mLeftIncrements Then
                Return mLeft.GetIncrementForIncrements(increments - mLeftIncrements)
            Else
                Return mMinPriceIncrement
            End If
        End Function

        ''' <summary>
        ''' Checks whether a price is a valid increment for the VPT
        ''' </summary>
        Public Function IsIncrmentalPrice(price As Price) As Boolean
            ' Alignment is measured from the band's start: with P>10=0.5, 11.5 is valid (offset
            ' 1.5) and 11.25 is not.
            If mRight IsNot Nothing AndAlso price > mRightLimit Then
                Return mRight.IsIncrmentalPrice(price - mRightLimit.GetValueOrDefault())
            ElseIf mLeft IsNot Nothing AndAlso price < mLeftLimit Then
                Return mLeft.IsIncrmentalPrice(price - mLeftLimit.GetValueOrDefault())
            Else
                ' A zero increment is reported invalid rather than taking Mod by zero.
                If mMinPriceIncrement = 0 Then Return False
                Return price Mod mMinPriceIncrement = 0D
            End If
        End Function


    End Class

End Class
