' Builds a read-only snapshot of an account. The constructor copies identity fields, the balance
' and the risk-limit settings from the account and its RiskDetails into fields, then derives a
' risk number and a display string from them. Equality and hashing use only the upper-cased
' account ID, so snapshots of the same account taken at different times compare equal.
Option Strict On

Imports DALLEDEX.APIPlus

Namespace Portfolio
    Friend Class AccountInfo
        Implements IEquatable(Of AccountInfo)
        ''' <summary>
        ''' The source account is kept so GetNonComparisonRiskNumber can read its RiskDetails. When
        ''' it is Nothing, every other field keeps its default value.
        ''' </summary>
        Public ReadOnly Account As Account
        Public ReadOnly AccountID As String
        Public ReadOnly AccountName As String
        Public ReadOnly AccountNumber As String
        Public ReadOnly AccountType As Account.AccountType
        Public ReadOnly MarginType As AccountMarginType
        Public ReadOnly Mode As AccountMode
        Public ReadOnly AccountBalance As Double?
        Public ReadOnly ComparisonPCChangeUnderlying As Decimal?
        Public ReadOnly ComparisonPCChangeVolatility As Decimal?
        Public ReadOnly NonComparisonRiskNumber As Decimal?
        Public ReadOnly StaticRiskNumber As Decimal?
        Public ReadOnly NetLiqBalPCRiskNumber As Decimal?
        Public ReadOnly ComparisonWarningLevel As Decimal?
        Public ReadOnly ChangeToTheoPLThreshold As Decimal?
        Public ReadOnly ChangeToTheoPLWarning As Decimal?
        Public ReadOnly NetDeltaThreshold As Decimal?
        Public ReadOnly NetDeltaWarning As Decimal?
        Public ReadOnly NetVegaThreshold As Decimal?
        Public ReadOnly NetVegaWarning As Decimal?
        Public ReadOnly NetGammaThreshold As Decimal?
        Public ReadOnly NetGammaWarning As Decimal?
        Public ReadOnly NetThetaThreshold As Decimal?
        Public ReadOnly NetThetaWarning As Decimal?
        Public ReadOnly ShockImpactSettingsText As String

        Public Sub New(account As Account)
            Me.Account = account
            ' With a Nothing account none of this runs: strings and nullables stay Nothing, and
            ' the enums keep their zero value.
            If account IsNot Nothing Then
                With account
                    ' Upper-casing makes equality ignore case: IDs "abc1" and "ABC1" give equal
                    ' snapshots with the same hash code.
                    Me.AccountID = .AccountID.ToUpper
                    Me.AccountName = .AccountName
                    Me.AccountNumber = .AccountNumber
                    Me.MarginType = .MarginType
                    Me.Mode = .Mode
                    Me.AccountType = .Type
                    Me.AccountBalance = Convert.ToDouble(.Balance)
                    ' This must come after the balance is assigned, because the method reads
                    ' AccountBalance. If it ran earlier, it would see Nothing and always fall back
                    ' to the comparison risk number.
                    NonComparisonRiskNumber = Me.GetNonComparisonRiskNumber()
                    Me.ComparisonPCChangeUnderlying = .RiskDetails.ComparisonPCChangeUnderlying
                    Me.ComparisonPCChangeVolatility = .RiskDetails.ComparisonPCChangeVolatility
                    Me.StaticRiskNumber = .RiskDetails.ComparisonRiskNumber
                    Me.NetLiqBalPCRiskNumber = .RiskDetails.ComparisonNetLiqBalPCRiskNumber
                    Me.ComparisonWarningLevel = .RiskDetails.ComparisonWarningLevel
                    Me.ChangeToTheoPLThreshold = .RiskDetails.MaxDailyTheoLoss
                    Me.ChangeToTheoPLWarning = .RiskDetails.MaxDailyTheoLossPCWarning
                    Me.NetDeltaThreshold = .RiskDetails.GreekDelta
                    Me.NetDeltaWarning = .RiskDetails.GreekDeltaWarning
                    Me.NetVegaThreshold = .RiskDetails.GreekVega
                    Me.NetVegaWarning = .RiskDetails.GreekVegaWarning
                    Me.NetGammaThreshold = .RiskDetails.GreekGamma
                    Me.NetGammaWarning = .RiskDetails.GreekGammaWarning
                    Me.NetThetaThreshold = .RiskDetails.GreekTheta
                    Me.NetThetaWarning = .RiskDetails.GreekThetaWarning
                    ' Nothing values format as empty text. The ".00" pattern has no leading-zero
                    ' placeholder, so 2.5 shows as "2.50" but 0.5 shows as ".50".
                    Me.ShockImpactSettingsText = String.Format("Und +/-{0:.00}   Vol +/-{1:.00}", Me.ComparisonPCChangeUnderlying, Me.ComparisonPCChangeVolatility)
                End With
            End If
        End Sub

        ''' <summary>
        ''' Starts from the comparison risk number and replaces it with balance times the net-liq
        ''' percentage value when both are positive. For example, a balance of 200000 and a value of
        ''' 0.1 give 20000. Any exception is traced, and whatever result was set so far is returned.
        ''' </summary>
        Private Function GetNonComparisonRiskNumber() As Decimal?
            Dim result As Decimal? = Nothing
            Try
                result = Me.Account.RiskDetails.ComparisonRiskNumber
                If Me.Account.RiskDetails.ComparisonNetLiqBalPCRiskNumber > 0 AndAlso Me.AccountBalance IsNot Nothing AndAlso Me.AccountBalance > 0 Then
                    result = New Decimal(CDbl(Me.AccountBalance) * Convert.ToDouble(Me.Account.RiskDetails.ComparisonNetLiqBalPCRiskNumber))
                End If
            Catch e As Exception
                TraceException(TraceLevel.Error, e, "", "")
            End Try
            Return result
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("AccountID:{0} AccountName{1} AccountNumber:{2}", AccountID, AccountName, AccountNumber)
        End Function

        ''' <summary>
        ''' An object that is not an AccountInfo casts to Nothing, which the typed overload treats
        ''' as unequal.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, AccountInfo))
        End Function

        ''' <summary>
        ''' The IDs are compared ordinally. Two snapshots built from a Nothing account both have a
        ''' Nothing ID, so they compare equal.
        ''' </summary>
        Public Overloads Function Equals(other As AccountInfo) As Boolean Implements IEquatable(Of AccountInfo).Equals
            Dim res = False
            If other IsNot Nothing Then
                If String.Equals(Me.AccountID, other.AccountID) Then
                    res = True
                End If
            End If
            Return res
        End Function

        ''' <summary>
        ''' Hashes the same ID that Equals compares and returns 0 for a Nothing ID, so equal
        ''' snapshots share a hash code.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return If(Me.AccountID Is Nothing, 0, Me.AccountID.GetHashCode())
        End Function
    End Class
End Namespace
