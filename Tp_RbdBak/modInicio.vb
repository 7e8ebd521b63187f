Module modInicio
    ''' <summary>
    ''' Form1 closes itself, minimized, from Load; under Mono only a modal show survives that.
    ''' </summary>
    Sub Main()
        Form1.ShowDialog()
    End Sub
End Module
