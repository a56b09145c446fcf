' Defines an attribute that marks fields and properties whose values matter to the option sheet,
' and uses reflection over those marked members to compare, copy and transfer series data.
' CompareForChange ORs together the SeriesChange flags of every marked member that differs between
' two series, between their configs, and between profiles matched by expiry date. It also adds
' flags for profiles that were added or removed. Copy and Send write the marked members of a
' source onto a destination, descending into members flagged ApplyRecursively and then into
' profiles that share an expiry date. Send also rescales cash prices and knot strikes by a
' multiplier derived from the two markets' point values and price increments.
Option Strict On
Option Explicit On
Option Infer On

Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.OptionSheet.Config

Namespace ModelManagement
    ''' <summary>
    ''' Applied to a class member, this attributes indicates how the member value relates to the OptionSheet.  An OrElse chain of these 
    ''' attributes define when the OptionSheet must be recalculated.
    ''' </summary>
    ''' <remarks></remarks>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)> _
    Friend Class SeriesChangeAttribute
        Inherits Attribute

        ''' <summary>
        ''' Set only through the constructor, so each instance carries the single change flag it was
        ''' declared with.
        ''' </summary>
        Private moChange As SeriesChange
        ''' <summary>
        ''' Defaults to False; as a public settable attribute property it can be given as a named
        ''' argument where the attribute is applied.
        ''' </summary>
        Private m_ApplyRecursively As Boolean

        ''' <summary>
        ''' The type of change that the member need to effect the recalculation 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Change As SeriesChange
            Get
                Return moChange
            End Get
            Private Set(ByVal value As SeriesChange)
                moChange = value
            End Set
        End Property

        ''' <summary>
        ''' When True, comparing, copying and sending descend into the member's object instead of
        ''' treating it as one value, and CompareMemberInfo then uses the nested flags instead of
        ''' this member's own Change.
        ''' </summary>
        Public Property ApplyRecursively() As Boolean
            Get
                Return m_ApplyRecursively
            End Get
            Set(ByVal value As Boolean)
                m_ApplyRecursively = value
            End Set
        End Property
        ''' <summary>
        ''' Ctor
        ''' </summary>
        ''' <param name="change"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal change As SeriesChange)
            Me.Change = change
        End Sub

        ''' <summary>
        ''' Determine the change flags between 2 series objects
        ''' </summary>
        ''' <param name="curseries"></param>
        ''' <param name="newseries"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function CompareForChange(ByVal curseries As ModelSeriesBase, ByVal newseries As ModelSeriesBase) As SeriesChange

            ' Flags accumulate with Or, so the result can hold several SeriesChange values at
            ' once; None means no marked member differed.
            Dim changeflags As SeriesChange = SeriesChange.None

            ' Any exception stops the comparison and is traced; the flags gathered up to that
            ' point are still returned.
            Try

                'Compare the series and its config
                changeflags = changeflags Or CompareMemberInfo(curseries, newseries)

                Dim oldconfig As OptionSheet.Config.SeriesConfig = Nothing
                curseries.Config.TryGetConfigEx(oldconfig)
                Dim newconfig As OptionSheet.Config.SeriesConfig = Nothing
                newseries.Config.TryGetConfigEx(newconfig)
                changeflags = changeflags Or CompareMemberInfo(oldconfig, newconfig)


                ' Profiles are paired by ExpiryDate: each new profile is either compared member by
                ' member with its old counterpart or, when none exists, sets ProfileAdded.
                For Each newprofile As VolatilityProfileBase In newseries

                    Dim oldprofile As VolatilityProfileBase = Nothing
                    curseries.TryGetProfile(newprofile.ExpiryDate, oldprofile)
                    ' The lookup's Boolean result is not checked; whether a match exists is
                    ' decided by IsEmpty on the profile it leaves behind.
                    If Not oldprofile.IsEmpty Then
                        'Compare the this profile
                        changeflags = changeflags Or CompareMemberInfo(newprofile, oldprofile)
                    Else
                        'We have a new profile, the pricing needs to updated
                        changeflags = changeflags Or SeriesChange.ProfileAdded
                    End If
                Next


                ' The reverse pass only detects profiles that exist solely in the current series;
                ' matched pairs were already compared above.
                For Each oldprofile As VolatilityProfileBase In curseries

                    Dim newprofile As VolatilityProfileBase = Nothing
                    newseries.TryGetProfile(oldprofile.ExpiryDate, newprofile)
                    If newprofile.IsEmpty Then
                        'This profile got removed
                        changeflags = changeflags Or SeriesChange.ProfileRemoved
                    End If
                Next


            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return changeflags

        End Function

        ''' <summary>
        ''' Compares any class object looking for members with a SeriesChangeAttribute defined.
        ''' </summary>
        ''' <param name="a"></param>
        ''' <param name="b"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function CompareMemberInfo(ByVal a As Object, ByVal b As Object) As SeriesChange
            ' Members are taken from a's runtime type and also read from b, so b must be of that
            ' type or derive from it, or reflection throws.
            Dim compareTo As SeriesChange = SeriesChange.None
            Dim mi As System.Reflection.MemberInfo() = a.[GetType]().GetMembers()
            ' Keeps only members carrying this attribute; with Inherited:=True that includes
            ' attributes declared on overridden base members.
            Dim q = From Th As System.Reflection.MemberInfo In mi Where Attribute.IsDefined(Th, GetType(SeriesChangeAttribute))

            For Each member As System.Reflection.MemberInfo In q
                ' AllowMultiple is False, so at most one instance is found per member.
                Dim attr As SeriesChangeAttribute = TryCast(Attribute.GetCustomAttribute(member, _
                   GetType(SeriesChangeAttribute), True), SeriesChangeAttribute)

                If attr IsNot Nothing Then
                    Dim memberValueA As Object = Nothing
                    Dim memberValueB As Object = Nothing
                    ' Members that are neither fields nor properties keep both values Nothing and
                    ' are skipped by the check below.
                    If TypeOf member Is System.Reflection.FieldInfo Then
                        memberValueA = DirectCast(member, System.Reflection.FieldInfo).GetValue(a)
                        memberValueB = DirectCast(member, System.Reflection.FieldInfo).GetValue(b)
                    ElseIf TypeOf member Is System.Reflection.PropertyInfo Then
                        memberValueA = DirectCast(member, System.Reflection.PropertyInfo).GetValue(a, Nothing)
                        memberValueB = DirectCast(member, System.Reflection.PropertyInfo).GetValue(b, Nothing)
                    End If

                    ' Both values Nothing counts as equal; exactly one Nothing counts as a change.
                    If memberValueA IsNot Nothing OrElse memberValueB IsNot Nothing Then
                        If memberValueA Is Nothing OrElse memberValueB Is Nothing Then
                            compareTo = compareTo Or attr.Change
                        ElseIf TypeOf memberValueA Is SortedList(Of Double, VolatilityItem) Then
                            Dim valuesA As SortedList(Of Double, VolatilityItem) = DirectCast(memberValueA, SortedList(Of Double, VolatilityItem))
                            Dim valuesB As SortedList(Of Double, VolatilityItem) = DirectCast(memberValueB, SortedList(Of Double, VolatilityItem))

                            ' Knot lists are compared by content, not reference: a count mismatch
                            ' is a change, otherwise entries are rendered as StrikeCash=Volatility
                            ' and compared in sorted order, so {100: 0.2} against {100: 0.25}
                            ' gives "100=0.2" versus "100=0.25" and flags the member.
                            If valuesA.Count = valuesB.Count Then
                                Dim valuesAL = New ArrayList()
                                For Each item As KeyValuePair(Of Double, VolatilityItem) In valuesA
                                    ' The text form uses the current culture's number formatting;
                                    ' both sides use the same culture, so they stay comparable.
                                    valuesAL.Add(String.Format("{0}={1}", item.Value.StrikeCash, item.Value.Volatility))
                                Next
                                Dim valuesBL = New ArrayList()
                                For Each item As KeyValuePair(Of Double, VolatilityItem) In valuesB
                                    valuesBL.Add(String.Format("{0}={1}", item.Value.StrikeCash, item.Value.Volatility))
                                Next
                                Dim i As Integer
                                For i = 0 To valuesAL.Count - 1
                                    If Not valuesAL.Item(i).Equals(valuesBL.Item(i)) Then
                                        compareTo = compareTo Or attr.Change
                                        ' One differing pair is enough, so the scan stops there.
                                        Exit For
                                    End If
                                Next
                            Else
                                compareTo = compareTo Or attr.Change
                            End If
                        ElseIf attr.ApplyRecursively Then
                            ' Reached only with both values non-Nothing, since the single-Nothing
                            ' case is handled first; nested flags are merged instead of this
                            ' member's own flag.
                            compareTo = compareTo Or CompareMemberInfo(memberValueA, memberValueB)
                        ElseIf Not memberValueA.Equals(memberValueB) Then
                            ' Remaining values use their own Equals, so reference types without an
                            ' Equals override are compared by identity.
                            compareTo = compareTo Or attr.Change
                        End If
                    End If
                Else
                    ' Reached only if the attribute cannot be retrieved although IsDefined found
                    ' it; the member is traced and skipped.
                    Tracing.ErrorTrace("SeriesChangeAttribute.CompareMemberInfo(), Invalid SeriesChangeAttribute application on member.")
                End If

            Next
            Return compareTo
        End Function

        ''' <summary>
        ''' Copy a series
        ''' </summary>
        ''' <param name="destination"></param>
        ''' <param name="source"></param>
        ''' <remarks>Added for IUV to use a template instead of linking to an existing series. 
        ''' This function was created to copy a template series to a mapped series</remarks>
        Public Shared Sub Copy(ByVal destination As Object, ByVal source As Object)

            ' Members are taken from the destination's type and read from the source, so the
            ' source must be of that type or derive from it.
            For Each member As System.Reflection.MemberInfo In From Th As System.Reflection.MemberInfo In destination.[GetType]().GetMembers() _
              Where Attribute.IsDefined(Th, GetType(SeriesChangeAttribute))

                Dim attr As SeriesChangeAttribute = TryCast(Attribute.GetCustomAttribute(member, _
                   GetType(SeriesChangeAttribute), True), SeriesChangeAttribute)

                If attr IsNot Nothing Then
                    Dim memberValueSource As Object = Nothing
                    Dim memberValueDestination As Object = Nothing
                    If TypeOf member Is System.Reflection.FieldInfo Then
                        memberValueSource = DirectCast(member, System.Reflection.FieldInfo).GetValue(source)
                        memberValueDestination = DirectCast(member, System.Reflection.FieldInfo).GetValue(destination)

                        ' Recursive members are copied into the destination's existing nested
                        ' object, which keeps that object's identity; that nested object must
                        ' therefore be present on the destination.
                        If attr.ApplyRecursively Then
                            Copy(memberValueDestination, memberValueSource)
                        Else
                            ' Non-recursive members receive the source's value as is; for
                            ' reference types the destination then shares the source's object.
                            DirectCast(member, System.Reflection.FieldInfo).SetValue(destination, memberValueSource)
                        End If

                    ElseIf TypeOf member Is System.Reflection.PropertyInfo Then
                        memberValueSource = DirectCast(member, System.Reflection.PropertyInfo).GetValue(source, Nothing)
                        memberValueDestination = DirectCast(member, System.Reflection.PropertyInfo).GetValue(destination, Nothing)

                        If attr.ApplyRecursively Then
                            Copy(memberValueDestination, memberValueSource)
                        Else
                            DirectCast(member, System.Reflection.PropertyInfo).SetValue(destination, memberValueSource, Nothing)
                        End If

                    End If

                Else
                    Tracing.ErrorTrace("SeriesChangeAttribute.Copy(), Invalid SeriesChangeAttribute application on member.")
                End If

            Next

            ' For two series, profiles are copied pairwise by expiry date after the series-level
            ' members; source profiles without a matching destination expiry are not added, and
            ' unmatched destination profiles are left as they were.
            If TypeOf source Is ModelSeriesBase AndAlso TypeOf destination Is ModelSeriesBase Then

                Dim slibSeries As ModelSeriesBase = CType(source, ModelSeriesBase)

                Dim destSeries As ModelSeriesBase = CType(destination, ModelSeriesBase)

                For Each slibProfile As VolatilityProfileBase In slibSeries

                    Dim destProfile As VolatilityProfileBase = Nothing
                    If destSeries.TryGetProfile(slibProfile.ExpiryDate, destProfile) Then
                        SeriesChangeAttribute.Copy(destProfile, slibProfile)
                    End If
                Next
            End If

        End Sub

        ''' <summary>
        ''' Send a series to another series
        ''' </summary>
        ''' <param name="destination"></param>
        ''' <param name="source"></param>
        ''' <remarks></remarks>
        Public Shared Sub Send(ByVal destination As Object, ByVal source As Object, Optional ByVal multiplier As Double = 1)


            ' Follows the same destination-driven member walk as Copy, except that some identity
            ' properties are skipped, cash values and knot strikes are scaled by multiplier, and
            ' each profile pair gets its own multiplier; the default of 1 leaves values unscaled.
            For Each member As System.Reflection.MemberInfo In From Th As System.Reflection.MemberInfo In destination.GetType().GetMembers() _
                Where Attribute.IsDefined(Th, GetType(SeriesChangeAttribute))

                Dim attr As SeriesChangeAttribute = TryCast(Attribute.GetCustomAttribute(member, _
                   GetType(SeriesChangeAttribute), True), SeriesChangeAttribute)

                If attr IsNot Nothing Then
                    Dim memberValueSource As Object = Nothing
                    Dim memberValueDestination As Object = Nothing

                    If TypeOf member Is System.Reflection.FieldInfo Then

                        memberValueSource = DirectCast(member, System.Reflection.FieldInfo).GetValue(source)
                        memberValueDestination = DirectCast(member, System.Reflection.FieldInfo).GetValue(destination)

                        If attr.ApplyRecursively Then
                            Send(memberValueDestination, memberValueSource, multiplier)
                        Else
                            DirectCast(member, System.Reflection.FieldInfo).SetValue(destination, memberValueSource)
                        End If

                    ElseIf TypeOf member Is System.Reflection.PropertyInfo Then

                        ' Don't want to Send these fields
                        If member.Name = "Name" OrElse member.Name = "SeriesID" OrElse member.Name = "Deleted" OrElse member.Name = "ContractID" OrElse member.Name = "ExchangeID" OrElse member.Name = "LinkedSeries" Then
                            Continue For
                        End If

                        ' The name filter above applies only to properties; marked fields are sent
                        ' whatever their name.
                        memberValueSource = DirectCast(member, System.Reflection.PropertyInfo).GetValue(source, Nothing)
                        memberValueDestination = DirectCast(member, System.Reflection.PropertyInfo).GetValue(destination, Nothing)

                        If attr.ApplyRecursively Then
                            ' The same multiplier is passed down into nested objects.
                            Send(memberValueDestination, memberValueSource, multiplier)
                        Else

                            If member.Name = "ReferenceCash" OrElse member.Name = "CruxCash" Then
                                ' Cash prices are scaled, so a ReferenceCash of 4000 with
                                ' multiplier 0.5 becomes 2000; a Nothing source value converts to
                                ' 0 under CDbl.
                                DirectCast(member, System.Reflection.PropertyInfo).SetValue(destination, multiplier * CDbl(memberValueSource), Nothing)
                            ElseIf member.Name = "Knots" Then
                                ' Knots are rebuilt rather than shared: each key is multiplied and
                                ' the volatility kept, so strike 100 with volatility 0.2 and
                                ' multiplier 0.5 becomes strike 50 with volatility 0.2.
                                Dim smList As SortedList(Of Double, VolatilityItem) = TryCast(memberValueSource, SortedList(Of Double, VolatilityItem))
                                Dim dmList As New SortedList(Of Double, VolatilityItem)
                                ' If the source value is not a knot list, including Nothing, the
                                ' destination's knots are left unchanged.
                                If smList IsNot Nothing Then
                                    Dim dItem As VolatilityItem
                                    For Each pull As KeyValuePair(Of Double, VolatilityItem) In smList
                                        dItem = New VolatilityItem(pull.Key * multiplier, pull.Value.Volatility)
                                        ' Keyed by the new item's StrikeCash; two source strikes
                                        ' that scale to the same value leave only the later one.
                                        dmList.Item(dItem.StrikeCash) = dItem
                                    Next
                                    DirectCast(member, System.Reflection.PropertyInfo).SetValue(destination, dmList, Nothing)
                                End If
                            Else
                                ' Every other marked property is assigned unscaled.
                                DirectCast(member, System.Reflection.PropertyInfo).SetValue(destination, memberValueSource, Nothing)
                            End If

                        End If
                    End If

                Else
                    Tracing.ErrorTrace("SeriesChangeAttribute.Copy(), Invalid SeriesChangeAttribute application on member.")
                End If

            Next

            ' Send the profiles in the series to another series
            If TypeOf source Is ModelSeriesBase AndAlso TypeOf destination Is ModelSeriesBase Then

                Dim mdlseries1 As ModelSeriesBase = CType(source, ModelSeriesBase)

                Dim mdlseries2 As ModelSeriesBase = CType(destination, ModelSeriesBase)

                ' Each matching profile gets its own multiplier from the two markets, in place of
                ' the series-level one, which stays when either market is not found. For example,
                ' with PointValue 50 and 25, and MinPriceIncrement 0.25 and 0.5: 25/50 = 0.5, then
                ' 0.25 × 0.5 / 0.5 = 0.25.
                For Each mdlprofile1 As VolatilityProfileBase In mdlseries1

                    Dim mdlprofile2 As VolatilityProfileBase = Nothing
                    ' Only profiles whose expiry exists in both series are sent; the rest are left
                    ' alone.
                    If mdlseries2.TryGetProfile(mdlprofile1.ExpiryDate, mdlprofile2) Then
                        Dim market1 As Market = Nothing
                        Dim market2 As Market = Nothing
                        Dim profileMultiplier As Double = multiplier

                        ' Both markets must resolve; otherwise the pair is sent with the
                        ' multiplier this call received.
                        If mdlprofile1.TryGetUnderlyingMarket(market1) AndAlso mdlprofile2.TryGetUnderlyingMarket(market2) Then
                            ' The point value ratio is computed in Decimal and converted to Double
                            ' only once the whole expression is done.
                            Dim multiplier2 As Decimal = market2.PointValue / market1.PointValue
                            profileMultiplier = CType(market1.MinPriceIncrement * multiplier2 / market2.MinPriceIncrement, Double)
                        End If
                        ' The profile then goes through the same member walk, so any marked
                        ' ReferenceCash, CruxCash or Knots property on it is scaled by the
                        ' profile's own multiplier.
                        SeriesChangeAttribute.Send(mdlprofile2, mdlprofile1, profileMultiplier)
                    End If
                Next
            End If

        End Sub

    End Class

End Namespace
