Imports System.IO
Imports System.Text
Imports System.Xml

Imports T4.Serialization
Imports T4.Utils


' MsgRTDChartData: information to update the chart by streaming it to the clients.
' This message is used to stream the data to the client. 
''' <summary>
''' Streams named values for one chart, and every value is sent and received as a string.
''' </summary>
Public Class MsgRTDChartData
	Inherits Message

	Private Const mciMessageVersion As Short = 1

	Private msChartID As String
	Private moData As List(Of ChartValue)

	Public Class ChartValue
		''' <summary>
		''' Whatever is passed replaces the String.Empty defaults, including Nothing.
		''' </summary>
		Public Sub New(ByVal valName As String, ByVal value As String)
			msItemID = valName
			msValue = value
		End Sub

		Private msValue As String = String.Empty
		Public ReadOnly Property Value() As String
			Get
				Return msValue
			End Get
		End Property

		Private msItemID As String = String.Empty
		Public ReadOnly Property ItemID() As String
			Get
				Return msItemID
			End Get
		End Property
	End Class


	''' <summary>
	''' Constructor - build from params
	''' </summary>
	''' <remarks></remarks>
	Public Sub New()
		MyBase.New(MessageType.RTDChartData, MessageCategory.RTD, mciMessageVersion)
	End Sub

	''' <summary>
	''' Constructor - build from bytes
	''' </summary>
	''' <param name="piMessageVersion"></param>
	''' <param name="pbData"></param>
	''' <remarks></remarks>
	Public Sub New(ByVal piMessageVersion As Short, _
	 ByVal pbData() As Byte)
		MyBase.New(MessageType.RTDChartData, MessageCategory.RTD, piMessageVersion, mciMessageVersion, _
		 pbData, True, False)
	End Sub

	''' <summary>
	''' Build from params
	''' </summary>	
	''' <remarks></remarks>
	Public Sub New(ByVal chartID As String)
		MyBase.New(MessageType.RTDChartData, MessageCategory.RTD, mciMessageVersion)

		msChartID = chartID
	End Sub

	''' <summary>
	''' Clear Data
	''' </summary>
	''' <remarks></remarks>
	Protected Overrides Sub InitMessageData()
		msChartID = ""
		moData = New List(Of ChartValue)
	End Sub

	''' <summary>
	''' Add a data item
	''' </summary>
	''' <param name="valName"></param>
	''' <param name="value"></param>
	''' <remarks></remarks>
	Public Sub Add(ByVal valName As String, ByVal value As String)
		' Duplicate ItemIDs are not merged, so each call adds a separate entry in call order.
		moData.Add(New ChartValue(valName, value))
	End Sub

	Public ReadOnly Property ChartID() As String
		Get
			Return msChartID
		End Get
	End Property

	''' <summary>
	''' Returns the list itself rather than a copy, so any change made through it is what
	''' BuildMessageBytes sends.
	''' </summary>
	Public ReadOnly Property Values() As List(Of ChartValue)
		Get
			Return moData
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
			' ChartID and every ItemID and Value must not be Nothing. BinaryWriter rejects a null
			' string, and the catch then rethrows with the XML dump.
			oWriter.Write(msChartID)
			' The item count goes first so the reader knows how many pairs follow. A count of zero
			' gives an empty list.
			Call Write7BitInt(oWriter, moData.Count)

			For Each item As ChartValue In moData
				oWriter.Write(item.ItemID)
				oWriter.Write(item.Value)
			Next

			Return oMS.ToArray

		Catch oEX As Exception
			Throw New Exception(ToXML(), oEX)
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

		' A fresh list is created so that parsing replaces any values already held instead of
		' appending to them.
		moData = New List(Of ChartValue)

		msChartID = oReader.ReadString
		Dim count As Integer = Read7BitInt(oReader)
		' Arguments are evaluated left to right, so the first string read becomes the ItemID and
		' the second the Value. This matches the write order.
		For i As Integer = 0 To count - 1
			' can't deal with the variant types - dont exist in VB and cannot create a variant type
			' from the binary reader as it then automatically converts it to a variant
			Add(oReader.ReadString, oReader.ReadString)
		Next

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
			XMLUtil.SaveAttribute(oRoot, "ChartID", ChartID)

			For Each item As ChartValue In moData
				oNode = oDoc.CreateNode(XmlNodeType.Element, "Data", "")
				oRoot.AppendChild(oNode)
				XMLUtil.SaveAttribute(oNode, "ItemID", item.ItemID)
				XMLUtil.SaveAttribute(oNode, "Value", item.Value)
			Next

		Catch oEX As Exception
			' Don't let this stop the message from sending
			oNode = oDoc.CreateNode(XmlNodeType.Element, "Exception", "")
			oRoot.AppendChild(oNode)
			XMLUtil.SaveAttribute(oNode, "Exception", oEX.ToString)
		End Try

		Return oRoot.OuterXml
	End Function
End Class
