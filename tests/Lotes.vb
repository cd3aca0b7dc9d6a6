''' <summary>PRELOTES: one confirmation, then each line filed with the presenter's certificate and no further dialog.</summary>
Public Class Lotes

    Private Function Lote(d As String, ParamArray lineas As String()) As String
        ' The batch's par.txt ends with an empty fourth line, like the autoassessment filings.
        Dim p = Escribir(d, "par.txt", Presentador, Presentador, "ASESORIA PRUEBAS SL", "")
        ' lote.txt begins with the presenter; each later line is an action and its arguments
        ' joined by ";". Here {par} and {dir} are replaced by the real paths.
        Return Escribir(d, "lote.txt", {Presentador}.Concat(lineas.Select(Function(l) l.Replace("{par}", p).Replace("{dir}", d))).ToArray())
    End Function

    <Fact> Sub PRELOTES()
        Dim d = NuevaCarpeta()
        Autoliquidacion(d, "115", "115", 2024)
        Autoliquidacion(d, "308", "308", 2020)
        Informativa(d, "347", "347", 2024)
        ' The 308 line carries its year, 2020, before the parameter file, matching the header
        ' Autoliquidacion wrote.
        Dim f = Lote(d, "PRE115;{par};{dir}/115.dec;TEST", "PRE308;2020;{par};{dir}/308.dec;TEST", "PREINF;{par};{dir}/347.dec;TEST")
        ' Responder answers the first matching window once, so the batch succeeds only if no other
        ' confirmation appears.
        Assert.Equal(0, Ejecutar(d, Firmar, "PRELOTES", f, "TEST"))
        For Each modelo In {"115", "308", "347"}
            AssertPresentada(d, modelo, modelo)
        Next
    End Sub

    ' Error paths ----------------------------------------------------------------------------------

    <Fact> Sub LoteCancelado()
        Dim d = NuevaCarpeta()
        Autoliquidacion(d, "115", "115", 2024)
        ' Cancelling the single initial confirmation fails the whole batch with -3 before any line
        ' is filed.
        Assert.Equal(-3, Ejecutar(d, Cancelar, "PRELOTES", Lote(d, "PRE115;{par};{dir}/115.dec;TEST"), "TEST"))
        Assert.Contains("ERROR: Se canceló la confirmación de presentación masiva inicial", Log(d))
        Assert.False(File.Exists(Path.Combine(d, "115.out")))
    End Sub

    <Fact> Sub LineaRechazada()
        Dim d = NuevaCarpeta()
        Escribir(d, "111.dec", "SIN CABECERA")
        Autoliquidacion(d, "303", "303", 2024)
        ' A rejected line does not stop the batch or change its exit code of 0.
        Assert.Equal(0, Ejecutar(d, Firmar, "PRELOTES", Lote(d, "PRE111;{par};{dir}/111.dec;TEST", "PRE303;{par};{dir}/303.dec;TEST"), "TEST"))
        Assert.StartsWith("La declaración presentada no tiene una cabecera válida", Leer(d, "111.txt"))
        ' The line after the rejected one must still be filed.
        AssertPresentada(d, "303", "303")
    End Sub
End Class
