''' <summary>DFREF, DFCERT, DFPIN and DFSOC against the stand-in agency; each leaves &lt;NIF&gt;.dfp or &lt;NIF&gt;.txt in its folder.</summary>
Public Class DatosFiscales

    ''' <summary>Runs the action for a NIF in a folder of its own and returns that folder.</summary>
    Private Function Descargar(esperado As Integer, nif As String, ParamArray argumentos As String()) As String
        Dim d = NuevaCarpeta()
        ' "{dir}" stands for the test's own folder wherever it appears among the arguments.
        Assert.Equal(esperado, Ejecutar(d, Nothing, argumentos.Select(Function(a) If(a = "{dir}", d, a)).ToArray()))
        ' A .dfp must exist exactly when the expected exit code is 0, so failures may not leave
        ' partial data.
        Assert.Equal(esperado = 0, File.Exists(Path.Combine(d, nif & ".dfp")))
        ' The folder is returned so error tests can read <NIF>.txt from it.
        Return d
    End Function

    Private Sub AssertDatos(d As String, marca As String, nif As String, linea As String)
        ' The file is read as Latin-1, the same encoding Escribir uses for the program's input
        ' files.
        Dim datos = File.ReadAllText(Path.Combine(d, nif & ".dfp"), Iso)
        ' The data begins with a mark carrying the year, then the NIF. For DFREF 2014 that is
        ' "0DDFF2014" followed by "12345678Z".
        Assert.StartsWith(marca & nif, datos)
        Assert.Contains(linea, datos)
    End Sub

    <Fact> Sub DFREF()
        ' The arguments are year, reference, NIF, surname(s), folder and an optional environment.
        ' The 2014 and 2015 runs pass none; 2016 passes TEST and 2019 passes REAL.
        AssertDatos(Descargar(0, "12345678Z", "DFREF", "2014", "RF12AB", "12345678Z", "GARCIA", "{dir}"), "0DDFF2014", "12345678Z", "CUENTAS BANCARIAS|")
        AssertDatos(Descargar(0, "12345678Z", "DFREF", "2015", "RF12AB", "12345678Z", "GARCIA LOPEZ", "{dir}"), "0DDFF2015", "12345678Z", "INMUEBLE|")
        AssertDatos(Descargar(0, "12345678Z", "DFREF", "2016", "RF12AB", "12345678Z", "GARCIA", "{dir}", "TEST"), "0DDFF2016", "12345678Z", "RENDIMIENTOS DEL TRABAJO|")
        ' Another NIF and reference must return its own data, which names the company.
        AssertDatos(Descargar(0, "87654321X", "DFREF", "2019", "RF34CD", "87654321X", "MARTINEZ", "{dir}", "REAL"), "0DDFF2019", "87654321X", "COMERCIAL DEMO SA")
    End Sub

    ''' <summary>With the advisor's certificate and with the taxpayer's own.</summary>
    <Fact> Sub DFCERT()
        ' The third argument is the NIF whose certificate is used: the presenter's here, the
        ' taxpayer's own in the 2019 run.
        AssertDatos(Descargar(0, "12345678Z", "DFCERT", "2014", Presentador, "12345678Z", "GARCIA", "{dir}"), "0DDFF2014", "12345678Z", "INMUEBLE|")
        AssertDatos(Descargar(0, "87654321X", "DFCERT", "2017", Presentador, "87654321X", "MARTINEZ", "{dir}"), "0DDFF2017", "87654321X", "COMERCIAL DEMO SA")
        AssertDatos(Descargar(0, "12345678Z", "DFCERT", "2019", "12345678Z", "12345678Z", "GARCIA", "{dir}"), "0DDFF2019", "12345678Z", "INMUEBLE|")
    End Sub

    <Fact> Sub DFPIN()
        ' DFPIN takes NIF, key and PIN in place of a reference and surname.
        AssertDatos(Descargar(0, "12345678Z", "DFPIN", "2016", "12345678Z", "CLAVE1234", "482", "{dir}", "TEST"), "0DDFF2016", "12345678Z", "INMUEBLE|")
        AssertDatos(Descargar(0, "87654321X", "DFPIN", "2019", "87654321X", "CLAVE5678", "915", "{dir}", "REAL"), "0DDFF2019", "87654321X", "COMERCIAL DEMO SA")
    End Sub

    <Fact> Sub DFSOC()
        ' DFSOC has no surname argument, and its mark is "0DFIS" rather than "0DDFF".
        AssertDatos(Descargar(0, "A58818501", "DFSOC", "2019", Presentador, "A58818501", "{dir}"), "0DFIS2019", "A58818501", "VOLUMEN DE OPERACIONES|")
    End Sub

    ' Error paths: the agency's message in <NIF>.txt ---------------------------------------------

    <Fact> Sub ReferenciaErronea()
        ' The same wrong reference gives a different message for each year tested.
        Dim d = Descargar(-1, "12345678Z", "DFREF", "2014", "RF99ZZ", "12345678Z", "GARCIA", "{dir}")
        Assert.StartsWith("El NIF, el primer apellido o la referencia no son correctos", Leer(d, "12345678Z.txt"))
        d = Descargar(-1, "12345678Z", "DFREF", "2015", "RF99ZZ", "12345678Z", "GARCIA", "{dir}")
        ' This message has an accented letter, so it is read as Latin-1. The ASCII-only messages
        ' are read through Leer.
        Assert.StartsWith("No está autorizado a obtener los datos fiscales del NIF 12345678Z", File.ReadAllText(Path.Combine(d, "12345678Z.txt"), Iso))
        d = Descargar(-1, "12345678Z", "DFREF", "2018", "RF99ZZ", "12345678Z", "GARCIA", "{dir}", "TEST")
        ' The TEST run's message begins with a numeric code and " - ".
        Assert.StartsWith("101 - El NIF o la referencia no son correctos", Leer(d, "12345678Z.txt"))
    End Sub

    <Fact> Sub PINErroneo()
        ' Only the PIN is wrong; the key is the one DFPIN accepts with 482.
        Dim d = Descargar(-1, "12345678Z", "DFPIN", "2016", "12345678Z", "CLAVE1234", "999", "{dir}", "REAL")
        Assert.StartsWith("201 - La clave o el PIN no son correctos", Leer(d, "12345678Z.txt"))
    End Sub

    ''' <summary>DFSOC serves 2019 alone: another year is an error.</summary>
    <Fact> Sub SociedadOtroEjercicio()
        Dim d = Descargar(-1, "A58818501", "DFSOC", "2020", Presentador, "A58818501", "{dir}")
        ' Descargar has already checked that no .dfp was written; the log must name the failing
        ' call.
        Assert.Contains("ObtenerDatosFiscales", Log(d))
    End Sub

    <Fact> Sub CertificadoSinDatos()
        ' The agency has no data for this NIF, so the run fails with -1 and writes <NIF>.txt.
        Dim d = Descargar(-1, "11111111H", "DFCERT", "2019", Presentador, "11111111H", "NADIE", "{dir}")
        Assert.StartsWith("No constan datos fiscales del NIF 11111111H", Leer(d, "11111111H.txt"))
    End Sub
End Class
