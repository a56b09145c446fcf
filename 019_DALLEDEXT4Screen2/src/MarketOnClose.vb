' Holds the market-on-close settings: whether they are enabled, the start and end offsets in
' seconds, and the number of orders. It reads and writes them as XML attributes through ISettings,
' writing only values that differ from the defaults.
Imports DALLEDEX.APIPlus

Public Class MarketOnClose
  Implements ISettings
  '
  'value holders to acts as defaults and as a means of determining what will be serialized...nothing means this value is skipped
  Private Const DEF_ENABLED As Boolean = False
  ''' <summary>
  ''' The default constants do three jobs. They seed new instances, they decide what SaveSettings
  ''' skips, and they are what LoadSettings falls back to when an attribute is absent.
  ''' </summary>
  Private Const DEF_STARTSECONDS As Integer = 30 'start at 30 seconds before...this is the default for new template
  Private Const DEF_ENDSECONDS As Integer = 10 'end at 10 seconds before...this is the default for new template
  Private Const DEF_NUMBEROFORDERS As Integer = 3
  '
  Public Enabled As Boolean = DEF_ENABLED
  Public StartSeconds As Integer = DEF_STARTSECONDS
  Public EndSeconds As Integer = DEF_ENDSECONDS
  Public NumberOfOrders As Integer = DEF_NUMBEROFORDERS

  '*****************************************************************************************
  'GENERAL PROPERTIES
  '*****************************************************************************************

  ReadOnly Property DisplayValues As String()
    Get
      Return BuildDisplayValues()
    End Get
  End Property

  Private Function BuildDisplayValues() As String()
    ' When the settings are disabled, an empty array is returned rather than Nothing.
    Dim asValues() As String = New String() {}
    If Me.Enabled Then
      asValues = BuildMOCDisplay(Me.StartSeconds, Me.EndSeconds, Me.NumberOfOrders)
    End If
    Return asValues
  End Function

  '*****************************************************************************************
  'LOAD SETTINGS
  '*****************************************************************************************

  Public Sub LoadSettings(Optional ByVal poNode As Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
    ' With no node, all current values are left unchanged.
    If poNode IsNot Nothing Then
      Me.Enabled = CBool(GetAttribute(poNode, "MOCON", CStr(DEF_ENABLED)))
      Me.StartSeconds = CInt(GetAttribute(poNode, "MOCSS", CStr(DEF_STARTSECONDS)))
      Me.EndSeconds = CInt(GetAttribute(poNode, "MOCES", CStr(DEF_ENDSECONDS)))
      Me.NumberOfOrders = CInt(GetAttribute(poNode, "MOCNON", CStr(DEF_NUMBEROFORDERS)))
    End If
  End Sub

  '*****************************************************************************************
  'SAVE SETTINGS
  '*****************************************************************************************

  Public Sub SaveSettings(ByVal poNode As Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
    If poNode IsNot Nothing Then
      If Me.Enabled Then
        ' True is written as CInt(True), which is "-1", and CBool reads that back as True. A
        ' disabled setting writes nothing, so loading then falls back to DEF_ENABLED.
        SaveAttribute(poNode, "MOCON", CStr(CInt(Me.Enabled)))
      End If
      ' Each value is written only when it differs from its default. Because a missing attribute
      ' loads as that same default, a save followed by a load restores the same values.
      If Me.StartSeconds <> DEF_STARTSECONDS Then
        SaveAttribute(poNode, "MOCSS", CStr(Me.StartSeconds))
      End If
      If Me.EndSeconds <> DEF_ENDSECONDS Then
        SaveAttribute(poNode, "MOCES", CStr(Me.EndSeconds))
      End If
      If Me.NumberOfOrders <> DEF_NUMBEROFORDERS Then
        SaveAttribute(poNode, "MOCNON", CStr(Me.NumberOfOrders))
      End If
    End If
  End Sub

End Class
