' Drives the built program as its users run it: under Mono, on the display that the test command gives,
' with a PDA database made from src/EmpresaFire.sql by Debian's sqlite3.
Public Class ProgramaTests
    Implements IDisposable

    ''' <summary>
    ''' Climbs four folders from the test binaries' folder to the folder that holds src, where both
    ''' the SQL script and the built program are found.
    ''' </summary>
    Private Shared ReadOnly Raiz As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' Each test instance gets its own temporary folder for the database, the CSV files and any
    ''' export folder, so tests never share data.
    ''' </summary>
    Private ReadOnly Carpeta As String = Directory.CreateTempSubdirectory("pda").FullName

    ' The 15 files that Trasvasar reads: their tables, how many fields a line has, and which are numbers.
    Private Shared ReadOnly Ficheros As (Nombre As String, Tabla As String, Campos As Integer, Numeros As Integer())() = {
        ("CLIENTESPDA.csv", "CLIENTES", 26, {0}), ("SUCURSALCLIPDA.csv", "SucursalCli", 23, {0, 1}),
        ("EXTINTORESPDA.csv", "EXTINTORES", 45, {0, 1, 2, 6, 17, 29}),
        ("REMESASCLIENTESPDA.csv", "REMESASCLIENTES", 23, {0, 1, 2, 3, 7, 12, 18, 20}),
        ("INCIDENPDA.csv", "EXT_INCIDENCIAS", 14, {0, 1, 2, 3, 5, 6, 8}),
        ("REMESAPDA.csv", "REM_EXTINTORES", 33, {0, 1, 2, 9, 12, 26, 32}),
        ("INCIDENPLANPDA.csv", "EXT_PLAN_INCIDENCIAS", 6, {0, 1, 4, 5}),
        ("SECINCIDENPLANPDA.csv", "EXT_PLAN_SEC_INCIDEN", 4, {0, 2, 3}), ("INCRESPUESTA.csv", "EXT_INC_RESPUESTAS", 2, {}),
        ("EFICACIAS.csv", "EXT_EFICACIAS", 3, {0, 1}), ("AGENTGRUPO.csv", "EXT_AGENTGRUPO", 5, {0, 1}),
        ("TIPOS.csv", "EXT_TIPOS", 51, Enumerable.Range(27, 24).Append(0).ToArray()), ("MARCAS.csv", "MARCAS", 3, {0}),
        ("CONTADORES.csv", "CONFIGURACION", 11, {}), ("EXT_LISTCOMBO.csv", "EXT_LISTCOMBO", 4, {0, 1})}

    Public Sub New()
        ' sqlite3 creates EmpresaFire.sdf in Carpeta and runs the script into it, so every test
        ' starts from the empty schema.
        Sqlite(".read '" & Path.Combine(Raiz, "src", "EmpresaFire.sql") & "'")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the exportacion subfolder made by
        ' ImportarEscribeLasFilasMarcadas.
        Directory.Delete(Carpeta, True)
    End Sub

    <Fact>
    Public Sub SinParametrosMuestraLaCajaYTermina()
        ' With no arguments the program shows a box, so Ejecutar must press OK or the run would
        ' never end.
        Assert.Equal(0, Ejecutar(True))
    End Sub

    <Fact>
    Public Sub TrasvasarVaciaLasTablasYCargaLosCsv()
        ' These old rows make the expected count of exactly 2 per table prove that Trasvasar
        ' empties each table before loading it.
        Sqlite("INSERT INTO CLIENTES (ID_Cliente, Codigo) VALUES (7, 'VIEJO'); INSERT INTO CONFIGURACION (Imagen) VALUES ('VIEJO');" _
            & "INSERT INTO EXT_LISTCOMBO (ID_Ext_ListCombo) VALUES (7)")
        EscribirCsv()

        Assert.Equal(0, Ejecutar(True, "Trasvasar", Carpeta, Carpeta))

        ' sqlite3 prints columns joined by | and rows by newlines, so the expected text is
        ' "CLIENTES|2", then "SucursalCli|2", and so on in list order.
        Assert.Equal(String.Join(vbLf, Ficheros.Select(Function(f) f.Tabla & "|2")), Sqlite(String.Join(" UNION ALL ",
            Ficheros.Select(Function(f) "SELECT '" & f.Tabla & "', COUNT(*) FROM " & f.Tabla))))
        ' Row 1 gives ID 1*100+0 = 100. Field 3 keeps its inner semicolon and loses its quotes,
        ' and the apostrophes in fields 3 and 4 are stored as written.
        Assert.Equal("100|Sr. O'Neil; 1|D'Angelo|01/02/2024 0:00:00" & vbLf & "200|Sr. O'Neil; 2|D'Angelo|02/02/2024 0:00:00",
                     Sqlite("SELECT ID_Cliente, NombreComercial, NombreFiscal, FechaBloqueo FROM CLIENTES ORDER BY ID_Cliente"))
    End Sub

    <Fact>
    Public Sub TrasvasarSeDetieneEnLaTablaCuyoCsvFalta()
        EscribirCsv()
        ' MARCAS comes after EXT_TIPOS and before CONTADORES in the list, so the check below
        ' expects EXT_TIPOS loaded but MARCAS and CONFIGURACION left empty, while the program
        ' still exits with 0.
        File.Delete(Path.Combine(Carpeta, "MARCAS.csv"))

        Assert.Equal(0, Ejecutar(True, "Trasvasar", Carpeta, Carpeta))

        Assert.Equal("2" & vbLf & "0" & vbLf & "0", Sqlite("SELECT COUNT(*) FROM EXT_TIPOS UNION ALL " _
            & "SELECT COUNT(*) FROM MARCAS UNION ALL SELECT COUNT(*) FROM CONFIGURACION"))
    End Sub

    <Fact>
    Public Sub ImportarEscribeLasFilasMarcadas()
        Sqlite("INSERT INTO REM_EXTINTORES (ID_RemesaCliente, F_Taller, Observaciones) VALUES " _
            & "(1, '05/03/2024 0:00:00', 'con espacio'), (2, '06/03/2024 0:00:00', NULL), (3, '01/01/1900 0:00:00', NULL), (4, NULL, NULL);" _
            & "INSERT INTO EXTINTORES (ID_Extintor, Observaciones, Actualizado, AltaNueva, Baja) VALUES " _
            & "(1, 'di ""ok""', 'T', NULL, NULL), (2, NULL, NULL, 'T', NULL), (3, NULL, NULL, NULL, 'T'), (4, NULL, 'F', 'F', 'F');" _
            & "INSERT INTO EXT_INCIDENCIAS (ID_Incidencia) VALUES (900001), (900002), (900000);" _
            & "INSERT INTO CLIENTES (ID_Cliente, Codigo, Actualizado) VALUES (1, '0', NULL), (2, 'C2', 'T'), (3, 'C3', 'F');" _
            & "INSERT INTO SucursalCli (ID_Sucursal, NuevaSuc, Actualizado) VALUES (1, 'T', NULL), (2, NULL, 'T'), (3, 'F', 'F');")
        Dim exportacion As String = Directory.CreateDirectory(Path.Combine(Carpeta, "exportacion")).FullName

        ' Importar is expected to finish without showing any box.
        Assert.Equal(0, Ejecutar(False, "Importar", exportacion, Carpeta))

        Dim lineas = Function(nombre As String) File.ReadAllLines(Path.Combine(exportacion, nombre))
        Dim primeros = Function(nombre As String) String.Join(",", lineas(nombre).Select(Function(l) l.Split(";"c)(0)))
        ' The first line is compared whole: its date and text are quoted and followed by 27 empty
        ' fields. The second line is compared only by its first field.
        Assert.Equal({"1;;;;;""05/03/2024 0:00:00"";""con espacio""" & New String(";"c, 27), "2"},
                     lineas("RemesasPDA.csv").Select(Function(l, n) If(n = 0, l, l.Split(";"c)(0))))
        ' di "ok" is written quoted with its inner quotes doubled. The VB literal doubles every
        ' quote once more.
        Assert.Equal({"1;;;;""di """"ok"""""";"}, lineas("ExtintoresPDA.csv"))
        Assert.Equal("900001,900002", primeros("ExtIncidenciasPDA.csv"))
        Assert.Equal("1,2", primeros("Clientes.csv"))
        Assert.Equal("1,2", primeros("SucursalCli.csv"))
        ' Each extinguisher with Actualizado, AltaNueva or Baja set to 'T' is expected here;
        ' number 4, with all three set to 'F', is not.
        Assert.Equal("1,2,3", primeros("NuevExtintores.csv"))
    End Sub

    Private Sub EscribirCsv()
        For Each f In Ficheros
            ' Each file gets rows r = 1 and 2. Number fields hold r*100+i, field 3 holds a quoted
            ' text with a semicolon, field 4 holds an apostrophe, and any other field holds a
            ' date. For example, row 2 of CLIENTES writes 200, then "02/02/2024" in fields 1 and
            ' 2, then "Sr. O'Neil; 2" in quotes.
            File.WriteAllLines(Path.Combine(Carpeta, f.Nombre), {1, 2}.Select(Function(r) String.Join(";",
                Enumerable.Range(0, f.Campos).Select(Function(i) If(f.Numeros.Contains(i), CStr(r * 100 + i),
                    If(i = 3, """Sr. O'Neil; " & r & """", If(i = 4, "D'Angelo", r.ToString("00") & "/02/2024")))))))
        Next
    End Sub

    Private Function Sqlite(ByVal sql As String) As String
        Return Lanzar("sqlite3", Path.Combine(Carpeta, "EmpresaFire.sdf"), sql)
    End Function

    Private Shared Function Lanzar(ByVal programa As String, ByVal ParamArray args() As String) As String
        Using proceso = Process.Start(New ProcessStartInfo(programa, args) With {.RedirectStandardOutput = True})
            ' Reading all output before waiting keeps a full pipe from blocking the child. Trim
            ' drops sqlite3's final newline so the results compare exactly.
            Dim salida As String = proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
            Return salida.Trim()
        End Using
    End Function

    ' Starts the program; where it shows a box, presses the box's OK once it is up. Returns the exit code.
    Private Shared Function Ejecutar(ByVal conCaja As Boolean, ByVal ParamArray args() As String) As Integer
        ' A BaseDirectory such as .../bin/Debug/net8.0/ loses its slash, then its last folder,
        ' which leaves Debug.
        Dim configuracion As String = Path.GetFileName(Path.GetDirectoryName(AppContext.BaseDirectory.TrimEnd("/"c)))
        Dim inicio As New ProcessStartInfo("mono", args.Prepend(Path.Combine(Raiz, "src", "bin", configuracion, "net48", "ConsoleApplication1.exe")))
        ' Lets Mono match paths whatever their case or separator.
        inicio.Environment("MONO_IOMAP") = "all"
        Using programa = Process.Start(inicio)
            If conCaja Then
                Dim boton As String = ""
                Dim limite As DateTime = DateTime.Now.AddSeconds(60)
                ' Polls every half second, for up to a minute, for a visible window titled exactly
                ' OK. Empty output from xdotool means the box is not up yet.
                While boton = "" AndAlso DateTime.Now < limite
                    Threading.Thread.Sleep(500)
                    boton = Lanzar("xdotool", "search", "--onlyvisible", "--name", "^OK$")
                End While
                Assert.NotEqual("", boton)
                ' The box must show while the program is still running, and only the first window
                ' found is clicked.
                Assert.False(programa.HasExited)
                Lanzar("xdotool", "mousemove", "--window", boton.Split(ControlChars.Lf)(0), "10", "10", "click", "1")
            End If
            ' A program still running after a minute fails the test instead of hanging it.
            Assert.True(programa.WaitForExit(60000))
            Return programa.ExitCode
        End Using
    End Function
End Class
