' Defines the trace category names and configurable trace switches, plus TraceException, which
' writes an exception to System.Diagnostics.Trace when its level passes the switches. Errors and
' warnings are written without consulting the switches; information and verbose entries need
' either the front-end or the general switch at that level.
Option Explicit On
Option Strict On
Imports System.Diagnostics
Module modTrace

    Friend Const gcsCatagory As String = "T4APIPlus"
    Friend Const gcsWarningCatagory As String = "Warning"
    Friend Const gcsErrorCatagory As String = "Error"
    Friend Const gcsTimingCatagory As String = "Timing"
    Friend Const gcsValidationCatagory As String = "Validation"

    ''' <summary>
    ''' Switch names refer to entries in the application's configuration; a switch with no
    ''' configured value stays Off.
    ''' </summary>
    Friend goSwitchTrace_FrontendOnly As New TraceSwitch("FrontEnd_TraceLevelSwitch", "Trace Data")
    Friend goSwitchTrace As New TraceSwitch("TraceLevelSwitch", "Trace data")
    Friend goSwitchTrace_Locks As New TraceSwitch("Locks_TraceLevelSwitch", "Trace data")

    Public Sub TraceException(ByVal poTraceLevel As TraceLevel, ByVal ex As Exception, Optional ByVal pstrCustomTraceCatagory As String = "", _
                                Optional ByVal psComment As String = "")

        Dim blnTraceThisItem As Boolean

        Try
            If ex IsNot Nothing Then

                ' Levels not listed, such as Off, leave the flag False so nothing is written.
                Select Case poTraceLevel
                    Case TraceLevel.Error
                        blnTraceThisItem = True

                    Case TraceLevel.Information
                        If goSwitchTrace_FrontendOnly.TraceInfo _
                            Or goSwitchTrace.TraceInfo Then blnTraceThisItem = True

                    Case TraceLevel.Verbose
                        If goSwitchTrace_FrontendOnly.TraceVerbose _
                                                    Or goSwitchTrace.TraceVerbose Then blnTraceThisItem = True

                    Case TraceLevel.Warning
                        blnTraceThisItem = True

                End Select

                If blnTraceThisItem Then

                    Dim strCatagory As String
                    ' An empty custom category falls back to the level name, so TraceLevel.Error
                    ' logs under "Error".
                    If pstrCustomTraceCatagory = "" Then
                        strCatagory = poTraceLevel.ToString
                    Else
                        strCatagory = pstrCustomTraceCatagory
                    End If

                    Dim strDeclaringType As String = ""
                    Dim strName As String = ""
                    Dim iEx As Exception = ex
                    ' The first pass reads ex's TargetSite and the later passes read its base
                    ' exception's, so the innermost exception's method wins when it has one,
                    ' otherwise the outer one's remains.
                    For i As Integer = 0 To 2
                        If iEx.TargetSite IsNot Nothing Then
                            If iEx.TargetSite.DeclaringType IsNot Nothing Then
                                strDeclaringType = iEx.TargetSite.DeclaringType.Name
                            End If
                            strName = iEx.TargetSite.Name
                        End If
                        If ex.GetBaseException IsNot Nothing Then
                            iEx = ex.GetBaseException
                        End If
                    Next

                    Dim strString As String
                    If String.IsNullOrEmpty(strName) AndAlso
                        String.IsNullOrEmpty(strDeclaringType) Then
                        strString = String.Format("{0}", ex.ToString)
                    Else
                        ' For method Foo on type Bar this gives "Bar::Foo", a line break, then the
                        ' full exception text.
                        strString = String.Format("{0}::{1}{2}: {3}", strDeclaringType, strName, vbCrLf, ex.ToString)
                    End If

                    If Not String.IsNullOrWhiteSpace(psComment) Then
                        strString = String.Format("{0} {1}", psComment, strString)
                    End If

                    Try
                        ' An exception that was never thrown has no stack trace, so the current
                        ' call stack is appended instead to show where it was reported.
                        If String.IsNullOrWhiteSpace(ex.StackTrace) Then
                            strString &= Environment.NewLine & Environment.StackTrace
                        End If
                    Catch
                        ' Does not have stack trace.
                    End Try

                    System.Diagnostics.Trace.WriteLine(strString, strCatagory)

                End If
            End If
        Catch ex2 As Exception
            ' Failures while formatting are traced rather than rethrown to the caller.
            Trace.WriteLine("Trace::TraceException Error: " & ex2.ToString, gcsErrorCatagory)
        End Try

    End Sub

End Module
