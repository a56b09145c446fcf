Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The load figures of several servers (MsgTracePerformance items).
''' </summary>
Public Class MsgTracePerformanceMulti
  Inherits MessageArray

  ''' <summary>
  ''' Version number this class writes. It is passed to the base on both constructors.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1


  Public Sub New()
    MyBase.New(MessageType.TracePerformanceMulti, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.TracePerformanceMulti, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Only the MessageArray reset runs, because this class has no fields of its own.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
  End Sub

  ''' <summary>
  ''' These empty overrides do not call MyBase, so the MessageArray versions of WriteFields,
  ''' ReadFields and SaveXMLFields do not run for this type. This class adds nothing to the binary
  ''' or XML body through them.
  ''' </summary>
  Protected Overrides Sub WriteFields(ByVal w As BinaryWriter)
  End Sub

  Protected Overrides Sub ReadFields(ByVal r As BinaryReader)
  End Sub

  Protected Overrides Sub SaveXMLFields(ByVal node As XmlNode)
  End Sub

End Class
