' Part of the stand-in for Microsoft SQL Server: one client connection, speaking TDS 7.4 as
' System.Data.SqlClient does (pre-login without encryption, LOGIN7, SQL batches, and RPC calls of
' sp_executesql), with each statement's result written back as rows or as an error.
Public Class Sesion
    Private ReadOnly _cliente As TcpClient
    Private ReadOnly _red As NetworkStream
    Private ReadOnly _motor As Motor
    Private _tamPaquete As Integer = 4096

    ' Collation SQL_Latin1_General_CP1_CI_AS.
    Private Shared ReadOnly Intercalacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub New(ByVal cliente As TcpClient, ByVal motor As Motor)
        _cliente = cliente
        _red = cliente.GetStream()
        _motor = motor
    End Sub

    Public Sub Atender()
        Try
            Do
                Dim tipo As Byte
                Dim datos As Byte() = LeerMensaje(tipo)
                If datos Is Nothing Then Exit Do
                ' Any other message type is read and gets no reply at all, whereas SQL Server
                ' answers each request it receives.
                Select Case tipo
                    Case &H12 : Enviar(PreLogin())
                    Case &H10 : Enviar(Login(datos))
                    Case &H1 : Enviar(Lote(datos))
                    Case &H3 : Enviar(Rpc(datos))
                    Case &H6 : Enviar(Fin(&HFD, &H20, 0))
                End Select
            Loop
        Catch ex As IOException
        Finally
            _motor.Cerrar()
            _cliente.Close()
        End Try
    End Sub

    ' A client message may span several packets; the last one has the end-of-message bit.
    Private Function LeerMensaje(ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Do
            Dim cabecera As Byte() = LeerExacto(8)
            If cabecera Is Nothing Then Return Nothing
            tipo = cabecera(0)
            Dim cuerpo As Byte() = LeerExacto(cabecera(2) * 256 + cabecera(3) - 8)
            If cuerpo Is Nothing Then Return Nothing
            mensaje.Write(cuerpo, 0, cuerpo.Length)
            If (cabecera(1) And 1) = 1 Then Return mensaje.ToArray()
        Loop
    End Function

    Private Function LeerExacto(ByVal cantidad As Integer) As Byte()
        Dim buffer(cantidad - 1) As Byte
        Dim leidos As Integer = 0
        While leidos < cantidad
            Dim n As Integer = _red.Read(buffer, leidos, cantidad - leidos)
            If n = 0 Then Return Nothing
            leidos += n
        End While
        Return buffer
    End Function

    ' Writes a tabular-result message in packets of the agreed size.
    Private Sub Enviar(ByVal datos As Byte())
        Dim maximo As Integer = _tamPaquete - 8
        Dim posicion As Integer = 0
        Dim numero As Integer = 1
        Do
            Dim n As Integer = Math.Min(maximo, datos.Length - posicion)
            Dim cabecera As Byte() = {4, CByte(If(posicion + n = datos.Length, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(numero And 255), 0}
            _red.Write(cabecera, 0, 8)
            _red.Write(datos, posicion, n)
            posicion += n
            numero += 1
        Loop While posicion < datos.Length
    End Sub

    Private Function PreLogin() As Byte()
        ' Options VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID and MARS (off).
        Dim valores As Byte()() = {New Byte() {12, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim salida As New MemoryStream
        Dim posicion As Integer = valores.Length * 5 + 1
        For i As Integer = 0 To valores.Length - 1
            salida.Write({CByte(i), CByte(posicion >> 8), CByte(posicion And 255), 0, CByte(valores(i).Length)}, 0, 5)
            posicion += valores(i).Length
        Next
        salida.WriteByte(&HFF)
        For Each valor As Byte() In valores
            salida.Write(valor, 0, valor.Length)
        Next
        Return salida.ToArray()
    End Function

    Private Function Login(ByVal datos As Byte()) As Byte()
        _tamPaquete = BitConverter.ToInt32(datos, 8)
        Dim base As String = Encoding.Unicode.GetString(datos, BitConverter.ToUInt16(datos, 68), BitConverter.ToUInt16(datos, 70) * 2)
        Dim salida As New BinaryWriter(New MemoryStream)
        Try
            _motor.Abrir(base)
        Catch ex As Exception
            Errores(salida, ex)
            Return Terminar(salida, Fin(&HFD, 2, 0))
        End Try

        Dim cambio As New BinaryWriter(New MemoryStream)
        cambio.Write(CByte(1))
        TextoCorto(cambio, base)
        TextoCorto(cambio, "master")
        Token(salida, &HE3, cambio)

        cambio = New BinaryWriter(New MemoryStream)
        cambio.Write(CByte(7))
        cambio.Write(CByte(Intercalacion.Length))
        cambio.Write(Intercalacion)
        cambio.Write(CByte(0))
        Token(salida, &HE3, cambio)

        cambio = New BinaryWriter(New MemoryStream)
        cambio.Write(CByte(4))
        TextoCorto(cambio, _tamPaquete.ToString())
        TextoCorto(cambio, "4096")
        Token(salida, &HE3, cambio)

        Dim acuse As New BinaryWriter(New MemoryStream)
        acuse.Write(CByte(1))
        ' The login acknowledgement always names TDS 7.4 and server version 12.0, whatever the
        ' LOGIN7 message asked for. SQL Server acknowledges the TDS version it agrees on with the
        ' client, along with its own build.
        acuse.Write(New Byte() {&H74, 0, 0, 4})
        TextoCorto(acuse, "Microsoft SQL Server")
        acuse.Write(New Byte() {12, 0, 0, 0})
        Token(salida, &HAD, acuse)
        Return Terminar(salida, Fin(&HFD, 0, 0))
    End Function

    Private Function Lote(ByVal datos As Byte()) As Byte()
        Dim cabeceras As Integer = BitConverter.ToInt32(datos, 0)
        Dim sql As String = Encoding.Unicode.GetString(datos, cabeceras, datos.Length - cabeceras)
        Return Responder(sql, New Dictionary(Of String, Object), False)
    End Function

    ' Only sp_executesql (ProcID 10) is called: @stmt, @params, then the parameters' values.
    Private Function Rpc(ByVal datos As Byte()) As Byte()
        Dim posicion As Integer = BitConverter.ToInt32(datos, 0)
        Dim porNumero As Boolean = BitConverter.ToUInt16(datos, posicion) = &HFFFF
        Dim procedimiento As Integer = BitConverter.ToUInt16(datos, posicion + 2)
        posicion += 6
        Dim valores As New List(Of KeyValuePair(Of String, Object))
        Try
            If Not porNumero OrElse procedimiento <> 10 Then
                Throw New NotSupportedException("Sólo se atiende sp_executesql")
            End If
            While posicion < datos.Length
                Dim nombre As String = Encoding.Unicode.GetString(datos, posicion + 1, datos(posicion) * 2)
                posicion += 1 + datos(posicion) * 2 + 1
                ' A parameter whose value is Nothing goes marked as default, which a query has none of.
                If (datos(posicion - 1) And 2) = 2 Then Throw New Exception("The parameterized query expects the parameter '" & nombre & "', which was not supplied.")
                valores.Add(New KeyValuePair(Of String, Object)(nombre, LeerValor(datos, posicion)))
            End While
        Catch ex As Exception
            Dim salida As New BinaryWriter(New MemoryStream)
            Errores(salida, ex)
            Return Terminar(salida, Fin(&HFE, 2, 0))
        End Try
        Dim parametros As New Dictionary(Of String, Object)
        For i As Integer = 2 To valores.Count - 1
            parametros(valores(i).Key) = valores(i).Value
        Next
        Return Responder(CStr(valores(0).Value), parametros, True)
    End Function

    ' Strings (NVARCHAR, NCHAR) and integers (INTN of 4 or 8 bytes) are the types the project sends.
    Private Shared Function LeerValor(ByVal datos As Byte(), ByRef posicion As Integer) As Object
        Dim tipo As Byte = datos(posicion)
        If tipo = &H26 Then
            Dim bytes As Integer = datos(posicion + 2)
            posicion += 3 + bytes
            If bytes = 0 Then Return Nothing
            Return If(bytes = 8, BitConverter.ToInt64(datos, posicion - 8), CLng(BitConverter.ToInt32(datos, posicion - 4)))
        End If
        If tipo <> &HE7 AndAlso tipo <> &HEF Then Throw New NotSupportedException("Tipo de parámetro no atendido: " & tipo)
        Dim largo As Integer = BitConverter.ToUInt16(datos, posicion + 8)
        posicion += 10
        If largo = &HFFFF Then Return Nothing
        posicion += largo
        Return Encoding.Unicode.GetString(datos, posicion - largo, largo)
    End Function

    Private Function Responder(ByVal sql As String, ByVal parametros As Dictionary(Of String, Object), ByVal esRpc As Boolean) As Byte()
        Dim resultados As New List(Of Resultado)
        Dim salida As New BinaryWriter(New MemoryStream)
        Dim fallo As Exception = Nothing
        Try
            _motor.Ejecutar(sql, parametros, resultados)
        Catch ex As Exception
            fallo = ex
        End Try
        For i As Integer = 0 To resultados.Count - 1
            Filas(salida, resultados(i))
            Dim ultimo As Boolean = i = resultados.Count - 1 AndAlso fallo Is Nothing AndAlso Not esRpc
            salida.Write(Fin(If(esRpc, &HFF, &HFD), If(ultimo, &H10, &H11), resultados(i).Afectadas))
        Next
        If fallo IsNot Nothing Then Errores(salida, fallo)
        If fallo IsNot Nothing OrElse esRpc OrElse resultados.Count = 0 Then
            salida.Write(Fin(If(esRpc, &HFE, &HFD), If(fallo Is Nothing, 0, 2), 0))
        End If
        Return Terminar(salida, New Byte() {})
    End Function

    ' COLMETADATA and ROW tokens: integers as INTN 8, other numbers as FLTN 8, the rest NVARCHAR.
    Private Shared Sub Filas(ByVal salida As BinaryWriter, ByVal resultado As Resultado)
        If resultado.Columnas Is Nothing Then Return
        ' A column's type comes from the values in its rows, not from a declaration. Longs make it
        ' INTN 8, any double makes it FLTN 8, and any other non-null value makes it NVARCHAR; an
        ' all-null or empty column is NVARCHAR. So an int column reads back as Int64 and a date
        ' column as a string, unlike SQL Server, which sends each column's declared type.
        Dim tipos(resultado.Columnas.Count - 1) As Byte
        salida.Write(CByte(&H81))
        salida.Write(CUShort(tipos.Length))
        For c As Integer = 0 To tipos.Length - 1
            For Each fila As Object() In resultado.Filas
                If TypeOf fila(c) Is Long Then
                    If tipos(c) = 0 Then tipos(c) = &H26
                ElseIf TypeOf fila(c) Is Double Then
                    If tipos(c) <> &HE7 Then tipos(c) = &H6D
                ElseIf fila(c) IsNot Nothing Then
                    tipos(c) = &HE7
                End If
            Next
            If tipos(c) = 0 Then tipos(c) = &HE7
            salida.Write(0UI)
            salida.Write(CUShort(1))
            salida.Write(tipos(c))
            If tipos(c) = &HE7 Then
                salida.Write(CUShort(8000))
                salida.Write(Intercalacion)
            Else
                salida.Write(CByte(8))
            End If
            TextoCorto(salida, resultado.Columnas(c))
        Next
        For Each fila As Object() In resultado.Filas
            salida.Write(CByte(&HD1))
            For c As Integer = 0 To tipos.Length - 1
                If tipos(c) = &HE7 Then
                    If fila(c) Is Nothing Then
                        salida.Write(&HFFFFUS)
                    Else
                        Dim texto As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(fila(c), CultureInfo.InvariantCulture))
                        salida.Write(CUShort(texto.Length))
                        salida.Write(texto)
                    End If
                ElseIf fila(c) Is Nothing Then
                    salida.Write(CByte(0))
                Else
                    salida.Write(CByte(8))
                    If tipos(c) = &H26 Then salida.Write(CLng(fila(c))) Else salida.Write(CDbl(fila(c)))
                End If
            Next
        Next
    End Sub

    ' ERROR token, class 16, with the number SQL Server gives the same fault.
    Private Shared Sub Errores(ByVal salida As BinaryWriter, ByVal ex As Exception)
        Dim texto As String = ex.Message
        Dim numero As Integer = 50000
        If texto.Contains("syntax error") OrElse texto.Contains("incomplete input") Then
            numero = 102
        ElseIf texto.Contains("no such table") Then
            numero = 208
        ElseIf texto.Contains("no such column") Then
            numero = 207
        ElseIf texto.Contains("UNIQUE constraint") OrElse texto.Contains("PRIMARY KEY") Then
            numero = 2627
        ElseIf texto.Contains("NOT NULL constraint") Then
            numero = 515
        End If
        Dim cuerpo As New BinaryWriter(New MemoryStream)
        cuerpo.Write(numero)
        cuerpo.Write(CByte(1))
        cuerpo.Write(CByte(16))
        cuerpo.Write(CUShort(texto.Length))
        cuerpo.Write(Encoding.Unicode.GetBytes(texto))
        TextoCorto(cuerpo, "SqlServer")
        TextoCorto(cuerpo, "")
        cuerpo.Write(1)
        Token(salida, &HAA, cuerpo)
    End Sub

    ' DONE, DONEPROC or DONEINPROC: status, current command and row count.
    Private Shared Function Fin(ByVal token As Byte, ByVal estado As Integer, ByVal filas As Long) As Byte()
        Dim salida As New BinaryWriter(New MemoryStream)
        salida.Write(token)
        salida.Write(CUShort(estado))
        salida.Write(CUShort(0))
        salida.Write(filas)
        Return CType(salida.BaseStream, MemoryStream).ToArray()
    End Function

    Private Shared Function Terminar(ByVal salida As BinaryWriter, ByVal final As Byte()) As Byte()
        salida.Write(final)
        Return CType(salida.BaseStream, MemoryStream).ToArray()
    End Function

    Private Shared Sub Token(ByVal salida As BinaryWriter, ByVal tipo As Byte, ByVal cuerpo As BinaryWriter)
        Dim bytes As Byte() = CType(cuerpo.BaseStream, MemoryStream).ToArray()
        salida.Write(tipo)
        salida.Write(CUShort(bytes.Length))
        salida.Write(bytes)
    End Sub

    Private Shared Sub TextoCorto(ByVal salida As BinaryWriter, ByVal texto As String)
        salida.Write(CByte(texto.Length))
        salida.Write(Encoding.Unicode.GetBytes(texto))
    End Sub
End Class
