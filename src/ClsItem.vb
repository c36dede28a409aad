''' <summary>
''' Holds one conItem record keyed by its code. Leer sets _isondatabase from whether the code
''' exists, and Grabar updates when that flag is set and inserts otherwise, then stores its own
''' result in the flag. Uso reports whether any conComprobantes row refers to the item.
''' </summary>
Public Class ClsItem

    Private _coditem As String
    Private _nomitem As String
    Private _ctaitem As String
    Private _activo As String
    Private _bd As BD
    Private _isondatabase As Boolean

    Public Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub

    Public Property coditem() As String
        Get
            Return _coditem
        End Get
        Set(ByVal Value As String)
            _coditem = Value
        End Set
    End Property

    Public Property nomitem() As String
        Get
            Return _nomitem
        End Get
        Set(ByVal Value As String)
            _nomitem = Value
        End Set
    End Property

    Public Property ctaitem() As String
        Get
            Return _ctaitem
        End Get
        Set(ByVal Value As String)
            _ctaitem = Value
        End Set
    End Property
    Public Property activo() As String
        Get
            Return _activo
        End Get
        Set(ByVal Value As String)
            _activo = Value
        End Set
    End Property
    ''' <summary>
    ''' When no reader comes back, Leer returns False and leaves _isondatabase at its previous
    ''' value; a read that finds no row clears the flag instead.
    ''' </summary>
    Public Function Leer() As Boolean
        Dim sql As String
        Dim dr As SqlClient.SqlDataReader

        sql = " SELECT * FROM ConItem "
        sql += " WHERE codigo = @coditem"

        dr = _bd.obtenerDatos(sql, New SqlClient.SqlParameter("@coditem", _coditem))
        If IsNothing(dr) Then Exit Function

        If dr.Read Then
            _isondatabase = True
            Leer = True
        Else
            _isondatabase = False
            Leer = False
        End If

        dr.Close()
    End Function

    ''' <summary>
    ''' Because the flag takes the result, a failed UPDATE makes the next call try an INSERT.
    ''' </summary>
    Public Function Grabar(Optional ByVal sincod As Boolean = False) As Boolean
        Dim sql As String

        If _isondatabase Then

            sql = " UPDATE conItem "
            sql += " SET    descripcion = @nomitem"
            sql += ",       cuenta = @ctaitem"
            ' fecmod is set only on update; the insert writes just codigo, descripcion and cuenta.
            sql += ",       fecmod = GETDATE()"
            sql += " WHERE   codigo = @coditem"
        Else
            sql = " INSERT INTO conitem (codigo"
            sql += "                   ,descripcion"
            sql += "                   ,cuenta"
            sql += ")"
            sql += " VALUES ( @coditem"
            sql += "         ,@nomitem"
            sql += "         ,@ctaitem"
            sql += " )"

        End If


        Grabar = _bd.EjecutarSQL(sql, New SqlClient.SqlParameter("@coditem", _coditem), New SqlClient.SqlParameter("@nomitem", If(_nomitem, "")), New SqlClient.SqlParameter("@ctaitem", If(_ctaitem, "")))
        _isondatabase = Grabar


    End Function

    ''' <summary>
    ''' Returns True when at least one conComprobantes row has item equal to this code, and False
    ''' for a zero count or when no reader comes back.
    ''' </summary>
    Public Function Uso() As Boolean
        Dim dr As SqlClient.SqlDataReader
        Dim total As Integer
        Uso = False
        Dim sql As String
        sql = " select COUNT(numero) as Total from conComprobantes"
        sql += " WHERE item = @coditem"

        dr = _bd.obtenerDatos(sql, New SqlClient.SqlParameter("@coditem", _coditem))
        If IsNothing(dr) Then
            Exit Function
        End If

        If dr.HasRows Then
            If dr.Read Then
                total = dr("Total")

                If total > 0 Then
                    Uso = True
                    dr.Close()
                    Exit Function
                End If
            End If
        End If

        dr.Close()
    End Function
End Class
