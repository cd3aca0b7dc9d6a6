''' <summary>VNIF: the NIFs of a file checked through the SOAP client with the certificate its first line names.</summary>
Public Class VerificaNIF

    ''' <summary>
    ''' The serial is read and trimmed for each test instance. It becomes the first line of the
    ''' input file.
    ''' </summary>
    Private ReadOnly Serie As String = File.ReadAllText(Path.Combine(Estado, "presentador.serial")).Trim()

    <Fact> Sub VNIF()
        Dim d = NuevaCarpeta()
        Dim f = Escribir(d, "nifs.txt", Serie, "12345678Z|GARCIA LOPEZ JUAN", "87654321X|PEREZ PEREZ LUIS", "12345678A|GARCIA LOPEZ JUAN")
        Assert.Equal(0, Ejecutar(d, Nothing, "VNIF", f))
        ' The output echoes the serial line and appends a status to each NIF line. Because the
        ' output ends with a line feed, Split yields a final empty element.
        Assert.Equal({Serie, "12345678Z|GARCIA LOPEZ JUAN|IDENTIFICADO", "87654321X|PEREZ PEREZ LUIS|NO IDENTIFICADO", "12345678A|GARCIA LOPEZ JUAN|NO IDENTIFICADO", ""},
                     Leer(d, "nifs.out").Split(vbLf))
    End Sub

    <Fact> Sub LineaSinSeparador()
        Dim d = NuevaCarpeta()
        ' A line without "|" aborts with -1. No output is written, not even for the valid line
        ' before it.
        Assert.Equal(-1, Ejecutar(d, Nothing, "VNIF", Escribir(d, "nifs.txt", Serie, "12345678Z|GARCIA LOPEZ JUAN", "87654321X")))
        Assert.Contains("Index was outside the bounds of the array", Log(d))
        Assert.False(File.Exists(Path.Combine(d, "nifs.out")))
    End Sub
End Class
