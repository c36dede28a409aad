''' <summary>
''' Runs the data classes against a test database prepared by the shared BaseDePrueba fixture. Each
''' test first calls Conectar with its own name, which leaves StrCon aimed at that database, and
''' then seeds rows with raw SQL through Ejecutar. Results are checked in one of two ways: by
''' reading tables back with Filas, which joins columns with "|" and rows with a line feed, or by
''' counting the message boxes that BaseDePrueba.Cuadros records while an action runs. Some classes
''' read or set module-level variables such as rutempresa, msg_error_bd or logfile, so a test sets
''' those itself before it relies on them.
''' </summary>
Public Class ClasesTests
    Implements IClassFixture(Of BaseDePrueba)

    ''' <summary>
    ''' xUnit builds this fixture once for the class and passes the same instance to the constructor
    ''' of every test.
    ''' </summary>
    Private ReadOnly _base As BaseDePrueba

    Public Sub New(ByVal base As BaseDePrueba)
        _base = base
    End Sub

    ''' <summary>
    ''' Each statement runs on a new BD built from the current StrCon. Assert.True throws on the
    ''' first one that EjecutarSQL reports as failed, so any statements after it never run.
    ''' </summary>
    Private Shared Sub Ejecutar(ByVal ParamArray sentencias As String())
        For Each sentencia As String In sentencias
            Assert.True(New BD(StrCon).EjecutarSQL(sentencia))
        Next
    End Sub

    Private Shared Function Columna(ByVal tabla As DataTable, ByVal nombre As String) As String()
        Return tabla.Rows.Cast(Of DataRow).Select(Function(fila) CStr(fila(nombre))).ToArray()
    End Function

    <Fact>
    Public Sub UsoNombraLosSistemasQueOcupanElCodigo()
        _base.Conectar("usos")
        ' Sales and inventory documents carry the same codes, so every class below finds its code
        ' used in both systems and the expected text has two lines.
        Ejecutar("INSERT INTO venDocumentos (rutcte, codsuc, codcon, codpag, codmon, codana, idunineg) VALUES (76123456, 1, 2, 5, 3, 12, 7)",
                 "INSERT INTO invDocumentos (rutcte, codsuc, codcon, codpag, codmon, codana, idunineg) VALUES (76123456, 1, 2, 5, 3, 12, 7)")
        ' Uso writes one "* " line per system, each ending in CRLF, with sales before inventory. A
        ' code that nothing uses gives the empty string.
        Dim usado As String = "* Sistema de Ventas" & vbCrLf & "* Sistema de Inventario" & vbCrLf

        Dim analisis As New Analisis(StrCon) With {.codana = "12"}
        Assert.Equal(usado, analisis.Uso())
        analisis.codana = "13"
        Assert.Equal("", analisis.Uso())
        Dim contacto As New ClsContactos(StrCon) With {.rutcte = "76123456", .codsuc = "1"}
        ' Here rutcte and codsuc come from the properties and the contact code is the argument: 2
        ' matches the seeded codcon and 3 does not.
        Assert.Equal(usado, contacto.Uso(2))
        Assert.Equal("", contacto.Uso(3))
        Dim moneda As New ClsMonedas(StrCon) With {.codmon = "3"}
        Assert.Equal(usado, moneda.Uso(0))
        moneda.codmon = "4"
        Assert.Equal("", moneda.Uso(0))
        Dim pago As New FormaPago(StrCon) With {.codpag = "5"}
        Assert.Equal(usado, pago.Uso())
        pago.codpag = "6"
        Assert.Equal("", pago.Uso())
        Dim unidad As New ClsUniNeg(StrCon) With {.codcen = "7"}
        Assert.Equal(usado, unidad.Uso())
        unidad.codcen = "8"
        Assert.Equal("", unidad.Uso())
    End Sub

    <Fact>
    Public Sub UsoYExistenDeItemsYCuentas()
        _base.Conectar("usocuentas")
        ' The voucher line uses account 1101001 and item 4, and the plan row for that account
        ' stores 1101 as its Ifrs code.
        Ejecutar("INSERT INTO conComprobantes (tipo, numero, fecha, linea, cuenta, item) VALUES (1, 100, '2024-03-15', 1, '1101001', 4)",
                 "INSERT INTO conPlanCuentas (periodo, cuenta, Ifrs) VALUES (2024, '1101001', '1101')")

        Dim item As New ClsItem(StrCon) With {.coditem = "4"}
        Assert.True(item.Uso())
        ' When the item is found in use, no message box is raised.
        Assert.Empty(BaseDePrueba.Cuadros(Sub() Assert.True(item.Uso())))
        Assert.False(New ClsItem(StrCon) With {.coditem = "5"}.Uso())
        Dim cuenta As New ClsPlandeCuentas(StrCon) With {.Cuenta = "1101001", .Periodo = 2024}
        Assert.True(cuenta.Uso(1))
        ' Existen takes a period and a tipo. With the seeded period and tipo 1 it finds the plan
        ' row, while tipo 2 finds nothing here.
        Assert.True(cuenta.Existen(2024, 1))
        Assert.False(cuenta.Existen(0, 2))
        cuenta.Periodo = 2023
        ' Uso depends on Periodo as well as on the account. Once Periodo names a year with neither
        ' a plan row nor a voucher, the same account reports unused.
        Assert.False(cuenta.Uso(1))
        Assert.False(cuenta.Existen(2023, 1))
        ' With 0 as the period the account is found, even though Periodo now names a year without
        ' it.
        Assert.True(cuenta.Existen(0, 1))
        Dim ifrs As New ClsPlandeCuentas(StrCon) With {.Cuenta = "1101", .Periodo = 2024}
        ' With tipo 2 the account 1101 is matched against the Ifrs value stored on the plan row,
        ' and again only in the seeded period.
        Assert.True(ifrs.Uso(2))
        ifrs.Periodo = 2023
        Assert.False(ifrs.Uso(2))
    End Sub

    <Fact>
    Public Sub BorrarYEliminarQuitanSoloSusCuentas()
        _base.Conectar("borrarplan")
        ' Both tables get the same seven rows, so the outcome of the two tipos can be compared
        ' side by side.
        For Each tabla As String In {"conPlanCuentas", "conPlanIFRS"}
            Ejecutar("INSERT INTO " & tabla & " (periodo, cuenta, Naturaleza, Clase, Subclase) VALUES (2024, '1', 1, 1, 1)",
                     "INSERT INTO " & tabla & " (periodo, cuenta, Naturaleza, Clase, Subclase) VALUES (2025, '1', 1, 1, 1)",
                     "INSERT INTO " & tabla & " (periodo, cuenta, Naturaleza, Clase, Subclase) VALUES (2024, '2', 1, 1, 2)",
                     "INSERT INTO " & tabla & " (periodo, cuenta, Naturaleza, Clase, Subclase) VALUES (2024, '3', 1, 2, 1)",
                     "INSERT INTO " & tabla & " (periodo, cuenta, Naturaleza, Clase, Subclase) VALUES (2024, '4', 2, 1, 1)",
                     "INSERT INTO " & tabla & " (periodo, cuenta, Naturaleza, Clase, Subclase) VALUES (2024, '5', 3, 1, 1)",
                     "INSERT INTO " & tabla & " (periodo, cuenta, Naturaleza, Clase, Subclase) VALUES (2025, '5', 3, 1, 1)")
        Next

        For tipo As Integer = 1 To 2
            ' Borrar uses both keys: account 1 is removed for the given Periodo, and its row in
            ' the following period survives.
            Assert.True(New ClsPlandeCuentas(StrCon) With {.Cuenta = "1", .Periodo = 2024}.Borrar(tipo))
            ' Each Eliminar_ method deletes the rows matching every level that is set. Subclase 2
            ' goes, while the rows under the same Naturaleza and Clase with subclase 1 stay.
            Assert.True(New ClsPlandeCuentas(StrCon) With {.Naturaleza = 1, .Clase = 1, .Subclase = 2}.Eliminar_Subclase(tipo))
            Assert.True(New ClsPlandeCuentas(StrCon) With {.Naturaleza = 1, .Clase = 2}.Eliminar_Clase(tipo))
            Assert.True(New ClsPlandeCuentas(StrCon) With {.Naturaleza = 2}.Eliminar_Naturaleza(tipo))
        Next
        ' Borrar_IFRS is called without a Periodo and still removes account 5 in both periods, but
        ' only from conPlanIFRS.
        Assert.True(New ClsPlandeCuentas(StrCon) With {.Cuenta = "5"}.Borrar_IFRS())

        ' Seven rows minus account 1 in one period and accounts 2, 3 and 4 leave three rows in
        ' conPlanCuentas. conPlanIFRS also lost both rows of account 5, leaving one.
        Assert.Equal("2025|1" & vbLf & "2024|5" & vbLf & "2025|5", _base.Filas("SELECT periodo, cuenta FROM conPlanCuentas ORDER BY cuenta, periodo"))
        Assert.Equal("2025|1", _base.Filas("SELECT periodo, cuenta FROM conPlanIFRS ORDER BY cuenta, periodo"))
    End Sub

    <Fact>
    Public Sub BorrarQuitaSoloElRegistroDeLaClase()
        _base.Conectar("borrar")
        Ejecutar("INSERT INTO conUnidadNegocio (idunineg, descripcion) VALUES (1, 'Casa Matriz')",
                 "INSERT INTO conUnidadNegocio (idunineg, descripcion) VALUES (2, 'Sucursal')",
                 "INSERT INTO conTipoComprobante (codigo, descripcion) VALUES (1, 'Ingreso')",
                 "INSERT INTO conTipoComprobante (codigo, descripcion) VALUES (2, 'Egreso')",
                 "INSERT INTO conContactos (rutcte, codsuc, codcon) VALUES (76123456, 1, 1)",
                 "INSERT INTO conContactos (rutcte, codsuc, codcon) VALUES (76123456, 1, 2)",
                 "INSERT INTO conContactos (rutcte, codsuc, codcon) VALUES (76123456, 2, 1)",
                 "INSERT INTO conComprobantes (tipo, numero, fecha, linea) VALUES (1, 100, '2024-03-15', 1)",
                 "INSERT INTO conComprobantes (tipo, numero, fecha, linea) VALUES (1, 100, '2024-03-15', 2)",
                 "INSERT INTO conComprobantes (tipo, numero, fecha, linea) VALUES (1, 101, '2024-03-16', 1)",
                 "INSERT INTO conComprobantes (tipo, numero, fecha, linea) VALUES (1, 100, '2023-03-15', 1)",
                 "INSERT INTO ConMonedas (codmon, nommon) VALUES (1, 'Dólar')",
                 "INSERT INTO ConMonedas (codmon, nommon) VALUES (2, 'Euro')")

        Dim unidad As New ClsUniNeg(StrCon) With {.codcen = "1"}
        ' Before Leer has run, Borrar reports False and both units remain.
        Assert.False(unidad.Borrar())
        Assert.Equal("1" & vbLf & "2", _base.Filas("SELECT idunineg FROM conUnidadNegocio ORDER BY 1"))
        unidad.Leer()
        ' After Leer only unit 1 is deleted. A second Borrar reports False because the row is
        ' already gone.
        Assert.True(unidad.Borrar())
        Assert.False(unidad.Borrar())
        Assert.Equal("2", _base.Filas("SELECT idunineg FROM conUnidadNegocio"))

        Assert.True(New ClsTiposComprobantes(StrCon).Borrar(1))
        Assert.Equal("2", _base.Filas("SELECT codigo FROM conTipoComprobante"))
        ' A contact is keyed by rutcte, codsuc and codcon together, so the two contacts that share
        ' only part of that key remain.
        Assert.True(New ClsContactos(StrCon) With {.rutcte = "76123456", .codsuc = "1", .codcon = "1"}.Borrar())
        Assert.Equal("1|2" & vbLf & "2|1", _base.Filas("SELECT codsuc, codcon FROM conContactos ORDER BY 1, 2"))
        ' A voucher is keyed by tipo, numero and fecha. Both lines of number 100 on that date go,
        ' while the same number on another date and number 101 stay.
        Assert.True(New ClsComprobante(StrCon) With {.tipo = "1", .numero = "100", .fecha = "2024-03-15"}.Borrar())
        Assert.Equal("2023-03-15" & vbLf & "2024-03-16", _base.Filas("SELECT fecha FROM conComprobantes ORDER BY 1"))

        Dim moneda As New ClsMonedas(StrCon) With {.codmon = "1"}
        moneda.Leer()
        Dim borrada As Boolean
        ' Deleting a currency shows one confirmation box and returns True.
        Assert.Equal({"Confirmación"}, BaseDePrueba.Cuadros(Sub() borrada = moneda.Borrar()))
        Assert.True(borrada)
        Assert.Equal("2", _base.Filas("SELECT codmon FROM ConMonedas"))
        moneda.nommon = "Dólar"
        ' After the deletion the same code can be saved again, which inserts a new row.
        Assert.True(moneda.Grabar())
        Assert.Equal("1" & vbLf & "2", _base.Filas("SELECT codmon FROM ConMonedas ORDER BY 1"))
    End Sub

    ' A save answers whether the database took it, and keeps what the caller did not change.
    <Fact>
    Public Sub GrabarDiceSiGuardoYConservaLoQueNoCambia()
        _base.Conectar("grabar")
        Ejecutar("INSERT INTO conUnidadNegocio (idunineg, descripcion) VALUES (1, 'Casa Matriz')")
        Dim contacto As New ClsContactos(StrCon) With {.rutcte = "76123456", .codsuc = "1", .codcon = "1", .dircon = "Calle Uno 1"}
        Dim grabados As New List(Of Boolean)
        Dim cuadros As List(Of String) = BaseDePrueba.Cuadros(
            Sub()
                ' An analysis without nomana is refused, and the refused save leaves the earlier
                ' row with the same code unchanged. GrabarTipo follows the same pattern.
                grabados.Add(New Analisis(StrCon) With {.tipo = "1", .codana = "10", .nomana = "Ventas"}.Grabar())
                grabados.Add(New Analisis(StrCon) With {.tipo = "1", .codana = "10"}.Grabar())
                grabados.Add(New Analisis(StrCon) With {.tipo = "1", .nomana = "Centros"}.GrabarTipo())
                grabados.Add(New Analisis(StrCon) With {.tipo = "1"}.GrabarTipo())
                ' The first save inserts the contact. The second, made after dircon changes,
                ' updates that row rather than adding a second one.
                grabados.Add(contacto.Grabar())
                contacto.dircon = "Calle Dos 2"
                grabados.Add(contacto.Grabar())
                ' A new object with the same key but no dircon is refused, so the stored address
                ' is kept.
                grabados.Add(New ClsContactos(StrCon) With {.rutcte = "76123456", .codsuc = "1", .codcon = "1"}.Grabar())
            End Sub)
        Assert.Equal({True, False, True, False, True, True, False}, grabados)
        ' Exactly three message boxes are raised across the seven saves.
        Assert.Equal(3, cuadros.Count)

        Dim unidad As New ClsUniNeg(StrCon) With {.codcen = "1"}
        unidad.Leer()
        Assert.True(unidad.Grabar())
        ' A Nothing Naturaleza comes back as an empty field, while the unset Clase is stored as 0.
        Assert.True(New ClsPlandeCuentas(StrCon) With {.Periodo = 2024, .Cuenta = "1101", .Naturaleza = Nothing}.Grabar())

        Assert.Equal("1|10|Ventas|", _base.Filas("SELECT tipoAnalisis, codigoAnalisis, descripcion, ctacontable FROM ConAnalisis"))
        Assert.Equal("Calle Dos 2", _base.Filas("SELECT dircon FROM conContactos"))
        Assert.Equal("Casa Matriz", _base.Filas("SELECT descripcion FROM conUnidadNegocio"))
        Assert.Equal("|0", _base.Filas("SELECT Naturaleza, Clase FROM conPlanCuentas"))
    End Sub

    <Fact>
    Public Sub LasLecturasSinConexionDevuelvenFalse()
        ' The server part names a port where no database is expected to answer. The five-second
        ' connect timeout bounds each of the four attempts.
        Dim analisis As New Analisis("Data Source=localhost,1;Initial Catalog=nada;User ID=prueba;Password=clave;Connect Timeout=5")
        Dim leidos As New List(Of Boolean)
        Dim cuadros As List(Of String) = BaseDePrueba.Cuadros(Sub() leidos.AddRange({analisis.Leer(), analisis.LeerTipo(), analisis.LeerNombre("Ventas"), analisis.LeerEmpresa()}))
        ' Each read returns False instead of throwing, and each raises one box.
        Assert.Equal({False, False, False, False}, leidos)
        Assert.Equal(4, cuadros.Count)
    End Sub

    <Fact>
    Public Sub LeerEmpresaYLeerNombre()
        _base.Conectar("empresa")
        ' LeerEmpresa looks up the company by the module-level rutempresa and, when it finds it,
        ' fills nomempresa and digempresa.
        rutempresa = "76123456"
        Dim analisis As New Analisis(StrCon)
        Assert.False(analisis.LeerEmpresa())
        Ejecutar("INSERT INTO peldarex.dbo.Empresas (rut, empresa, dv) VALUES (76123456, 'Comercial Uno', 'K')",
                 "INSERT INTO ConAnalisis (tipoAnalisis, codigoAnalisis, descripcion, ctacontable) VALUES (1, 12, 'Ventas', '4101001')")

        Assert.True(analisis.LeerEmpresa())
        Assert.Equal("Comercial Uno", nomempresa)
        Assert.Equal("K", digempresa)
        ' LeerNombre finds an analysis by its description and loads codana and ctacontable. An
        ' unknown description gives False.
        Assert.True(analisis.LeerNombre("Ventas"))
        Assert.Equal("12", analisis.codana)
        Assert.Equal("4101001", analisis.ctacontable)
        Assert.False(analisis.LeerNombre("Compras"))
    End Sub

    <Fact>
    Public Sub UltimoDoctoLeerComprobanteYPlantilla()
        _base.Conectar("comprobantes")
        Ejecutar("INSERT INTO conComprobantes (tipo, numero, fecha, linea, cuenta) VALUES (1, 100, '2024-03-15', 2, '4101001')",
                 "INSERT INTO conComprobantes (tipo, numero, fecha, linea, cuenta) VALUES (1, 100, '2024-03-15', 1, '1101001')",
                 "INSERT INTO conComprobantes (tipo, numero, fecha, linea, cuenta) VALUES (1, 101, '2024-04-01', 1, '1101001')",
                 "INSERT INTO conComprobantes (tipo, numero, fecha, linea, cuenta) VALUES (1, 250, '2023-12-31', 1, '1101001')",
                 "INSERT INTO conComprobantes (tipo, numero, fecha, linea, cuenta) VALUES (2, 300, '2024-01-02', 1, '1101001')",
                 "INSERT INTO conPlanCuentas (periodo, cuenta, descripcion) VALUES (2024, '1101001', 'Caja')",
                 "INSERT INTO conPlanCuentas (periodo, cuenta, descripcion) VALUES (2024, '4101001', 'Ventas')",
                 "INSERT INTO peldarex.dbo.Empresas (rut, empresa, dv) VALUES (77000111, 'Comercial Dos', '5')")

        Dim comprobante As New ClsComprobante(StrCon) With {.tipo = "1"}
        ' UltimoDocto keeps the highest numero among tipo 1 vouchers of the given year. 100 and
        ' 101 qualify, 250 falls in the previous year and 300 has tipo 2, so numero becomes 101.
        Assert.True(comprobante.UltimoDocto("2024"))
        Assert.Equal("101", comprobante.numero)
        comprobante.numero = "100"
        comprobante.fecha = "2024-03-15"
        Assert.True(comprobante.LeerComprobante())
        comprobante.fecha = "2023-03-15"
        Assert.False(comprobante.LeerComprobante())

        ' Ds_Plantilla reads the company from rutempresa, so the test switches it to the second
        ' seeded company first.
        rutempresa = "77000111"
        Dim datos As DataSet = comprobante.Ds_Plantilla(1, "100")
        Assert.Equal("Datos", datos.DataSetName)
        Assert.Equal({"Comercial Dos"}, Columna(datos.Tables("Empresa"), "empresa"))
        Assert.Equal({"Caja", "Ventas"}, Columna(datos.Tables("Comprobante"), "descripcion_cuenta"))
    End Sub

    <Fact>
    Public Sub ConsultasYSentenciasLibres()
        _base.Conectar("consultas")
        Dim bd As New BD(StrCon)
        ' EjecutarSQL splits the text on &&& and runs both inserts, as the two rows read back
        ' below show.
        Assert.True(bd.EjecutarSQL("INSERT INTO conBancos (idBanco, nombre) VALUES (1, 'Uno')&&&INSERT INTO conBancos (idBanco, nombre) VALUES (2, 'Dos')"))

        ' ConsultarSQL and ObtenerDataset get the same checks. On success they return a table
        ' named TablaConsultada and a success Mensaje; on failure they return a DataSet with no
        ' tables and an error Mensaje.
        For Each consulta As Func(Of DataSet) In New Func(Of DataSet)() {AddressOf bd.ConsultarSQL, AddressOf bd.ObtenerDataset}
            bd.SetSentencia("SELECT nombre FROM conBancos ORDER BY idBanco")
            Assert.Equal({"Uno", "Dos"}, Columna(consulta().Tables("TablaConsultada"), "nombre"))
            Assert.Equal("La consulta de datos fue Exitosa", bd.Mensaje)
            bd.SetSentencia("SELECT nombre FROM conBancoz")
            Assert.Empty(consulta().Tables)
            Assert.StartsWith("Se presento el Siguiente Error: ", bd.Mensaje)
        Next

        ' With msg_error_bd off, a failing statement raises no box. The flag is switched back
        ' straight away so later tests see the usual setting.
        msg_error_bd = False
        Dim ejecutada As Boolean = True
        Assert.Empty(BaseDePrueba.Cuadros(Sub() ejecutada = bd.EjecutarSQL("INSERT INTO conBancos idBanco VALUES (3)")))
        msg_error_bd = True
        Assert.False(ejecutada)
        ' The server's error number and message are kept in number_ex and mensaje_ex, and the
        ' message is also written to the file named by logfile.
        Assert.Equal(102, number_ex)
        Assert.Contains(mensaje_ex, File.ReadAllText(logfile))
    End Sub
End Class
