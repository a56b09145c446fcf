Imports System.Xml

Module modShared

	'****************************************************************************
	' File: modShared.vb
	'
	' Description: This program holds all shared functions among this library.
	'
	' Version History:
	'	10/02/2005	Initial Creation
	'	11/05/2008	Add FAIL Catagory
	'	06/04/2009 Change Version notation to Major.Minor.Release.Build
	'	01/02/2009	Add System Catagory
	'****************************************************************************

	Friend Const gcsDefaultCatagory As String = "Data"
	''' <summary>
	''' These category names are case-sensitive strings as written: "Data", "System" and "Trace" are
	''' mixed case, while the rest are upper case.
	''' </summary>
	Friend Const gcsFailCatagory As String = "FAIL"
	Friend Const gcsErrorCatagory As String = "ERROR"
	Friend Const gcsWarningCatagory As String = "WARNING"
	Friend Const gcsSystemCatagory As String = "System"
	Friend Const gcsTimingCatagory As String = "TIMING"
	Friend Const gcsSQLErrorCatagory As String = "SQLERROR"
	Friend Const gcsSQLWarningCatagory As String = "SQLWARNING"
	Friend Const gcsEMAILCatagory As String = "EMAIL"
	Friend Const gcsSupportCatagory As String = "SUPPORT"
	Friend Const gcsTxtMsgCatagory As String = "TXTMSG"

	''' <summary>
	''' This is the general category name, kept apart from the default "Data" category.
	''' </summary>
	Friend Const gcsCatagory As String = "Trace"

	'****************************************************************************
	' ROUTINE:	GetAttribute
	'
	' DESCRIPTION:	Call this routine to return a node attribute.  If the attribute 
	'		does not exist, return the default value
	'
	' INPUT:	The node to query, the attribute to get and the default
	' OUTPUT:	None
	' RETURN:	The value of the attribute or the default
	' WARNINGS:	None
	'****************************************************************************
	Friend Function GetAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal psDefault As String) As String

		Dim lsValue As String

		Try
			' XmlNode.Attributes is Nothing for nodes other than elements, so indexing it throws
			' and the catch below supplies the default.
			If poNode.Attributes(psName) IsNot Nothing Then
				lsValue = poNode.Attributes(psName).Value
			Else
				lsValue = psDefault
			End If

		Catch loEx As Exception
			' Any failure, including a Nothing node, returns the default instead of propagating.
			lsValue = psDefault
		End Try


		Return lsValue

	End Function


End Module
