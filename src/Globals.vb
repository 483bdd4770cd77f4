''' <summary>
''' The program's shared image, used by Form1 and HPrint.
''' </summary>
Module Globals
    Public vimage As viclib.vicwin.imgdes
End Module
