' Wraps one SqlConnection per instance and opens it on demand before each command. EjecutarSQL
' runs statements that return no rows and reports success as a Boolean. obtenerDatos returns an
' open SqlDataReader that the caller must close. ConsultarSQL and ObtenerDataset fill a DataSet
' from the statement stored by SetSentencia and close the connection afterwards. SQL failures are
' logged through Log and copied into mensaje_ex and number_ex, while the DataSet methods report
' through Mensaje instead; EncriptaQuery is a string transform that uses no connection.
Imports System.Data.SqlClient

Public Class BD
    Dim _sentenciaSQL As String
    Dim _mensaje As String
    ''' <summary>
    ''' Server and database text built on an error and passed to Log; it keeps its old value when a
    ''' later error path does not rebuild it.
    ''' </summary>
    Dim info As String = ""
    Private Enum AlgoritmoDeEncriptacion
        MD5
        SHA
        TRIPLE_DESC
    End Enum
    Dim filas_afectadas As Integer
    Public Property Mensaje() As String
        Get
            Return _mensaje
        End Get
        Set(ByVal value As String)
            _mensaje = value
        End Set
    End Property
    Dim conBD As SqlConnection
    Dim miTran As SqlTransaction

    ''' <summary>
    ''' Stores the statement that ConsultarSQL and ObtenerDataset run; call it before either of
    ''' them.
    ''' </summary>
    Public Sub SetSentencia(ByVal sentencia As String)
        _sentenciaSQL = sentencia
    End Sub

    Public Sub New(ByVal strCon As String)
        Try
            ' Only creates the connection; each method that runs a command opens it when it finds
            ' it closed.
            conBD = New SqlConnection(strCon)
        Catch ex As Exception
            If conBD IsNot Nothing Then
                info = "Servidor: " & conBD.DataSource.ToString & "   BD: " & conBD.Database.ToString
            End If
            mensaje_ex = ex.Message
            Log(dirdellog, String.Format("ERROR – ‘{0}’", "Problemas al Abrir Base de Datos - " & info), ex.Message.Trim, True, MessageBoxIcon.Exclamation, "Error de Conexión", True)
        End Try
    End Sub

    Public Function EjecutarSQL(ByVal sql As String) As Boolean
        ' Delegates with an empty parameter array so both overloads share one code path.
        Return EjecutarSQL(sql, New SqlParameter() {})
    End Function

    Public Function EjecutarSQL(ByVal sql As String, ByVal ParamArray parametros() As SqlParameter) As Boolean
        ' Every &&& sequence becomes a semicolon before running, so A&&&B is sent as A;B.
        sql = sql.Replace("&&&", ";")
        Dim retorno As Boolean = False
        Try
            If conBD.State = ConnectionState.Closed Then
                conBD.Open()
            End If
            Dim myCom As New SqlCommand(sql, conBD)
            ' Allows 90 seconds per statement, longer than the 30-second default that obtenerDatos
            ' keeps.
            myCom.CommandTimeout = 90
            If parametros IsNot Nothing Then
                myCom.Parameters.AddRange(parametros)
            End If
            myCom.ExecuteNonQuery()
            retorno = True
        Catch ex As SqlException
            info = "Servidor: " & conBD.DataSource.ToString & "   BD: " & conBD.Database.ToString
            Dim show_err As Boolean = msg_error_bd
            ' Select Case True takes the first true condition: error numbers 102 and 108, or a
            ' statement containing SP_ in any letter case, pass msg_error_bd as Log's display
            ' flag, while any other SQL error passes True.
            Select Case True
                Case ex.Number = 102
                    Log(dirdellog, String.Format("ERROR – ‘{0}’", ex.Message), info & " - " & ex.StackTrace & sql, show_err, MessageBoxIcon.Error, info, True)
                Case ex.Number = 108
                    Log(dirdellog, String.Format("ERROR – ‘{0}’", ex.Message), info & " - " & ex.StackTrace & sql, show_err, MessageBoxIcon.Error, info, True)
                Case sql.ToUpper.Contains("SP_")
                    Log(dirdellog, String.Format("ERROR – ‘{0}’", ex.Message), info & " - " & ex.StackTrace & sql, show_err, MessageBoxIcon.Error, info, True)
                Case Else
                    Log(dirdellog, String.Format("ERROR – ‘{0}’", "Al Ejecutar Consulta "), ex.Message & " - " & info & "-" & ex.StackTrace & sql, True, MessageBoxIcon.Error, info, True)
            End Select

            mensaje_ex = ex.Message
            number_ex = ex.Number
            retorno = False
        Catch ex As Exception
            ' Other failures are logged with a False flag, reuse whatever info held before and
            ' leave mensaje_ex and number_ex unchanged; the result stays False.
            Log(dirdellog, String.Format("ERROR – ‘{0}’", ex.Message), info & " - " & ex.StackTrace & sql, False, MessageBoxIcon.Error, info, True)
        Finally
        End Try
        Return retorno
    End Function
    Public Function obtenerDatos(ByVal sql) As SqlDataReader
        Return obtenerDatos(sql, New SqlParameter() {})
    End Function
    Public Function obtenerDatos(ByVal sql As Object, ByVal ParamArray parametros() As SqlParameter) As SqlDataReader
        Dim dataReader As SqlDataReader = Nothing
        Try
            If conBD.State = ConnectionState.Closed Then
                conBD.Open()
            End If
            Dim comando As New SqlCommand(sql, conBD)
            If parametros IsNot Nothing Then
                comando.Parameters.AddRange(parametros)
            End If
            dataReader = comando.ExecuteReader
            ' Disposing the command does not close the reader, which keeps the connection busy
            ' until the caller closes it.
            comando.Dispose()
        Catch ex As SqlException
            info = "Servidor: " & conBD.DataSource.ToString & "   BD: " & conBD.Database.ToString
            Log(dirdellog, String.Format("ERROR – ‘{0}’", ex.Message), info & sql & " - " & ex.StackTrace, True, MessageBoxIcon.Error, info, True)
            mensaje_ex = ex.Message
            number_ex = ex.Number
            ' Callers test for Nothing to detect a failed query, as the entity classes do.
            dataReader = Nothing
        Catch ex As Exception
            info = "Servidor: " & conBD.DataSource.ToString & "   BD: " & conBD.Database.ToString
            Log(dirdellog, String.Format("ERROR – ‘{0}’", ex.Message), info & " - " & ex.StackTrace, True, MessageBoxIcon.Error, info, True)
        Finally
        End Try
        Return dataReader
    End Function
    ''' <summary>
    ''' Fills a table named TablaConsultada from _sentenciaSQL; on any error it returns an empty
    ''' DataSet and puts the error text in Mensaje, so callers check Mensaje or the table count
    ''' instead of catching exceptions.
    ''' </summary>
    Public Function ConsultarSQL() As DataSet
        Try
            Dim miDs As DataSet

            If conBD.State = ConnectionState.Closed Then
                conBD.Open()
            End If
            Dim miAdaptadot As New SqlDataAdapter(_sentenciaSQL, conBD)
            miDs = New DataSet
            miAdaptadot.Fill(miDs, "TablaConsultada")
            _mensaje = "La consulta de datos fue Exitosa"
            Return miDs
        Catch ex As Exception
            Dim miDs As DataSet
            miDs = New DataSet
            _mensaje = "Se presento el Siguiente Error: " & ex.Message
            Return miDs
        Finally
            ' Closes the connection on both outcomes; the next command reopens it through the
            ' State check.
            conBD.Close()
        End Try
    End Function
    ''' <summary>
    ''' XORs each character of Pass with the key character at the same position, cycling through the
    ''' key, and appends two hex digits per character, so the output is twice as long as Pass. With
    ''' a three-character key, the fourth character reuses key position ((4-1) Mod 3)+1 = 1.
    ''' </summary>
    Public Function EncriptaQuery(ByVal Pass As String) As String
        'Constantes
        Dim Key As String = "<CLAVE_ENCRIPTACION>"
        'Variables
        Dim CharPass, CharKey As String
        Dim MyPass, MyKey As Integer
        Dim EncriptPass, Finished As String

        EncriptPass = ""
        For MyPass = 1 To Len(Pass)
            CharPass = Mid$(Pass, MyPass, 1)
            CharKey = Mid$(Key, (((MyPass - 1) Mod Len(Key)) + 1), 1)
            ' The leading 0 plus Right pads single-digit results, so an XOR value of 10 becomes 0A
            ' rather than A.
            EncriptPass = EncriptPass & Right("0" & Hex$(Asc(CharKey) Xor Asc(CharPass)), 2)
        Next

        Finished = EncriptPass
        Return Finished
    End Function
    ''' <summary>
    ''' Behaves the same as ConsultarSQL, including the empty DataSet on error and closing the
    ''' connection afterwards.
    ''' </summary>
    Public Function ObtenerDataset() As DataSet

        Try
            Dim miDs As DataSet

            If conBD.State = ConnectionState.Closed Then
                conBD.Open()
            End If
            Dim miAdaptadot As New SqlDataAdapter(_sentenciaSQL, conBD)
            miDs = New DataSet
            miAdaptadot.Fill(miDs, "TablaConsultada")
            _mensaje = "La consulta de datos fue Exitosa"
            Return miDs
        Catch ex As Exception
            Dim miDs As DataSet
            miDs = New DataSet
            _mensaje = "Se presento el Siguiente Error: " & ex.Message
            Return miDs
        Finally
            conBD.Close()

        End Try
    End Function
    ''' <summary>
    ''' Closes only an open connection; later commands reopen it as needed.
    ''' </summary>
    Public Sub CerrarBD()
        If conBD.State = ConnectionState.Open Then
            conBD.Close()
        End If
    End Sub
End Class
