''' <summary>
''' The program's shared image and string helper, used by Form1 and HPrint.
''' </summary>
Module Globals
    Public vimage As viclib.vicwin.imgdes

    Public Function SF_replaceAll(ByVal text As String, ByVal find As String, ByVal replacement As String) As String
        Return text.Replace(find, replacement)
    End Function
End Module
