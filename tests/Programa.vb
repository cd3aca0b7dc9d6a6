Imports System.Diagnostics
Imports System.Text
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built AEATCom.exe under Mono as its callers start it, with TEMP and HOMEDRIVE in a folder
''' of the test's own, and answers its dialogs under Xvfb (DISPLAY :99) with the keys a user would
''' press. stubs/preparar.sh must have run: it builds the program and starts the stand-in agency.
''' </summary>
Module Programa
    Public ReadOnly Raiz As String = BuscarRaiz(AppContext.BaseDirectory)
    Public ReadOnly Estado As String = If(Environment.GetEnvironmentVariable("AEAT_ESTADO"), "/var/lib/aeat-standin")
    Public Const Presentador As String = "B12345674"
    Public ReadOnly Iso As Encoding = Encoding.Latin1

    ' Window title and keys: tick "Conforme", then "Firmar y Enviar"; or "Cancelar".
    Public ReadOnly Firmar As String() = {"Confirmar Presentaci", "space", "Tab", "Return"}
    Public ReadOnly Cancelar As String() = {"Confirmar Presentaci", "Tab", "space"}

    Private Function BuscarRaiz(carpeta As String) As String
        Do Until File.Exists(Path.Combine(carpeta, "src", "AEATCom.vbproj"))
            carpeta = Path.GetDirectoryName(carpeta)
        Loop
        Return carpeta
    End Function

    Public Function NuevaCarpeta() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "aeatcom-pruebas", Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>Writes the lines, CRLF-separated, as the accounting program would.</summary>
    Public Function Escribir(carpeta As String, nombre As String, ParamArray lineas As String()) As String
        Dim fichero = Path.Combine(carpeta, nombre)
        File.WriteAllText(fichero, String.Join(vbCrLf, lineas) & vbCrLf, Iso)
        Return fichero
    End Function

    ''' <summary>Starts AEATCom.exe and returns its exit code; dialogo is the window title and the keys that answer it.</summary>
    Public Function Ejecutar(carpeta As String, dialogo As String(), ParamArray argumentos As String()) As Integer
        Dim inicio As New ProcessStartInfo("mono") With {.UseShellExecute = False, .WorkingDirectory = carpeta}
        inicio.ArgumentList.Add(Path.Combine(Raiz, "src", "bin", "Debug", "net48", "AEATCom.exe"))
        For Each a In argumentos
            inicio.ArgumentList.Add(a)
        Next
        inicio.Environment("MONO_IOMAP") = "all"
        inicio.Environment("TEMP") = carpeta
        inicio.Environment("HOMEDRIVE") = carpeta
        inicio.Environment("DISPLAY") = ":99"
        Using proceso = Process.Start(inicio)
            If dialogo IsNot Nothing Then Responder(proceso, dialogo)
            Assert.True(proceso.WaitForExit(120000), "AEATCom no termina")
            Return If(proceso.ExitCode > 127, proceso.ExitCode - 256, proceso.ExitCode)
        End Using
    End Function

    Private Sub Responder(proceso As Process, dialogo As String())
        Dim ventana = ""
        For i = 1 To 120
            ventana = Xdotool("search", "--name", dialogo(0)).Trim()
            If ventana <> "" OrElse proceso.HasExited Then Exit For
            Thread.Sleep(250)
        Next
        Assert.True(ventana <> "", "No se muestra la ventana " & dialogo(0))
        Thread.Sleep(700)
        For Each tecla In dialogo.Skip(1)
            Xdotool("key", "--window", ventana.Split(vbLf)(0), tecla)
            Thread.Sleep(300)
        Next
    End Sub

    Private Function Xdotool(ParamArray argumentos As String()) As String
        Dim inicio As New ProcessStartInfo("xdotool") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        For Each a In argumentos
            inicio.ArgumentList.Add(a)
        Next
        inicio.Environment("DISPLAY") = ":99"
        Using proceso = Process.Start(inicio)
            Dim salida = proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
            Return salida
        End Using
    End Function

    Public Function Leer(carpeta As String, nombre As String) As String
        Return File.ReadAllText(Path.Combine(carpeta, nombre))
    End Function

    Public Function Log(carpeta As String) As String
        Return Leer(carpeta, "AEATCom.log")
    End Function

    ''' <summary>A self-assessment return whose header names the model and the year.</summary>
    Public Function Autoliquidacion(carpeta As String, nombre As String, modelo As String, ano As Integer) As String
        Return Escribir(carpeta, nombre & ".dec", "<T" & modelo & "0" & ano & "1T" & Presentador & "ASESORIA PRUEBAS SL", "</T" & modelo & "0" & ano & ">")
    End Function

    ''' <summary>An informative return: the type-1 record and two type-2 records, all of the same length.</summary>
    Public Function Informativa(carpeta As String, nombre As String, modelo As String, ano As Integer) As String
        Return Escribir(carpeta, nombre & ".dec", ("1" & modelo & ano & Presentador & "ASESORIA PRUEBAS SL").PadRight(250),
                        ("2" & modelo & ano & Presentador & "12345678Z").PadRight(250), ("2" & modelo & ano & Presentador & "87654321X").PadRight(250))
    End Function

    ''' <summary>A PDF that names each of the texts.</summary>
    Public Sub AssertPdf(carpeta As String, nombre As String, ParamArray textos As String())
        Dim pdf = Leer(carpeta, nombre & ".pdf")
        Assert.StartsWith("%PDF-", pdf)
        For Each t In textos
            Assert.Contains(t, pdf)
        Next
    End Sub

    ''' <summary>A filing's receipt PDF and its .out: CEL|FEC|HOR|REG|JUS| followed by the receipt's URL, whose CSV is the CEL.</summary>
    Public Sub AssertPresentada(carpeta As String, nombre As String, modelo As String)
        Dim salida = Leer(carpeta, nombre & ".out")
        Dim m = System.Text.RegularExpressions.Regex.Match(salida, "^([0-9A-F]{16})\|\d\d-\d\d-\d{4}\|\d\d:\d\d:\d\d\|\d{15}\|" & modelo & "\d{15}\|https://[^|]+CSV=(\w+)$")
        Assert.True(m.Success, salida)
        Assert.Equal(m.Groups(1).Value, m.Groups(2).Value)
        AssertPdf(carpeta, "PRE_" & nombre, "Modelo: " & modelo, "CSV: " & m.Groups(1).Value)
    End Sub
End Module
