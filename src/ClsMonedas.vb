' Reads and writes currency records and their exchange parities through SQL text that is built by
' hand and run by the BD helper. The caller fills the properties, then calls Leer or LeerParidad
' to learn whether the matching row exists. It then calls Grabar, GrabarParidad, GuardarParidad or
' Borrar, which choose between UPDATE and INSERT, or allow DELETE, using the shared _isondatabase
' flag. The flag is set by whichever read ran last and by any successful save, so a read of one
' table and a save to another rely on the same flag. Numeric values pass through Numero or
' NumeroOCero, which throw on text that is not a plain decimal number.
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Globalization

Public Class ClsMonedas
    Private _codmon As String
    Private _nommon As String
    Private _sigmon As String
    Private _mandec As String
    Private _monpar As String
    Private _fecpar As String
    Private _mes As String
    Private _año As String
    Private _dia As String
    Private _bd As BD
    ''' <summary>
    ''' True when the last Leer or LeerParidad found a row or the last save succeeded. It decides
    ''' whether saves update or insert, and whether Borrar does anything at all.
    ''' </summary>
    Private _isondatabase As Boolean

    ''' <summary>
    ''' Monthly parity values read by GuardarParidad under the keys mes01 to mes12. All twelve must
    ''' be present: a missing key throws KeyNotFoundException and a Nothing value throws on Replace.
    ''' </summary>
    Public paridades As New Dictionary(Of String, String)

    ''' <summary>
    ''' Each instance holds its own BD built from the connection string. The methods hand it SQL
    ''' text and get back either a reader or a success flag.
    ''' </summary>
    Public Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub

    Public Property codmon() As String
        Get
            Return _codmon
        End Get
        Set(ByVal value As String)
            _codmon = value
        End Set
    End Property

    Public Property nommon() As String
        Get
            Return _nommon
        End Get
        Set(ByVal value As String)
            _nommon = value
        End Set
    End Property

    Public Property sigmon() As String
        Get
            Return _sigmon
        End Get
        Set(ByVal value As String)
            _sigmon = value
        End Set
    End Property


    Public Property mandec() As String
        Get
            Return _mandec
        End Get
        Set(ByVal value As String)
            _mandec = value
        End Set
    End Property

    Public Property monpar() As String
        Get
            Return _monpar
        End Get
        Set(ByVal value As String)
            _monpar = value
        End Set
    End Property

    Public Property fecpar() As String
        Get
            Return _fecpar
        End Get
        Set(ByVal value As String)
            _fecpar = value
        End Set
    End Property

    Public Property mes() As String
        Get
            Return _mes
        End Get
        Set(ByVal value As String)
            _mes = value
        End Set
    End Property

    Public Property año() As String
        Get
            Return _año
        End Get
        Set(ByVal value As String)
            _año = value
        End Set
    End Property

    Public Property dia() As String
        Get
            Return _dia
        End Get
        Set(ByVal value As String)
            _dia = value
        End Set
    End Property

    ''' <summary>
    ''' Looks up the currency by codmon and only records whether a row exists; the row's columns are
    ''' not copied into the properties. Returns False when the row is missing or when obtenerDatos
    ''' returns Nothing.
    ''' </summary>
    Public Function Leer() As Boolean
        ' Cleared first so that a failed or empty lookup sends the next save down the INSERT path.
        _isondatabase = False
        Dim ret As Boolean = False
        Dim sql As String
        sql = " SELECT * FROM ConMonedas "
        ' Numero normalises the code, so " 5 " becomes 5 in the SQL, while an empty or non-numeric
        ' code throws before any query runs.
        sql = sql & "WHERE codmon = " & Numero(_codmon)

        Dim rs As SqlDataReader
        rs = _bd.obtenerDatos(sql)
        If IsNothing(rs) Then Return False
        If rs.Read() Then
            _isondatabase = True
            ret = True
        End If
        rs.Close()
        Return ret
    End Function

    ''' <summary>
    ''' Updates when the last read found the row, otherwise inserts. Returns False when the
    ''' statement fails.
    ''' </summary>
    Public Function Grabar() As Boolean
        If _isondatabase Then
            Dim sql As String
            sql = " UPDATE conMonedas "
            ' Text values are quoted with each embedded quote doubled, so ab'c is sent as 'ab''c'.
            sql = sql & " SET    nommon = '" & Replace(_nommon, "'", "''") & "'"
            sql = sql & "       ,sigmon = '" & Replace(_sigmon, "'", "''") & "'"
            sql = sql & "       ,mandec = '" & Replace(_mandec, "'", "''") & "'"
            sql = sql & " WHERE  codmon = " & Numero(_codmon)
            Grabar = _bd.EjecutarSQL(sql)
        Else
            Dim sql As String
            sql = " INSERT INTO conMonedas (codmon "
            sql = sql & "                   ,nommon "
            sql = sql & "                   ,sigmon "
            sql = sql & "                   ,mandec "
            sql = sql & ")"
            sql = sql & " VALUES ( " & Numero(_codmon)
            sql = sql & "         ,'" & Replace(_nommon, "'", "''") & "'"
            sql = sql & "         ,'" & Replace(_sigmon, "'", "''") & "'"
            sql = sql & "         ,'" & Replace(_mandec, "'", "''") & "'"
            sql = sql & " )"

            Grabar = _bd.EjecutarSQL(sql)
        End If
        ' After a successful insert the row exists, so a second Grabar on the same object updates
        ' instead of inserting again.
        If Grabar Then _isondatabase = True
        Return Grabar
    End Function

    ''' <summary>
    ''' Saves the parity for one currency and date. The row is keyed by codmon and fecpar, and
    ''' monpar goes through NumeroOCero, so an empty parity is stored as 0.
    ''' </summary>
    Public Function GrabarParidad() As Boolean
        If _isondatabase Then
            Dim sql As String
            sql = " UPDATE conParidades "
            sql = sql & " SET    monpar = " & NumeroOCero(_monpar)
            ' Both paths stamp login_id and the server clock, and the insert fills the creation
            ' and modification columns alike.
            sql = sql & "       ,logmod = '" & login_id & "'"
            sql = sql & "       ,fecmod = GETDATE()"
            sql = sql & " WHERE  codmon = " & Numero(_codmon)
            ' fecpar is sent as quoted text, so its format must be one the server can convert to
            ' the column type.
            sql = sql & " AND  fecpar = '" & Replace(_fecpar, "'", "''") & "'"
            GrabarParidad = _bd.EjecutarSQL(sql)
        Else
            Dim sql As String
            sql = " INSERT INTO conParidades (codmon "
            sql = sql & "                   ,fecpar "
            sql = sql & "                   ,monpar "
            sql = sql & "                   ,loging "
            sql = sql & "                   ,fecing "
            sql = sql & "                   ,logmod "
            sql = sql & "                   ,fecmod "
            sql = sql & ")"
            sql = sql & " VALUES ( " & Numero(_codmon)
            sql = sql & "         ,'" & Replace(_fecpar, "'", "''") & "'"
            sql = sql & "         ," & NumeroOCero(_monpar)
            sql = sql & "         ,'" & login_id & "'"
            sql = sql & "         , GETDATE()"
            sql = sql & "         ,'" & login_id & "'"
            sql = sql & "         , GETDATE()"
            sql = sql & " )"

            GrabarParidad = _bd.EjecutarSQL(sql)
        End If
        If GrabarParidad Then _isondatabase = True
        Return GrabarParidad
    End Function


    ''' <summary>
    ''' Deletes the currency only if it is known to exist and the user confirms in a modal dialog.
    ''' When the flag is False it returns False without asking.
    ''' </summary>
    Public Function Borrar() As Boolean
        Dim ret As Boolean = False
        If _isondatabase Then
            Dim sql As String
            Dim rpta As String
            ' Nothing is deleted unless the user answers Yes. The method returns True only when the
            ' row is deleted, and then a later Grabar inserts it again.
            rpta = MsgBox("Está Seguro ?", MsgBoxStyle.YesNo, "Confirmación")
            If rpta = vbYes Then
                sql = " DELETE conMonedas "
                sql = sql & " WHERE  codmon = " & Numero(_codmon)

                ret = _bd.EjecutarSQL(sql)
            End If
            ' A declined or failed delete leaves the flag True, so the object is still treated as
            ' an existing row.
            _isondatabase = Not ret
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Builds a list of the subsystems that use the currency from the counts returned by
    ''' sp_conMoneda_uso. Returns an empty string when nothing uses it, when no row comes back or
    ''' when the reader is Nothing.
    ''' </summary>
    Public Function Uso(ByVal codcon As Integer) As String
        Dim sql As String
        ' An empty code is sent as 0 instead of throwing.
        sql = "exec sp_conMoneda_uso " & NumeroOCero(_codmon)
        Dim rs As SqlDataReader
        rs = _bd.obtenerDatos(sql)
        Dim msg As String = ""
        If Not IsNothing(rs) Then
            If rs.HasRows Then
                If rs.Read Then
                    ' Only the first row is read, and each positive count adds one bulleted line.
                    ' For example, TOTVEN 3, TOTCOT 0 and TOTINV 1 give "* Sistema de Ventas" and
                    ' "* Sistema de Inventario", each ending in CR LF.
                    If CInt(rs("TOTVEN")) > 0 Then msg = msg & "* Sistema de Ventas" & vbCrLf
                    If CInt(rs("TOTCOT")) > 0 Then msg = msg & "* Cotizaciones" & vbCrLf
                    If CInt(rs("TOTINV")) > 0 Then msg = msg & "* Sistema de Inventario" & vbCrLf
                End If
            End If
            rs.Close()
        End If
        Return msg
    End Function

    ''' <summary>
    ''' Checks whether VenParidades already has the row keyed by codmon, año and dia, and sets the
    ''' shared flag the same way Leer does. The columns are not loaded into paridades.
    ''' </summary>
    Public Function LeerParidad() As Boolean
        _isondatabase = False
        Dim ret As Boolean = False
        Dim sql As String
        sql = " SELECT * FROM VenParidades "
        sql += " WHERE codmon = " & Numero(_codmon)
        sql += " AND año = " & Numero(Me._año)
        sql += " AND dia = " & Numero(Me._dia)

        Dim rs As SqlDataReader
        rs = _bd.obtenerDatos(sql)
        If IsNothing(rs) Then Return False
        If rs.Read() Then
            _isondatabase = True
            ret = True
        End If
        rs.Close()
        Return ret
    End Function

    ''' <summary>
    ''' Writes one VenParidades row holding twelve monthly values from paridades. It updates by
    ''' codmon, año and dia when the flag is set, and inserts otherwise.
    ''' </summary>
    Public Function GuardarParidad() As Boolean
        If _isondatabase Then
            Dim sql As String
            sql = " UPDATE venParidades "
            ' Commas are turned into dots before parsing because Numero reads with the invariant
            ' culture, so "3,75" is stored as 3.75 and an empty entry as 0. A value with both
            ' separators, such as "1.234,5", becomes "1.234.5" and throws.
            sql += " SET    mes01 = " & NumeroOCero(paridades("mes01").Replace(",", "."))
            sql += "     ,mes02 = " & NumeroOCero(paridades("mes02").Replace(",", "."))
            sql += "     ,mes03 = " & NumeroOCero(paridades("mes03").Replace(",", "."))
            sql += "     ,mes04 = " & NumeroOCero(paridades("mes04").Replace(",", "."))
            sql += "     ,mes05 = " & NumeroOCero(paridades("mes05").Replace(",", "."))
            sql += "     ,mes06 = " & NumeroOCero(paridades("mes06").Replace(",", "."))
            sql += "     ,mes07 = " & NumeroOCero(paridades("mes07").Replace(",", "."))
            sql += "     ,mes08 = " & NumeroOCero(paridades("mes08").Replace(",", "."))
            sql += "     ,mes09 = " & NumeroOCero(paridades("mes09").Replace(",", "."))
            sql += "     ,mes10 = " & NumeroOCero(paridades("mes10").Replace(",", "."))
            sql += "     ,mes11 = " & NumeroOCero(paridades("mes11").Replace(",", "."))
            sql += "     ,mes12 = " & NumeroOCero(paridades("mes12").Replace(",", "."))
            sql += "       ,logmod = '" & login_id & "'"
            sql += "       ,fecmod = GETDATE()"
            sql += " WHERE  codmon = " & Numero(_codmon)
            sql += " AND  año = " & Numero(_año)
            sql += " AND  dia = " & Numero(_dia)
            GuardarParidad = _bd.EjecutarSQL(sql)
        Else
            Dim sql As String
            sql = " INSERT INTO VenParidades (codmon "
            sql += "                   ,dia "
            sql += "                   ,año "
            sql += "                   ,mes01 "
            sql += "                   ,mes02 "
            sql += "                   ,mes03"
            sql += "                   ,mes04 "
            sql += "                   ,mes05 "
            sql += "                   ,mes06 "
            sql += "                   ,mes07 "
            sql += "                   ,mes08 "
            sql += "                   ,mes09 "
            sql += "                   ,mes10 "
            sql += "                   ,mes11 "
            sql += "                   ,mes12 "
            sql += "                   ,loging "
            sql += "                   ,fecing "
            sql += "                   ,logmod "
            sql += "                   ,fecmod "
            sql += ")"
            ' The insert column list puts dia before año, and the values follow that same order.
            sql += " VALUES ( " & Numero(_codmon)
            sql += "         ," & Numero(_dia)
            sql += "         ," & Numero(_año)
            sql += "         ," & NumeroOCero(paridades("mes01").Replace(",", "."))
            sql += "         ," & NumeroOCero(paridades("mes02").Replace(",", "."))
            sql += "         ," & NumeroOCero(paridades("mes03").Replace(",", "."))
            sql += "         ," & NumeroOCero(paridades("mes04").Replace(",", "."))
            sql += "         ," & NumeroOCero(paridades("mes05").Replace(",", "."))
            sql += "         ," & NumeroOCero(paridades("mes06").Replace(",", "."))
            sql += "         ," & NumeroOCero(paridades("mes07").Replace(",", "."))
            sql += "         ," & NumeroOCero(paridades("mes08").Replace(",", "."))
            sql += "         ," & NumeroOCero(paridades("mes09").Replace(",", "."))
            sql += "         ," & NumeroOCero(paridades("mes10").Replace(",", "."))
            sql += "         ," & NumeroOCero(paridades("mes11").Replace(",", "."))
            sql += "         ," & NumeroOCero(paridades("mes12").Replace(",", "."))
            sql += "         ,'" & login_id & "'"
            sql += "         , GETDATE()"
            sql += "         ,'" & login_id & "'"
            sql += "         , GETDATE()"
            sql += " )"

            GuardarParidad = _bd.EjecutarSQL(sql)
        End If
        If GuardarParidad Then _isondatabase = True
        Return GuardarParidad
    End Function

    ''' <summary>
    ''' Parses with the invariant culture, allowing only surrounding whitespace, a leading sign and
    ''' a decimal point, then prints the value back. So " -12.50 " becomes -12.50, "1,000" or "1e3"
    ''' throws FormatException, and Nothing throws ArgumentNullException.
    ''' </summary>
    Private Shared Function Numero(ByVal valor As String) As String
        Return Decimal.Parse(valor, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Only Nothing and "" map to "0"; whitespace-only text still reaches Numero and throws.
    ''' </summary>
    Private Shared Function NumeroOCero(ByVal valor As String) As String
        If String.IsNullOrEmpty(valor) Then Return "0"
        Return Numero(valor)
    End Function


End Class
