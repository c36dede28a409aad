''' <summary>
''' Checks helpers that need no seeded database: line counting, the daily error log, switching
''' StrCon to another catalog, the query encoder and the main window's table list. ErrorLog and BDD_
''' work through the module-level variables logfile and StrCon.
''' </summary>
Public Class ProgramaTests

    <Fact>
    Public Sub CantidadLineasCuentaLasLineasDelArchivo()
        Dim archivo As String = Path.GetTempFileName()
        File.WriteAllLines(archivo, {"codban;nomban;codsbif", "1;Banco Uno;001", "2;Banco Dos;002"})
        ' The header counts as a line, so three lines give 3.
        Assert.Equal(3, New ClsMigrador("").CantidadLineas(archivo))
        File.Delete(archivo)
    End Sub

    <Fact>
    Public Sub ErrorLogEscribeUnArchivoPorDiaConLaCabeceraSoloAlCrearlo()
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), "log." & Guid.NewGuid().ToString("N"))
        ErrorLog(Path.Combine(carpeta, "migrador_log.txt"), "primero", "detalle")
        ErrorLog(Path.Combine(carpeta, "migrador_log.txt"), "segundo", "detalle")

        ' ErrorLog inserts the short date, with its slashes removed, before the extension, so
        ' migrador_log.txt becomes migrador_log_ followed by the date and .txt.
        Dim fecha As String = DateTime.Now.ToShortDateString().Replace("/", "")
        Assert.Equal(Path.Combine(carpeta, "migrador_log_" & fecha & ".txt"), logfile)
        Dim texto As String = File.ReadAllText(logfile)
        ' Two entries but a single "INFO: " header, because the header is written only when the
        ' file is created.
        Assert.Equal(1, Split(texto, "INFO: ").Length - 1)
        Assert.True(texto.IndexOf("INFO: ") < texto.IndexOf("segundo"))
        Assert.Contains("primero", texto)
        Assert.Contains("detalle", texto.Substring(texto.IndexOf("segundo")))

        ' A log file that can't be written is given up, not retried for ever.
        Using bloqueo As New FileStream(logfile, FileMode.Open, FileAccess.Read, FileShare.None)
            ' The file is held open with no sharing, so this write fails, the entry is dropped and
            ' no exception reaches the test.
            ErrorLog(Path.Combine(carpeta, "migrador_log.txt"), "tercero")
        End Using
        Assert.DoesNotContain("tercero", File.ReadAllText(logfile))
        Directory.Delete(carpeta, True)
    End Sub

    <Fact>
    Public Sub BDD_ConectaALaBaseQueSeLeIndica()
        bdempresa = "empresa"
        Call New ClsConexion().BDD_("otra")
        Assert.Contains(";Initial Catalog=otra;", StrCon)
    End Sub

    <Fact>
    Public Sub EncriptaQueryDevuelveElXorConLaClaveEnHexadecimal()
        ' Each of the 22 input characters becomes two hex digits, giving 44 digits.
        Assert.Equal("6F06000415117F6F6E0500061D74222C27063A5B5178", New BD("").EncriptaQuery("SELECT * FROM conItem;"))
    End Sub

    <Fact>
    Public Sub LaVentanaPrincipalAbreConSusQuinceTablas()
        Using ventana As New Migrador()
            ventana.Show()
            Assert.Equal(15, ventana.CboTabla.Items.Count)
            Assert.Equal("Plan de Cuentas", ventana.CboTabla.Text)
        End Using
    End Sub
End Class
