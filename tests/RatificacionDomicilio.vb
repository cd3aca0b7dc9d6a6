''' <summary>RATDOM: the address ratification check, and the AvisoRatDom warning when it is asked for.</summary>
Public Class RatificacionDomicilio

    Private ReadOnly Cerrar As String() = {"Ratificaci", "Escape"}

    Private Function Fichero(d As String, nif As String) As String
        ' Each call reads the result text for one NIF from the "AEAT\RATDOM" folder inside the
        ' test folder. The file is named after the NIF plus ".txt".
        Return Leer(Path.Combine(d, "AEAT", "RATDOM"), nif & ".txt")
    End Function

    <Fact> Sub Ratificado()
        Dim d = NuevaCarpeta()
        ' With a matching name the run returns 0 even though the last argument asks for the
        ' warning. The outcome is only logged.
        Assert.Equal(0, Ejecutar(d, Nothing, "RATDOM", "2024", Presentador, "12345678Z", "GARCIA", "TEST", "True"))
        Assert.Contains("DOMICILIO RATIFICADO", Log(d))
        ' A ratified address leaves no per-NIF result file behind.
        Assert.False(File.Exists(Path.Combine(d, "AEAT", "RATDOM", "12345678Z.txt")))
    End Sub

    <Fact> Sub NoRatificadoSinAviso()
        Dim d = NuevaCarpeta()
        ' With "False" as the last argument the warning is skipped. The file records that nothing
        ' is loaded.
        Assert.Equal(-4, Ejecutar(d, Nothing, "RATDOM", "2024", Presentador, "87654321X", "MARTINEZ RUIZ", "REAL", "False"))
        Assert.StartsWith("DOMICILIO NO RATIFICADO. NO se carga", Fichero(d, "87654321X"))
    End Sub

    ''' <summary>AvisoRatDom shows; closing it with Cancel opens no page.</summary>
    <Fact> Sub NoRatificadoConAviso()
        Dim d = NuevaCarpeta()
        ' Here the same NIF gets "True", so the warning appears and Cerrar is used to close it.
        ' The file then says the service is loading, yet the exit code stays -4.
        Assert.Equal(-4, Ejecutar(d, Cerrar, "RATDOM", "2024", Presentador, "87654321X", "MARTINEZ", "TEST", "True"))
        Assert.StartsWith("DOMICILIO NO RATIFICADO. Cargando Servicio", Fichero(d, "87654321X"))
    End Sub

    <Fact> Sub KO()
        Dim d = NuevaCarpeta()
        ' This is the NIF that gives -4 with MARTINEZ. GARCIA turns it into a name mismatch and
        ' -5.
        Assert.Equal(-5, Ejecutar(d, Nothing, "RATDOM", "2024", Presentador, "87654321X", "GARCIA", "TEST", "False"))
        Assert.StartsWith("3-Los apellidos y nombre no corresponden al NIF 87654321X", Fichero(d, "87654321X"))
        ' The same folder is reused, and each NIF gets its own result file.
        Assert.Equal(-5, Ejecutar(d, Nothing, "RATDOM", "2024", Presentador, "11111111H", "NADIE", "TEST", "False"))
        Assert.StartsWith("2-El NIF 11111111H no está identificado", Fichero(d, "11111111H"))
    End Sub

    ''' <summary>A failed check is logged and is no success.</summary>
    <Fact> Sub AvisoNoBooleano()
        Dim d = NuevaCarpeta()
        ' "Si" is neither "True" nor "False". The run ends with -1 and the FormatException is
        ' logged.
        Assert.Equal(-1, Ejecutar(d, Nothing, "RATDOM", "2024", Presentador, "12345678Z", "GARCIA", "TEST", "Si"))
        Assert.Contains("FormatException", Log(d))
    End Sub
End Class
