' Base class for a typed, versioned message whose payload subclasses produce and consume by
' overriding BuildMessageBytes and ParseMessageBytes. Reading Bytes builds the payload on first
' use and caches it until Unprepared clears the flag. Writing Bytes stores the array and parses it
' into the subclass's fields. Both run under SyncRoot, so a build and a parse never overlap.
' GetMessageFromMessageType maps a numeric code to an empty subclass instance, which the Bytes
' setter then fills.
Option Strict On


Friend Class Message
	Private menMessageType As MessageType
	Private menMessageCategory As MessageCategory
	Private miMessageVersion As Int16
	''' <summary>
	''' While False, the Bytes getter rebuilds mbData from the subclass's current state.
	''' </summary>
	Private mbPrepared As Boolean = False
	Private mbData As Byte()
	''' <summary>
	''' Locked by Bytes, Unprepared, ToXML and the copy constructor; it is public, so outside code
	''' may lock it as well.
	''' </summary>
	Public ReadOnly SyncRoot As New Object

	Protected Sub New(penType As MessageType, penCategory As MessageCategory, Optional piMessageVersion As Int16 = 1)
		menMessageType = penType
		menMessageCategory = penCategory
		miMessageVersion = piMessageVersion
	End Sub

	''' <summary>
	''' Locks the source while its getter builds, if needed, and returns its payload; assigning
	''' Bytes here then runs this object's ParseMessageBytes on that array.
	''' </summary>
	Public Sub New(poMessage As Message)
		SyncLock poMessage.SyncRoot
			menMessageType = poMessage.MessageType
			menMessageCategory = poMessage.MessageCategory
			miMessageVersion = poMessage.MessageVersion
			Bytes = poMessage.Bytes
		End SyncLock
	End Sub

	''' <summary>
	''' Wraps data that is already serialized: it is marked prepared, so the getter returns pbData
	''' as given and never calls BuildMessageBytes.
	''' </summary>
	Public Sub New(penMessageType As MessageType, penMessageCategory As MessageCategory, piMessageVersion As Int16, pbData As Byte())
		menMessageType = penMessageType
		menMessageCategory = penMessageCategory
		miMessageVersion = piMessageVersion
		mbData = pbData
		mbPrepared = True
	End Sub

	Public ReadOnly Property MessageType As MessageType
		Get
			Return menMessageType
		End Get
	End Property

	Public ReadOnly Property MessageCategory As MessageCategory
		Get
			Return menMessageCategory
		End Get
	End Property

	Public Property MessageVersion As Int16
		Get
			Return miMessageVersion
		End Get
        Set(value As Int16)
            miMessageVersion = value
        End Set
	End Property

	Public ReadOnly Property Prepared As Boolean
		Get
			Return mbPrepared
		End Get
	End Property

	''' <summary>
	''' Call after changing a subclass's fields, or the next Bytes read keeps returning the old
	''' cached array.
	''' </summary>
	Public Sub Unprepared()
		SyncLock SyncRoot
			mbPrepared = False
		End SyncLock
	End Sub

	Public Property Bytes As Byte()
		Get
			Threading.Monitor.Enter(SyncRoot)			'<-- Only one method at a time. (GetBytes())
			Try
				' Builds once; later reads return the same array until Unprepared runs.
				If Not mbPrepared Then
					mbData = BuildMessageBytes()
					mbPrepared = True
				End If
			Catch ex As Exception
				Throw ex
			Finally
				Threading.Monitor.Exit(SyncRoot)
			End Try
			Return mbData
		End Get
		Set(value As Byte())
			mbData = value
			Threading.Monitor.Enter(SyncRoot)					'<-- Only one method at a time. (ParseBytes())
			Try
				ParseMessageBytes(mbData)
				' The assigned array becomes the cache, so a later read returns it unchanged
				' instead of re-serializing the parsed fields.
				mbPrepared = True
			Catch ex As Exception
				Throw ex
			Finally
				Threading.Monitor.Exit(SyncRoot)
			End Try
		End Set
	End Property

	Protected Overridable Function BuildMessageBytes() As Byte()
		' Default payload for a message without fields: a single zero byte.
		Return New Byte(0) {}
	End Function

	Protected Overridable Sub ParseMessageBytes(pbData As Byte())
	End Sub

	Protected Overridable Function BuildMessageXML() As String
		Return ""
	End Function

	Public NotOverridable Overrides Function ToString() As String
		Return menMessageType.ToString
	End Function

	Public Function ToXML() As String
		SyncLock SyncRoot
			Return BuildMessageXML()
		End SyncLock
	End Function

	Public ReadOnly Property Length As Int32
		Get
			' Reading Length triggers a build if the bytes are not yet prepared.
			Return Bytes.Length
		End Get
	End Property

	Public Shared Function GetMessageFromMessageType(penMsgType As MessageType, piMsgVer As Int16) As Message
		Return GetMessageFromMessageType(CShort(penMsgType), piMsgVer)
	End Function

	''' <summary>
	''' Only codes 0, 1 and 71 are known; any other code, including 50 and 70, returns Nothing.
	''' Example: (71, 2) returns an empty MsgTraceMessage with MessageVersion 2.
	''' </summary>
	Public Shared Function GetMessageFromMessageType(piMsgType As Int16, piMsgVer As Int16) As Message
		Dim loMessage As Message
		Select Case Convert.ToInt32(piMsgType)
			Case 0
				loMessage = New MsgHeartbeat
			Case 1
				loMessage = New MsgHeartbeatResponse
			Case 71 : loMessage = New MsgTraceMessage
			Case Else : loMessage = Nothing
		End Select
		If loMessage IsNot Nothing Then
			loMessage.MessageVersion = piMsgVer
		End If
		Return loMessage
	End Function
End Class
