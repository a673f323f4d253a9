''' <summary>
''' Called on the encoded literals that hide the code's strings. The decoder is not part of this
''' source: Decode returns its argument unchanged.
''' </summary>
Friend Module StringDecoder

    Public Function Decode(ByVal sText As String) As String
        Return sText
    End Function

End Module
