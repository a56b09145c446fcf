' Holds the values shown for one row of a slide report: ContractGroupRow ties slide and margin
' results to an underlying exchange and contract, while GroupRow carries only the results and the
' supported flag. Both are plain data holders whose public fields are filled once by the
' constructor and can be changed afterwards. Their ToString methods format only the slide results
' and never throw.
Option Explicit On
Imports T4.T4APIPlus
Imports T4.T4Definitions
Imports T4.T4Screen.Marketwatch

Namespace Portfolio.Reports.SlideReportNet

    ''' <summary>
    ''' Besides the results, keeps the underlying exchange and contract identifiers with their
    ''' descriptions, a maintenance-to-initial percentage and a spread charge.
    ''' </summary>
    Friend Class ContractGroupRow
        Public SlideResults As SlideResults
        Public MarginResults As MarginResults
        Public Supported As RecordSupported
        Public UndExchangeID As String
        Public UndExchangeDescription As String
        Public UndContractID As String
        Public UndContractDescription As String
        Public MaintToInitialPerc As Double
        Public SpreadCharge As Double
        ''' <summary>
        ''' Each argument is copied unchanged into its field, with no checks, so Nothing results are
        ''' accepted here.
        ''' </summary>
        Public Sub New(ByVal undexchangeid As String,
                       ByVal undexchangedescription As String,
                       ByVal undcontractid As String,
                       ByVal undcontractdescription As String,
                       slideresults As SlideResults,
                       marginresults As MarginResults,
                       mainttoinitialperc As Double,
                       spreadcharge As Double,
                       supported As RecordSupported)

            Me.UndExchangeID = undexchangeid
            Me.UndExchangeDescription = undexchangedescription
            Me.UndContractID = undcontractid
            Me.UndContractDescription = undcontractdescription
            Me.SlideResults = slideresults
            Me.MarginResults = marginresults
            Me.MaintToInitialPerc = mainttoinitialperc
            Me.SpreadCharge = spreadcharge
            Me.Supported = supported

        End Sub

        Public Overrides Function ToString() As String
            Dim rVal As String = ""
            Try
                ' If SlideResults is Nothing, the call throws; the exception is traced at error
                ' level and the empty string is returned.
                rVal = $"Results = {SlideResults.ToString()}"
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
            Return rVal
        End Function
    End Class

    ''' <summary>
    ''' Has no underlying identity, percentage or spread charge, only the two result sets and the
    ''' supported flag.
    ''' </summary>
    Friend Class GroupRow
        Public SlideResults As SlideResults
        Public MarginResults As MarginResults
        Public Supported As RecordSupported
        Public Sub New(results As SlideResults,
                        marginresults As MarginResults,
                        supported As RecordSupported)

            Me.SlideResults = results
            Me.Supported = supported
            Me.MarginResults = marginresults
        End Sub

        Public Overrides Function ToString() As String
            Dim rVal As String = ""
            Try
                ' Fails the same way as ContractGroupRow.ToString, but uses a different label.
                rVal = $"SlideResults = {SlideResults.ToString()}"
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
            Return rVal
        End Function
    End Class
End Namespace
