' Part of the stand-in for Microsoft SQL Server: runs the T-SQL of one connection on its SQLite
' database file, doing what SQLite lacks of the SQL the project sends: GETDATE(), YEAR() and
' DATEPART(year, ...) on the stored date text, DELETE without FROM, SELECT TOP n, db.dbo.table
' names, and the schema's procedures, called with exec, execute or by their bare name.
Public Class Motor
    Private Shared ReadOnly Creacion As New Object
    Private ReadOnly _carpeta As String
    Private ReadOnly _esquema As Esquema
    Private ReadOnly _adjuntas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private _con As SqliteConnection
    Private _base As String

    Private Shared ReadOnly Numericos As New Regex("^(bigint|int|smallint|tinyint|bit|numeric|decimal|money|float|real)$", RegexOptions.IgnoreCase)

    Public Sub New(ByVal carpeta As String, ByVal esquema As Esquema)
        _carpeta = carpeta
        _esquema = esquema
    End Sub

    Public Sub Abrir(ByVal base As String)
        _base = base
        _con = New SqliteConnection("Data Source=" & Archivo(base) & ";Pooling=False")
        _con.Open()
        ' GETDATE here gives the local time as text of the form yyyy-MM-dd HH:mm:ss.fff, whereas
        ' SQL Server's GETDATE gives a datetime value.
        _con.CreateFunction("GETDATE", Function() DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"))
        _con.CreateFunction(Of Object, Object)("YEAR", AddressOf Anio)
    End Sub

    Public Sub Cerrar()
        If _con IsNot Nothing Then _con.Dispose()
    End Sub

    ' The database's file; a new one is made with the schema's tables.
    Private Function Archivo(ByVal base As String) As String
        Dim ruta As String = Path.Combine(_carpeta, base & ".db")
        SyncLock Creacion
            If Not File.Exists(ruta) Then
                Using con As New SqliteConnection("Data Source=" & ruta & ";Pooling=False")
                    con.Open()
                    For Each tabla As String In _esquema.Tablas
                        Using comando As SqliteCommand = con.CreateCommand()
                            comando.CommandText = Regex.Replace(tabla, "\bdbo\.", "", RegexOptions.IgnoreCase)
                            comando.ExecuteNonQuery()
                        End Using
                    Next
                End Using
            End If
        End SyncLock
        Return ruta
    End Function

    ''' <summary>
    ''' Runs each statement of the batch, adding its result; the first error is thrown, after the
    ''' results of the statements before it.
    ''' </summary>
    Public Sub Ejecutar(ByVal sql As String, ByVal parametros As Dictionary(Of String, Object), ByVal resultados As List(Of Resultado))
        For Each sentencia As String In Partir(sql, ";"c)
            If sentencia.Trim = "" Then Continue For
            Dim llamada As Match = Regex.Match(sentencia, "^\s*(exec(?:ute)?\s+)?(?:dbo\.)?(\w+)(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim procedimiento As Procedimiento = Nothing
            If _esquema.Procedimientos.TryGetValue(llamada.Groups(2).Value, procedimiento) Then
                Llamar(procedimiento, llamada.Groups(3).Value, parametros, resultados)
            ElseIf llamada.Groups(1).Success Then
                Throw New Exception("Could not find stored procedure '" & llamada.Groups(2).Value & "'.")
            Else
                resultados.Add(Consultar(sentencia, parametros))
            End If
        Next
    End Sub

    ' Binds the arguments by position to the declared parameters, converted to their types.
    Private Sub Llamar(ByVal procedimiento As Procedimiento, ByVal argumentos As String, ByVal parametros As Dictionary(Of String, Object), ByVal resultados As List(Of Resultado))
        Dim valores As List(Of String) = If(argumentos.Trim = "", New List(Of String), Partir(argumentos, ","c))
        If valores.Count > procedimiento.Parametros.Count Then Throw New Exception("Procedure or function has too many arguments specified.")
        Dim locales As New Dictionary(Of String, Object)
        For i As Integer = 0 To procedimiento.Parametros.Count - 1
            Dim nombre As String = procedimiento.Parametros(i).Key
            ' Arguments bind only by position, and each declared parameter must get one. SQL
            ' Server also takes named arguments (@p = value) and lets a parameter with a default
            ' be left out, but here both throw.
            If i >= valores.Count Then Throw New Exception("Procedure or function expects parameter '" & nombre & "', which was not supplied.")
            locales(nombre) = Convertir(Argumento(valores(i).Trim, parametros), procedimiento.Parametros(i).Value)
        Next
        For Each sentencia As String In Partir(procedimiento.Cuerpo, ";"c)
            If sentencia.Trim <> "" Then resultados.Add(Consultar(sentencia, locales))
        Next
    End Sub

    Private Shared Function Argumento(ByVal texto As String, ByVal parametros As Dictionary(Of String, Object)) As Object
        If texto = "" Then Throw New Exception("near "","": syntax error")
        If texto.StartsWith("@") Then
            If Not parametros.ContainsKey(texto) Then Throw New Exception("Must declare the scalar variable """ & texto & """.")
            Return parametros(texto)
        End If
        If texto.ToUpper() = "NULL" Then Return Nothing
        Dim cadena As Match = Regex.Match(texto, "^N?'(.*)'$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        If cadena.Success Then Return cadena.Groups(1).Value.Replace("''", "'")
        Return texto
    End Function

    Private Shared Function Convertir(ByVal valor As Object, ByVal tipo As String) As Object
        If valor Is Nothing OrElse Not Numericos.IsMatch(tipo) Then Return valor
        Dim numero As Decimal = Decimal.Parse(CStr(valor).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture)
        If numero = Decimal.Truncate(numero) Then Return CLng(numero)
        Return CDbl(numero)
    End Function

    Private Function Consultar(ByVal sentencia As String, ByVal parametros As Dictionary(Of String, Object)) As Resultado
        Using comando As SqliteCommand = _con.CreateCommand()
            comando.CommandText = Traducir(sentencia)
            For Each parametro As KeyValuePair(Of String, Object) In parametros
                comando.Parameters.AddWithValue(parametro.Key, If(parametro.Value, DBNull.Value))
            Next
            Using lector As SqliteDataReader = comando.ExecuteReader()
                Dim resultado As New Resultado
                If lector.FieldCount = 0 Then
                    resultado.Afectadas = lector.RecordsAffected
                    Return resultado
                End If
                resultado.Columnas = New List(Of String)
                For c As Integer = 0 To lector.FieldCount - 1
                    resultado.Columnas.Add(lector.GetName(c))
                Next
                While lector.Read()
                    Dim fila(lector.FieldCount - 1) As Object
                    For c As Integer = 0 To fila.Length - 1
                        If Not lector.IsDBNull(c) Then fila(c) = lector.GetValue(c)
                    Next
                    resultado.Filas.Add(fila)
                End While
                resultado.Afectadas = resultado.Filas.Count
                Return resultado
            End Using
        End Using
    End Function

    Private Function Traducir(ByVal sql As String) As String
        sql = Regex.Replace(sql, "\b(\w+)\.dbo\.", AddressOf OtraBase, RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bdbo\.", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bDATEPART\s*\(\s*year\s*,", "YEAR(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ", RegexOptions.IgnoreCase)
        ' Only TOP followed by a bare number at the very start of the statement becomes LIMIT. TOP
        ' (n) in parentheses, or TOP inside a subquery, reaches SQLite unchanged, though SQL
        ' Server accepts both.
        Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s", RegexOptions.IgnoreCase)
        If top.Success Then sql = "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
        Return sql
    End Function

    ' db.dbo.table: that database's file is attached under its name.
    Private Function OtraBase(ByVal nombre As Match) As String
        Dim base As String = nombre.Groups(1).Value
        If base.Equals(_base, StringComparison.OrdinalIgnoreCase) Then Return ""
        If _adjuntas.Add(base) Then
            Using comando As SqliteCommand = _con.CreateCommand()
                comando.CommandText = "ATTACH DATABASE @archivo AS [" & base & "]"
                comando.Parameters.AddWithValue("@archivo", Archivo(base))
                comando.ExecuteNonQuery()
            End Using
        End If
        Return base & "."
    End Function

    ''' <summary>
    ''' YEAR here takes the first run of four digits in the value's text and gives Nothing when
    ''' there is none, so text such as 12345 gives 1234. SQL Server's YEAR converts the value to a
    ''' date and fails on text that is not one.
    ''' </summary>
    Private Shared Function Anio(ByVal fecha As Object) As Object
        Dim numero As Match = Regex.Match(Convert.ToString(fecha), "\d{4}")
        If numero.Success Then Return CLng(numero.Value)
        Return Nothing
    End Function

    ' Splits on the separator where it stands outside quotes.
    Private Shared Function Partir(ByVal texto As String, ByVal separador As Char) As List(Of String)
        Dim partes As New List(Of String)
        Dim inicio As Integer = 0
        Dim enComillas As Boolean = False
        For i As Integer = 0 To texto.Length
            If i = texto.Length OrElse (texto(i) = separador AndAlso Not enComillas) Then
                partes.Add(texto.Substring(inicio, i - inicio))
                inicio = i + 1
            ElseIf texto(i) = "'"c Then
                enComillas = Not enComillas
            End If
        Next
        Return partes
    End Function
End Class

''' <summary>One statement's result: its columns and rows, or Nothing and the rows it changed.</summary>
Public Class Resultado
    Public Columnas As List(Of String)
    Public Filas As New List(Of Object())
    Public Afectadas As Long
End Class

Public Class Procedimiento
    Public Parametros As New List(Of KeyValuePair(Of String, String))
    Public Cuerpo As String
End Class

''' <summary>The schema script, GO-separated: the tables' batches and the procedures.</summary>
Public Class Esquema
    Public ReadOnly Tablas As New List(Of String)
    Public ReadOnly Procedimientos As New Dictionary(Of String, Procedimiento)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal archivo As String)
        For Each lote As String In Regex.Split(File.ReadAllText(archivo), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
            Dim creacion As Match = Regex.Match(lote, "^(?:\s|--[^\n]*)*CREATE\s+PROC(?:EDURE)?\s+(?:dbo\.)?(\w+)(.*?)\bAS\b(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            If creacion.Success Then
                Dim procedimiento As New Procedimiento With {.Cuerpo = creacion.Groups(3).Value}
                For Each parametro As Match In Regex.Matches(creacion.Groups(2).Value, "(@\w+)\s+(\w+)")
                    procedimiento.Parametros.Add(New KeyValuePair(Of String, String)(parametro.Groups(1).Value, parametro.Groups(2).Value))
                Next
                Procedimientos(creacion.Groups(1).Value) = procedimiento
            ElseIf lote.Trim() <> "" Then
                Tablas.Add(lote)
            End If
        Next
    End Sub
End Class
