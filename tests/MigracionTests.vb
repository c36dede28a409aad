''' <summary>
''' Feeds the Migrador window semicolon-separated files, each with a header row, and checks the rows
''' that reach the destination tables. The Theory writes each case to a temporary file and calls
''' Migrar with a table name directly. It expects two records, no message boxes and the given table
''' dump; for most tables it then runs the same file again. The Fact instead fills the window's
''' fields and clicks its button. It checks the warning for a missing file, the progress bar and the
''' session user that the click records.
''' </summary>
Public Class MigracionTests
    Implements IClassFixture(Of BaseDePrueba)

    ''' <summary>
    ''' xUnit builds this fixture once for the class and passes it to every test's constructor.
    ''' </summary>
    Private ReadOnly _base As BaseDePrueba

    Public Sub New(ByVal base As BaseDePrueba)
        _base = base
    End Sub

    ' Each file is migrated twice: the second run must update, not add, where the class reads first.
    <Theory>
    <InlineData("Plan de Cuentas", "Periodo;Cuenta;Descripcion;MarcaCtacte;Ifrs;Naturaleza;Clase" & vbLf & "2024;1101001;Caja;0;1101;1;1" & vbLf & "2024;1101002;Banco;1;1101;1;1", "SELECT periodo, cuenta, descripcion, marcaCtacte, Ifrs, Naturaleza, loging, logmod FROM conPlanCuentas ORDER BY 1, 2", "2024|1101001|Caja|0|1101|1|prueba|prueba" & vbLf & "2024|1101002|Banco|1|1101|1|prueba|prueba")>
    <InlineData("Plan de Cuentas IFRS", "Periodo;Cuenta;Descripcion;Subclase;Loging;Logmod" & vbLf & "2024;1.1.01;Efectivo;3;ana;ana" & vbLf & "2024;1.1.02;Deudores;4;ana;ana", "SELECT periodo, cuenta, descripcion, Subclase, loging, logmod FROM conPlanIFRS ORDER BY 1, 2", "2024|1.1.01|Efectivo|3|ana|ana" & vbLf & "2024|1.1.02|Deudores|4|ana|ana")>
    <InlineData("Tipos de Análisis", "tipo;nomana" & vbLf & "1;Centros de costo" & vbLf & "2;Proyectos", "SELECT tipoAnalisis, descripcion FROM conTipoAnalisis ORDER BY 1, 2", "1|Centros de costo" & vbLf & "2|Proyectos")>
    <InlineData("Análisis", "tipo;codana;nomana;ctacontable" & vbLf & "1;10;Ventas;4101001" & vbLf & "1;20;Administración;5101001", "SELECT tipoAnalisis, codigoAnalisis, descripcion, ctacontable FROM ConAnalisis ORDER BY 1, 2", "1|10|Ventas|4101001" & vbLf & "1|20|Administración|5101001")>
    <InlineData("Bancos", "codban;nomban;codsbif" & vbLf & "1;Banco Uno;001" & vbLf & "2;Banco Dos;002", "SELECT idBanco, nombre, codsbif FROM conBancos ORDER BY 1, 2", "1|Banco Uno|001" & vbLf & "2|Banco Dos|002")>
    <InlineData("Contactos", "rutcte;codsuc;codcon;nomcon;emacon" & vbLf & "76123456;1;1;Ana O'Ryan;ana@uno.cl" & vbLf & "76123456;1;2;Luis Soto;luis@uno.cl", "SELECT rutcte, codsuc, codcon, nomcon, emacon, loging FROM conContactos ORDER BY 1, 2", "76123456|1|1|Ana O'Ryan|ana@uno.cl|prueba" & vbLf & "76123456|1|2|Luis Soto|luis@uno.cl|prueba")>
    <InlineData("Items", "coditem;nomitem;ctaitem" & vbLf & "1;Arriendo d'Oficina;5101001" & vbLf & "2;Luz;5101002", "SELECT codigo, descripcion, cuenta FROM ConItem ORDER BY 1, 2", "1|Arriendo d'Oficina|5101001" & vbLf & "2|Luz|5101002")>
    <InlineData("Monedas", "codmon;nommon;sigmon;mandec" & vbLf & "1;Dólar;US$;2" & vbLf & "2;Euro;EUR;2", "SELECT codmon, nommon, sigmon, mandec FROM ConMonedas ORDER BY 1, 2", "1|Dólar|US$|2" & vbLf & "2|Euro|EUR|2")>
    <InlineData("Paridades", "codmon;fecpar;monpar" & vbLf & "1;2024-03-01;950.5" & vbLf & "1;2024-03-02;951", "SELECT codmon, fecpar, monpar, loging FROM conParidades ORDER BY 1, 2", "1|2024-03-01|950.5|prueba" & vbLf & "1|2024-03-02|951|prueba")>
    <InlineData("Paridades Mensuales", "codmon;año;dia;mes01;mes02;mes03;mes04;mes05;mes06;mes07;mes08;mes09;mes10;mes11;mes12" & vbLf & "1;2024;1;900;910;920;930;940;950;960;970;980;990;1000;1010,5" & vbLf & "2;2024;1;1;2;3;4;5;6;7;8;9;10;11;12", "SELECT codmon, año, dia, mes01, mes02, mes12 FROM VenParidades ORDER BY 1, 2", "1|2024|1|900|910|1010.5" & vbLf & "2|2024|1|1|2|12")>
    <InlineData("Períodos", "año;mes01;mes02;mes03" & vbLf & "2024;1;1;0" & vbLf & "2025;0;0;0", "SELECT año, mes01, mes02, mes03, mes04 FROM VenPeriodos ORDER BY 1, 2", "2024|1|1|0|0" & vbLf & "2025|0|0|0|0")>
    <InlineData("Formas de Pago", "codpag;nompag;candia;tippag;cuentacontable" & vbLf & "1;Contado;;1;1101001" & vbLf & "2;30 días d'Oro;30;2;2101001", "SELECT codpag, nompag, candia, tippag, cuentacontable FROM VenCondicionPago ORDER BY 1, 2", "1|Contado|0|1|1101001" & vbLf & "2|30 días d'Oro|30|2|2101001")>
    <InlineData("Tipos de Comprobante", "codigo;descripcion" & vbLf & "1;Ingreso" & vbLf & "2;Egreso", "SELECT codigo, descripcion FROM conTipoComprobante ORDER BY 1, 2", "1|Ingreso" & vbLf & "2|Egreso")>
    <InlineData("Unidades de Negocio", "codcen;nomcen" & vbLf & "1;Casa Matriz" & vbLf & "2;Sucursal", "SELECT idunineg, descripcion FROM conUnidadNegocio ORDER BY 1, 2", "1|Casa Matriz" & vbLf & "2|Sucursal")>
    <InlineData("Comprobantes", "tipo;clasificacion;numero;fecha;glosa;linea;cuenta;debe;haber;glosa_linea;ctacte;vencimiento" & vbLf & "1;1;100;2024-03-15;Venta d'Ana;1;1101001;1000;0;Cobro;76123456;2024-04-15" & vbLf & "1;1;100;2024-03-15;Venta d'Ana;2;4101001;0;1000,5;Venta;0;2024-03-15", "SELECT tipo, numero, fecha, glosa, linea, cuenta, debe, haber, glosa_linea, ctacte, item, loging, origen FROM conComprobantes ORDER BY linea", "1|100|2024-03-15|VENTA D'ANA|1|1101001|1000|0|COBRO|76123456|0|prueba|MIG" & vbLf & "1|100|2024-03-15|VENTA D'ANA|2|4101001|0|1000.5|VENTA|0|0|prueba|MIG")>
    Public Sub MigrarLlevaLosRegistrosALaTabla(ByVal tabla As String, ByVal contenido As String, ByVal consulta As String, ByVal esperado As String)
        _base.Conectar("migracion")
        Dim archivo As String = Path.GetTempFileName()
        ' The file is written in the system default code page rather than UTF-8, so accented
        ' headers such as año and accented values reach Migrar in that encoding.
        File.WriteAllText(archivo, contenido, Text.Encoding.Default)
        Using ventana As New Migrador()
            Dim registros As Integer
            ' Migrar returns the number of records it took from the file, not counting the header.
            Assert.Empty(BaseDePrueba.Cuadros(Sub() registros = ventana.Migrar(tabla, archivo)))
            Assert.Equal(2, registros)
            ' The expected dumps show the conversions Migrar applies. A decimal comma becomes a
            ' point (1010,5 gives 1010.5). An empty candia and months absent from the file are
            ' stored as 0. Voucher glosas are uppercased and origen is set to MIG. loging and
            ' logmod fall back to the session user prueba when the file does not supply them.
            ' Apostrophes in values survive.
            Assert.Equal(esperado, _base.Filas(consulta))
            ' The second run must leave the dump identical, so no row is duplicated or altered.
            If tabla <> "Paridades" AndAlso tabla <> "Comprobantes" Then
                Assert.Empty(BaseDePrueba.Cuadros(Sub() ventana.Migrar(tabla, archivo)))
                Assert.Equal(esperado, _base.Filas(consulta))
            End If
        End Using
        File.Delete(archivo)
    End Sub

    <Fact>
    Public Sub ElBotonMigrarConectaConLosCamposDeLaVentana()
        _base.Conectar("otra")
        Dim archivo As String = Path.GetTempFileName()
        File.WriteAllLines(archivo, {"codban;nomban;codsbif", "1;Banco Uno;001", "2;Banco Dos;002"})
        Using ventana As New Migrador()
            ' Showing the form lets PerformClick raise Click, since a button that is not visible
            ' cannot be selected.
            ventana.Show()
            ventana.TxtServidor.Text = mi_Servidor
            ventana.TxtBaseDatos.Text = "ventana"
            ventana.TxtUsuario.Text = "ana"
            ventana.TxtClave.Text = "secreta"
            ventana.CboTabla.SelectedItem = "Bancos"
            ' Appending ".no" names a file that does not exist. The click then shows one warning
            ' and leaves the progress bar at 0.
            ventana.TxtArchivo.Text = archivo & ".no"
            Assert.Equal({"Atención"}, BaseDePrueba.Cuadros(Sub() ventana.BtnMigrar.PerformClick()))
            Assert.Equal(0, ventana.PrgMigracion.Value)

            ventana.TxtArchivo.Text = archivo
            ' With the real file the run finishes with one information box and the bar at its
            ' maximum.
            Assert.Equal({"Información"}, BaseDePrueba.Cuadros(Sub() ventana.BtnMigrar.PerformClick()))
            Assert.Equal(ventana.PrgMigracion.Maximum, ventana.PrgMigracion.Value)
        End Using
        ' The click copies the user field into the module-level login_id.
        Assert.Equal("ana", login_id)
        Assert.Equal("1|Banco Uno|001" & vbLf & "2|Banco Dos|002", _base.Filas("SELECT idBanco, nombre, codsbif FROM conBancos ORDER BY 1"))
        File.Delete(archivo)
    End Sub
End Class
