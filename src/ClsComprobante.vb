''' <summary>
''' Holds the fields of one accounting voucher line in memory and exchanges them with the
''' conComprobantes data through _bd. UltimoDocto, LeerComprobante and Borrar all select by _tipo
''' and by a year, taken either from the periodo argument or from Year(_fecha), so callers set tipo
''' and fecha (and numero where used) before calling them. UltimoDocto writes the highest stored
''' number into numero, and LeerComprobante only records whether a matching voucher exists.
''' GrabarComprobante normalizes every field and passes it to one stored procedure, and Ds_Plantilla
''' independently fills a two-table DataSet from two stored procedures.
''' </summary>
Public Class ClsComprobante
    Private _tipo As String
    Private _numero As String
    Private _fecha As String
    Private _glosa As String
    Private _linea As String
    Private _cuenta As String
    Private _debe As String
    Private _haber As String
    Private _glosa_linea As String
    Private _ctacte As String
    Private _item As String
    Private _tipo_docto As String
    Private _num_docto As String
    Private _vencimiento As String
    Private _analisis As String
    ''' <summary>
    ''' The only non-string field; as a Long it defaults to 0 and can never be Nothing, so the
    ''' IsNothing test in GrabarComprobante always passes its value through unchanged.
    ''' </summary>
    Private _uni_negocio As Long
    Private _moneda As String
    Private _tasa_cambio As String
    Private _grupo As String
    Private _flujo As String
    Private _clasificacion As String
    ''' <summary>
    ''' Created in the constructor and used by every method here except Ds_Plantilla, which opens
    ''' its own connection from StrCon.
    ''' </summary>
    Private _bd As BD
    ''' <summary>
    ''' Set only by LeerComprobante: cleared at the start of each read and True only after a
    ''' matching row was read.
    ''' </summary>
    Private _isondatabase As Boolean

    Public Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub

    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal Value As String)
            _tipo = Value
        End Set
    End Property

    Public Property clasificacion() As String
        Get
            Return _clasificacion
        End Get
        Set(ByVal Value As String)
            _clasificacion = Value
        End Set
    End Property

    Public Property numero() As String
        Get
            Return _numero
        End Get
        Set(ByVal Value As String)
            _numero = Value
        End Set
    End Property
    Public Property fecha() As String
        Get
            Return _fecha
        End Get
        Set(ByVal Value As String)
            _fecha = Value
        End Set
    End Property

    Public Property glosa() As String
        Get
            Return _glosa
        End Get
        Set(ByVal Value As String)
            _glosa = Value
        End Set
    End Property

    Public Property linea() As String
        Get
            Return _linea
        End Get
        Set(ByVal Value As String)
            _linea = Value
        End Set
    End Property


    Public Property cuenta() As String
        Get
            Return _cuenta
        End Get
        Set(ByVal Value As String)
            _cuenta = Value
        End Set
    End Property


    Public Property debe() As String
        Get
            Return _debe
        End Get
        Set(ByVal Value As String)
            _debe = Value
        End Set
    End Property


    Public Property haber() As String
        Get
            Return _haber
        End Get
        Set(ByVal Value As String)
            _haber = Value
        End Set
    End Property


    Public Property glosa_linea() As String
        Get
            Return _glosa_linea
        End Get
        Set(ByVal Value As String)
            _glosa_linea = Value
        End Set
    End Property


    Public Property ctacte() As String
        Get
            Return _ctacte
        End Get
        Set(ByVal Value As String)
            _ctacte = Value
        End Set
    End Property

    Public Property item() As String
        Get
            Return _item
        End Get
        Set(ByVal Value As String)
            _item = Value
        End Set
    End Property


    Public Property tipo_docto() As String
        Get
            Return _tipo_docto
        End Get
        Set(ByVal Value As String)
            _tipo_docto = Value
        End Set
    End Property


    Public Property num_docto() As String
        Get
            Return _num_docto
        End Get
        Set(ByVal Value As String)
            _num_docto = Value
        End Set
    End Property


    Public Property vencimiento() As String
        Get
            Return _vencimiento
        End Get
        Set(ByVal Value As String)
            _vencimiento = Value
        End Set
    End Property


    Public Property analisis() As String
        Get
            Return _analisis
        End Get
        Set(ByVal Value As String)
            _analisis = Value
        End Set
    End Property


    Public Property moneda() As String
        Get
            Return _moneda
        End Get
        Set(ByVal Value As String)
            _moneda = Value
        End Set
    End Property


    Public Property uni_negocio() As Long
        Get
            Return _uni_negocio
        End Get
        Set(ByVal Value As Long)
            _uni_negocio = Value
        End Set
    End Property


    Public Property tasa_cambio() As String
        Get
            Return _tasa_cambio
        End Get
        Set(ByVal Value As String)
            _tasa_cambio = Value
        End Set
    End Property


    Public Property grupo() As String
        Get
            Return _grupo
        End Get
        Set(ByVal Value As String)
            _grupo = Value
        End Set
    End Property


    Public Property flujo() As String
        Get
            Return _flujo
        End Get
        Set(ByVal Value As String)
            _flujo = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads into _numero the largest numero stored for the current _tipo among rows whose fecha
    ''' falls in the year given by periodo. Returns True whenever a row was read and False when no
    ''' reader comes back or no row is read.
    ''' </summary>
    Public Function UltimoDocto(ByVal periodo As String) As Boolean
        Dim sql As String
        Dim dr As SqlClient.SqlDataReader

        'Se recupera el número maximo para el tipo de documneto ingresado
        sql = "SELECT    MAX(numero) as numero "
        sql += " FROM conComprobantes"
        ' _tipo and periodo are pasted into the text unquoted, so both must be plain numeric
        ' strings; tipo "3" gives " WHERE tipo =3".
        sql += " WHERE     tipo =" & _tipo
        sql += " AND DATEPART(year,concomprobantes.fecha) =" & periodo

        dr = _bd.obtenerDatos(sql)
        If IsNothing(dr) Then Return False
        ' MAX without GROUP BY always yields one row, so this branch runs even when nothing
        ' matches; the value is then NULL, _numero keeps whatever it held before, and the method
        ' still returns True.
        If dr.Read Then
            If Not IsDBNull(dr.Item("numero")) Then
                ' The column value is converted to String implicitly when stored.
                _numero = dr.Item("numero")
            End If
            dr.Close()
            Return True
        End If

        dr.Close()
        Return False

    End Function

    ''' <summary>
    ''' Checks whether a voucher with the current _tipo, _numero and year of _fecha exists; no
    ''' columns are copied back into the fields, only _isondatabase and the return value are set.
    ''' </summary>
    Public Function LeerComprobante() As Boolean
        Dim sql As String
        Dim dr As SqlClient.SqlDataReader
        ' Cleared first so that a Nothing reader and an empty result both leave the flag False.
        _isondatabase = False

        LeerComprobante = False
        ' The procedure name followed by placeholders runs as command text, so the arguments are
        ' positional and their order must match the procedure's parameter list.
        sql = " sp_conComprobantes_Sel "
        sql += "@tipo"
        sql += ", @numero"
        sql += ", @año"
        ' Year(_fecha) converts the string to a date first, so _fecha must hold a parseable date
        ' or the conversion throws before any query runs.
        dr = _bd.obtenerDatos(sql, New SqlClient.SqlParameter("@tipo", _tipo), New SqlClient.SqlParameter("@numero", _numero), New SqlClient.SqlParameter("@año", Year(_fecha)))
        If IsNothing(dr) Then Exit Function
        If dr.Read Then
            _isondatabase = True
            LeerComprobante = True
        End If
        dr.Close()
    End Function
    ''' <summary>
    ''' Sends the current line to sp_conComprobante_Ins after normalizing the values and returns
    ''' whatever EjecutarSQL returns. The same procedure is called every time; nothing here chooses
    ''' between insert and update.
    ''' </summary>
    Public Function GrabarComprobante() As Boolean
        Dim sql As String

        ' Arguments are positional, so this order, ending with the fixed literal, must match the
        ' procedure's parameter order.
        sql = "sp_conComprobante_Ins @tipo"
        sql += ", @clasificacion"

        sql += ", @numero"
        sql += ", @fecha"
        sql += ", @glosa"
        sql += ", @linea"
        sql += ", @cuenta"
        ' @debe, and @haber below, are sent as "0" followed by the text with commas turned into
        ' dots: "1500,5" becomes "01500.5" and "" becomes "0". Replace is called on the field, so
        ' it must not be Nothing.
        sql += ", @debe"

        sql += ", @haber"

        sql += ", @glosa_linea"
        ' @ctacte has every dot removed, so "1.234" is sent as "1234"; the field must not be
        ' Nothing.
        sql += ", @ctacte"

        ' @item, @tipo_docto, @num_docto, @analisis and @moneda fall back to 0 when their field is
        ' Nothing and are otherwise sent unchanged.
        sql += ", @item"
        sql += ", @tipo_docto"
        sql += ", @num_docto"
        sql += ", @vencimiento"
        sql += ", @analisis"
        sql += ", @uni_negocio"
        sql += ", @moneda"
        ' @tasa_cambio becomes "0" when Nothing; otherwise its commas become dots, so "850,25" is
        ' sent as "850.25".
        sql += ", @tasa_cambio"

        ' @grupo and @flujo get a leading "0", so "" is sent as "0" and "5" as "05".
        sql += ", @grupo"
        sql += ", @flujo"
        ' @loging carries login_id, or "" when it is Nothing.
        sql += ", @loging"
        sql += ", 'MIG'"

        ' glosa and glosa_linea are upper-cased and trimmed, so they must not be Nothing; fecha
        ' and vencimiento fall back to "" when Nothing.
        GrabarComprobante = _bd.EjecutarSQL(sql, New SqlClient.SqlParameter("@tipo", _tipo), New SqlClient.SqlParameter("@clasificacion", _clasificacion),
                                            New SqlClient.SqlParameter("@numero", _numero), New SqlClient.SqlParameter("@fecha", If(_fecha, "")),
                                            New SqlClient.SqlParameter("@glosa", _glosa.ToUpper.Trim), New SqlClient.SqlParameter("@linea", _linea),
                                            New SqlClient.SqlParameter("@cuenta", _cuenta), New SqlClient.SqlParameter("@debe", "0" & _debe.Replace(",", ".")),
                                            New SqlClient.SqlParameter("@haber", "0" & _haber.Replace(",", ".")), New SqlClient.SqlParameter("@glosa_linea", _glosa_linea.ToUpper.Trim),
                                            New SqlClient.SqlParameter("@ctacte", _ctacte.Replace(".", "")), New SqlClient.SqlParameter("@item", IIf(IsNothing(_item), 0, _item)),
                                            New SqlClient.SqlParameter("@tipo_docto", IIf(IsNothing(_tipo_docto), 0, _tipo_docto)), New SqlClient.SqlParameter("@num_docto", IIf(IsNothing(_num_docto), 0, _num_docto)),
                                            New SqlClient.SqlParameter("@vencimiento", If(_vencimiento, "")), New SqlClient.SqlParameter("@analisis", IIf(IsNothing(_analisis), 0, _analisis)),
                                            New SqlClient.SqlParameter("@uni_negocio", IIf(IsNothing(_uni_negocio), 0, _uni_negocio)), New SqlClient.SqlParameter("@moneda", IIf(IsNothing(_moneda), 0, _moneda)),
                                            New SqlClient.SqlParameter("@tasa_cambio", If(IsNothing(_tasa_cambio), "0", _tasa_cambio.Replace(",", "."))),
                                            New SqlClient.SqlParameter("@grupo", "0" & _grupo), New SqlClient.SqlParameter("@flujo", "0" & _flujo), New SqlClient.SqlParameter("@loging", If(login_id, "")))
    End Function

    ''' <summary>
    ''' Deletes every row with the current tipo, numero and year of fecha, so all lines of the
    ''' voucher go at once, not only the one in linea. It has the same Year(_fecha) requirement as
    ''' LeerComprobante and leaves _isondatabase as it was.
    ''' </summary>
    Public Function Borrar() As Boolean
        Dim sql As String

        sql = "Delete From conComprobantes Where Tipo= @tipo"
        sql += " AND Numero= @numero"
        sql += " AND DATEPART(year, fecha) = @año"
        Borrar = _bd.EjecutarSQL(sql, New SqlClient.SqlParameter("@tipo", _tipo), New SqlClient.SqlParameter("@numero", _numero), New SqlClient.SqlParameter("@año", Year(_fecha)))
    End Function

    ''' <summary>
    ''' Returns a DataSet named Datos holding an Empresa table from sp_cotPlantilla_Empresa, keyed
    ''' by rutempresa, and a Comprobante table from sp_conPlantillaComprobante, keyed by tipo and
    ''' numcot.
    ''' </summary>
    Public Function Ds_Plantilla(ByVal tipo As Integer, ByVal numcot As String) As DataSet
        Dim dsc As New DataSet
        Dim sql As String = ""

        Using cn As New SqlClient.SqlConnection(StrCon)
            cn.Open()

            ' One adapter serves both queries; its command text starts empty and is replaced
            ' before each Fill.
            Dim da As New SqlClient.SqlDataAdapter(sql, cn)


            dsc.DataSetName = "Datos"

            sql = "sp_cotPlantilla_Empresa @rut"
            da.SelectCommand.CommandText = sql
            da.SelectCommand.Parameters.AddWithValue("@rut", rutempresa.ToString)
            da.Fill(dsc, "Empresa")

            sql = "sp_conPlantillaComprobante @tipo, @numero"
            da.SelectCommand.CommandText = sql
            ' Parameters accumulate on the same command, so this Fill also carries @rut, which its
            ' text does not reference.
            da.SelectCommand.Parameters.AddWithValue("@tipo", tipo)
            da.SelectCommand.Parameters.AddWithValue("@numero", numcot.ToString)
            da.Fill(dsc, "Comprobante")


            cn.Close()
        End Using

        Return dsc
    End Function
End Class
