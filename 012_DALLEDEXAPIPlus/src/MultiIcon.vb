' Reads an ICO image from a file, an Icon or a caller's stream into a header and a list of image
' directory entries keyed by pixel area, then builds single-image icons on request. Each
' constructor first fills moStream; IconHeader then reads the header, and one IconEntry is read
' per counted image from the same position, so the reads follow the file layout. BuildIcon later
' seeks that same stream to each image's bytes, so the stream must stay open for the object's
' lifetime. Errors are traced, which leaves the object partly loaded instead of throwing.
Imports System.Drawing

''' <summary>
''' Represents multi-resolution .ico files
''' </summary>
Public Class IconHeader

    ''' <summary>
    ''' Reserved
    ''' </summary>
    Public ReadOnly Reserved As Int16

    ''' <summary>
    ''' 1 Icon, 2 Cursor
    ''' </summary>
    Public ReadOnly Type As Int16

    ''' <summary>
    ''' Image Count
    ''' </summary>
    Public ReadOnly Count As Int16
#Region "Constructors"
    ''' <summary>
    ''' Reads Reserved, Type and Count as three little-endian Int16 values from the stream's current
    ''' position, which leaves it at the first directory entry. If a read fails, the fields not yet
    ''' read stay 0, so a failed header gives Count 0 and MultiIcon loads no entries.
    ''' </summary>
    Public Sub New(ByVal stream As IO.Stream)
        Try
            ' The reader is never closed, because closing it would also close the shared stream
            ' that IconEntry and BuildIcon read afterwards.
            Dim br As New IO.BinaryReader(stream)
            Reserved = br.ReadInt16
            Type = br.ReadInt16
            Count = br.ReadInt16
        Catch ex As Exception
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("IconHeader::New Error: {0}", ex.ToString), "T4APIPlus")
        End Try

    End Sub

#End Region

End Class

Public Class MultiIcon
    Private moStream As IO.Stream
    Private moHeader As IconHeader
    ''' <summary>
    ''' SortedList keeps entries in ascending order of area, and GetImageBestSize depends on that
    ''' order.
    ''' </summary>
    Private moIconList As New SortedList(Of Integer, IconEntry)


#Region " Constructors "
    Public Sub New(ByVal filename As String)
        Try
            OpenIcoFile(filename)
            moHeader = New IconHeader(moStream)
            For Idx As Integer = 1 To moHeader.Count
                Dim Item As New IconEntry(moStream)
                ' A 32x32 entry gets key 1024. Two entries with the same area, such as 32x32 at
                ' two bit depths, share a key, so Add throws and loading ends at that entry.
                Dim key As Integer = CInt(Item.Width) * Item.Height
                moIconList.Add(key, Item)
            Next
        Catch ex As Exception
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("MultiIcon::New Error: {0}", ex.ToString), "T4APIPlus")
        End Try

    End Sub
    Public Sub New(ByVal icon As Icon)
        Try
            OpenIcoFile(icon)
            moHeader = New IconHeader(moStream)
            For Idx As Integer = 1 To moHeader.Count
                Dim Item As New IconEntry(moStream)
                Dim key As Integer = CInt(Item.Width) * Item.Height
                moIconList.Add(key, Item)
            Next
        Catch ex As Exception
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("MultiIcon::New Error: {0}", ex.ToString), "T4APIPlus")
        End Try


    End Sub
    ''' <summary>
    ''' Uses the caller's stream without seeking, so the stream must already be positioned at the
    ''' ICO header.
    ''' </summary>
    Public Sub New(ByVal stream As IO.Stream)
        Try
            moStream = stream
            moHeader = New IconHeader(moStream)
            For Idx As Integer = 1 To moHeader.Count
                Dim Item As New IconEntry(moStream)
                Dim key As Integer = CInt(Item.Width) * Item.Height
                moIconList.Add(key, Item)
            Next
        Catch ex As Exception
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("MultiIcon::New Error: {0}", ex.ToString), "T4APIPlus")
        End Try


    End Sub

#End Region

#Region " Methods "
    Private Sub OpenIcoFile(ByVal filename As String)
        Try
            ' Copies the whole file into memory so that later seeks run on a MemoryStream rather
            ' than the file.
            Dim fs As New IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
            Dim byts(fs.Length) As Byte
            fs.Read(byts, 0, fs.Length)
            fs.Close()
            moStream = New IO.MemoryStream(byts)
            moStream.Seek(0, IO.SeekOrigin.Begin)
            Tracing.InfoTrace("MultiIcon::OpenIcoFile Number of bytes: {0} Length of stream: {1}.", byts.Length, moStream.Length)
        Catch ex As Exception
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("MultiIcon::OpenIcoFile Error: {0}", ex.ToString), "T4APIPlus")
        End Try

    End Sub
    Private Sub OpenIcoFile(ByVal icon As Icon)
        Try
            moStream = New IO.MemoryStream
            icon.Save(moStream)
            ' Save leaves the position at the end of the data, and IconHeader reads from the
            ' current position.
            moStream.Seek(0, IO.SeekOrigin.Begin)

        Catch ex As Exception
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("MultiIcon::OpenIcoFile Error: {0}", ex.ToString), "T4APIPlus")
        End Try

    End Sub
    Private Function GetSizeArray() As List(Of Drawing.Size)
        Dim retval As New List(Of Drawing.Size)
        Try
            For Each item In moIconList
                retval.Add(New Drawing.Size(item.Value.Width, item.Value.Height))
            Next
        Catch ex As Exception
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("MultiIcon::GetSizeArray Error: {0}", ex.ToString), "T4APIPlus")
        End Try

        Return retval
    End Function
    ''' <summary>
    ''' Writes a one-image ICO: a header with count 1, then a copy of the entry pointing at offset
    ''' 22, then that image's bytes. index is an area key, not a position, so 32x32 is requested as
    ''' 1024; an unknown key is traced and yields Nothing.
    ''' </summary>
    Private Function BuildIcon(ByVal index As Integer) As Icon
        Dim retval As Icon = Nothing
        Try
            Dim iconentry As IconEntry = moIconList.Item(index)
            Dim iconimage(iconentry.BytesInRes) As Byte
            Dim ms As New IO.MemoryStream
            Dim bw As New IO.BinaryWriter(ms)
            Dim iconcount As Short = 1
            ' Image data starts after the 6-byte header and one 16-byte directory entry.
            Dim iconoffset As Integer = 22
            Tracing.Trace("MultiIcon::BuildIcon Icon Index: {0}, Offset: {1}", index, iconentry.ImageOffset)

            With bw
                .Write(moHeader.Reserved)
                .Write(moHeader.Type)
                .Write(iconcount)
                Tracing.Trace("Header written: {0}", ms.Position)


                .Write(iconentry.Width)
                .Write(iconentry.Height)
                .Write(iconentry.ColorCount)
                .Write(iconentry.Reserved)
                .Write(iconentry.Planes)
                .Write(iconentry.BitCount)
                .Write(iconentry.BytesInRes)
                .Write(iconoffset)

                Tracing.Trace("Image Header written: {0}", ms.Position)

                ' ImageOffset counts from the start of the source file.
                moStream.Seek(iconentry.ImageOffset, IO.SeekOrigin.Begin)
                moStream.Read(iconimage, 0, iconentry.BytesInRes)

                .Write(iconimage)
                .Flush()

                Tracing.Trace("Image written: {0}", ms.Position)
            End With

            ms.Seek(0, IO.SeekOrigin.Begin)
            retval = New Icon(ms, iconentry.Width, iconentry.Height)
            bw.Close()

        Catch ex As Exception
            Tracing.InfoTrace("MultiIcon::BuildIcon Error: {0}", ex)

        End Try

        Return retval
    End Function

#End Region

#Region " Properties "
    Public ReadOnly Property Count() As Integer
        Get
            Return moHeader.Count
        End Get
    End Property
    Public ReadOnly Property Sizes() As List(Of Drawing.Size)
        Get
            Return GetSizeArray()
        End Get
    End Property
    Default Public ReadOnly Property GetImage(ByVal index As Integer) As Icon
        Get
            Return BuildIcon(index)
        End Get
    End Property
    ''' <summary>
    ''' Goes through the sizes from the smallest area up. It always takes the first size, then takes
    ''' each larger size that still fits inside targetrect, and stops at the first size that does
    ''' not fit. For a 40x40 target with sizes 16, 32 and 48, it picks key 1024, the 32x32 image. A
    ''' target smaller than every size still gets the smallest image.
    ''' </summary>
    Public ReadOnly Property GetImageBestSize(ByVal targetrect As Rectangle) As Drawing.Icon
        Get
            Dim retval As Icon = Nothing
            Dim index As Integer? = Nothing
            Try
                For Each size In Sizes
                    If Not index.HasValue Then
                        index = size.Height * size.Width
                    ElseIf targetrect.Contains(New Rectangle(targetrect.Location, size)) Then
                        index = size.Height * size.Width
                    Else
                        Exit For
                    End If
                Next
                ' index stays empty only when no sizes are loaded.
                If index.HasValue Then
                    retval = GetImage(index.Value)
                End If
            Catch ex As Exception
                Trace.WriteLine(String.Format("MultiIcon::GetImageBestSize Error: {0}", ex.ToString))
            End Try

            Return retval
        End Get
    End Property

#End Region


End Class
