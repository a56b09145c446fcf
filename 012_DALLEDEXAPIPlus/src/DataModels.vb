Imports System.Threading
Imports System.Windows.Forms
Imports System.ComponentModel

Imports DALLEDEX.T4Grid.Configuration
Imports System.Xml
Imports System.Globalization

''' <summary>
''' Plain result record whose string properties start empty rather than Nothing. ToString lists all
''' four values on one line.
''' </summary>
Public Class SubscribeResponse
    Public Property ConnectionId() As String = ""
    Public Property Success() As Boolean
    Public Property Message() As String = ""
    Public Property SubscriptionId() As String = ""
    Public Overrides Function ToString() As String
        Return $"ConnectionId: {ConnectionId}, Success: {Success}, Message: {Message}, SubscriptionId: {SubscriptionId}"
    End Function
End Class

Public Class SupportConfiguration
    Private mstrContactDetails As String = ""
    Private mstrAbout As String = ""
    Private moNode As XmlNode

    ''' <summary>
    ''' With no node, LoadSupportDetails leaves ContactDetails empty and fills only About.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal node As XmlNode)
        moNode = node
    End Sub

    ''' <summary>
    ''' Any exception is written to Trace under the Error category and swallowed. A failure while
    ''' reading the node also skips the About step, so About stays empty.
    ''' </summary>
    Friend Sub LoadSupportDetails(ByVal poSettings As Settings)
        Try
            If moNode IsNot Nothing Then
                Dim oCurrCult As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
                ' The culture name is used as a child element name. For example, "de-DE"
                ' selects <de-DE> under the node. en-US is the fallback when the user's
                ' culture has no entry or no name (the invariant culture).
                Dim currNode As XmlNode = If(oCurrCult.Name = "", Nothing, moNode.SelectSingleNode(oCurrCult.Name))
                If currNode Is Nothing Then
                    currNode = moNode.SelectSingleNode("en-US")
                End If
                If currNode IsNot Nothing Then
                    If Not String.IsNullOrWhiteSpace(currNode.OuterXml) Then
                        mstrContactDetails = currNode.OuterXml
                        ' Removes the exact opening and closing tag text of the chosen element, so
                        ' an en-US element holding the text Call us yields just Call us. An
                        ' element that carries attributes or is written in empty-element form does
                        ' not match that text and keeps its tags.
                        mstrContactDetails = mstrContactDetails.Replace(String.Format("<{0}>", currNode.Name), "").Replace(String.Format("</{0}>", currNode.Name), "")
                    End If
                End If
            End If

            mstrAbout = GetPatentsAcknowledgements(poSettings)

        Catch ex As Exception
            Trace.WriteLine("SupportConfiguration::LoadSupportItems " & ex.ToString(), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the About HTML: the version line first, then the assembly's LegalCopyright, each
    ''' non-blank part wrapped in its own paragraph. Alpha and beta builds are detected through
    ''' shared Settings checks before the release path. For known server types, the release path
    ''' turns the available version into a download link, and for Test and Mirror the link target
    ''' carries no version number.
    ''' </summary>
    Private Function GetPatentsAcknowledgements(ByVal oSettings As Settings) As String
        Dim rval As String = ""

        Try
            Dim version As String
            If Settings.IsAlpha() Then
                version = String.Format("ALPHA version: {0}", oSettings.Version)

            ElseIf Settings.IsBeta() Then

                If oSettings.NewVersionBetaLatestAvailable Then
                    version = String.Format("BETA version: {0} available version: {1}", oSettings.Version, oSettings.NewVersionBetaLatest)
                Else
                    version = String.Format("BETA version: {0}", oSettings.Version)
                End If
            Else
                If oSettings.NewVersionLatestAvailable Then
                    Select Case oSettings.ServerType
                        Case APIServerType.Live
                            version = String.Format("version: {0} available version: <a href=""https://updates.example/t4clientlive-{1}.exe"">{1}</a>", oSettings.Version, oSettings.NewVersionLatest)
                        Case APIServerType.Simulation
                            version = String.Format("version: {0} available version: <a href=""https://updates.example/t4clientsim-{1}.exe"">{1}</a>", oSettings.Version, oSettings.NewVersionLatest)
                        Case APIServerType.Test
                            version = String.Format("version: {0} available version: <a href=""https://updates.example/t4clienttest.exe"">{1}</a>", oSettings.Version, oSettings.NewVersionLatest)
                        Case APIServerType.Mirror
                            version = String.Format("version: {0} available version: <a href=""https://updates.example/t4clientmirror.exe"">{1}</a>", oSettings.Version, oSettings.NewVersionLatest)
                        Case Else
                            version = String.Format("version: {0} available version: {1}", oSettings.Version, oSettings.NewVersionLatest)
                    End Select
                Else
                    version = String.Format("version: {0}", oSettings.Version)
                End If
            End If

            Dim info As System.Diagnostics.FileVersionInfo
            info = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Dim copyright As String = info.LegalCopyright
            Dim patents As String = ""

            If Not String.IsNullOrWhiteSpace(version) Then rval += String.Format("<p>{0}</p>", version)
            If Not String.IsNullOrWhiteSpace(copyright) Then rval += String.Format("<p>{0}</p>", copyright)
            If Not String.IsNullOrWhiteSpace(patents) Then rval += String.Format("<p>{0}</p>", patents)

        Catch ex As Exception
            ' The message is logged and whatever was appended so far is returned. Because
            ' appending comes last, a failure in the version or file lookup returns an empty
            ' string.
            Trace.WriteLine("SupportDetail::GetPatentsAcknowledgements " & ex.ToString(), "Error")
        End Try

        Return rval
    End Function

    ''' <summary>
    ''' Empty until LoadSupportDetails has run and found either a culture element or an en-US
    ''' element.
    ''' </summary>
    Public ReadOnly Property ContactDetails() As String
        Get
            Return mstrContactDetails
        End Get
    End Property

    Public ReadOnly Property About() As String
        Get
            Return mstrAbout
        End Get
    End Property
End Class
