' Stand-in for the maker's separate Velvero.MTMSTools library, which can't be had here. It holds
' only the member this library calls.
Public Module GeneralConvert

    ''' <summary>
    ''' Turns a plain value into text that can stand between double quotes in an XML attribute.
    ''' </summary>
    Public Function Str2Xml(ByVal sValue As String) As String
        ' The ampersand goes first, so the entities added after it are not escaped again.
        Return sValue.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
    End Function

End Module
