' Provides a popup editor for a volatility profile's skew, where the skew is described as a crux
' point plus up to five points on each side, each placed at a standard deviation from the crux and
' priced as a volatility slope from its inner neighbour. SetValue loads the profile's knots into a
' SlopeData chain, and RebuildGrid shows that chain as grid rows. Each committed cell edit updates
' the chain, rebuilds the grid and, through TryApplyKnots, writes the configured points back as
' knots on the edit profile. It then copies them to the apply profile and raises ValueUpdated. The
' Base/Floated toggle changes only how point strikes are displayed and which cells can be edited.
Imports DALLEDEX.APIPlus
Imports T4.T4ModelEditor.Grid
Imports DALLEDEX.T4Grid

Namespace ModelManagement.GridEditors

    Partial Class StdDevEditorPopupForm
        Implements T4Grid.UserEdit.Editors.IPopupEditorForm, ISkewBuildingMethod

#Region " Declares "

        ''' <summary>
        ''' Profile being edited, found by expiry in the series that TryCopySeries returns for
        ''' moProfileApply; TryApplyKnots writes knots here first.
        ''' </summary>
        Private moProfileEdit As VolatilityProfileBase
        ''' <summary>
        ''' Profile passed in through SetValue; it receives the edit profile's reference cash, TIY
        ''' and knots after each edit or delete that TryApplyKnots accepts.
        ''' </summary>
        Private moProfileApply As VolatilityProfileBase
        ''' <summary>
        ''' ATM cash from Init, passed to GetFloatedCash when points are shown or edited in floated
        ''' mode.
        ''' </summary>
        Private mdblAtmCash As System.Nullable(Of Double)
        ''' <summary>
        ''' Market used for every price conversion between display text, price and cash, and for the
        ''' one-increment gap between neighbouring strikes.
        ''' </summary>
        Private moSampleStrike As Market
        ''' <summary>
        ''' Base volatilities keyed by strike cash; the first and last keys are the default strike
        ''' bounds when the crux point is edited.
        ''' </summary>
        Private moBaseVols As SortedList(Of Double, VolatilityItem) = Nothing
        Private moSlopeData As SlopeData
        ''' <summary>
        ''' False shows stored (base) strikes; True shows strikes rebuilt from each point's standard
        ''' deviation around the floated reference cash.
        ''' </summary>
        Private mblnFloatedStrikes As Boolean
        Private mobuttoncontroller As T4Grid.UserEdit.ButtonController
        ''' <summary>
        ''' Time in years taken from the model in SetValue; every standard deviation to strike
        ''' conversion uses it, and it is stored as the profile's StandardDevTIY.
        ''' </summary>
        Private mdblTIY As System.Nullable(Of Double)

#End Region

#Region " GridData "

        ''' <summary>
        ''' Column data indices; they must match the element order of the arrays built in
        ''' CreateRowData, since each cell reads RowData at these positions.
        ''' </summary>
        Private Class GridData
            Public Const Tag As Integer = 0
            Public Const Label As Integer = 1
            Public Const Point As Integer = 2
            Public Const StdDev As Integer = 3
            Public Const SlopeBetween As Integer = 4
            Public Const Volatility As Integer = 5
            Public Const DeleteButton As Integer = 6
        End Class

#End Region

#Region " Classes "

        ''' <summary>
        ''' Ordered chain of eleven slope points: five upside points, then the crux, then five
        ''' downside points. Upside points sit toward First and hold higher strikes. Downside points
        ''' sit toward Last and hold lower strikes. Each point's volatility is its Reference's
        ''' volatility plus its slope, so edits ripple outward from the changed point.
        ''' </summary>
        Private Class SlopeData
            Implements IEnumerable

#Region " Declares "

            ''' <summary>
            ''' Stays empty until Init adds the items in display order: 5th upside first, crux in
            ''' the middle, 5th downside last.
            ''' </summary>
            Private moSlopeData As New LinkedList(Of SlopeDataItem)
            Private crux As SlopeDataItem
            Private cs1 As SlopeDataItem
            Private cs2 As SlopeDataItem
            Private cs3 As SlopeDataItem
            Private cs4 As SlopeDataItem
            Private cs5 As SlopeDataItem
            Private ps1 As SlopeDataItem
            Private ps2 As SlopeDataItem
            Private ps3 As SlopeDataItem
            Private ps4 As SlopeDataItem
            Private ps5 As SlopeDataItem

#End Region

#Region " Constructors "

            ''' <summary>
            ''' Wires every point's Reference to its inner neighbour (the crux for both first
            ''' points), and gives all non-crux points the crux for standard deviation math, so
            ''' changing an inner point can be recomputed outward.
            ''' </summary>
            Public Sub New(ByVal tiy As System.Nullable(Of Double))
                crux = New SlopeDataItem("crux", Nothing, tiy, Nothing, Nothing)
                cs1 = New SlopeDataItem("1st upside", crux, tiy, Nothing, crux)
                cs2 = New SlopeDataItem("2nd upside", cs1, tiy, Nothing, crux)
                cs3 = New SlopeDataItem("3rd upside", cs2, tiy, Nothing, crux)
                cs4 = New SlopeDataItem("4th upside", cs3, tiy, Nothing, crux)
                cs5 = New SlopeDataItem("5th upside", cs4, tiy, Nothing, crux)
                ps1 = New SlopeDataItem("1st downside", crux, tiy, Nothing, crux)
                ps2 = New SlopeDataItem("2nd downside", ps1, tiy, Nothing, crux)
                ps3 = New SlopeDataItem("3rd downside", ps2, tiy, Nothing, crux)
                ps4 = New SlopeDataItem("4th downside", ps3, tiy, Nothing, crux)
                ps5 = New SlopeDataItem("5th downside", ps4, tiy, Nothing, crux)
            End Sub

#End Region

#Region " Methods "

            ''' <summary>
            ''' Fills the chain from knots sorted by strike. Each call appends all eleven items
            ''' again, so SetValue creates a fresh SlopeData before calling it.
            ''' </summary>
            Public Sub Init(ByVal knots As SortedList(Of Double, VolatilityItem), ByVal cruxcash As System.Nullable(Of Double))
                moSlopeData.AddFirst(cs5)
                moSlopeData.AddLast(cs4)
                moSlopeData.AddLast(cs3)
                moSlopeData.AddLast(cs2)
                moSlopeData.AddLast(cs1)
                moSlopeData.AddLast(crux)
                moSlopeData.AddLast(ps1)
                moSlopeData.AddLast(ps2)
                moSlopeData.AddLast(ps3)
                moSlopeData.AddLast(ps4)
                moSlopeData.AddLast(ps5)
                ' With no crux cash nothing is loaded; with no knots only the crux strike is set.
                If cruxcash IsNot Nothing Then
                    If knots.Count = 0 Then
                        Dim sdcrux As SlopeDataItem = Nothing
                        If TryGetValue("crux", sdcrux) Then
                            sdcrux.StrikeCash = cruxcash
                        End If
                    ElseIf knots.Count > 0 Then
                        Dim kiCrux As VolatilityItem = Nothing
                        ' Knots are used only when the crux cash matches a knot key exactly;
                        ' otherwise the chain stays empty.
                        If knots.TryGetValue(cruxcash, kiCrux) Then
                            ' Copies the knots into a linked list so the loop can walk outward
                            ' from the crux knot in both directions.
                            Dim lkKnots As New LinkedList(Of VolatilityItem)
                            For Each ki As VolatilityItem In knots.Values()
                                lkKnots.AddLast(ki)
                            Next
                            ' Find the node for the crux point.
                            Dim nodeCenter As LinkedListNode(Of VolatilityItem) = lkKnots.Find(kiCrux)
                            Dim nodeUp As LinkedListNode(Of VolatilityItem) = nodeCenter
                            Dim nodeDown As LinkedListNode(Of VolatilityItem) = nodeCenter
                            Dim nodeSlopeCrux As LinkedListNode(Of SlopeDataItem) = Nothing
                            ' ===============================================================
                            ' Get the crux reference in the slope data.
                            Dim sdCrux As SlopeDataItem = Nothing
                            If TryGetValue("crux", sdCrux) Then
                                nodeSlopeCrux = moSlopeData.Find(sdCrux)
                                ' =====================================
                                ' Now we now have the node for the crux, so lets iterate in both directions calculating values.
                                Dim setUp As LinkedListNode(Of SlopeDataItem) = nodeSlopeCrux
                                Dim setDown As LinkedListNode(Of SlopeDataItem) = nodeSlopeCrux
                                ' The crux takes the crux knot's strike and volatility directly;
                                ' every outer point is expressed as a slope from its inner
                                ' neighbour.
                                nodeSlopeCrux.Value.StrikeCash = nodeCenter.Value.StrikeCash
                                nodeSlopeCrux.Value.SetVolatility(nodeCenter.Value.Volatility)
                                ' Stops when knots run out or when all five upside points are
                                ' filled, so knots beyond the fifth are ignored.
                                While nodeUp.Next IsNot Nothing AndAlso setUp.Previous IsNot Nothing
                                    ' ===============================================
                                    ' Move in the upside direction.
                                    nodeUp = nodeUp.Next
                                    setUp = setUp.Previous
                                    ' Setting the strike first does nothing to volatility because
                                    ' the fresh item has no slope yet. The slope assignment then
                                    ' sets volatility to reference vol plus slope, which equals
                                    ' the knot vol. Example: crux 100 at 0.20 and next knot 110 at
                                    ' 0.22 gives 1st upside strike 110, slope 0.02, vol 0.22.
                                    setUp.Value.StrikeCash = nodeUp.Value.StrikeCash
                                    setUp.Value.SlopeBetween = nodeUp.Value.Volatility - setUp.Value.Reference.VolatilityAtStrike
                                End While
                                ' Mirror of the upside walk: lower-strike knots fill the downside
                                ' points toward Last.
                                While nodeDown.Previous IsNot Nothing AndAlso setDown.Next IsNot Nothing
                                    ' =================================================
                                    ' Move in the downside direction.
                                    nodeDown = nodeDown.Previous
                                    setDown = setDown.Next
                                    setDown.Value.StrikeCash = nodeDown.Value.StrikeCash
                                    setDown.Value.SlopeBetween = nodeDown.Value.Volatility - setDown.Value.Reference.VolatilityAtStrike
                                End While
                            End If
                            ' ===============================================================
                        End If
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Sets one point's strike, which also recalculates its volatility. The points outside
            ''' it then re-derive their strikes from their cached standard deviations.
            ''' </summary>
            Public Sub SetStrike(ByVal name As String, ByVal strikecash As System.Nullable(Of Double))
                Dim sd As SlopeDataItem = Nothing
                If TryGetValue(name, sd) Then
                    Dim node As LinkedListNode(Of SlopeDataItem) = moSlopeData.Find(sd)
                    node.Value.StrikeCash = strikecash
                    ' ==========================
                    ' At this point we need to update all of the strikes and slopes.
                    If node.Value.Name.Contains("upside") Then
                        ' =======================================================
                        ' We need to cascade the changes up the linked list.
                        While node IsNot moSlopeData.First
                            node = node.Previous
                            node.Value.RecalculateStrike()
                        End While
                    ElseIf node.Value.Name.Contains("downside") Then
                        ' =========================================================
                        ' We need to cascade the changes down the linked list.
                        While node IsNot moSlopeData.Last
                            node = node.Next
                            node.Value.RecalculateStrike()
                        End While
                    Else
                        ' A crux strike change moves the centre, so every other point re-derives
                        ' its strike from its cached standard deviation around the new crux
                        ' strike.
                        For Each item As SlopeDataItem In moSlopeData
                            If item.Name <> "crux" Then
                                ' RecalculateStrike re-applies the cached value; a point whose
                                ' standard deviation was never computed (getter not yet called)
                                ' keeps its strike.
                                item.RecalculateStrike()
                            End If
                        Next
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Changing a slope shifts the edited point's vol and every point outside it by the
            ''' same amount. Example: crux 0.20, 1st upside slope 0.02 to 0.03 gives 0.23, and a 2nd
            ''' upside with slope 0.01 moves from 0.23 to 0.24.
            ''' </summary>
            Public Sub SetSlopeBetween(ByVal name As String, ByVal slopebetween As System.Nullable(Of Double))
                ' The crux has no reference, so a slope on it is ignored.
                If name <> "crux" Then
                    Dim sd As SlopeDataItem = Nothing
                    If TryGetValue(name, sd) Then
                        Dim node As LinkedListNode(Of SlopeDataItem) = moSlopeData.Find(sd)
                        node.Value.SlopeBetween = slopebetween
                        ' ==========================
                        ' At this point we need to update all of the strikes and slopes.
                        If node.Value.Name.Contains("upside") Then
                            ' =======================================================
                            ' We need to cascade the changes up the linked list.
                            While node IsNot moSlopeData.First
                                node = node.Previous
                                ' Each outer point adds its own unchanged slope to the
                                ' just-updated inner vol, so the walk must go strictly outward.
                                node.Value.RecalculateVolatilty()
                            End While
                        ElseIf node.Value.Name.Contains("downside") Then
                            ' =========================================================
                            ' We need to cascade the changes down the linked list.
                            While node IsNot moSlopeData.Last
                                node = node.Next
                                node.Value.RecalculateVolatilty()
                            End While
                        End If
                    End If
                End If
            End Sub

            ''' <summary>
            ''' A null volatility is ignored.
            ''' </summary>
            Public Sub SetCruxVolatility(ByVal volatility As System.Nullable(Of Double))
                If volatility IsNot Nothing Then
                    Dim sd As SlopeDataItem = Nothing
                    If TryGetValue("crux", sd) Then
                        ' =====================================================
                        ' Set the crux volatility, and then recalculate the volatility for the entire chain.
                        sd.SetVolatility(volatility)
                        Dim nodecrux As LinkedListNode(Of SlopeDataItem) = moSlopeData.Find(sd)
                        Dim nodeup As LinkedListNode(Of SlopeDataItem) = nodecrux
                        Dim nodedown As LinkedListNode(Of SlopeDataItem) = nodecrux
                        ' For each outer point, vol is recomputed from its slope, then its strike
                        ' is recomputed from its cached standard deviation using the new crux vol.
                        ' Both sides are processed independently, inner to outer.
                        While nodeup IsNot moSlopeData.First
                            nodeup = nodeup.Previous
                            nodeup.Value.RecalculateVolatilty()
                            nodeup.Value.RecalculateStrike()
                        End While
                        While nodedown IsNot moSlopeData.Last
                            nodedown = nodedown.Next
                            nodedown.Value.RecalculateVolatilty()
                            nodedown.Value.RecalculateStrike()
                        End While
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Linear scan by name. Names are unique in the chain, so at most one match exists.
            ''' When nothing matches, slopeitem is left as passed and False is returned.
            ''' </summary>
            Public Function TryGetValue(ByVal name As String, ByRef slopeitem As SlopeDataItem) As Boolean
                Dim blnRet As Boolean = False
                For Each sip As SlopeDataItem In moSlopeData
                    If sip.Name = name Then
                        slopeitem = sip
                        blnRet = True
                    End If
                Next
                Return blnRet
            End Function

            Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
                Return moSlopeData.GetEnumerator()
            End Function

            ''' <summary>
            ''' The crux is always editable. An upside point is editable only when its inner
            ''' neighbour (Next) has both strike and vol, and a downside point only when its inner
            ''' neighbour (Previous) does. Points therefore unlock one at a time outward from the
            ''' crux.
            ''' </summary>
            Public Function IsEditable(ByVal item As SlopeDataItem) As Boolean
                Dim blnRet As Boolean = False
                Try
                    Dim node As LinkedListNode(Of SlopeDataItem) = moSlopeData.Find(item)
                    Dim nodeCheck As LinkedListNode(Of SlopeDataItem) = Nothing
                    If item.Name.Contains("crux") = False Then
                        If item.Name.Contains("upside") Then
                            nodeCheck = node.Next
                        ElseIf item.Name.Contains("downside") Then
                            nodeCheck = node.Previous
                        End If
                        If nodeCheck IsNot Nothing AndAlso nodeCheck.Value IsNot Nothing AndAlso nodeCheck.Value.IsConfigured = True Then
                            blnRet = True
                        End If
                    Else
                        blnRet = True
                    End If
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
                Return blnRet
            End Function

            ''' <summary>
            ''' Empties a point and closes the gap by moving every outer point one place inward, so
            ''' configured points stay contiguous from the crux.
            ''' </summary>
            Public Sub ClearItem(ByVal item As SlopeDataItem)
                Try
                    Dim node As LinkedListNode(Of SlopeDataItem) = moSlopeData.Find(item)
                    If node IsNot Nothing AndAlso node.Value IsNot Nothing Then
                        item.Clear()
                        ' Walks outward: each outer point is copied into the inner slot, then
                        ' cleared. Example: deleting 2nd upside moves 3rd into 2nd, 4th into 3rd,
                        ' 5th into 4th, and leaves 5th empty.
                        If item.Name.Contains("upside") Then
                            ' Shift all of the higher slopes down.
                            While node.Previous IsNot Nothing
                                ' CopyTo recomputes the slope against the receiving slot's
                                ' reference, so the copied strike and vol are kept and only the
                                ' slope changes.
                                node.Previous.Value.CopyTo(node.Value)
                                ' Load the next up one, with the data of the nest.
                                node.Previous.Value.Clear()
                                node = node.Previous
                            End While
                        ElseIf item.Name.Contains("downside") Then
                            ' Shift all of the lower slopes up.
                            While node.Next IsNot Nothing
                                node.Next.Value.CopyTo(node.Value)
                                ' Load the next down one, with the data of the nest.
                                node.Next.Value.Clear()
                                node = node.Next
                            End While
                        End If
                    End If
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End Sub

#End Region

#Region " Properties "

            ''' <summary>
            ''' Exposes the raw list so the form can read a point's neighbours when bounding strike
            ''' and standard deviation edits.
            ''' </summary>
            Public ReadOnly Property LinkedSlopeData As LinkedList(Of SlopeDataItem)
                Get
                    Return moSlopeData
                End Get
            End Property

#End Region

        End Class

        ''' <summary>
        ''' One point of the chain. It keeps its own strike, slope and vol, and derives its standard
        ''' deviation from its strike relative to the crux. Vol follows Reference vol + slope
        ''' whenever both are known.
        ''' </summary>
        Private Class SlopeDataItem

#Region " Declares "

            ''' <summary>
            ''' Inner neighbour whose vol this point's slope is added to; Nothing only for the crux.
            ''' </summary>
            Private moReference As SlopeDataItem
            Private mdblVolatility As System.Nullable(Of Double)
            Private mdblSlopeBetween As System.Nullable(Of Double)
            Private mdblStrikeCash As System.Nullable(Of Double)
            ''' <summary>
            ''' Cached standard deviation, written by the getter and the setter; RecalculateStrike
            ''' reuses it.
            ''' </summary>
            Private mdblStdDeviation As System.Nullable(Of Double)
            Private mstrName As String
            ''' <summary>
            ''' The crux point used as centre for standard deviation conversions; Nothing for the
            ''' crux itself.
            ''' </summary>
            Private msdCrux As SlopeDataItem
            Private mdblTIY As System.Nullable(Of Double)

#End Region

#Region " Constructors "

            ''' <summary>
            ''' The crux argument is given for every point but the crux, and no caller in this file
            ''' passes volatilityatstrike.
            ''' </summary>
            Public Sub New(ByVal name As String, ByVal reference As SlopeDataItem, ByVal tiy As System.Nullable(Of Double), Optional ByVal volatilityatstrike As System.Nullable(Of Double) = Nothing, Optional ByVal crux As SlopeDataItem = Nothing)
                mstrName = name
                moReference = reference
                mdblTIY = tiy
                If volatilityatstrike IsNot Nothing Then
                    mdblVolatility = volatilityatstrike
                End If
                If crux IsNot Nothing Then
                    msdCrux = crux
                End If
            End Sub

#End Region

#Region " Methods "

            Public Sub RecalculateVolatilty()
                ' Vol stays as it was when the reference vol or the slope is unknown.
                If moReference IsNot Nothing AndAlso moReference.VolatilityAtStrike IsNot Nothing AndAlso mdblSlopeBetween IsNot Nothing Then
                    mdblVolatility = Reference.VolatilityAtStrike + mdblSlopeBetween
                End If
            End Sub

            ''' <summary>
            ''' Re-running the setter with the cached value re-derives strike cash from the current
            ''' crux strike, crux vol and TIY.
            ''' </summary>
            Public Sub RecalculateStrike()
                StandardDeviation = mdblStdDeviation
            End Sub

            Public Sub SetVolatility(ByVal volatility As System.Nullable(Of Double))
                mdblVolatility = volatility
            End Sub

            Public Sub Clear()
                mdblSlopeBetween = Nothing
                mdblStdDeviation = Nothing
                mdblStrikeCash = Nothing
                mdblVolatility = Nothing
            End Sub

            ''' <summary>
            ''' Copies strike and vol into item, then recomputes item's slope against item's own
            ''' reference. Nullable subtraction gives Nothing when either vol is missing, which
            ''' leaves the copied vol unchanged.
            ''' </summary>
            Public Sub CopyTo(ByRef item As SlopeDataItem)
                item.StrikeCash = Me.StrikeCash()
                item.SetVolatility(Me.VolatilityAtStrike())
                item.SlopeBetween = item.VolatilityAtStrike() - item.Reference.VolatilityAtStrike()
            End Sub

#End Region

#Region " Properties "

            Public ReadOnly Property Reference As SlopeDataItem
                Get
                    Return moReference
                End Get
            End Property

            Public ReadOnly Property Name As String
                Get
                    Return mstrName
                End Get
            End Property

            Public ReadOnly Property VolatilityAtStrike As System.Nullable(Of Double)
                Get
                    Return mdblVolatility
                End Get
            End Property

            ''' <summary>
            ''' A point counts as a knot only when it has both strike and vol; TryApplyKnots,
            ''' IsEditable and the delete button rely on this.
            ''' </summary>
            Public ReadOnly Property IsConfigured As Boolean
                Get
                    Return mdblStrikeCash IsNot Nothing AndAlso mdblVolatility IsNot Nothing
                End Get
            End Property

            Public Property StrikeCash As System.Nullable(Of Double)
                Get
                    Return mdblStrikeCash
                End Get
                Set(ByVal value As System.Nullable(Of Double))
                    mdblStrikeCash = value
                    ' Now a valid value was added, now we can calculate volatility.
                    RecalculateVolatilty()
                End Set
            End Property

            Public Property SlopeBetween As System.Nullable(Of Double)
                Get
                    Return mdblSlopeBetween
                End Get
                Set(ByVal value As System.Nullable(Of Double))
                    mdblSlopeBetween = value
                    RecalculateVolatilty()
                End Set
            End Property

            ''' <summary>
            ''' Reading this property also refreshes the cache. The crux is always 0. Other points
            ''' recompute from strike cash when they and the crux exist, otherwise they return the
            ''' last cached value.
            ''' </summary>
            Public Property StandardDeviation As System.Nullable(Of Double)
                Get
                    If Name = "crux" Then
                        mdblStdDeviation = 0
                    Else
                        If mdblStrikeCash IsNot Nothing AndAlso msdCrux IsNot Nothing Then
                            mdblStdDeviation = DALLEDEX.APIPlus.StdDevDTE.GetImpliedStandardDeviation(mdblStrikeCash, msdCrux.StrikeCash, msdCrux.VolatilityAtStrike, mdblTIY)
                        End If
                    End If
                    Return mdblStdDeviation
                End Get
                Set(ByVal value As System.Nullable(Of Double))
                    ' Writes mdblStrikeCash directly, bypassing the StrikeCash setter, so vol is
                    ' not recalculated. Strike is unchanged until the crux has both vol and
                    ' strike.
                    mdblStdDeviation = value
                    If mdblStdDeviation IsNot Nothing AndAlso msdCrux IsNot Nothing AndAlso msdCrux.VolatilityAtStrike IsNot Nothing AndAlso msdCrux.StrikeCash IsNot Nothing Then
                        mdblStrikeCash = DALLEDEX.APIPlus.StdDevDTE.GetStrikeCashFromStandardDeviation(mdblStdDeviation, msdCrux.VolatilityAtStrike, msdCrux.StrikeCash, mdblTIY)
                    End If
                End Set
            End Property

#End Region

        End Class

#End Region

#Region " Constructors & Destructors "

        ''' <summary>
        ''' Builds the grid and captions first, then hands the form to initializeaction, which is
        ''' expected to call Init; a missing action throws after the grid is built.
        ''' </summary>
        Friend Sub New(ByVal initializeaction As Action(Of ISkewBuildingMethod))
            InitializeComponent()
            InitGrid()
            InitScreenText()
            Me.Size = New Size(453, 315)
            If initializeaction Is Nothing Then
                Throw New Exception("StdDevEditorPopupForm::Init initializeaction cannot be nothing")
            Else
                initializeaction(Me)
            End If
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' Creates the seven grid columns in GridData order, with shared editors for slope (may be
        ''' negative) and vol (at least 0.0001). Standard deviation editors are built per row in
        ''' grdSlope_CustomGridCellEditor.
        ''' </summary>
        Private Sub InitGrid()
            Dim dblSpinner As New T4Grid.UserEdit.Editors.NumericSpinEditor
            With dblSpinner
                .DisplayDecimals = 5
                .Increment = 0.0001D
                .ValueRange = New T4Grid.Types.Range(Of Decimal)(-9999.9999D, 9999.9999D)
            End With
            Dim dblSpinner2 As New T4Grid.UserEdit.Editors.NumericSpinEditor
            With dblSpinner2
                .DisplayDecimals = 5
                .Increment = 0.0001D
                .ValueRange = New T4Grid.Types.Range(Of Decimal)(0.0001D, 9999.9999D)
            End With
            Dim bpCash As New NumPicker2
            With bpCash
                .Maximum = 9999999999D
                .Minimum = -9999999999D
                .Multiline = True
            End With
            ' ============================================================================================
            ' Setup Evented Grid.
            ' Setup default columns.
            Dim column As GridColumn = grdSlope.AddColumn("tag", "tag")
            column.DataIndex = GridData.Tag
            column.Tag = "tag"
            column.Visible = False
            column.Width = 75

            column = grdSlope.AddColumn("Label", ResourceManager.GetResourceString(Me.GetType, "Label"))
            column.DataIndex = GridData.Label
            column.Tag = "label"
            column.Visible = True
            column.Width = 90
            column.FixedLocation = T4Grid.ColumnFixedLocation.Left

            column = grdSlope.AddColumn("Point", ResourceManager.GetResourceString(Me.GetType, "Point"))
            column.DataIndex = GridData.Point
            column.Tag = "point"
            column.Visible = True
            column.Width = 100
            column.ColumnEditor = bpCash

            column = grdSlope.AddColumn("StdDev", ResourceManager.GetResourceString(Me.GetType, "Standard Deviation"))
            column.DataIndex = GridData.StdDev
            column.Tag = "stddev"
            column.Visible = True
            column.FormatType = FormatType.Numeric
            column.FormatString = "{0:#.000}"
            column.Editable = True
            column.Width = 75

            column = grdSlope.AddColumn("SlopeBetween", ResourceManager.GetResourceString(Me.GetType, "Slope Between"))
            column.DataIndex = GridData.SlopeBetween
            column.Tag = "slopebetween"
            column.FormatType = FormatType.Numeric
            column.FormatString = "{0:#.00000}"
            column.Width = 75
            column.Editable = True
            column.Visible = True
            column.ColumnEditor = dblSpinner

            column = grdSlope.AddColumn("VolAtPoint", ResourceManager.GetResourceString(Me.GetType, "Vol At Point"))
            column.DataIndex = GridData.Volatility
            column.Tag = "volatpoint"
            column.Visible = True
            column.Editable = True
            column.FormatString = "{0:#.00000}"
            column.FormatType = FormatType.Numeric
            column.Width = 75
            column.ColumnEditor = dblSpinner2

            column = grdSlope.AddColumn("Delete", "")
            column.DataIndex = GridData.DeleteButton
            column.Tag = "delete"
            column.Visible = True
            column.ValueTemplate = "XXX"
            column.Width = 20
            mobuttoncontroller = New T4Grid.UserEdit.ButtonController(grdSlope)
            ThemeController.ApplyThemeToGrid(grdSlope)
        End Sub

        ''' <summary>
        ''' Runs before Init and SetValue, when mblnFloatedStrikes is still False, so the button
        ''' starts as Base Points.
        ''' </summary>
        Private Sub InitScreenText()
            ' ==================================
            ' Set the button text and close images.
            btnClose.Text = ResourceManager.GetResourceString(Me.GetType, String.Format("Close"))
            If mblnFloatedStrikes = True Then
                btnFloatStrikes.Text = ResourceManager.GetResourceString(Me.GetType, String.Format("Floated Points"))
            Else
                btnFloatStrikes.Text = ResourceManager.GetResourceString(Me.GetType, String.Format("Base Points"))
            End If
        End Sub

        ''' <summary>
        ''' Colours a row by whether IsEditable allows it (crux style, editor style or disabled
        ''' style), then greys the Point cell of every row except the crux in base mode.
        ''' </summary>
        Private Sub grdSlope_CustomCellStyle(ByVal sender As Object, ByVal e As CustomCellStyleEventArgs) Handles grdSlope.CustomCellStyle
            e.Style.TextAlignment = T4Grid.TextAlignment.MiddleRight
            e.Style.ForeColor = Color.Black
            Dim name As String = e.Row.RowData(GridData.Tag).ToString()
            Dim item As SlopeDataItem = Nothing
            If moSlopeData.TryGetValue(name, item) Then
                If moSlopeData.IsEditable(item) Then
                    If item.Name = "crux" Then
                        e.Style.BackColor = Theme.Instance.Styles.CruxDisplayStyle.BackColor
                        e.Style.ForeColor = Theme.Instance.Styles.CruxDisplayStyle.FontColor
                    Else
                        e.Style.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
                        e.Style.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
                    End If
                Else
                    e.Style.BackColor = Theme.Instance.Styles.EditorDisabledDisplay.BackColor
                    e.Style.ForeColor = Theme.Instance.Styles.EditorDisabledDisplay.FontColor
                End If
            End If
            If e.Column.DataIndex = GridData.Point Then
                ' Point cells look editable only for the crux in base mode, matching the editor
                ' rule in grdSlope_CustomGridCellEditor.
                If mblnFloatedStrikes = True OrElse item.Name <> "crux" Then
                    ' Strikes can be edited only for the crux with base points.
                    e.Style.BackColor = Theme.Instance.Styles.EditorDisabledDisplay.BackColor
                    e.Style.ForeColor = Theme.Instance.Styles.EditorDisabledDisplay.FontColor
                End If
            End If
        End Sub

        Private Sub grdSlope_EditValueCommitted(ByVal sender As Object, ByVal e As T4Grid.GridEditorEventArgs) Handles grdSlope.EditValueCommitted
            ' Values are compared as text, so a commit that leaves the shown value unchanged does
            ' nothing.
            If e.NewValue.ToString() <> e.OldValue.ToString() Then
                Dim name As String = e.Row.RowData(GridData.Tag).ToString()
                Dim item As SlopeDataItem = Nothing
                If moSlopeData.TryGetValue(name, item) Then
                    Select Case e.Column.DataIndex
                        Case GridData.Point
                            ' ===============
                            ' Edited a strike, so we must set the value from the object, and then
                            ' use it to calculate standard deviation at strike, then the vol at strike.
                            ' =================================================================================
                            ' First we get the lower and upper bounds of the trust region that stryke can be set to.
                            Dim lbound As System.Nullable(Of Double) = (From v In moBaseVols Select v.Key).FirstOrDefault
                            Dim ubound As System.Nullable(Of Double) = (From v In moBaseVols Select v.Key).LastOrDefault
                            If moSlopeData.IsEditable(item) Then
                                ' If the strike value is editable, then do the comparative to lower bound to see what the
                                ' caller sent was less than our lowest.
                                Dim nodeargs As LinkedListNode(Of SlopeDataItem) = Nothing
                                Select Case item.Name
                                    Case "crux"
                                        ' Leave the lower and upper bounds to what they are set to... the base range to expand the slope region.
                                    Case Else
                                        nodeargs = moSlopeData.LinkedSlopeData.Find(item)
                                        If nodeargs.Previous IsNot Nothing AndAlso nodeargs.Previous.Value.StrikeCash IsNot Nothing Then
                                            ' For both sides Previous holds the higher strike and
                                            ' Next the lower. The point is therefore kept one
                                            ' increment inside its neighbours. Example: with
                                            ' neighbours at 110 and 130 and an increment worth
                                            ' 0.5, the range is 110.5 to 129.5.
                                            ubound = nodeargs.Previous.Value.StrikeCash - Price.IncrementsToCash(moSampleStrike, 1)
                                        End If
                                        If nodeargs.Next IsNot Nothing AndAlso nodeargs.Next.Value.StrikeCash IsNot Nothing Then
                                            lbound = nodeargs.Next.Value.StrikeCash + Price.IncrementsToCash(moSampleStrike, 1)
                                        End If
                                End Select
                                ' Convert the strike to cash.
                                Dim strike As System.Nullable(Of Double) = Price.ToCash(moSampleStrike, Price.FromDisplay(moSampleStrike, e.NewValue.ToString()))
                                ' Clamps the entered strike into [lbound, ubound]; the crux is not
                                ' clamped.
                                If item.Name.Contains("upside") Then
                                    ' If the crux is being managed, then pick the minimum of ubound and the set value- ubound will be smaller for the cruc.
                                    strike = Math.Min(ubound.Value, Math.Max(strike.Value, lbound.Value))
                                ElseIf item.Name.Contains("downside") Then
                                    ' If the crux is being managed, then pick the maximum value of lhound and the set value- lhound will be larger for the crux.
                                    strike = Math.Max(lbound.Value, Math.Min(strike.Value, ubound.Value))
                                End If
                                ' Stores the strike and lets SetStrike recompute vol and the outer
                                ' points' strikes.
                                moSlopeData.SetStrike(e.Row.RowData(GridData.Tag).ToString(), strike)
                            Else
                                ' Strike is not editable, so we just leave the strike as is. - Does not apply to crux
                            End If
                        Case GridData.SlopeBetween
                            ' SetSlopeBetween ignores the crux and cascades the new slope outward.
                            moSlopeData.SetSlopeBetween(e.Row.RowData(GridData.Tag).ToString(), CDbl(e.NewValue))
                        Case GridData.Volatility
                            ' This is similar to StdDev, as setting the crux will set all points all at once.
                            ' ===================
                            ' We will modfiy the slope offset to come up with a vol at strike that is computed
                            ' using the current standard deviation, at ATM, with current time.
                            If name = "crux" Then
                                ' This is a special case. Here we want to set the crux volatility, then set the mdblVolatility member
                                ' into the entire list of elements, so that we can set it by nature of the standard deviation and time.
                                ' ========
                                ' Strikes for everything else will be set by what the std devs are calculated to be.
                                moSlopeData.SetCruxVolatility(CDbl(e.NewValue))
                            Else
                                ' A vol typed on a non-crux point becomes a slope from its
                                ' reference. Example: reference 0.20, new vol 0.23 gives slope
                                ' 0.03, and outer points shift by the same 0.03 change.
                                Dim slope As System.Nullable(Of Double) = Nothing
                                Dim volnew As Double = CDbl(e.NewValue)
                                Dim volbase As System.Nullable(Of Double) = item.Reference.VolatilityAtStrike
                                slope = volnew - volbase
                                moSlopeData.SetSlopeBetween(name, slope)
                                ' =========================================================================
                                ' Recalculate Volatliy.
                            End If
                        Case GridData.StdDev
                            ' Moves only this point's strike to match the new standard deviation;
                            ' its vol and the other points are unchanged.
                            item.StandardDeviation = CDbl(e.NewValue)
                    End Select
                End If
                ' Rebuilds even when the tag was not found, so the grid always mirrors the chain
                ' after a commit.
                RebuildGrid()
                ' ==========================
                ' Try aplly the knots.
                If TryApplyKnots() = True Then
                    ' ===========================
                    ' Now set the apply the profile configuration and the knots to the apply profile.
                    moProfileApply.Config.ReferenceCash = moProfileEdit.Config.ReferenceCash
                    moProfileApply.Config.StandardDevTIY = moProfileEdit.Config.StandardDevTIY
                    Dim knots As SortedList(Of Double, VolatilityItem) = moProfileEdit.Config.Knots
                    moProfileApply.VolCalc.SetKnots(knots.Values)
                    ' ===================================================================================================
                    ' Raise the value updated event.
                    RaiseEvent ValueUpdated(Me, System.EventArgs.Empty)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Decides per cell whether an editor is shown. Non-editable rows get none. The crux Point
        ''' is editable only in base mode. Standard deviation gets a spinner bounded by the
        ''' neighbours, and the crux gets no slope or standard deviation editor.
        ''' </summary>
        Private Sub grdSlope_CustomGridCellEditor(ByVal sender As Object, ByVal e As CustomGridCellEditorEventArgs) Handles grdSlope.CustomGridCellEditor
            Dim name As String = e.Row.RowData(GridData.Tag).ToString()
            Dim item As SlopeDataItem = Nothing
            If moSlopeData.TryGetValue(name, item) Then
                If moSlopeData.IsEditable(item) = True Then
                    ' The entire row is disabled for now if it is not configured.
                    Select Case e.Column.DataIndex
                        Case GridData.Point
                            ' ==============================================================================================
                            ' The geneal concept, is that everything floats except the crue, so all editing is done on the
                            ' crux itself.
                            If mblnFloatedStrikes = False AndAlso item.Name = "crux" Then
                                Dim bpNum As NumPicker2 = TryCast(e.Editor, NumPicker2)
                                bpNum.Height = 30
                                With bpNum
                                    Dim strikecash As Double = item.StrikeCash.GetValueOrDefault()
                                    If mblnFloatedStrikes = True Then
                                        strikecash = moProfileEdit.VolCalc.GetFloatedCash(strikecash, mdblAtmCash)
                                    End If
                                    ' Opening the crux strike editor writes the current crux
                                    ' strike back through SetStrike, so every outer strike is
                                    ' re-derived from its cached standard deviation before
                                    ' editing.
                                    moSlopeData.SetStrike(e.Row.RowData(GridData.Tag).ToString(), strikecash)
                                    .Market = moSampleStrike
                                    ' The picker shows the strike as a price for moSampleStrike.
                                    .Value = Price.FromCash(moSampleStrike, strikecash)
                                End With
                            Else
                                ' Strikes can be edited only for the crux with base points.
                                e.Editor = Nothing
                            End If
                        Case GridData.StdDev
                            If item.Name = "crux" Then
                                ' Cannot configure the std dev for crux.
                                e.Editor = Nothing
                            Else
                                ' Standard deviations fall from the 5th upside to the 5th
                                ' downside, so each point is bounded by its neighbours, 0.01
                                ' inside. Example: 1st upside next to the crux (0) and a 2nd
                                ' upside at 1.5 gets 0.01 to 1.49. With no configured neighbours
                                ' the range is -10 to 10.
                                Dim dblSpinner As New T4Grid.UserEdit.Editors.NumericSpinEditor
                                With dblSpinner
                                    .DisplayDecimals = 3
                                    .Increment = 0.01D
                                    Dim nodeargs As LinkedListNode(Of SlopeDataItem) = moSlopeData.LinkedSlopeData.Find(item)
                                    Dim lbound As System.Nullable(Of Double) = -10.0
                                    Dim ubound As System.Nullable(Of Double) = 10.0
                                    If nodeargs.Previous IsNot Nothing AndAlso nodeargs.Previous.Value.StandardDeviation IsNot Nothing Then
                                        ubound = nodeargs.Previous.Value.StandardDeviation - .Increment
                                    End If
                                    If nodeargs.Next IsNot Nothing AndAlso nodeargs.Next.Value.StandardDeviation IsNot Nothing Then
                                        lbound = nodeargs.Next.Value.StandardDeviation + .Increment
                                    End If
                                    .ValueRange = New T4Grid.Types.Range(Of Decimal)(lbound.Value, ubound.Value)
                                End With
                                ' Registers the spinner under a key made of column and point name,
                                ' removing any earlier one with that key first.
                                e.Grid.RemoveEditor(String.Format("{0}_{1}", e.Column.DataIndex, item.Name))
                                e.Grid.AddEditor(String.Format("{0}_{1}", e.Column.DataIndex, item.Name), dblSpinner)
                                e.Editor = dblSpinner
                            End If
                        Case GridData.SlopeBetween
                            If item.Name = "crux" Then
                                ' Cannot modify the slope between for crux.
                                e.Editor = Nothing
                            End If
                    End Select
                Else
                    e.Editor = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only crux cells are reformatted: an empty vol shows the click-to-edit prompt, and
        ''' standard deviation always shows 0.
        ''' </summary>
        Private Sub grdSlope_CustomFormatCellDisplayText(ByVal sender As Object, ByVal e As T4Grid.CustomFormatTextEventArgs) Handles grdSlope.CustomFormatCellDisplayText

            Dim strItemName As String = CStr(e.Row.RowData(GridData.Tag))
            If strItemName = "crux" Then
                Select Case e.Column.DataIndex
                    Case GridData.Volatility
                        Dim strVolatility As String = CStr(e.Value)
                        If String.IsNullOrEmpty(strVolatility) = True Then
                            e.FormattedValue = ResourceManager.GetResourceString(Me.GetType(), "Click to edit...")
                        End If
                    Case GridData.StdDev
                        e.FormattedValue = "0"
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Turns every configured point into a knot keyed by strike cash and sets them on the edit
        ''' profile, along with the crux strike as reference cash and the current TIY. Returns True
        ''' when at least one knot was set.
        ''' </summary>
        Private Function TryApplyKnots() As Boolean
            Dim blnRet As Boolean = False
            Try
                ' ======================================================================
                ' enumerate all the configured items and then set them into the local copy that
                ' does not reference the actual points.
                Dim vols As New SortedList(Of Double, VolatilityItem)
                For Each sip As SlopeDataItem In moSlopeData
                    If sip.IsConfigured Then
                        ' SortedList.Add throws on a repeated strike; the catch then returns
                        ' False, since blnRet is still False at that point.
                        vols.Add(sip.StrikeCash, New VolatilityItem(sip.StrikeCash, sip.VolatilityAtStrike))
                    End If
                Next
                ' =================================================================================================
                ' Now we check to see if the number of knots is at least one, which there has to be
                ' a minimum of at least one, with the crux.
                If vols.Count > 0 Then
                    blnRet = True
                    ' Then get the crux value of the data to apply to the edit profile.
                    Dim sd As SlopeDataItem = Nothing
                    If moSlopeData.TryGetValue("crux", sd) Then
                        moProfileEdit.Config.ReferenceCash = sd.StrikeCash.Value
                    End If
                    ' Set the TIY as the standard deviation TIY into the vol profile, so when it re-calculates
                    ' the vols, the std dev stays constant.
                    moProfileEdit.Config.StandardDevTIY = mdblTIY
                    moProfileEdit.VolCalc.SetKnots(vols.Values)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return blnRet
        End Function

        ''' <summary>
        ''' Replaces all rows with one per point in chain order (5th upside at the top, 5th downside
        ''' at the bottom), inside a Begin/EndUpdate pair. Finally commits and ends the update even
        ''' when building a row fails.
        ''' </summary>
        Private Sub RebuildGrid()
            grdSlope.BeginUpdate()
            Try
                grdSlope.ClearRows()
                For Each sdi As SlopeDataItem In moSlopeData
                    Dim data() As Object = CreateRowData(sdi)
                    grdSlope.AddRow(data)
                Next
            Catch ex As Exception
                Tracing.ErrorTrace("StdDevEditorPopup_RebuildGrid(), Error: {0}", ex)
            Finally
                grdSlope.CommitChanges()
                grdSlope.EndUpdate()
            End Try
        End Sub

        Private Function CreateRowData(ByVal slopedata As SlopeDataItem) As Object()
            ' Placeholder row; it is replaced below for any point passed from RebuildGrid.
            Dim rowdata() As Object = New Object() {slopedata.Name, slopedata.Name, "", "", "", ""}
            If slopedata IsNot Nothing Then
                ' Reading StandardDeviation here also refreshes each point's cached value, which
                ' later RecalculateStrike calls rely on.
                Dim strikecash As System.Nullable(Of Double) = slopedata.StrikeCash
                ' ================================================================================================
                ' If the strikes are floated, then we have to recalculate the strikes from the standard dev.
                If mblnFloatedStrikes = True AndAlso strikecash IsNot Nothing Then
                    Dim cruxdata As SlopeDataItem = Nothing
                    If moSlopeData.TryGetValue("crux", cruxdata) Then
                        If cruxdata.VolatilityAtStrike IsNot Nothing Then
                            strikecash = StdDevDTE.GetStrikeCashFromStandardDeviation(slopedata.StandardDeviation.GetValueOrDefault(), cruxdata.VolatilityAtStrike, moProfileEdit.VolCalc.GetFloatedCash(moProfileEdit.Config.ReferenceCash, mdblAtmCash), mdblTIY)
                        End If
                    End If
                End If
                ' ======================================================================================
                ' Create and return the array.
                rowdata = New Object() {slopedata.Name, slopedata.Name, If(strikecash IsNot Nothing, Price.ToDisplay(moSampleStrike, Price.FromCash(moSampleStrike, strikecash)), ""), If(slopedata.StandardDeviation IsNot Nothing, String.Format("{0:.000}", slopedata.StandardDeviation), ""), If(slopedata.SlopeBetween IsNot Nothing, String.Format("{0:.00000}", slopedata.SlopeBetween), ""), If(slopedata.VolatilityAtStrike IsNot Nothing, String.Format("{0:.00000}", slopedata.VolatilityAtStrike), ""), If(slopedata.IsConfigured = True AndAlso slopedata.Name.Equals("crux") = False, New T4Grid.ButtonValue("X", AddressOf OnDelete, slopedata), Nothing)}
            End If
            Return rowdata
        End Function

        ''' <summary>
        ''' Deletes a point by shifting the outer points inward. It then pushes the result to both
        ''' profiles as an edit commit does, and redraws.
        ''' </summary>
        Private Sub OnDelete(ByVal state As Object)
            Try
                Dim data As SlopeDataItem = TryCast(state, SlopeDataItem)
                If data IsNot Nothing Then
                    moSlopeData.ClearItem(data)
                End If
                If TryApplyKnots() Then
                    moProfileApply.Config.ReferenceCash = moProfileEdit.Config.ReferenceCash
                    moProfileApply.Config.StandardDevTIY = moProfileEdit.Config.StandardDevTIY
                    Dim knots As SortedList(Of Double, VolatilityItem) = moProfileEdit.Config.Knots
                    moProfileApply.VolCalc.SetKnots(knots.Values())
                    RaiseEvent ValueUpdated(Me, System.EventArgs.Empty)
                End If

                RebuildGrid()

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Keeps the market and ATM cash for later conversions and floating, then keeps the popup
        ''' above other windows.
        ''' </summary>
        Public Sub Init(ByVal samplestrike As Market, ByVal timeinyears As System.Nullable(Of Double), ByVal atmcash As System.Nullable(Of Double), ByVal atmstrikecash As System.Nullable(Of Double)) Implements ISkewBuildingMethod.Init
            moSampleStrike = samplestrike
            mdblAtmCash = atmcash
            TopMost = True
            Me.Text = ResourceManager.GetResourceString(Me.GetType, "Standard Deviation Management")
        End Sub

        ''' <summary>
        ''' No extra screen area is claimed outside the form.
        ''' </summary>
        Public Function ContainsExPoint(pt As Point) As Boolean Implements T4Grid.UserEdit.Editors.IPopupEditorForm.ContainsExPoint
            Return False
        End Function

        ''' <summary>
        ''' The result is the edit profile, not the profile passed to SetValue.
        ''' </summary>
        Public Function GetValue() As Object Implements T4Grid.UserEdit.Editors.IPopupEditorForm.GetValue
            Return moProfileEdit
        End Function

        Public ReadOnly Property PopupResult As T4Grid.UserEdit.Editors.PopupResult Implements T4Grid.UserEdit.Editors.IPopupEditorForm.PopupResult
            Get
                ' Always Accepted, whichever way the popup is closed.
                Return T4Grid.UserEdit.Editors.PopupResult.Accepted
            End Get
        End Property

        ''' <summary>
        ''' Loads the chain from the profile's knots. The knots are first rescaled from the TIY they
        ''' were saved with to the model's current TIY, so standard deviations stay constant over
        ''' time.
        ''' </summary>
        Public Sub SetValue(val As Object) Implements T4Grid.UserEdit.Editors.IPopupEditorForm.SetValue
            moProfileApply = TryCast(val, VolatilityProfileBase)
            If moProfileApply IsNot Nothing Then
                Dim series As ModelSeriesBase = Nothing
                Dim profile As VolatilityProfileBase = Nothing
                ' Edits go to the profile found in the series from TryCopySeries; moProfileApply
                ' is touched only after a successful TryApplyKnots.
                If moProfileApply.Series.TryCopySeries(series) Then
                    If series.TryGetProfile(moProfileApply.ExpiryDate, profile) Then
                        moProfileEdit = profile
                    End If
                End If
            End If
            ' When val is not a VolatilityProfileBase or the lookup fails, moProfileEdit keeps
            ' whatever it held before.
            If moProfileEdit IsNot Nothing Then
                moBaseVols = moProfileEdit.VolCalc.GetBaseVolatilities()
                mdblTIY = moProfileEdit.Model.GetTimeInYears(False)
                ' ===============================================
                ' Get the crux vol
                Dim dblCruxVol As System.Nullable(Of Double) = moProfileEdit.VolCalc.GetCruxVolatility
                ' ===========================
                ' Create new slope data object.
                ' =============
                moSlopeData = New SlopeData(mdblTIY)
                Dim knots As SortedList(Of Double, VolatilityItem) = moProfileEdit.Config.Knots()
                knots = StdDevDTE.GetStandardDeviationTimeChangeKnots(knots, moProfileEdit.Config.ReferenceCash, dblCruxVol, moProfileEdit.Config.StandardDevTIY, mdblTIY)
                ' Reference cash is used as the crux cash, so it must match one of the rescaled
                ' knot keys for the chain to be filled.
                moSlopeData.Init(knots, moProfileEdit.Config.ReferenceCash)
                RebuildGrid()
            End If
        End Sub

#End Region

#Region " Events "

        ''' <summary>
        ''' Raised after each accepted edit or delete, once the apply profile has the new knots.
        ''' </summary>
        Public Event ValueUpdated(sender As Object, e As System.EventArgs) Implements T4Grid.UserEdit.Editors.IPopupEditorForm.ValueUpdated

#End Region

#Region " UI Events"

        Private Sub btnClose_MouseUp(sender As Object, e As MouseEventArgs) Handles btnClose.MouseUp
            Me.Close()
        End Sub

        ''' <summary>
        ''' Toggling changes the button caption, the displayed strikes, the greyed Point cells and
        ''' whether the crux strike can be edited; stored strikes stay as they are.
        ''' </summary>
        Private Sub FloatStrikes_Click(sender As Object, e As System.EventArgs) Handles btnFloatStrikes.Click
            mblnFloatedStrikes = Not mblnFloatedStrikes
            If mblnFloatedStrikes = True Then
                btnFloatStrikes.Text = ResourceManager.GetResourceString(Me.GetType, "Floated Points")
            Else
                btnFloatStrikes.Text = ResourceManager.GetResourceString(Me.GetType, "Base Points")
            End If
            RebuildGrid()
        End Sub

#End Region

    End Class

End Namespace
