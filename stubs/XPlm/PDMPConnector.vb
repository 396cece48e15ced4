' Stand-in for the SOLIDWORKS PDM vault behind the host library PDMPConnector; the vault server is
' not rebuilt.
Imports XPlmComDataTypes

Namespace PDMPConnector

    Public Class CPDMPConnector
        Public Function InvokeMethod(request As IXPlmDocument) As IXPlmDocument
            Throw New NotImplementedException("The vault stand-in does not answer transactions yet")
        End Function
    End Class

End Namespace
