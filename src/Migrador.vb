''' <summary>
''' Ventana principal: migra un archivo de texto a la tabla elegida, a través de su clase.
''' </summary>
Public Class Migrador

    ' Por cada tabla del combo: la clase, su método de lectura ("" si no lee antes) y el de grabación.
    Private Shared ReadOnly Tablas As New Dictionary(Of String, String()) From {
        {"Plan de Cuentas", {"ClsPlandeCuentas", "Leer", "Grabar"}},
        {"Plan de Cuentas IFRS", {"ClsPlandeCuentas", "Leer_IFRS", "Grabar_IFRS"}},
        {"Tipos de Análisis", {"Analisis", "LeerTipo", "GrabarTipo"}},
        {"Análisis", {"Analisis", "Leer", "Grabar"}},
        {"Bancos", {"Bancos", "Leer", "Grabar"}},
        {"Contactos", {"ClsContactos", "Leer", "Grabar"}},
        {"Items", {"ClsItem", "Leer", "Grabar"}},
        {"Monedas", {"ClsMonedas", "Leer", "Grabar"}},
        {"Paridades", {"ClsMonedas", "", "GrabarParidad"}},
        {"Paridades Mensuales", {"ClsMonedas", "LeerParidad", "GuardarParidad"}},
        {"Períodos", {"ClsPeriodos", "LeerPeriodo", "GrabarPeriodo"}},
        {"Formas de Pago", {"FormaPago", "Leer", "Grabar"}},
        {"Tipos de Comprobante", {"ClsTiposComprobantes", "Leer", "Grabar"}},
        {"Unidades de Negocio", {"ClsUniNeg", "Leer", "Grabar"}},
        {"Comprobantes", {"ClsComprobante", "", "GrabarComprobante"}}
    }

    Public Sub New()
        InitializeComponent()
        For Each tabla As String In Tablas.Keys
            CboTabla.Items.Add(tabla)
        Next
        CboTabla.SelectedIndex = 0
    End Sub

    Private Sub BtnArchivo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnArchivo.Click
        If DlgArchivo.ShowDialog() = DialogResult.OK Then
            TxtArchivo.Text = DlgArchivo.FileName
        End If
    End Sub

    Private Sub BtnMigrar_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnMigrar.Click
        mi_Servidor = TxtServidor.Text
        bdempresa = TxtBaseDatos.Text
        user = TxtUsuario.Text
        pass = TxtClave.Text
        login_id = user
        Dim conexion As New ClsConexion
        conexion.BDD_(bdempresa)

        Dim lineas As Integer = New ClsMigrador(StrCon).CantidadLineas(TxtArchivo.Text)
        If lineas < 0 Then Exit Sub
        PrgMigracion.Value = 0
        PrgMigracion.Maximum = lineas - 1
        Dim registros As Integer = Migrar(CboTabla.Text, TxtArchivo.Text)
        Info_Msgbox("Se migraron " & registros & " registros a " & CboTabla.Text)
    End Sub

    ''' <summary>
    ''' La primera línea del archivo nombra, separadas por ";", las propiedades de la clase de la
    ''' tabla; cada línea siguiente que no esté vacía es un registro, que se lee y se graba.
    ''' Devuelve la cantidad de registros.
    ''' </summary>
    Public Function Migrar(ByVal tabla As String, ByVal archivo As String) As Integer
        Dim definicion As String() = Tablas(tabla)
        Dim clase As Type = Type.GetType("Migradores." & definicion(0))
        Dim lineas As String() = File.ReadAllLines(archivo, Encoding.Default)
        Dim campos As String() = lineas(0).Split(";"c)
        Dim registros As Integer = 0

        For l As Integer = 1 To lineas.Length - 1
            If lineas(l).Trim = "" Then Continue For
            Dim valores As String() = lineas(l).Split(";"c)
            Dim registro As Object = Activator.CreateInstance(clase, StrCon)
            For c As Integer = 0 To campos.Length - 1
                If tabla = "Paridades Mensuales" AndAlso campos(c) Like "mes##" Then
                    CType(registro, ClsMonedas).paridades(campos(c)) = valores(c)
                Else
                    CallByName(registro, campos(c), CallType.Let, valores(c))
                End If
            Next
            If definicion(1) <> "" Then CallByName(registro, definicion(1), CallType.Method)
            CallByName(registro, definicion(2), CallType.Method)
            PrgMigracion.PerformStep()
            registros += 1
        Next
        Return registros
    End Function
End Class
