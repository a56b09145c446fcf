Imports System.Runtime.CompilerServices
Imports System.Xml

Namespace Options.GlobalConfig
    ''' <summary>XML helpers of the global options settings.</summary>
    Friend Module XmlNodeExtensions
        ''' <summary>True when nothing was written into the element (no attributes, no text, no non-empty child).</summary>
        <Extension()>
        Public Function IsEmptyXMLElement(ByVal poNode As XmlNode) As Boolean
            Return APIPlus.Util.IsEmptyXMLElement(poNode)
        End Function
    End Module
End Namespace
