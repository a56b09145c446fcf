' Reads trace settings, either from an XML configuration section or from a comma-separated init
' string, and appends batches of timing messages to a CSV file for each process. The section
' handler passes the section node to TraceConfiguration, whose constructors parse values over
' field defaults and then let a "DataPath" app setting replace Path. TimingFile fixes its file
' name once; each WriteLine then opens, appends, flushes and closes the file and records its
' length for FileSize.
Imports System
Imports System.Text
Imports System.Diagnostics
Imports System.IO
Imports System.Collections
Imports System.Configuration
Imports System.Xml
Imports System.Collections.Immutable

Class TimingFile
    Implements IDisposable
    Private msFilename As String
    Private mlFileSize As Long

    Sub New(ByVal psPathFile As String, ByVal psInstance As String)
        Try
            Dim sProcessID As String = System.Diagnostics.Process.GetCurrentProcess.Id.ToString
            Dim sInstanceID As String = ""
            If psInstance <> "" Then
                sInstanceID = psInstance & "_"
            End If

            ' Path "X", instance "A" and process 42 give "X_A_42_<yyyyMMdd>_<HHmmss>_Timing.csv";
            ' an empty instance drops the "A_" part. If anything here throws, msFilename stays
            ' Nothing.
            msFilename = String.Format("{0}_{1}{2}_{3:yyyyMMdd}_{3:HHmmss}_Timing.csv", psPathFile, sInstanceID, sProcessID, HighResolutionDateTime.Now)
            mlFileSize = 0
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

    End Sub

    Public Sub WriteLine(ByVal poList As ICollection)
        Dim oSW As StreamWriter = Nothing
        Dim oLong As MsgTraceMessage

        Try
            ' The file is opened in append mode on every call and closed in Finally, so no handle
            ' is kept between calls and Dispose has nothing to release.
            oSW = New StreamWriter(Me.msFilename, True, System.Text.Encoding.ASCII)
            For Each oLong In poList
                oSW.Write(String.Format("{0:dd MMM yyyy HH:mm:ss.fff}", oLong.Time))
                oSW.Write(",")
                oSW.Write(oLong.Thread)
                oSW.Write(",")
                oSW.Write(oLong.Category)
                oSW.Write(",")
                ' Spaces in the trimmed message become commas, so each word lands in its own CSV
                ' column: "Load 12 ms" is written as "Load,12,ms".
                oSW.Write(Replace(Trim(oLong.Message), " ", ","))

                oSW.Write(oSW.NewLine)
            Next oLong
            oSW.Flush()
            ' The stream was opened for append, so this is the length of the whole file, not of
            ' this batch. On any error FileSize keeps its last value.
            mlFileSize = oSW.BaseStream.Length
        Catch ex As Exception

        Finally
            If oSW IsNot Nothing Then
                oSW.Close()
            End If
        End Try
    End Sub

    Public ReadOnly Property FileSize() As Long
        Get
            FileSize = mlFileSize
        End Get
    End Property

End Class

Public Class TraceConfigurationSectionHandler
    Implements IConfigurationSectionHandler

    Public Function Create(parent As Object, configContext As Object, section As System.Xml.XmlNode) As Object Implements IConfigurationSectionHandler.Create
        ' Parent and context are ignored; each call builds a new configuration from the section
        ' node alone.
        Return New TraceConfiguration(section)
    End Function
End Class

Public Class TraceConfiguration

    Public ReadOnly Saving As Boolean = False
    Public ReadOnly Streaming As Boolean = False
    Public ReadOnly HostAddress As String = ""
    Public ReadOnly Timer As Integer = 30000
    Public ReadOnly Path As String = ""
    Public ReadOnly MaxFileSize As Long = 5000000
    Public ReadOnly Timing As Boolean = False
    Public KeepDays As Integer = 7
    Public ReadOnly MinFreeDiskSpace As Integer = 1000
    Public Instance As String = ""
    Public ReadOnly CloudLogCategories As ImmutableHashSet(Of String)

    Friend Sub New(ByVal poNode As XmlNode)
        Try
            ' A bad attribute value throws and stops parsing there: earlier fields keep their
            ' parsed values, later ones keep their initializers, and CloudLogCategories stays
            ' Nothing if the failure comes before it is set.
            Me.Saving = CType(modShared.GetAttribute(poNode, "Saving", "False"), Boolean)
            Me.Streaming = CType(modShared.GetAttribute(poNode, "Streaming", "False"), Boolean)
            Me.HostAddress = modShared.GetAttribute(poNode, "HostAddress", "")
            Me.Timer = Convert.ToInt32(modShared.GetAttribute(poNode, "Timer", "30000"))
            Me.Path = modShared.GetAttribute(poNode, "Path", "")
            ' The attribute is in millions of bytes, so "5" gives 5,000,000.
            Me.MaxFileSize = Convert.ToInt64(modShared.GetAttribute(poNode, "MaxFileSize", "5")) * 1000000
            Me.Timing = CType(modShared.GetAttribute(poNode, "Timing", "False"), Boolean)
            Me.KeepDays = Convert.ToInt32(modShared.GetAttribute(poNode, "KeepDays", "7"))
            Me.MinFreeDiskSpace = Convert.ToInt32(modShared.GetAttribute(poNode, "MinFreeDiskSpace", "1000"))

            ' cloud logging
            Dim categories As String = modShared.GetAttribute(poNode, "CloudLoggingCategories", "")

            If Not String.IsNullOrEmpty(categories) Then
                ' Names are trimmed and upper-cased, so "a, b" yields "A" and "B".
                ' Lookups must upper-case too. Duplicates collapse in the set.
                Dim loggingCategories As List(Of String) = categories.Split(","c).Select(Function(cat) cat.Trim().ToUpper).ToList()
                Dim ihs As ImmutableHashSet(Of String) = ImmutableHashSet(Of String).Empty
                For Each logCat As String In loggingCategories
                    ihs = ihs.Add(logCat)
                Next

                CloudLogCategories = ihs

            Else
                CloudLogCategories = ImmutableHashSet(Of String).Empty
            End If

        Catch ex As Exception

        End Try

        'Override Path where a setting is provided
        Path = GetPathOverride()

    End Sub

    ''' <summary>
    ''' Init string "C:\Logs,10,Timing" gives Path "C:\Logs", MaxFileSize 10,000,000 and Timing
    ''' True, with the TIMING token matched in any case and at any position. Saving is always True
    ''' on this path. Fewer than two parts leave Path empty.
    ''' </summary>
    Friend Sub New(ByVal psInitData As String)
        Dim oData() As String

        Try
            Me.Saving = True
            Me.Streaming = False
            Me.HostAddress = ""
            CloudLogCategories = ImmutableHashSet(Of String).Empty

            If Not String.IsNullOrWhiteSpace(psInitData) Then
                oData = Microsoft.VisualBasic.Split(psInitData, ",")

                If oData.Length >= 2 Then
                    Me.Path = Trim(oData(0))
                    ' A non-numeric size throws, so Path is set but Timing keeps its default.
                    Me.MaxFileSize = Convert.ToInt64(oData(1)) * 1000000
                    Me.Timing = False
                    For N As Integer = 0 To oData.Length - 1
                        If UCase(Trim(oData(N))) = "TIMING" Then
                            Me.Timing = True
                            Exit For
                        End If
                    Next N
                End If
            End If

        Catch ex As Exception

        End Try

        'Override Path where a setting is provided
        Path = GetPathOverride()

    End Sub

    Private Function GetPathOverride() As String
        Dim sPath As String

        sPath = Path
        Try
            'See if the current application has supplied an override to the path
            Dim sDataPath As String = ConfigurationManager.AppSettings("DataPath")
            If sDataPath <> "" Then
                ' DataPath "%CommonApplicationData%\App\%ServerType%" with ServerType "Web"
                ' becomes "<common folder>\App\Web", and then "\Trace\" is added. Trailing
                ' backslashes are trimmed first, so the separator is not doubled.
                sDataPath = sDataPath.Replace("%CommonApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c))
                sDataPath = sDataPath.Replace("%LocalApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).TrimEnd("\"c))
                Dim sServerType As String = Trim(ConfigurationManager.AppSettings("ServerType"))
                sDataPath = sDataPath.Replace("%ServerType%", sServerType)
                sPath = sDataPath.TrimEnd("\"c) & "\Trace\"
            End If
        Catch ex As Exception

        End Try
        ' The existing Path is returned unchanged when DataPath is missing or empty, or when
        ' reading the settings fails.
        Return sPath
    End Function

End Class
