' Writes batches of trace messages to a per-process timing CSV file, and reads the trace
' listener's settings either from an XML configuration section or from a comma-separated init
' string. TraceConfigurationSectionHandler passes the section node to TraceConfiguration. Each
' TraceConfiguration constructor fills its fields over their defaults, then lets the DataPath app
' setting replace Path. TimingFile fixes its file name at construction and reopens that file in
' append mode on every WriteLine. Exceptions in construction and writing are caught and dropped,
' so fields keep their earlier or default values.
Imports System.Reflection

Imports T4.Shared
Imports System.Xml
Imports System
Imports System.IO
Imports System.Diagnostics
Imports System.Text
Imports System.Threading
Imports System.Xml.Serialization
Imports Microsoft.Win32.SafeHandles
Imports System.Configuration
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Net.Sockets
Imports System.Xml.XPath
Imports T4.Services
Imports TraceProtocol
Imports System.Collections.Generic
Imports T4.gRPC
Imports System.Collections.Concurrent
Imports DALLEDEX.TraceListener.LogEntry

'************************************************************************************
Friend Class TimingFile
    Implements IDisposable

    Private msFilename As String
    Private mlFileSize As Long

    Public Sub New(ByVal psPathFile As String, ByVal psInstance As String)
        Try
            Dim lNumber As String = Process.GetCurrentProcess.Id.ToString
            Dim lsInstance As String = ""
            ' An empty instance adds no extra underscore, giving
            ' "<path>_1234_yyyyMMdd_HHmmss_Timing.csv" for process 1234.
            If psInstance <> "" Then
                lsInstance = psInstance & "_"
            End If

            ' Format items {3:yyyyMMdd} and {3:HHmmss} read the same timestamp, so the date and
            ' time parts always agree. The name is fixed here, so every later WriteLine appends to
            ' this one file.
            msFilename = String.Format("{0}_{1}{2}_{3:yyyyMMdd}_{3:HHmmss}_Timing.csv", psPathFile, lsInstance, lNumber, HighResolutionDateTime.Now)
            mlFileSize = 0
        Catch Ex As Exception

        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

    End Sub

    Public Sub WriteLine(ByVal poList As ICollection)
        Dim loFile As StreamWriter = Nothing
        Dim loMsg As MsgTraceMessage
        Try
            ' The file is opened in append mode and closed again for each batch, so it is not held
            ' open between calls.
            loFile = New StreamWriter(msFilename, True, Encoding.ASCII)
            ' Each item is treated as a MsgTraceMessage. Any other item throws, which ends the
            ' batch; the Finally block still closes the writer, so lines already written are kept.
            For Each loMsg In poList
                loFile.Write(String.Format("{0:dd MMM yyyy HH:mm:ss.fff}", loMsg.Time))
                loFile.Write(",")
                loFile.Write(loMsg.Thread)
                loFile.Write(",")
                loFile.Write(loMsg.Category)
                loFile.Write(",")
                ' Spaces become commas, so each word is its own CSV column; " Load 12 ms " is
                ' written as "Load,12,ms".
                loFile.Write(Replace(Trim(loMsg.Message), " ", ","))
                loFile.Write(loFile.NewLine)
            Next
            loFile.Flush()
            ' Holds the whole file's length after the append, not the batch size. It stays 0 until
            ' a write succeeds.
            mlFileSize = loFile.BaseStream.Length
        Catch ex As Exception

        Finally
            If loFile IsNot Nothing Then
                loFile.Close()
            End If
        End Try
    End Sub

    Public ReadOnly Property FileSize() As Long
        Get
            FileSize = mlFileSize
        End Get
    End Property

End Class

'************************************************************************************
Public Class TraceConfigurationSectionHandler
    Implements System.Configuration.IConfigurationSectionHandler
    ''' <summary>
    ''' The parent and context arguments are ignored; only the section node is used.
    ''' </summary>
    Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As System.Xml.XmlNode) As Object Implements System.Configuration.IConfigurationSectionHandler.Create
        Return New TraceConfiguration(section)
    End Function
End Class

Public Class TraceConfiguration

    ''' <summary>
    ''' These defaults remain for any field that is reached after a parse failure aborts the XML
    ''' constructor's Try block.
    ''' </summary>
    Public ReadOnly Saving As Boolean = False
    Public ReadOnly Streaming As Boolean = False
    Public ReadOnly HostAddress As String = ""
    Public ReadOnly Timer As Integer = 30000
    Public Path As String = ""
    Public ReadOnly MaxFileSize As Long = 5000000
    Public ReadOnly Timing As Boolean = False
    Public KeepDays As Integer = 7
    Public ReadOnly MinFreeDiskSpace As Integer = 1000
    Public Instance As String = ""
    Public ReadOnly CloudLogCategories As HashSet(Of String)
    Public ReadOnly TraceLevel As TraceLevel = TraceLevel.Info



    Public Sub New(poNode As XmlNode)
        Try
            ' The attribute text is converted implicitly to Boolean. Text that is not a Boolean
            ' throws and skips every attribute after it.
            Saving = GetAttribute(poNode, "Saving", "False")
            Streaming = GetAttribute(poNode, "Streaming", "False")
            HostAddress = GetAttribute(poNode, "HostAddress", "")
            Timer = Convert.ToInt32(GetAttribute(poNode, "Timer", "30000"))
            Path = GetAttribute(poNode, "Path", "")
            ' The size is given in millions of bytes, so the default "5" gives 5000000.
            MaxFileSize = Convert.ToInt64(GetAttribute(poNode, "MaxFileSize", "5")) * 1000000
            Timing = GetAttribute(poNode, "Timing", "False")
            KeepDays = Convert.ToInt32(GetAttribute(poNode, "KeepDays", "7"))
            MinFreeDiskSpace = Convert.ToInt32(GetAttribute(poNode, "MinFreeDiskSpace", "1000"))
            Dim tl = GetAttribute(poNode, "TraceLevel", TraceLevel.ToString())
            ' IsDefined matches names case-sensitively, so "Verbose" matches but "verbose" does
            ' not. A numeric form such as "4" is then accepted by the branch below. Anything else
            ' leaves Info.
            If [Enum].IsDefined(GetType(System.Diagnostics.TraceLevel), tl) Then
                TraceLevel = [Enum].Parse(GetType(System.Diagnostics.TraceLevel), tl, True)
            Else
                Dim intValue As Integer = 0
                If Integer.TryParse(tl, intValue) Then
                    If [Enum].IsDefined(GetType(System.Diagnostics.TraceLevel), CInt(tl)) Then
                        TraceLevel = CInt(tl)
                    End If
                End If
            End If

            ' If an earlier attribute throws, this is not reached and CloudLogCategories remains
            ' Nothing.
            Dim cats = GetAttribute(poNode, "CloudLoggingCategories", "")
            If Not String.IsNullOrEmpty(cats) Then
                Dim catList = cats.Split(","c).Select(Of String)(Function(cat) cat.Trim()).ToList()
                ' Matching ignores case, so duplicates differing only in case collapse into
                ' one entry. Items are trimmed, so "Foo, Bar" gives "Foo" and "Bar".
                Dim catHash As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each newCat In catList
                    catHash.Add(newCat)
                Next
                CloudLogCategories = catHash
            Else
                CloudLogCategories = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            End If

        Catch ex As Exception

        End Try

        ' This runs outside the Try, so the override applies even when parsing failed.
        Path = GetPathOverride()
    End Sub

    ''' <summary>
    ''' Expects "path,size[,...]". For example, "D:\Logs, 10, timing" gives Path "D:\Logs",
    ''' MaxFileSize 10000000 and Timing True. With fewer than two items, only Saving and the empty
    ''' category set are set.
    ''' </summary>
    Public Sub New(psInitData As String)
        Try
            Saving = True
            Streaming = False
            HostAddress = ""
            CloudLogCategories = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If Not String.IsNullOrWhiteSpace(psInitData) Then
                Dim llParams() As String
                llParams = Split(psInitData, ",")
                If llParams.Length >= 2 Then
                    Path = Trim(llParams(0))
                    MaxFileSize = Convert.ToInt64(llParams(1)) * 1000000
                    Timing = False
                    ' Every item is checked, including the path and size, and the check ignores
                    ' case.
                    For Each lsParam In llParams
                        If UCase(Trim(lsParam)) = "TIMING" Then
                            Timing = True
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception

        End Try
        Path = GetPathOverride()
    End Sub

    ''' <summary>
    ''' Returns the current Path unless the DataPath setting is non-empty. In that case the folder
    ''' placeholders and ServerType are substituted, trailing backslashes are trimmed, and "\Trace\"
    ''' is appended. For example, "%CommonApplicationData%\App\%ServerType%\" with ServerType "Main"
    ''' gives "&lt;common data folder&gt;\App\Main\Trace\".
    ''' </summary>
    Private Function GetPathOverride() As String
        GetPathOverride = Path
        Try
            Dim lsPathOverride = ConfigurationManager.AppSettings("DataPath")
            If lsPathOverride <> "" Then
                lsPathOverride = lsPathOverride.Replace("%CommonApplicationData%", System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c))
                lsPathOverride = lsPathOverride.Replace("%LocalApplicationData%", System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).TrimEnd("\"c))
                Dim lsServerType As String = Trim(ConfigurationManager.AppSettings("ServerType"))
                lsPathOverride = lsPathOverride.Replace("%ServerType%", lsServerType)
                GetPathOverride = lsPathOverride.TrimEnd("\"c) & "\Trace\"
            End If
        Catch ex As Exception

        End Try
    End Function
End Class
