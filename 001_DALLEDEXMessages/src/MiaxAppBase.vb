' Base class for MIAX application payloads. Subclasses override InitData for defaults, WriteBytes
' and ReadBytes for their binary layout, and WriteXML for attributes, while BuildXML wraps
' WriteXML under an element named by Name. The protected helpers convert between .NET values and
' fixed wire forms: 100-tick timestamps, space-padded ASCII, year*100+month, days since 1970 and
' prices scaled by 10^9. Each Write helper has a Read twin that must be called at the same
' position in the layout.
Imports System.IO
Imports System.Xml
Imports System.Net.Sockets
Imports DALLEDEX.Messages.Miax.SesM.Alert.Types
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppBase

    ''' <summary>
    ''' Shared zero point for timestamps and trade dates. Its kind is Unspecified, so no time-zone
    ''' conversion is applied.
    ''' </summary>
    Private Shared ReadOnly Epoch As New DateTime(1970, 1, 1)

    ''' <summary>
    ''' Used as the XML element name by BuildXML; subclasses override it to name their own node.
    ''' </summary>
    Protected Overridable ReadOnly Property Name As String
        Get
            Return "ApplicationData"
        End Get
    End Property

    ' Zero arg constructor
    Public Sub New()
        MyBase.New()
        ' This overridable call runs a subclass's InitData before that subclass's own field
        ' initializers and constructor body, so InitData must not rely on them.
        Call InitData()
    End Sub

    Public Overridable Sub WriteBytes(Writer As BinaryWriter)

    End Sub

    Public Overridable Sub ReadBytes(Reader As BinaryReader)

    End Sub

    Public Function BuildXML() As XmlNode
        Dim oXMLDoc As XmlDocument = New XmlDocument
        ' The node belongs to a new document created on each call.
        Dim oXMLNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, Name, "")
        oXMLDoc.AppendChild(oXMLNode)
        Call WriteXML(oXMLNode)
        Return oXMLNode
    End Function

    Protected Overridable Sub WriteXML(ByRef Root As XmlNode)

    End Sub

    Protected Overridable Sub InitData()

    End Sub

    Protected Sub WriteTimestamp(writer As BinaryWriter, timestamp As DateTime)
        ' Ticks are 100 ns, so dividing by 100 stores 10 µs units: one second after Epoch is
        ' 10,000,000 ticks and is written as 100,000. The division yields a Double and CLng rounds
        ' it, so detail finer than 10 µs is lost.
        Dim time As Long = CLng((timestamp - Epoch).Ticks / 100)
        writer.Write(time)
    End Sub

    Protected Function ReadTimestamp(reader As BinaryReader) As DateTime
        Dim time As Long = reader.ReadInt64()
        Return Epoch.AddTicks(time * 100)
    End Function

    Protected Sub WritePaddedString(ByVal Writer As BinaryWriter, ByRef psString As String, ByVal piLength As Integer)
        ' Longer strings are rejected rather than cut. A Nothing string fails here on .Length, so
        ' callers must set the field before writing.
        If (psString.Length > piLength) Then
            Throw New ArgumentOutOfRangeException("psString", psString, _
                                                  String.Format("The string length is greater than the specified length ({0}).", piLength))
        End If

        ' Right-padding with spaces fixes the field width: "AB" with length 4 becomes "AB  " (4
        ' bytes). Characters outside ASCII are encoded as '?'.
        Writer.Write(System.Text.Encoding.ASCII.GetBytes(psString.PadRight(piLength, " "c)))
    End Sub

    Protected Function ReadPaddedString(ByVal Reader As BinaryReader, piLength As Integer) As String
        ' Only trailing spaces are removed, so "AB  " reads back as "AB". Near the end of the
        ' stream, fewer bytes can be returned without an error.
        Return System.Text.Encoding.ASCII.GetString(Reader.ReadBytes(piLength)).TrimEnd(" "c)
    End Function

    Protected Sub WriteVarString(ByVal Writer As BinaryWriter, ByRef psString As String)
        ' No length or terminator is written, so this must be the last field; ReadVarString finds
        ' the end from the stream length.
        Writer.Write(System.Text.Encoding.ASCII.GetBytes(psString))
    End Sub

    Protected Function ReadVarString(ByVal Reader As BinaryReader) As String
        ' Takes every byte from the current position to the end of the underlying stream, which
        ' must support Length and Position.
        Return System.Text.Encoding.ASCII.GetString(Reader.ReadBytes(CInt(Reader.BaseStream.Length - Reader.BaseStream.Position)))
    End Function

    Protected Sub WriteMonthYear(ByVal Writer As BinaryWriter, ByVal pdDate As DateTime)
        Dim uiDate As UInteger
        ' Year 2030 and month 11 give 203011; the day and time are dropped.
        uiDate = CUInt((pdDate.Year * 100) + pdDate.Month)
        Writer.Write(uiDate)
    End Sub

    Protected Function ReadMonthYear(ByVal Reader As BinaryReader) As DateTime

        Dim uiDate As UInteger
        uiDate = Reader.ReadUInt32
        ' Splits the value with \ and Mod, so 203011 becomes year 2030, month 11, and the day is
        ' always 1. A month of 0 or above 12 makes the Date constructor throw.
        Return New Date(uiDate \ 100, uiDate Mod 100, 1)

    End Function

    Protected Sub WriteTradeDate(ByVal Writer As BinaryWriter, ByVal pdDate As DateTime)
        Dim uiTradeDate As UShort
        ' Whole days since Epoch, with the time of day dropped: ten days after Epoch is written as
        ' 10. CType throws OverflowException for dates before Epoch or more than 65,535 days after
        ' it.
        uiTradeDate = CType((pdDate - Epoch).Days, UInt16)
        Writer.Write(uiTradeDate)
    End Sub

    Protected Function ReadTradeDate(ByVal Reader As BinaryReader) As DateTime
        Dim uiDate As UShort
        uiDate = Reader.ReadUInt16
        Return Epoch.AddDays(uiDate)
    End Function

    Protected Sub WritePrice9(ByVal Writer As BinaryWriter, ByVal pdPrice As Decimal)
        Dim liPrice As Long
        ' Scaled by 10^9, so 12.5 becomes 12,500,000,000. The conversion rounds any further digits
        ' and overflows beyond about ±9.22 billion.
        liPrice = CType(pdPrice * 1000000000, Int64)
        Writer.Write(liPrice)
    End Sub

    Protected Function ReadPrice9(ByVal Reader As BinaryReader) As Decimal
        Dim liPrice As Long
        liPrice = Reader.ReadInt64
        ' In VB, a Long divided by an Integer yields a Double, which is then converted to Decimal,
        ' so the result carries Double precision.
        Return liPrice / 1000000000
    End Function

End Class
