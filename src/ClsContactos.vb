''' <summary>
''' Holds one contact record keyed by rutcte, codsuc and codcon and keeps it in step with the
''' conContactos data. Leer and LeerUno run the same lookup; they copy no columns back and only set
''' _isondatabase from whether the key exists. Grabar then chooses UPDATE when that flag is set and
''' INSERT otherwise and marks the record as stored on success, while a successful Borrar clears the
''' flag. Uso asks a stored procedure for usage counts in three areas and turns them into a text
''' list.
''' </summary>
Public Class ClsContactos
    Private _rutcte As String
    Private _codsuc As String
    Private _codcon As String
    Private _dircon As String
    Private _nomcon As String
    Private _carcon As String
    Private _emacon As String
    Private _foncon1 As String
    Private _foncon2 As String
    Private _faxcon1 As String
    Private _coment As String
    Private _loging As String
    Private _fecing As String
    Private _logmod As String
    Private _fecmod As String
    Private _bd As BD

    ''' <summary>
    ''' Set by Leer and LeerUno from the lookup, set True by a successful Grabar and set False by a
    ''' successful Borrar; Grabar reads it to pick UPDATE or INSERT.
    ''' </summary>
    Private _isondatabase As Boolean


    Public Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub

#Region "Propiedades Publicas"
    Public Property rutcte() As String
        Get
            Return _rutcte
        End Get
        Set(ByVal Value As String)
            _rutcte = Value
        End Set
    End Property

    Public Property codsuc() As String
        Get
            Return _codsuc
        End Get
        Set(ByVal Value As String)
            _codsuc = Value
        End Set
    End Property
    Public Property codcon() As String
        Get
            Return _codcon
        End Get
        Set(ByVal Value As String)
            _codcon = Value
        End Set
    End Property

    Public Property dircon() As String
        Get
            Return _dircon
        End Get
        Set(ByVal Value As String)
            _dircon = Value
        End Set
    End Property

    Public Property nomcon() As String
        Get
            Return _nomcon
        End Get
        Set(ByVal Value As String)
            _nomcon = Value
        End Set
    End Property
    Public Property carcon() As String
        Get
            Return _carcon
        End Get
        Set(ByVal Value As String)
            _carcon = Value
        End Set
    End Property
    Public Property emacon() As String
        Get
            Return _emacon
        End Get
        Set(ByVal Value As String)
            _emacon = Value
        End Set
    End Property
    Public Property foncon1() As String
        Get
            Return _foncon1
        End Get
        Set(ByVal Value As String)
            _foncon1 = Value
        End Set
    End Property
    Public Property foncon2() As String
        Get
            Return _foncon2
        End Get
        Set(ByVal Value As String)
            _foncon2 = Value
        End Set
    End Property
    Public Property faxcon1() As String
        Get
            Return _faxcon1
        End Get
        Set(ByVal Value As String)
            _faxcon1 = Value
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

#End Region

    ''' <summary>
    ''' Checks whether a contact with the key held in _rutcte, _codsuc and _codcon exists. The flag
    ''' and the result stay False when no reader or no row comes back.
    ''' </summary>
    Public Function Leer(Optional ByVal codcon As Integer = 0) As Boolean
        Dim sql As String
        Dim dr As SqlClient.SqlDataReader
        _isondatabase = False

        Leer = False
        sql = " SELECT * FROM conContactos "
        ' Key values are pasted unquoted, so each must be numeric text: rutcte "123", codsuc "1"
        ' and codcon "4" give "WHERE rutcte = 123 AND codsuc = 1 AND codcon = 4".
        sql += " WHERE rutcte = " & _rutcte
        sql += " AND codsuc = " & _codsuc
        sql += " AND codcon = " & _codcon

        dr = _bd.obtenerDatos(sql)
        If IsNothing(dr) Then Exit Function

        If dr.Read Then
            _isondatabase = True
            Leer = True
        End If

        dr.Close()
    End Function

    ''' <summary>
    ''' Runs the same query as Leer and handles the flag and the result in the same way.
    ''' </summary>
    Public Function LeerUno() As Boolean
        Dim sql As String
        Dim dr As SqlClient.SqlDataReader
        _isondatabase = False

        LeerUno = False
        sql = " SELECT * FROM conContactos "
        sql += " WHERE rutcte = " & _rutcte
        sql += " AND codsuc = " & _codsuc
        sql += " AND codcon = " & _codcon

        dr = _bd.obtenerDatos(sql)
        If IsNothing(dr) Then Exit Function

        If dr.Read Then
            _isondatabase = True
            LeerUno = True
        End If

        dr.Close()
    End Function

    ''' <summary>
    ''' Saves the contact. With _isondatabase True it updates the row found by codcon, rutcte and
    ''' codsuc; otherwise it inserts, which is always the case on a fresh instance, so call Leer or
    ''' LeerUno first.
    ''' </summary>
    Public Function Grabar() As Boolean
        Dim sql As String

        If _isondatabase Then
            sql = " UPDATE conContactos "
            ' codsuc is set to the same @codsuc used in the WHERE clause, so an update cannot move
            ' a contact to another codsuc.
            sql += " SET    codsuc = @codsuc"
            sql += "       ,dircon = @dircon"
            sql += "       ,nomcon = @nomcon"
            sql += "       ,carcon = @carcon"
            sql += "       ,emacon = @emacon"
            sql += "       ,foncon1 = @foncon1"
            sql += "       ,foncon2 = @foncon2"
            sql += "       ,faxcon1 = @faxcon1"
            sql += "       ,coment = @coment"
            ' Only the modification audit columns change on update; loging and fecing keep their
            ' stored values.
            sql += "       ,logmod = @login"
            sql += "       ,fecmod = GETDATE() "
            sql += " WHERE  codcon = @codcon"
            sql += " AND rutcte = @rutcte"
            sql += " AND codsuc = @codsuc"

        Else
            sql = " INSERT INTO conContactos (rutcte "
            sql += "                      ,codsuc "
            sql += "                      ,codcon "
            sql += "                      ,dircon "
            sql += "                      ,nomcon "
            sql += "                      ,carcon "
            sql += "                      ,emacon "
            sql += "                      ,foncon1 "
            sql += "                      ,foncon2 "
            sql += "                      ,faxcon1 "
            sql += "                      ,coment "
            ' On insert the creation and modification audit columns both get login_id and the
            ' server time from GETDATE.
            sql += "                      ,loging "
            sql += "                      ,fecing "
            sql += "                      ,logmod "
            sql += "                      ,fecmod "
            sql += ")"
            sql += " VALUES ( @rutcte"
            sql += "         ,@codsuc"
            sql += "         ,@codcon"
            sql += "         ,@dircon"
            sql += "         ,@nomcon"
            sql += "         ,@carcon"
            sql += "         ,@emacon"
            sql += "         ,@foncon1"
            sql += "         ,@foncon2"
            sql += "         ,@faxcon1"
            sql += "         ,@coment"
            sql += "         ,@login"
            sql += "         , GETDATE() "
            sql += "         ,@login"
            sql += "         , GETDATE() "
            sql += " )"
        End If


        ' Optional text fields that are Nothing are sent as "", while the three key values are
        ' sent as they are; @login is login_id, or "" when that is Nothing.
        Grabar = _bd.EjecutarSQL(sql, New SqlClient.SqlParameter("@rutcte", _rutcte), New SqlClient.SqlParameter("@codsuc", _codsuc),
                                 New SqlClient.SqlParameter("@codcon", _codcon), New SqlClient.SqlParameter("@dircon", If(_dircon, "")),
                                 New SqlClient.SqlParameter("@nomcon", If(_nomcon, "")), New SqlClient.SqlParameter("@carcon", If(_carcon, "")),
                                 New SqlClient.SqlParameter("@emacon", If(_emacon, "")), New SqlClient.SqlParameter("@foncon1", If(_foncon1, "")),
                                 New SqlClient.SqlParameter("@foncon2", If(_foncon2, "")), New SqlClient.SqlParameter("@faxcon1", If(_faxcon1, "")),
                                 New SqlClient.SqlParameter("@coment", If(_coment, "")), New SqlClient.SqlParameter("@login", If(login_id, "")))

        ' Marks the record as stored, so the next Grabar on this instance updates instead of
        ' inserting again.
        If Grabar Then _isondatabase = True
    End Function

    ''' <summary>
    ''' Deletes the row for the current key, pasted as numeric text as in Leer; on success the flag
    ''' is cleared so a later Grabar inserts the record again.
    ''' </summary>
    Public Function Borrar() As Boolean
        Dim sql As String

        Borrar = False
        sql = " DELETE ConContactos "
        sql += " WHERE rutcte = " & _rutcte
        sql += " AND   codsuc = " & _codsuc
        sql += " AND   codcon = " & _codcon

        Borrar = _bd.EjecutarSQL(sql)
        If Borrar Then _isondatabase = False
    End Function


    ''' <summary>
    ''' Builds one "* name" line, each ending in CR LF, for every area whose count in the first row
    ''' of sp_solContacto_uso is above zero. It returns "" when no count is positive or no reader
    ''' comes back.
    ''' </summary>
    Public Function Uso(ByVal codcon As Integer) As String
        Dim dr As SqlClient.SqlDataReader
        Dim total As Integer
        Dim sql As String
        sql = "exec sp_solContacto_uso " & _rutcte
        ' The "0" prefix keeps each argument numeric when empty: an empty _codsuc becomes 0 and
        ' "3" becomes 03. The contact code used here is the codcon argument, not the _codcon
        ' field, and _rutcte has no prefix, so it must be non-empty.
        sql += " ,0" & _codsuc
        sql += " ,0" & codcon
        Dim res As String = ""
        dr = _bd.obtenerDatos(sql)

        If IsNothing(dr) Then
            Return res
        End If

        If dr.HasRows Then
            If dr.Read Then
                ' Columns are read by name, so the procedure must return TOTVEN, TOTCOT and
                ' TOTINV; with counts 2, 0 and 1 the result lists Sistema de Ventas and then
                ' Sistema de Inventario.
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

End Class
