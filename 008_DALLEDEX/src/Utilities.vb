Imports System.IO
Imports System.IO.Compression
Imports Newtonsoft.Json

''' <summary>JSON helpers.</summary>
Public Module JsonUtil

    ''' <summary>The object in the JSON text; Nothing for empty text.</summary>
    Public Function FromJSON(Of T)(ByVal psJSON As String) As T
        ' Whitespace-only text and Nothing return Nothing as well, which for a value type T is its
        ' default (0 for Integer, False for Boolean) rather than a null.
        If String.IsNullOrWhiteSpace(psJSON) Then Return Nothing
        Return JsonConvert.DeserializeObject(Of T)(psJSON)
    End Function

    ''' <summary>
    ''' Uses Json.NET's default settings, the same ones FromJSON reads with, so a value written here
    ''' can be read back; Nothing serializes to the text "null".
    ''' </summary>
    Public Function ToJSON(ByVal poValue As Object) As String
        Return JsonConvert.SerializeObject(poValue)
    End Function

End Module

''' <summary>Deflate compression of byte blocks (chart data cache, install check).</summary>
Public Module ZipUtil

    ''' <summary>Compresses the first piLength bytes (at most the whole array).</summary>
    Public Function CompressBytes(ByVal pbData As Byte(), ByVal piLength As Integer) As Byte()
        ' The DeflateStream is opened with leaveOpen True, so disposing it (which writes the final
        ' compressed block) leaves loOut readable; ToArray must come after the inner Using ends,
        ' or the output would be cut short.
        Using loOut As New MemoryStream
            Using loZip As New DeflateStream(loOut, CompressionMode.Compress, True)
                ' Math.Min caps the count at the array length, so a piLength of 100 on a 40-byte
                ' array compresses 40 bytes; it does not guard against a negative piLength.
                loZip.Write(pbData, 0, Math.Min(piLength, pbData.Length))
            End Using
            Return loOut.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Uncompresses a block made by CompressBytes; piLength is the uncompressed length. With
    ''' pbGZip the block is a gzip stream.
    ''' </summary>
    Public Function UncompressBytes(ByVal pbData As Byte(), ByVal piLength As Integer, ByVal pbGZip As Boolean) As Byte()
        Using loIn As New MemoryStream(pbData)
            ' CType is needed so both branches of If have the type Stream; disposing loZip also
            ' closes loIn, which the outer Using then disposes again harmlessly.
            Using loZip As Stream = If(pbGZip, CType(New GZipStream(loIn, CompressionMode.Decompress), Stream), New DeflateStream(loIn, CompressionMode.Decompress))
                ' piLength only sets the starting capacity: the result is as long as the data
                ' decompresses to, neither cut nor padded to piLength; Math.Max keeps a negative
                ' value from throwing here.
                Using loOut As New MemoryStream(Math.Max(piLength, 0))
                    loZip.CopyTo(loOut)
                    Return loOut.ToArray()
                End Using
            End Using
        End Using
    End Function

End Module

''' <summary>Number formatting helpers.</summary>
Public Module ByteUtil

    ''' <summary>
    ''' Character d of this string is the digit for value d, so Base36Digits(35) is "Z".
    ''' </summary>
    Private Const Base36Digits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    ''' <summary>The number in base 36 ("-" in front when negative): 35 gives "Z", 36 gives "10".</summary>
    Public Function ToBase36(ByVal plValue As Long) As String
        If plValue = 0 Then Return "0"
        Dim lbNegative As Boolean = plValue < 0
        Dim loText As New Text.StringBuilder
        ' Negating plValue + 1 and adding 1 back avoids overflowing on Long.MinValue: for -5 it
        ' gives 4 + 1 = 5, and for Long.MinValue it gives 9223372036854775807 + 1 in ULong.
        Dim lulValue As ULong = If(lbNegative, CULng(-(plValue + 1)) + 1UL, CULng(plValue))
        While lulValue > 0
            ' Digits come out least significant first and are inserted at the front: 71 gives 71
            ' Mod 36 = 35 ("Z"), then 71 \ 36 = 1 ("1"), so "1Z".
            loText.Insert(0, Base36Digits(CInt(lulValue Mod 36UL)))
            lulValue \= 36UL
        End While
        If lbNegative Then loText.Insert(0, "-"c)
        Return loText.ToString()
    End Function

End Module

''' <summary>A dictionary with a two-part key.</summary>
Public Class TableDictionary(Of K1, K2, V)

    ''' <summary>
    ''' Outer key to a row of inner key to value; a row is created on first use and stays even after
    ''' its last entry is removed.
    ''' </summary>
    Private ReadOnly moTable As New Dictionary(Of K1, Dictionary(Of K2, V))

    ''' <summary>
    ''' Like Dictionary.Add, an existing pair throws ArgumentException; use the Item setter to
    ''' replace.
    ''' </summary>
    Public Sub Add(ByVal poKey1 As K1, ByVal poKey2 As K2, ByVal poValue As V)
        Dim loRow As Dictionary(Of K2, V) = Nothing
        If Not moTable.TryGetValue(poKey1, loRow) Then
            loRow = New Dictionary(Of K2, V)
            moTable.Add(poKey1, loRow)
        End If
        loRow.Add(poKey2, poValue)
    End Sub

    ''' <summary>Reading a missing pair gives Nothing; setting adds or replaces.</summary>
    Default Public Property Item(ByVal poKey1 As K1, ByVal poKey2 As K2) As V
        Get
            ' A missing pair and a stored Nothing both read as Nothing; ContainsKey or TryGetValue
            ' tell them apart.
            Dim loValue As V = Nothing
            TryGetValue(poKey1, poKey2, loValue)
            Return loValue
        End Get
        Set(value As V)
            Dim loRow As Dictionary(Of K2, V) = Nothing
            If Not moTable.TryGetValue(poKey1, loRow) Then
                loRow = New Dictionary(Of K2, V)
                moTable.Add(poKey1, loRow)
            End If
            loRow(poKey2) = value
        End Set
    End Property

    Public Function TryGetValue(ByVal poKey1 As K1, ByVal poKey2 As K2, ByRef poValue As V) As Boolean
        Dim loRow As Dictionary(Of K2, V) = Nothing
        ' When the first key is missing, the inner TryGetValue is never reached, so the next line
        ' sets poValue explicitly.
        If moTable.TryGetValue(poKey1, loRow) AndAlso loRow.TryGetValue(poKey2, poValue) Then Return True
        poValue = Nothing
        Return False
    End Function

    Public Function ContainsKey(ByVal poKey1 As K1, ByVal poKey2 As K2) As Boolean
        Dim loValue As V = Nothing
        Return TryGetValue(poKey1, poKey2, loValue)
    End Function

    Public Function Remove(ByVal poKey1 As K1, ByVal poKey2 As K2) As Boolean
        Dim loRow As Dictionary(Of K2, V) = Nothing
        ' An emptied row is left in place; Count stays right because it adds up row sizes.
        Return moTable.TryGetValue(poKey1, loRow) AndAlso loRow.Remove(poKey2)
    End Function

    Public Sub Clear()
        moTable.Clear()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            ' Walks every row on each call, so the cost grows with the number of first keys.
            Return moTable.Values.Sum(Function(r) r.Count)
        End Get
    End Property

End Class
