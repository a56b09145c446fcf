''' <summary>
''' Base for unsequenced SesM application packets. It adds no fields of its own and only stamps the
''' header's packet type with the "U" code, so subclasses append their payload after the base's
''' length and type bytes.
''' </summary>
Public MustInherit Class MsgMiaxSesMApplicationData
    Inherits MsgMiaxSesMBase

#Region "Constructors"

    Protected Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piLatestMessageVersion As Int16)
        MyBase.New(penMsgType, penCatagory, piLatestMessageVersion)


    End Sub

    Protected Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piLatestMessageVersion As Int16, piMessageVersion As Int16, pbData As Byte())
        MyBase.New(penMsgType, penCatagory, piLatestMessageVersion, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        PacketType = Miax.SesM.Types.PacketType.ApplicationData
    End Sub

#End Region


End Class
