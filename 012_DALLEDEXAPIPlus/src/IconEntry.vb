''' <summary>
''' One 16-byte directory entry of an .ico file, read from the stream's current position (the
''' entries follow the IconHeader). Field types match the file layout, as MultiIcon.BuildIcon
''' writes them back one by one.
''' </summary>
Public Class IconEntry
    Public ReadOnly Width As Byte
    Public ReadOnly Height As Byte
    Public ReadOnly ColorCount As Byte
    Public ReadOnly Reserved As Byte
    Public ReadOnly Planes As Int16
    Public ReadOnly BitCount As Int16
    Public ReadOnly BytesInRes As Int32
    Public ReadOnly ImageOffset As Int32

    Public Sub New(ByVal stream As IO.Stream)
        Dim br As New IO.BinaryReader(stream)
        Width = br.ReadByte
        Height = br.ReadByte
        ColorCount = br.ReadByte
        Reserved = br.ReadByte
        Planes = br.ReadInt16
        BitCount = br.ReadInt16
        BytesInRes = br.ReadInt32
        ImageOffset = br.ReadInt32
    End Sub
End Class
