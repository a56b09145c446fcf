' Describes one exchange for depth messaging: ID, description, disabled flag, contract type, UDS
' flag, clearing exchange, MIC code and dynamic-contracts flag, serialized at message version 7.
' Each property setter compares before assigning and raises Changed only on a real change.
' ApplyChanges relies on this when it copies another instance's values and then calls Unprepared
' only if something differed. ParseMessageBytes reads fields added in later versions only when the
' received MessageVersion is high enough. WorkingData and Changed are not part of the byte
' payload.
Imports System.IO
Imports System.Text

Public Class MsgExchangeDetails2
    Inherits Message

    Private Const mciMessageVersion As Short = 7

    'object that the UserAdminService7 can put working data into to avoid having to repeatedly look up other
    'data (performance). This does not participate in copy operations
    Public WorkingData As Data

    ''' <summary>
    ''' Any property setter sets this to True when its new value differs from the stored one. No
    ''' code here sets it back to False.
    ''' </summary>
    Public Changed As Boolean

    ''' <summary>
    ''' Cached values attached through WorkingData. Every field has an initial value, so a fresh
    ''' instance needs no setup.
    ''' </summary>
    Public Class Data
      Public DataDelay As Integer = 0
      Public DataDelayRelatedExchange As String = ""
      Public ChartDataRelations As List(Of String) = New List(Of String)
      Public NonTradable As Boolean = False
      Public NamePrefix As String = ""
    End Class

#Region " Public Properties "

    Public Property ExchangeID() As String
      Get
        Return msExchangeID
      End Get
      Set(ByVal psNewValue As String)
        ' Visual Basic's <> treats Nothing and "" as equal strings, so switching between them does
        ' not raise Changed.
        If msExchangeID <> psNewValue Then
          msExchangeID = psNewValue

          Changed = True
        End If
      End Set
    End Property
    Private msExchangeID As String


    Public Property Description() As String
      Get
        Return msDescription
      End Get
      Set(ByVal psNewValue As String)
        If msDescription <> psNewValue Then
          msDescription = psNewValue

          Changed = True
        End If
      End Set
    End Property
    Private msDescription As String


    Public Property Disabled() As Boolean
      Get
        Return mbDisabled
      End Get
      Set(ByVal pbNewValue As Boolean)
        If mbDisabled <> pbNewValue Then
          mbDisabled = pbNewValue

          Changed = True
        End If
      End Set
    End Property
    Private mbDisabled As Boolean


    Public Property ContractType() As ContractType
      Get
        Return menContractType
      End Get
      Set(ByVal penNewValue As ContractType)
        If menContractType <> penNewValue Then
          menContractType = penNewValue

          Changed = True
        End If
      End Set
    End Property
    Private menContractType As ContractType

    Public Property UDS() As Boolean
      Get
        Return mbUDS
      End Get
      Set(ByVal value As Boolean)
        If mbUDS <> value Then
          mbUDS = value
          Changed = True
        End If
      End Set
    End Property
    Private mbUDS As Boolean

    Public Property ClearingExchange() As String
      Get
        Return msClearingExchange
      End Get
      Set(psNewValue As String)
        If msClearingExchange <> psNewValue Then
          msClearingExchange = psNewValue
          Changed = True
        End If
      End Set
    End Property
    Private msClearingExchange As String

    Public Property MICCode() As String
      Get
        Return msMICCode
      End Get
      Set(psNewValue As String)
        If msMICCode <> psNewValue Then
          msMICCode = psNewValue
          Changed = True
        End If
      End Set
    End Property
    Private msMICCode As String

    Public Property DynamicContracts As Boolean
      Get
        Return mbDynamicContracts
      End Get
      Set(value As Boolean)
        If mbDynamicContracts <> value Then
          mbDynamicContracts = value
          Changed = True
        End If
      End Set
    End Property
    Private mbDynamicContracts As Boolean

#End Region

    Public Sub New()
      MyBase.New(MessageType.ExchangeDetails2, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.ExchangeDetails2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Public Sub New(ByVal poCopyFrom As MsgExchangeDetails2)
      ' The copy is made from poCopyFrom's Bytes and MessageVersion, not from its fields.
      ' WorkingData and Changed are not in the payload, so they start fresh.
      MyBase.New(MessageType.ExchangeDetails2, MessageCategory.Depth, poCopyFrom.MessageVersion, mciMessageVersion, poCopyFrom.Bytes)
    End Sub

    ''' <summary>
    ''' Only the strings are reset here. The Boolean and ContractType backing fields keep their
    ''' defaults of False and the zero enum value.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
      msExchangeID = ""
      msDescription = ""
      msClearingExchange = ""
      msMICCode = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim moStream As New MemoryStream
      Dim moWriter As New BinaryWriter(moStream, Encoding.UTF8)

      WriteShortString(moWriter, msExchangeID)
      WriteShortString(moWriter, msDescription)
      WriteBoolean(moWriter, mbDisabled)
      WriteInt(moWriter, menContractType, IntSize.Byte)
      ' These two False flags fill the slots that version 3 and later payloads carry after
      ' ContractType. ParseMessageBytes reads them into locals and discards them.
      WriteBoolean(moWriter, False)
      WriteBoolean(moWriter, False)
      WriteBoolean(moWriter, Me.UDS)
      WriteShortString(moWriter, msClearingExchange)
      WriteShortString(moWriter, msMICCode)
      WriteBoolean(moWriter, Me.DynamicContracts)

      Return moStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Dim moStream As New MemoryStream(pbData)
      Dim moReader As New BinaryReader(moStream, Encoding.UTF8)

      msExchangeID = ReadShortString(moReader)
      msDescription = ReadShortString(moReader)
      mbDisabled = ReadBoolean(moReader)

      ' Each later field is read only from payloads whose version introduced it: 2 ContractType, 3
      ' the two discarded flags, 4 UDS, 5 ClearingExchange, 6 MICCode, 7 DynamicContracts. For
      ' example, a version 4 payload stops after UDS and leaves the last three fields untouched.
      If Me.MessageVersion > 1 Then
        menContractType = ReadInt(moReader, IntSize.Byte)
      Else
        ' Version 1 payloads have no contract type, so it is set explicitly instead of keeping its
        ' previous value.
        menContractType = ContractType.NotDefined
      End If

      If Me.MessageVersion > 2 Then
        Dim lbFullDayFilterEnforced As Boolean = ReadBoolean(moReader)
        Dim lbFullDayHolidays As Boolean = ReadBoolean(moReader)
      End If

      If Me.MessageVersion > 3 Then
        mbUDS = ReadBoolean(moReader)
      End If

      If Me.MessageVersion > 4 Then
        msClearingExchange = ReadShortString(moReader)
      End If

      If Me.MessageVersion > 5 Then
        msMICCode = ReadShortString(moReader)
      End If

      If Me.MessageVersion > 6 Then
        mbDynamicContracts = ReadBoolean(moReader)
      End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
      Dim xml As New Xml.XmlDocument
      Dim node As Xml.XmlNode = xml.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")

      xml.AppendChild(node)

      XMLUtil.SaveAttribute(node, "ExchangeID", msExchangeID)
      XMLUtil.SaveAttribute(node, "Description", msDescription)
      XMLUtil.SaveAttribute(node, "Disabled", mbDisabled.ToString)
      XMLUtil.SaveAttribute(node, "ContractType", menContractType.ToString)
      XMLUtil.SaveAttribute(node, "UDS", mbUDS)
      XMLUtil.SaveAttribute(node, "ClearingExchange", msClearingExchange)
      XMLUtil.SaveAttribute(node, "MICCode", msMICCode)
      XMLUtil.SaveAttribute(node, "DynamicContracts", mbDynamicContracts)

      Return node.OuterXml

    End Function

    ''' <summary>
    ''' Copies each value through the property setters, so Changed reflects real differences. Then
    ''' it copies tag data with TagDataCopyFrom and calls Unprepared if Changed is True. A Nothing
    ''' argument does nothing. Changed is tested here but not cleared, so a flag already raised
    ''' before the call also leads to Unprepared.
    ''' </summary>
    Public Sub ApplyChanges(ByVal poNew As MsgExchangeDetails2)

      If poNew IsNot Nothing Then

        Me.DynamicContracts = poNew.DynamicContracts
        Me.MICCode = poNew.MICCode
        Me.ClearingExchange = poNew.ClearingExchange
        Me.ContractType = poNew.ContractType
        Me.Description = poNew.Description
        Me.Disabled = poNew.Disabled
        Me.ExchangeID = poNew.ExchangeID
        Me.UDS = poNew.UDS

        Me.TagDataCopyFrom(poNew)

        If Me.Changed Then
          Me.Unprepared()
        End If
      End If
    End Sub

  End Class
