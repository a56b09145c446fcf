Imports System.IO
Imports System.Text
Imports System.Xml

Imports T4.Serialization
Imports T4.Utils


''' <summary>
''' Asks for account data for one account to be started or stopped. Subscribed says which of the two
''' it is.
''' </summary>
Public Class MsgRTDAccountSubscribe
	Inherits MsgRTDAccountBase

	Private Const mciMessageVersion As Short = 1

	Private mbSubscribed As Boolean

	''' <summary>
	''' Constructor - build from params
	''' </summary>
	''' <remarks></remarks>
	Public Sub New()
		MyBase.New(MessageType.RTDAccountSubscription, MessageCategory.RTD, mciMessageVersion)
	End Sub

	''' <summary>
	''' Constructor - build from bytes
	''' </summary>
	''' <param name="piMessageVersion"></param>
	''' <param name="pbData"></param>
	''' <remarks></remarks>
	Public Sub New(ByVal piMessageVersion As Short, _
	 ByVal pbData() As Byte)
		' Used when rebuilding from received bytes. Both the received version and this class's
		' version are handed to the base.
		MyBase.New(MessageType.RTDAccountSubscription, MessageCategory.RTD, piMessageVersion, mciMessageVersion, _
		 pbData, True, False)
	End Sub

	''' <summary>
	''' Build from params
	''' </summary>
	''' <param name="accountid"></param>
	''' <param name="number"></param>
	''' <param name="subscribed"></param>
	''' <remarks></remarks>
	Public Sub New(ByVal accountid As String, ByVal number As String, ByVal subscribed As Boolean)
		MyBase.New(MessageType.RTDAccountSubscription, MessageCategory.RTD, mciMessageVersion)

		Call SetIDandNumber(accountid, number)
		mbSubscribed = subscribed
	End Sub


	''' <summary>
	''' Clear Data
	''' </summary>
	''' <remarks></remarks>
	Protected Overrides Sub InitMessageData()
		Call SetIDandNumber("", "")
		mbSubscribed = False
	End Sub

	Public ReadOnly Property Subscribed() As Boolean
		Get
			Return mbSubscribed
		End Get
	End Property

	''' <summary>
	''' Add data to the message
	''' </summary>
	''' <remarks>Called by the base class to built the byte array.  Add all members to
	''' be serialised here.</remarks>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oMS As MemoryStream
		Dim oWriter As BinaryWriter

		oMS = New MemoryStream
		oWriter = New BinaryWriter(oMS, Encoding.UTF8)

		Try
			' This order is the wire layout and must match ParseMessageBytes exactly, because
			' nothing in the bytes names the fields.
			Call WriteShortString(oWriter, AccountID)
			Call WriteShortString(oWriter, AccountNumber)
			Call WriteBoolean(oWriter, mbSubscribed)
			Return oMS.ToArray
		Catch oEX As Exception
			' The new exception's message carries this message's XML, so a failed build shows what
			' it was trying to write.
			Throw New Exception(Me.ToXML, oEX)
		End Try
	End Function

	''' <summary>
	''' Parse the data
	''' </summary>
	''' <remarks>Called by the base class to parse the message bytes into members.
	''' Address all members here.</remarks>
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim oMS As MemoryStream
		Dim oReader As BinaryReader

		oMS = New MemoryStream(pbData)
		oReader = New BinaryReader(oMS, Encoding.UTF8)

		' Arguments are evaluated left to right, so the first string read is the ID and the second
		' is the number. Only the ID is upper-cased on receipt.
		Call SetIDandNumber(UCase(oReader.ReadString), oReader.ReadString)
		mbSubscribed = ReadBoolean(oReader)
	End Sub

	''' <summary>
	''' Gather the parameters for xml serialisation
	''' </summary>
	''' <remarks>Called by the base class to built the xml string.  Overriding classes
	''' should add their data first, then call the base class to add base-class data.</remarks>
	Protected Overrides Function BuildMessageXML() As String
		Dim oDoc As XmlDocument
		Dim oRoot As XmlNode
		Dim oNode As XmlNode

		oDoc = New XmlDocument
		oRoot = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		oDoc.AppendChild(oRoot)

		Try
			Call XMLUtil.SaveAttribute(oRoot, "AccountID", AccountID)
			Call XMLUtil.SaveAttribute(oRoot, "Number", AccountNumber)
			Call XMLUtil.SaveAttribute(oRoot, "Subscribed", mbSubscribed)
		Catch oEX As Exception
			' Don't let this stop the message from sending
			oNode = oDoc.CreateNode(XmlNodeType.Element, "Exception", "")
			oRoot.AppendChild(oNode)
			Call XMLUtil.SaveAttribute(oNode, "Exception", oEX.ToString)
		End Try

		Return oRoot.OuterXml
	End Function
End Class
