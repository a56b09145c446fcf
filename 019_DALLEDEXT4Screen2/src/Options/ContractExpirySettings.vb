' Bundles a contract with an optional integer expiry and an XML settings node; the constructor
' throws when the contract is Nothing.
Namespace Options
    Public Class ContractExpirySettings
        Public Contract As APIPlus.Contract
        Public ExpiryDate As Nullable(Of Integer) = Nothing
        Public Settings As System.Xml.XmlNode = Nothing
        Public Sub New(ByVal contract As APIPlus.Contract, ByVal expirydate As Nullable(Of Integer), ByVal settings As System.Xml.XmlNode)
            If contract Is Nothing Then Throw New System.Exception("ContractExpiryInfo::New Error:  Contract can not be nothing.")
            Me.Contract = contract
            Me.ExpiryDate = expirydate
            Me.Settings = settings
        End Sub

    End Class

End Namespace
