Imports System.Runtime.CompilerServices

Namespace OptionStrategies
    ''' <summary>
    ''' contracttype.GetFutureOption: whether contracts of this type are options or futures, as the
    ''' option maths tells it (OptionsMath.Util.Modeling.GetFutureOption).
    ''' </summary>
    Public Module ContractTypeExtensions
        <Extension()>
        Public Function GetFutureOption(ByVal contracttype As ContractType) As OptionsMath.FutureOptionType
            Return OptionsMath.Util.Modeling.GetFutureOption(contracttype)
        End Function
    End Module
End Namespace
