' Stand-in for Microsoft SQL Server, which can't be had here: it speaks the TDS protocol that
' System.Data.SqlClient uses, on 127.0.0.1 only, and hands the SQL on to SQLite. A database is the
' file <folder>/<name>.db; a new one gets the tables of the schema script, whose CREATE PROCEDURE
' batches give the procedures. Login and password are not checked.
' Start: SqlServer.exe [port, default 1433] [data folder, default datos] [schema, default src/Esquema.sql]
Public Class Servidor
    Private ReadOnly _escucha As TcpListener
    Private ReadOnly _carpeta As String
    Private ReadOnly _esquema As Esquema

    Public Shared Sub Main(ByVal args As String())
        Dim servidor As New Servidor(If(args.Length > 0, CInt(args(0)), 1433), If(args.Length > 1, args(1), "datos"), If(args.Length > 2, args(2), Path.Combine("src", "Esquema.sql")))
        Console.WriteLine("SQL Server (stand-in) en 127.0.0.1:" & servidor.Puerto & ", datos en " & Path.GetFullPath(servidor._carpeta))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Starts listening at once; port 0 takes a free one, which Puerto gives.</summary>
    Public Sub New(ByVal puerto As Integer, ByVal carpeta As String, ByVal esquema As String)
        _carpeta = carpeta
        Directory.CreateDirectory(carpeta)
        _esquema = New Esquema(esquema)
        _escucha = New TcpListener(IPAddress.Loopback, puerto)
        _escucha.Start()
        Dim hilo As New Thread(AddressOf Aceptar) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Public ReadOnly Property Puerto As Integer
        Get
            Return CType(_escucha.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Detener()
        _escucha.Stop()
    End Sub

    Private Sub Aceptar()
        Do
            Dim cliente As TcpClient
            Try
                cliente = _escucha.AcceptTcpClient()
            Catch ex As SocketException
                Return
            End Try
            Dim sesion As New Sesion(cliente, New Motor(_carpeta, _esquema))
            Dim hilo As New Thread(AddressOf sesion.Atender) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub
End Class
