' Carries which named value changed in which market-data bucket, plus the bucket's storage type.
Namespace Settings
Friend Class MarketDataKeyValueUpdateEventArgs
    Inherits EventArgs

    Private moBucket As MarketDataKeyValueBucket
    Private mstrValueName As String
    Private meMarketDataStorage As MarketDataStorageType

    Public Sub New(bucket As MarketDataKeyValueBucket, valuename As String)
        moBucket = bucket
        mstrValueName = valuename
        ' Requires a non-Nothing bucket and copies its storage type once at construction.
        meMarketDataStorage = bucket.MarketDataStorage
    End Sub

    Public ReadOnly Property Bucket As MarketDataKeyValueBucket
        Get
            Return moBucket
        End Get
    End Property

    Public ReadOnly Property ValueName As String
        Get
            Return mstrValueName
        End Get
    End Property

    Public ReadOnly Property MarketDataStorage As MarketDataStorageType
        Get
            Return meMarketDataStorage
        End Get
    End Property
End Class
End Namespace
