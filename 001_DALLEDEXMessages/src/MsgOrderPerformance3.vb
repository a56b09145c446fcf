''' <summary>
''' Holds an account and market, a Historical flag, and a growing list of entries, each made of an
''' identifier and four integer durations. The header is written first, then an Int32 entry count,
''' then one fixed-shape record per entry. ParseMessageBytes rebuilds the list through Add in the
''' same order. The XML form gives one Order child element per entry.
''' </summary>
Public Class MsgOrderPerformance3
	Inherits Message

	Private Const mciMessageVersion As Short = 1

	''' <summary>
	''' The list is untyped, but Add is the only member that inserts into it, so every element is an
	''' Order and the casts in Item and the For Each loops succeed.
	''' </summary>
	Private moCol As ArrayList
	Public AccountID As String
	Public MarketID As String
	Public Historical As Boolean

	Public Sub New()
		MyBase.New(MessageType.OrderPerformance3, MessageCategory.Order, mciMessageVersion)
	End Sub
	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.OrderPerformance3, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		AccountID = ""
		MarketID = ""
		Historical = False
		moCol = New ArrayList
	End Sub

	''' <summary>
	''' Appends without checking for duplicates, so the same UniqueID added twice gives two entries,
	''' and both are serialized.
	''' </summary>
	Public Sub Add(psUniqueID As String, piAPIDuration As Integer, piUHDuration As Integer, piAHDuration As Integer, piEHDuration As Integer)
		moCol.Add(New Order(psUniqueID, piAPIDuration, piUHDuration, piAHDuration, piEHDuration))
	End Sub

	Default Public ReadOnly Property Item(index As Integer) As Order
		Get
			Return moCol(index)
		End Get
	End Property

	Public ReadOnly Property Count() As Integer
		Get
			Return moCol.Count
		End Get
	End Property

	''' <summary>
	''' Lets callers For Each over the entries directly; ArrayList's enumerator throws if the list
	''' is changed while it is being enumerated.
	''' </summary>
	Public Function GetEnumerator() As IEnumerator
		Return moCol.GetEnumerator()
	End Function

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loStream As New IO.MemoryStream
		Dim loWriter As New IO.BinaryWriter(loStream, System.Text.Encoding.UTF8)

		WriteShortString(loWriter, AccountID)
		WriteShortString(loWriter, MarketID)
		WriteBoolean(loWriter, Historical)

		' The count is written as a four-byte Int32 ahead of the records. Each record is a short
		' string followed by four Int32 values, and the parser relies on this count to know where
		' the data ends.
		loWriter.Write(moCol.Count)
		For Each loOrder As Order In moCol
			WriteShortString(loWriter, loOrder.UniqueID)
			loWriter.Write(loOrder.APIDuration)
			loWriter.Write(loOrder.UHDuration)
			loWriter.Write(loOrder.AHDuration)
			loWriter.Write(loOrder.EHDuration)
		Next

		Return loStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim loStream As New IO.MemoryStream(pbData)
		Dim loReader As New IO.BinaryReader(loStream, System.Text.Encoding.UTF8)

		' The list is replaced so that parsing never appends to entries left over from earlier use
		' of the object.
		moCol = New ArrayList
		AccountID = ReadShortString(loReader)
		MarketID = ReadShortString(loReader)
		Historical = ReadBoolean(loReader)

		Dim liCount As Integer = loReader.ReadInt32
		' A count of zero, or a negative one, runs the loop no times and leaves the list empty.
		For n As Integer = 0 To liCount - 1
			Dim sUniqueID As String = ReadShortString(loReader)
			Dim iAPIDuration As Integer = loReader.ReadInt32
			Dim iUHDuration As Integer = loReader.ReadInt32
			Dim iAHDuration As Integer = loReader.ReadInt32
			Dim iEHDuration As Integer = loReader.ReadInt32
			Add(sUniqueID, iAPIDuration, iUHDuration, iAHDuration, iEHDuration)
		Next
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New Xml.XmlDocument
		Dim loMainNode As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		loDoc.AppendChild(loMainNode)

		SaveAttribute(loMainNode, "AccountID", AccountID)
		SaveAttribute(loMainNode, "MarketID", MarketID)
		' Boolean ToString writes "True" or "False".
		SaveAttribute(loMainNode, "Historical", Historical.ToString)

		For Each loOrder As Order In moCol
			Dim loNode As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "Order", "")
			loMainNode.AppendChild(loNode)
			SaveAttribute(loNode, "UniqueID", loOrder.UniqueID)
			SaveAttribute(loNode, "APIDuration", loOrder.APIDuration.ToString)
			SaveAttribute(loNode, "UHDuration", loOrder.UHDuration.ToString)
			SaveAttribute(loNode, "AHDuration", loOrder.AHDuration.ToString)
			SaveAttribute(loNode, "EHDuration", loOrder.EHDuration.ToString)
		Next
		Return loMainNode.OuterXml
	End Function

	''' <summary>
	''' A plain holder for one entry; its constructor copies the five arguments unchanged.
	''' </summary>
	Public Class Order
		Public UniqueID As String
		Public APIDuration As Integer
		Public UHDuration As Integer
		Public AHDuration As Integer
		Public EHDuration As Integer
		Public Sub New(psUniqueID As String, piAPIDuration As Integer, piUHDuration As Integer, piAHDuration As Integer, piEHDuration As Integer)
			UniqueID = psUniqueID
			APIDuration = piAPIDuration
			UHDuration = piUHDuration
			AHDuration = piAHDuration
			EHDuration = piEHDuration
		End Sub
	End Class
End Class
