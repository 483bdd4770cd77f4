''' <summary>
''' The tests start this assembly with a list on its command line to run HPrint.Main in a process of its own.
''' </summary>
Module ListCheck
    Sub Main()
        Global.HPrint.HPrint.Main()
    End Sub
End Module
