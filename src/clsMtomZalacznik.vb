''' <summary>
''' Holds an attachment's name and content ID, both set at construction.
''' </summary>
Public Class clsMtomZalacznik
    Friend aapNazwa As String = ""
    Friend aapCid As String = ""
    Friend Sub New(strNazwa As String, strCid As String)
        aapNazwa = strNazwa
        aapCid = strCid
    End Sub
End Class
