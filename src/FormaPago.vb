''' <summary>
''' Holds one payment condition keyed by codpag and keeps it in step with the VenCondicionPago data.
''' Leer sets _isondatabase from whether the code exists without copying any columns back. Grabar
''' then issues UPDATE when the flag is set or INSERT otherwise and marks the record as stored on
''' success. All four audit columns are written exactly as the caller set the properties, on update
''' as on insert. Uso asks a stored procedure for usage counts in three areas and returns them as a
''' text list.
''' </summary>
Public Class FormaPago
    Private _codpag As String
    Private _nompag As String
    Private _candia As String
    Private _tippag As String
    Private _coment As String
    Private _loging As String
    Private _fecing As String
    Private _logmod As String
    Private _fecmod As String
    Private _cuentacontable As String
    Private _cuentacontable2 As String

    Private _bd As BD
    ''' <summary>
    ''' Set by Leer from the lookup and set True by a successful Grabar; Grabar reads it to choose
    ''' UPDATE or INSERT.
    ''' </summary>
    Private _isondatabase As Boolean

    Public Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub

    Public Property codpag() As String
        Get
            Return _codpag
        End Get
        Set(ByVal Value As String)
            _codpag = Value
        End Set
    End Property


    Public Property nompag() As String
        Get
            Return _nompag
        End Get
        Set(ByVal Value As String)
            _nompag = Value
        End Set
    End Property

    Public Property candia() As String
        Get
            Return _candia
        End Get
        Set(ByVal Value As String)
            _candia = Value
        End Set
    End Property


    Public Property tippag() As String
        Get
            Return _tippag
        End Get
        Set(ByVal Value As String)
            _tippag = Value
        End Set
    End Property

    Public Property coment() As String
        Get
            Return _coment
        End Get
        Set(ByVal Value As String)
            _coment = Value
        End Set
    End Property


    Public Property loging() As String
        Get
            Return _loging
        End Get
        Set(ByVal Value As String)
            _loging = Value
        End Set
    End Property


    Public Property fecing() As String
        Get
            Return _fecing
        End Get
        Set(ByVal Value As String)
            _fecing = Value
        End Set
    End Property


    Public Property logmod() As String
        Get
            Return _logmod
        End Get
        Set(ByVal Value As String)
            _logmod = Value
        End Set
    End Property


    Public Property fecmod() As String
        Get
            Return _fecmod
        End Get
        Set(ByVal Value As String)
            _fecmod = Value
        End Set
    End Property

    Public Property cuentacontable() As String
        Get
            Return _cuentacontable
        End Get
        Set(ByVal Value As String)
            _cuentacontable = Value
        End Set
    End Property

    Public Property cuentacontable2() As String
        Get
            Return _cuentacontable2
        End Get
        Set(ByVal Value As String)
            _cuentacontable2 = Value
        End Set
    End Property

#Region "metodos publicos"

    ''' <summary>
    ''' Looks up the current codpag through a bound parameter. No columns are copied into the
    ''' properties, and a Nothing reader leaves both the flag and the result False.
    ''' </summary>
    Public Function Leer() As Boolean
        Dim sql As String
        Dim dr As SqlClient.SqlDataReader
        _isondatabase = False

        Leer = False
        sql = " SELECT * FROM VenCondicionPago "
        sql += "WHERE codpag = @codpag"

        dr = _bd.obtenerDatos(sql, New SqlClient.SqlParameter("@codpag", _codpag))
        If IsNothing(dr) Then Exit Function

        If dr.Read Then
            _isondatabase = True
            Leer = True
        End If

        dr.Close()
    End Function

    ''' <summary>
    ''' Call Leer first, because the flag alone decides between an UPDATE by codpag and an INSERT; a
    ''' fresh instance always inserts.
    ''' </summary>
    Public Function Grabar() As Boolean
        Dim sql As String

        If _isondatabase Then
            sql = " UPDATE VenCondicionPago "
            sql += " SET    nompag = @nompag"
            ' @candia and @tippag are sent as "0" followed by the text, so "30" arrives as "030",
            ' the same number with a leading zero.
            sql += "       ,candia = @candia"
            sql += "       ,tippag = @tippag"
            sql += "       ,coment = @coment"
            ' The creation columns loging and fecing are overwritten on update too, so they get
            ' the current property values, or "" when Nothing, unless the caller reloads them
            ' first.
            sql += "       ,loging = @loging"
            sql += "       ,fecing = @fecing"
            sql += "       ,logmod = @logmod"
            ' fecmod is written as the given string, or "" when Nothing; nothing here fills in the
            ' current time.
            sql += "       ,fecmod = @fecmod"
            sql += "       ,cuentacontable = @cuentacontable"
            sql += "       ,cuentacontable2 = @cuentacontable2"
            sql += " WHERE  codpag = @codpag"
        Else
            sql = " INSERT INTO VenCondicionPago (codpag "
            sql += "                   ,nompag "
            sql += "                   ,candia "
            sql += "                   ,tippag "
            sql += "                   ,coment "
            sql += "                   ,loging "
            sql += "                   ,fecing "
            sql += "                   ,logmod "
            sql += "                   ,fecmod "
            sql += "                   ,cuentacontable "
            sql += "                   ,cuentacontable2 "
            sql += ")"
            sql += " VALUES ( @codpag"
            sql += "        ,@nompag"
            sql += "        ,@candia"
            sql += "        ,@tippag"
            sql += "        ,@coment"
            sql += "        ,@loging"
            sql += "        ,@fecing"
            sql += "        ,@logmod"
            sql += "        ,@fecmod"
            sql += "        ,@cuentacontable"
            sql += "        ,@cuentacontable2"
            sql += " )"
        End If

        ' An empty number of days or type is stored as 0.
        Grabar = _bd.EjecutarSQL(sql, New SqlClient.SqlParameter("@codpag", _codpag), New SqlClient.SqlParameter("@nompag", If(_nompag, "")),
                                 New SqlClient.SqlParameter("@candia", "0" & _candia), New SqlClient.SqlParameter("@tippag", "0" & _tippag),
                                 New SqlClient.SqlParameter("@coment", If(_coment, "")), New SqlClient.SqlParameter("@loging", If(_loging, "")),
                                 New SqlClient.SqlParameter("@fecing", If(_fecing, "")), New SqlClient.SqlParameter("@logmod", If(_logmod, "")),
                                 New SqlClient.SqlParameter("@fecmod", If(_fecmod, "")), New SqlClient.SqlParameter("@cuentacontable", If(_cuentacontable, "")),
                                 New SqlClient.SqlParameter("@cuentacontable2", If(_cuentacontable2, "")))

        ' Marks the record as stored, so the next Grabar on this instance updates instead of
        ' inserting again.
        If Grabar Then _isondatabase = True
    End Function

    ''' <summary>
    ''' Returns one "* name" line, each ending in CR LF, for every area with a positive count, or ""
    ''' when none is positive or no reader comes back. The code is sent as "0" followed by _codpag,
    ''' so an empty code becomes "0" and "7" becomes "07".
    ''' </summary>
    Public Function Uso() As String
        Dim dr As SqlClient.SqlDataReader
        Dim total As Integer
        Dim sql As String
        sql = "exec sp_venPago_uso @codpag"
        Dim res As String = ""
        dr = _bd.obtenerDatos(sql, New SqlClient.SqlParameter("@codpag", "0" & _codpag))

        If IsNothing(dr) Then
            Return res
        End If

        If dr.HasRows Then
            If dr.Read Then
                ' Counts are read by column name from the first row; TOTVEN 0, TOTCOT 3 and TOTINV
                ' 0 yield only "* Cotizaciones" followed by CR LF.
                total = dr("TOTVEN")

                If total > 0 Then
                    res = res & "* Sistema de Ventas" & vbCrLf
                End If

                total = dr("TOTCOT")
                If total > 0 Then
                    res = res & "* Cotizaciones" & vbCrLf
                End If

                total = dr("TOTINV")
                If total > 0 Then
                    res = res & "* Sistema de Inventario" & vbCrLf
                End If
            End If
        End If

        dr.Close()
        Return res
    End Function

#End Region

End Class
