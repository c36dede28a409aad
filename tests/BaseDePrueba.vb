<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in in this process, on a free port with a temporary folder and the
''' real src/Esquema.sql, and points the program's connection at it the way the window does.
''' </summary>
Public Class BaseDePrueba
    Implements IDisposable

    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "datos" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _servidor As SqlServer.Servidor

    Public Sub New()
        _servidor = New SqlServer.Servidor(0, Carpeta, "Esquema.sql")
    End Sub

    ''' <summary>Fills the window's globals for a database of the stand-in and builds StrCon.</summary>
    Public Sub Conectar(ByVal base As String)
        mi_Servidor = "localhost," & _servidor.Puerto
        bdempresa = base
        user = "prueba"
        pass = "clave"
        login_id = user
        Dim conexion As New ClsConexion
        conexion.BDD_(bdempresa)
    End Sub

    ''' <summary>The rows a query gives on the database file, a line each, fields joined by "|".</summary>
    Public Function Filas(ByVal consulta As String) As String
        Dim lineas As New List(Of String)
        Using con As New SqliteConnection("Data Source=" & Path.Combine(Carpeta, bdempresa & ".db") & ";Pooling=False")
            con.Open()
            Using comando As New SqliteCommand(consulta, con), lector As SqliteDataReader = comando.ExecuteReader()
                While lector.Read()
                    Dim campos(lector.FieldCount - 1) As String
                    For c As Integer = 0 To campos.Length - 1
                        campos(c) = Convert.ToString(lector.GetValue(c), Globalization.CultureInfo.InvariantCulture)
                    Next
                    lineas.Add(String.Join("|", campos))
                End While
            End Using
        End Using
        Return String.Join(vbLf, lineas)
    End Function

    ''' <summary>
    ''' Runs the action, answering with their default button the message boxes it raises (from a
    ''' Windows Forms timer, which ticks inside the box's modal loop), and gives their titles.
    ''' </summary>
    Public Shared Function Cuadros(ByVal accion As Action) As List(Of String)
        Dim titulos As New List(Of String)
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       For Each cuadro As Form In Application.OpenForms.Cast(Of Form).ToList()
                                           If cuadro.Modal AndAlso cuadro.AcceptButton IsNot Nothing Then
                                               titulos.Add(cuadro.Text)
                                               cuadro.AcceptButton.PerformClick()
                                           End If
                                       Next
                                   End Sub
            reloj.Start()
            accion()
        End Using
        Return titulos
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _servidor.Detener()
    End Sub
End Class
