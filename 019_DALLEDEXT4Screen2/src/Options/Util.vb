' Looks up option series and saved sheet settings in the host's market data. The series helpers
' walk every exchange, contract and series while holding the host read lock, and release it in a
' Finally block so an exception can't leave it held. The settings helpers read MultiSheet nodes,
' or OptionSheet nodes when there are none, and turn each node whose contract exists into a
' ContractExpirySettings.
Imports System.Xml

Imports DALLEDEX.APIPlus

Namespace Options
    Public Class Util
#Region "basic"
        ''' <summary>
        ''' Returns True with the first series whose ID matches when case is ignored. With no match
        ''' it returns False and leaves the caller's series untouched.
        ''' </summary>
        Public Shared Function TryGetGlobalSeries(ByVal seriesid As String, _
                                      ByRef series As ModelSeriesBase) As Boolean
            Dim blnresult As Boolean = False
            Dim serieslist As New Dictionary(Of String, DALLEDEX.APIPlus.ModelSeriesBase)
            GlobalCore.Host.EnterReadLock("Util::TryGetGlobalSeries", -1)
            Try
                For Each exchange As DALLEDEX.APIPlus.Exchange In GlobalCore.Host.MarketData.Exchanges
                    For Each contract As DALLEDEX.APIPlus.Contract In exchange.Contracts
                        For Each modelseries As ModelSeriesBase In contract.SeriesList
                            If modelseries.SeriesID.ToUpper.Equals(seriesid.ToUpper) Then
                                series = modelseries
                                blnresult = True
                                ' Exit For leaves only the innermost loop, so blnresult is checked
                                ' again at each outer level to stop the whole search.
                                Exit For
                            End If
                        Next
                        If blnresult Then
                            Exit For
                        End If
                    Next
                    If blnresult Then
                        Exit For
                    End If
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                GlobalCore.Host.ExitLock("Util::TryGetGlobalSeries")
            End Try
            Return blnresult
        End Function

        Public Shared Function GetGlobalSeriesList() As Dictionary(Of String, ModelSeriesBase)
            Dim serieslist As New Dictionary(Of String, DALLEDEX.APIPlus.ModelSeriesBase)
            GlobalCore.Host.EnterReadLock("Util::GetGlobalSeriesList", -1)
            Try
                For Each exchange As DALLEDEX.APIPlus.Exchange In GlobalCore.Host.MarketData.Exchanges
                    For Each contract As DALLEDEX.APIPlus.Contract In exchange.Contracts
                        For Each modelseries As DALLEDEX.APIPlus.ModelSeriesBase In contract.SeriesList
                            ' Keys are upper-cased IDs, so two series whose IDs differ only by
                            ' case collide. Dictionary.Add then throws, the Catch traces it, and
                            ' the series added before the duplicate are returned.
                            serieslist.Add(modelseries.SeriesID.ToUpper, modelseries)
                        Next
                    Next
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                GlobalCore.Host.ExitLock("Util::GetGlobalSeriesList")
            End Try
            Return serieslist
        End Function

        Public Shared Function GetContractExpiryInfoListFromSettings(ByVal poNode As System.Xml.XmlNode) As List(Of ContractExpirySettings)
            Dim ceinfolist As New List(Of ContractExpirySettings)
            Try
                If poNode IsNot Nothing Then
                    ' descendant-or-self matches poNode itself as well as any nested node, so
                    ' either a single sheet node or a container of them works. OptionSheet nodes
                    ' are read only when no MultiSheet node is present.
                    Dim oExpiryNodes As XmlNodeList = poNode.SelectNodes("descendant-or-self::MultiSheet")
                    If oExpiryNodes Is Nothing OrElse oExpiryNodes.Count = 0 Then 'backward compatible
                        oExpiryNodes = poNode.SelectNodes("descendant-or-self::OptionSheet")
                    End If
                    Dim contractexpirysettings As ContractExpirySettings = Nothing
                    If oExpiryNodes IsNot Nothing Then
                        For Each node As XmlNode In oExpiryNodes
                            ' Nodes whose contract isn't found in market data are skipped, so the
                            ' list can be shorter than the node count. A null poNode gives an
                            ' empty list.
                            If Util.TryGetContractExpirySettings(node, contractexpirysettings) Then ceinfolist.Add(contractexpirysettings)
                        Next
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ceinfolist
        End Function

        Public Shared Function TryGetContractExpirySettings(ByVal node As XmlNode, ByRef contractexpirysettings As ContractExpirySettings) As Boolean
            Dim blnResult As Boolean = False
            Try
                If node IsNot Nothing Then
                    Dim lsExchangeID As String = GetAttribute(node, "ExchangeID", "")
                    Dim lsContractID As String = GetAttribute(node, "ContractID", "")
                    Dim liContractExpiry As Int32
                    Dim liContractExpiry_ As Nullable(Of Int32) = Nothing
                    ' A missing or non-numeric Expiry, such as "abc", leaves the expiry as Nothing
                    ' rather than 0, so ContractExpirySettings receives no expiry.
                    If Int32.TryParse(GetAttribute(node, "Expiry", ""), liContractExpiry) Then
                        liContractExpiry_ = liContractExpiry
                    End If

                    ' Missing ExchangeID or ContractID attributes default to empty strings and are
                    ' passed to GetContract unchanged. When GetContract returns Nothing, the
                    ' function returns False and leaves contractexpirysettings untouched.
                    Dim loContract As DALLEDEX.APIPlus.Contract = GlobalCore.Host.MarketData.GetContract(lsExchangeID, lsContractID)
                    If loContract IsNot Nothing Then
                        contractexpirysettings = New ContractExpirySettings(loContract, liContractExpiry_, node)
                        blnResult = True
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return blnResult
        End Function
#End Region

    End Class


End Namespace
