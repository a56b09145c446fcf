' Holds one row of a firm board grid: a snapshot of an account's figures and, when built from a
' position, that position's figures too. The constructors read the account or position display
' values once into public fields, so later changes on the source show only when a new row is
' built. The grid reads and writes columns through the Item indexer, where FieldCount fixes 31
' columns numbered 0 to 30. UpdateData pushes this row's values into another row object so an
' existing grid row can be refreshed in place.
Imports DALLEDEX.T4Grid
Imports DALLEDEX.APIPlus

Namespace FirmBoard
	Public Class FirmBoardData
		Implements IGridDataObject

#Region " constructor "
		''' <summary>
		''' Builds a row for one position; the key joins the account's firm and the position's
		''' market ID with a pipe, so firm "F1" with market "M1" gives "F1|M1", giving each firm and
		''' market pair its own row key.
		''' </summary>
		Public Sub New(ByVal poPosition As Position, ByVal poTotalWorking As Object)
			Me.mAccountOnly = False

			'account properties
			UniqueID = poPosition.Account.Firm & "|" & poPosition.Display.MarketID

			' This account block matches the account-only constructor field for field; changing
			' one without the other would make the two kinds of row carry different account
			' columns.
			With poPosition.Account
				AcctBalance = .Display.Balance
				AcctMargin = .Display.Margin
				AcctAutoLiqAlertingMargin = .Display.AutoLiqAlertingMargin
				AcctPL = .Display.PL
				AcctOvernightUPL = .Display.OvernightUPL
				AcctRPL = .Display.RPL
				AcctUPL = .Display.UPL
				AcctStatus1 = .Status
				AcctStatus2 = .Display.Status
				AcctCash = .Display.Cash
				AcctNetEquity = .Display.NetEquity
				AcctFirm = .Display.Firm
				' The working total arrives as an untyped Object and is stored unchanged; it is
				' exposed as column 12.
				AcctTotalWorking = poTotalWorking
				AcctPremium = .Premium
				AcctFeesAndCommissions = .FeesAndCommissions
			End With

			With poPosition
				'position properties
				PosMarketID = .Display.MarketID
				PosMarket = .Display.Market
				PosPL = .Display.PL
				PosRPL = .Display.RPL
				PosUPL = .Display.UPL
				PosOvernightUPL = .Display.OvernightUPL
				PosNet = .Display.Net
				PosBuys = .Display.Buys
				PosSells = .Display.Sells
				PosWorkingBuys = .Display.WorkingBuys
				PosWorkingSells = .Display.WorkingSells
				PosMargin = .Display.Margin
				PosWorst = .Display.Worst
				' Keeps a reference to the position object itself, exposed as column 29 beside the
				' copied display values.
				PosPosition = poPosition
				PosPremium = .Premium
				PosFeesAndCommissions = .FeesAndCommissions
			End With
		End Sub

		''' <summary>
		''' Builds a row for an account with no position; the key is just the firm, and every Pos
		''' field stays at its default (Nothing for strings, 0 for numbers), which is what the
		''' indexer returns for columns 15 to 30.
		''' </summary>
		Public Sub New(ByVal poAccount As Account, ByVal poTotalWorking As Object)
			Me.mAccountOnly = True

			With poAccount
				'account properties
				UniqueID = .Firm

				AcctBalance = .Display.Balance
				AcctMargin = .Display.Margin
				AcctAutoLiqAlertingMargin = .Display.AutoLiqAlertingMargin
				AcctPL = .Display.PL
				AcctOvernightUPL = .Display.OvernightUPL
				AcctRPL = .Display.RPL
				AcctUPL = .Display.UPL
				AcctStatus1 = .Status
				AcctStatus2 = .Display.Status
				AcctCash = .Display.Cash
				AcctNetEquity = .Display.NetEquity
				AcctFirm = .Display.Firm
				AcctTotalWorking = poTotalWorking
				AcctPremium = .Premium
				AcctFeesAndCommissions = .FeesAndCommissions
			End With
		End Sub
#End Region

		''' <summary>
		''' True only for rows made by the account-only constructor; UpdateData reads it to decide
		''' whether position fields are copied.
		''' </summary>
		Public mAccountOnly As Boolean
		Public UniqueID As String

		''' <summary>
		''' Must equal the number of cases in Item, since the copy loop in UpdateData walks indices
		''' 0 to FieldCount - 1.
		''' </summary>
		Public ReadOnly Property FieldCount() As Integer _
			Implements IGridDataObject.FieldCount
			Get
				Return 31
			End Get
		End Property

		''' <summary>
		''' Copies this row's values onto the given object, not the other way round, so the argument
		''' is the row being refreshed.
		''' </summary>
		Public Sub UpdateData(ByVal poDataObject As T4Grid.IGridDataObject) _
			Implements IGridDataObject.UpdateData
			' When the target is also FirmBoardData the fields are assigned directly; UniqueID and
			' mAccountOnly are not copied on this path, so the target keeps its own key and kind.
			If TypeOf poDataObject Is FirmBoardData Then
				Dim loDataObject As FirmBoardData = CType(poDataObject, FirmBoardData)

				loDataObject.AcctBalance = Me.AcctBalance
				loDataObject.AcctMargin = Me.AcctMargin
				loDataObject.AcctPL = Me.AcctPL
				loDataObject.AcctOvernightUPL = Me.AcctOvernightUPL
				loDataObject.AcctRPL = Me.AcctRPL
				loDataObject.AcctUPL = Me.AcctUPL
				loDataObject.AcctStatus1 = Me.AcctStatus1
				loDataObject.AcctStatus2 = Me.AcctStatus2
				loDataObject.AcctCash = Me.AcctCash
				loDataObject.AcctNetEquity = Me.AcctNetEquity
				loDataObject.AcctFirm = Me.AcctFirm
				loDataObject.AcctTotalWorking = Me.AcctTotalWorking
				loDataObject.AcctPremium = Me.AcctPremium
				loDataObject.AcctFeesAndCommissions = Me.AcctFeesAndCommissions

				' An account-only source leaves the target's position fields untouched, so
				' refreshing with account data does not clear a position row's market figures.
				If Not Me.mAccountOnly Then
					loDataObject.PosMarketID = Me.PosMarketID
					loDataObject.PosMarket = Me.PosMarket
					loDataObject.PosPL = Me.PosPL
					loDataObject.PosRPL = Me.PosRPL
					loDataObject.PosUPL = Me.PosUPL
					loDataObject.PosOvernightUPL = Me.PosOvernightUPL
					loDataObject.PosNet = Me.PosNet
					loDataObject.PosBuys = Me.PosBuys
					loDataObject.PosSells = Me.PosSells
					loDataObject.PosWorkingBuys = Me.PosWorkingBuys
					loDataObject.PosWorkingSells = Me.PosWorkingSells
					loDataObject.PosMargin = Me.PosMargin
					loDataObject.PosWorst = Me.PosWorst
					loDataObject.PosPosition = Me.PosPosition
					loDataObject.PosPremium = Me.PosPremium
					loDataObject.PosFeesAndCommissions = Me.PosFeesAndCommissions
				End If
			Else
				' For any other IGridDataObject the values go column by column through both
				' indexers, including the key at index 0, so the target's setter must accept each
				' column's type.
				For liIndex As Integer = 0 To FieldCount - 1
					poDataObject(liIndex) = Me(liIndex)
				Next
			End If
		End Sub

		''' <summary>
		''' Maps column numbers to fields; this order is the grid's column order, not the field
		''' declaration order, e.g. PosPremium is column 28 and PosPosition column 29.
		''' </summary>
		Default Public Property Item(ByVal index As Integer) As Object Implements IGridDataObject.Item
			Get
				Select Case index
					Case 0 : Return UniqueID
					Case 1 : Return Me.AcctBalance
					Case 2 : Return Me.AcctMargin
					Case 3 : Return Me.AcctPL
					Case 4 : Return Me.AcctOvernightUPL
					Case 5 : Return Me.AcctRPL
					Case 6 : Return Me.AcctUPL
					Case 7 : Return Me.AcctStatus1
					Case 8 : Return Me.AcctStatus2
					Case 9 : Return Me.AcctCash
					Case 10 : Return Me.AcctNetEquity
					Case 11 : Return Me.AcctFirm
					Case 12 : Return Me.AcctTotalWorking
					Case 13 : Return Me.AcctPremium
					Case 14 : Return Me.AcctFeesAndCommissions
					Case 15 : Return Me.PosMarketID
					Case 16 : Return Me.PosMarket
					Case 17 : Return Me.PosPL
					Case 18 : Return Me.PosRPL
					Case 19 : Return Me.PosUPL
					Case 20 : Return Me.PosOvernightUPL
					Case 21 : Return Me.PosNet
					Case 22 : Return Me.PosBuys
					Case 23 : Return Me.PosSells
					Case 24 : Return Me.PosWorkingBuys
					Case 25 : Return Me.PosWorkingSells
					Case 26 : Return Me.PosMargin
					Case 27 : Return Me.PosWorst
					Case 28 : Return Me.PosPremium
					Case 29 : Return Me.PosPosition
					Case 30 : Return Me.PosFeesAndCommissions
					' An index outside 0 to 30 reads as Nothing rather than throwing.
					Case Else : Return Nothing
				End Select
			End Get
			Set(ByVal Value As Object)
				' DirectCast needs the boxed value to be exactly the field's type, so passing a
				' boxed Integer for a Double column such as 1 throws InvalidCastException; an
				' index outside 0 to 30 is ignored.
				Select Case index
					Case 0 : UniqueID = DirectCast(Value, String)
					Case 1 : Me.AcctBalance = DirectCast(Value, Double)
					Case 2 : Me.AcctMargin = DirectCast(Value, Double)
					Case 3 : Me.AcctPL = DirectCast(Value, Double)
					Case 4 : Me.AcctOvernightUPL = DirectCast(Value, Double)
					Case 5 : Me.AcctRPL = DirectCast(Value, Double)
					Case 6 : Me.AcctUPL = DirectCast(Value, Double)
					Case 7 : Me.AcctStatus1 = DirectCast(Value, AccountStatus)
					Case 8 : Me.AcctStatus2 = DirectCast(Value, String)
					Case 9 : Me.AcctCash = DirectCast(Value, Double)
					Case 10 : Me.AcctNetEquity = DirectCast(Value, Double)
					Case 11 : Me.AcctFirm = DirectCast(Value, String)
					' Columns 12 and 29 are Object fields and take any value without a cast.
					Case 12 : Me.AcctTotalWorking = Value
					Case 13 : Me.AcctPremium = DirectCast(Value, Double)
					Case 14 : Me.AcctFeesAndCommissions = DirectCast(Value, Double)
					Case 15 : Me.PosMarketID = DirectCast(Value, String)
					Case 16 : Me.PosMarket = DirectCast(Value, String)
					Case 17 : Me.PosPL = DirectCast(Value, Double)
					Case 18 : Me.PosRPL = DirectCast(Value, Double)
					Case 19 : Me.PosUPL = DirectCast(Value, Double)
					Case 20 : Me.PosOvernightUPL = DirectCast(Value, Double)
					Case 21 : Me.PosNet = DirectCast(Value, Integer)
					Case 22 : Me.PosBuys = DirectCast(Value, Integer)
					Case 23 : Me.PosSells = DirectCast(Value, Integer)
					Case 24 : Me.PosWorkingBuys = DirectCast(Value, Integer)
					Case 25 : Me.PosWorkingSells = DirectCast(Value, Integer)
					Case 26 : Me.PosMargin = DirectCast(Value, Double)
					Case 27 : Me.PosWorst = DirectCast(Value, Integer)
					Case 28 : Me.PosPremium = DirectCast(Value, Double)
					Case 29 : Me.PosPosition = Value
					Case 30 : Me.PosFeesAndCommissions = DirectCast(Value, Double)
				End Select
			End Set
		End Property

		Public AcctBalance As Double
		Public AcctMargin As Double
		Public AcctAutoLiqAlertingMargin As Double
		Public AcctPL As Double
		Public AcctOvernightUPL As Double
		Public AcctRPL As Double
		Public AcctUPL As Double
		''' <summary>
		''' Status is held twice: the enum from the account itself and the display string, as
		''' columns 7 and 8.
		''' </summary>
		Public AcctStatus1 As AccountStatus
		Public AcctStatus2 As String
		Public AcctCash As Double
		Public AcctNetEquity As Double
		Public AcctFirm As String
		Public AcctTotalWorking As Object
		Public AcctPremium As Double
		Public AcctFeesAndCommissions As Double
		Public PosMarketID As String
		Public PosMarket As String
		Public PosPL As Double
		Public PosRPL As Double
		Public PosUPL As Double
		Public PosOvernightUPL As Double
		Public PosNet As Integer
		Public PosBuys As Integer
		Public PosSells As Integer
		Public PosWorkingBuys As Integer
		Public PosWorkingSells As Integer
		Public PosMargin As Double
		Public PosWorst As Integer
		Public PosPosition As Object
		Public PosPremium As Double
		Public PosFeesAndCommissions As Double
	End Class
End Namespace
