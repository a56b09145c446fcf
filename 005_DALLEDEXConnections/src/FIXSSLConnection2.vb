Imports System.Net.Sockets
Imports System.Text

Imports DALLEDEX

Public Class FIXSSLConnection2
	Inherits FIXSSLConnection

	Private msConnectionFixBeginString As String

	Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
		MyBase.New(poConfig)
	End Sub

	''' <summary>
	''' Used by FIXSSLConnectionSvr for each accepted client socket.
	''' </summary>
	Friend Sub New(ByVal poSocket As Socket, _
		ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
		ByVal poCertificate As System.Security.Cryptography.X509Certificates.X509Certificate)

		MyBase.New(poSocket, poConfig, poCertificate)
	End Sub

	Public ReadOnly Property ConnectionFixMessageVersion() As String
		Get
			Return msConnectionFixBeginString
		End Get
	End Property

	Private Function SliceArray(ByVal arrData() As Byte, ByVal iStart As Integer, ByVal iEnd As Integer) As Byte()

		' iEnd is inclusive, so (5, 7) returns 3 bytes.
		Dim arrReturn(iEnd - iStart) As Byte
		Array.Copy(arrData, iStart, arrReturn, 0, iEnd - iStart + 1)

		Return arrReturn

	End Function

	''' <summary>
	''' Skips to the first '=' at or after iStart, then reads digits up to iEnd, excluding iEnd.
	''' "34=120" gives 120. Signs and non-digits are not checked, and a missing '=' runs past
	''' the array.
	''' </summary>
	Private Function ParseIntegerMessageValue(ByVal arrData() As Byte, _
										  ByRef iStart As Integer, _
										  ByRef iEnd As Integer) As Integer

		Dim iScanner As Integer = iStart

		While arrData(iScanner) <> CByte(Asc("="))
			iScanner += 1
		End While

		iScanner += 1 'Skip Past the =
		Dim iReturnValue As Integer

		While iScanner < iEnd
			iReturnValue = iReturnValue * 10
			iReturnValue += (arrData(iScanner) - Asc("0"))
			iScanner += 1
		End While

		Return iReturnValue
	End Function

	''' <summary>
	''' Returns the text after the first '=' at or after iStart, up to iEnd with iEnd excluded.
	''' </summary>
	Private Function ParseStringMessageValue(ByVal arrData() As Byte, _
										  ByRef iStart As Integer, _
										  ByRef iEnd As Integer) As String

		Dim iScanner As Integer = iStart

		While arrData(iScanner) <> CByte(Asc("="))
			iScanner += 1
		End While

		iScanner += 1 'Skip Past the =
		Return Encoding.ASCII.GetString(arrData, iScanner, iEnd - iScanner)

	End Function

	''' <summary>
	''' For "35=D&lt;SOH&gt;" at 0 it returns 35 with iEnd at 4. It returns -1 when no SOH
	''' follows or iStart is past the end. A leading non-digit other than '=' returns 58 (the
	''' code of ':'), with iEnd on the SOH or the last byte.
	''' </summary>
	Private Function ParseTagFromArray(ByVal arrBuff() As Byte, _
									   ByVal iStart As Integer, _
									   ByRef iEnd As Integer) As Integer

		Dim iPos As Integer = iStart
		iEnd = iStart
		Dim iReturnValue As Integer = 0

		While iPos <= arrBuff.Length - 1 'accumulate the integer part (the tag value)
			Dim btCurrent As Byte = arrBuff(iPos)
			If btCurrent >= 48 And btCurrent <= 57 Then 'if digits accumulate the integer tag
				iReturnValue = (iReturnValue * 10) + (btCurrent - 48)
				iPos += 1
			ElseIf btCurrent = 61 Then 'If we hit the = this tag is not in the dictionary.  Skip it!
				While iPos <= arrBuff.Length - 1 'Skip ahead until the next SOH
					If arrBuff(iPos) = 1 Then
						iEnd = iPos
						Exit While
					End If
					iPos += 1
				End While

				If iEnd = iPos Then
					Return iReturnValue
				End If

				Return (-1)
			Else

				iReturnValue = Asc(":")
				While iPos <= arrBuff.Length - 1 'Skip ahead to the next delimeter
					If arrBuff(iPos) = 1 Then
						iPos += 1
						Exit While
					End If
					iPos += 1
				End While

				iEnd = iPos - 1
				Return iReturnValue
			End If
		End While

		Return (-1)
	End Function

	''' <summary>
	''' Notes the begin string (tag 8) of the first frame, the FIX version the peer speaks, then
	''' reads frames as FIXSSLConnection does.
	''' </summary>
	Protected Overrides Function ProcessBufferImp() As Boolean
		If msConnectionFixBeginString Is Nothing AndAlso moReadStream.Length > moReadStream.Position Then
			Dim lbData() As Byte = moReadStream.ToArray
			Dim liStart As Integer = CInt(moReadStream.Position)
			Dim liEnd As Integer
			If ParseTagFromArray(lbData, liStart, liEnd) = 8 Then
				msConnectionFixBeginString = ParseStringMessageValue(lbData, liStart, liEnd)
			End If
		End If
		Return MyBase.ProcessBufferImp()
	End Function

End Class
