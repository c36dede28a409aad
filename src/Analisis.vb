' Reads and writes analysis codes in ConAnalisis, keyed by type plus code, and analysis types in
' conTipoAnalisis, through a BD connection the instance builds from its connection string. Leer
' and LeerTipo only test whether the keyed row exists and record it in _isondatabase. Grabar and
' GrabarTipo then read that flag to choose UPDATE or INSERT, so a caller sets codana and tipo,
' calls the matching read, fills the other properties and then saves. LeerNombre loads fields from
' a row found by description, Uso lists the subsystems that use a code, and LeerEmpresa fills
' outside variables with company data.
Imports System.Data.SqlClient

Public Class Analisis
    Private _codana As String
    Private _nomana As String
    Private _ctacontable As String
    Private _tipo As String
    Private _bd As BD
    ''' <summary>
    ''' True once the keyed row is known to exist, either found by Leer or LeerTipo or written by a
    ''' successful save; both table pairs share it, so the last read or save decides which statement
    ''' the next Grabar or GrabarTipo issues.
    ''' </summary>
    Private _isondatabase As Boolean

    Public Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub

    Public Property codana() As String
        Get
            Return _codana
        End Get
        Set(ByVal value As String)
            _codana = value
        End Set
    End Property

    Public Property nomana() As String
        Get
            Return _nomana
        End Get
        Set(ByVal value As String)
            _nomana = value
        End Set
    End Property
    Public Property ctacontable() As String
        Get
            Return _ctacontable
        End Get
        Set(ByVal value As String)
            _ctacontable = value
        End Set
    End Property
    Public Property tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal value As String)
            _tipo = value
        End Set
    End Property

    'Lee Codigo de Analisis
    Public Function Leer() As Boolean
        ' Cleared before querying so that a failed or empty lookup leaves the instance in insert
        ' mode.
        _isondatabase = False

        Leer = False

        Dim sql = " SELECT * FROM ConAnalisis "
        sql += " WHERE codigoAnalisis = @codana"
        sql += " AND tipoanalisis = @tipo"

        Dim dataReader As SqlDataReader
        ' A row must match both type and code; only its existence is checked, so descripcion and
        ' ctacontable are not copied into the properties.
        dataReader = _bd.obtenerDatos(sql, New SqlParameter("@codana", _codana), New SqlParameter("@tipo", _tipo))
        ' A Nothing reader means the query failed and BD has already logged it; the flag stays
        ' False.
        If IsNothing(dataReader) Then Exit Function

        If dataReader.Read() Then
            _isondatabase = True
            Leer = True
        End If
        ' Closing frees the shared connection, which by default serves only one open reader at a
        ' time, for the next command.
        dataReader.Close()
    End Function
    'Lee Tipo de Analisis
    Public Function LeerTipo() As Boolean
        _isondatabase = False

        LeerTipo = False

        Dim sql = " SELECT * FROM conTipoAnalisis "
        sql += "WHERE tipoanalisis= @tipo"

        Dim dataReader As SqlDataReader
        ' Only the type key is matched here, so this check ignores codana.
        dataReader = _bd.obtenerDatos(sql, New SqlParameter("@tipo", _tipo))
        If IsNothing(dataReader) Then Exit Function

        If dataReader.Read() Then
            _isondatabase = True
            LeerTipo = True
        End If
        dataReader.Close()
    End Function

    Public Function LeerNombre(ByVal nombre As String) As Boolean

        ' Unlike Leer, this leaves _isondatabase as it was, so a later save uses whatever mode the
        ' last Leer, LeerTipo or save set.
        LeerNombre = False
        Dim sql = " SELECT * FROM ConAnalisis "
        sql += "WHERE descripcion = @nombre"
        Dim dataReader As SqlDataReader
        ' A Nothing name is sent as an empty string; if several rows share the description, only
        ' the first one read is loaded.
        dataReader = _bd.obtenerDatos(sql, New SqlParameter("@nombre", If(nombre, "")))
        If IsNothing(dataReader) Then Exit Function

        If dataReader.Read() Then

            ' DBNull columns leave the current property values in place rather than clearing them,
            ' and tipo is never loaded here.
            If Not IsDBNull(dataReader("codigoAnalisis")) Then
                _codana = dataReader("codigoAnalisis")
            End If

            If Not IsDBNull(dataReader("descripcion")) Then
                _nomana = dataReader("descripcion")
            End If
            If Not IsDBNull(dataReader("ctacontable")) Then
                _ctacontable = dataReader("ctacontable")
            End If
            LeerNombre = True
        End If
        dataReader.Close()
    End Function

    Public Function Grabar(Optional ByVal sincod As Boolean = False) As Boolean

        Dim sql As String
        ' A new instance that has not read or saved always inserts.
        If _isondatabase = True Then
            sql = " UPDATE conAnalisis "
            sql += " SET    descripcion = @nomana"
            sql += ",       ctacontable = @ctacontable"
            sql += " WHERE  codigoAnalisis = @codana"
            sql += " AND  tipoanalisis = @tipo"
        Else
            sql = " INSERT INTO conAnalisis (tipoAnalisis, codigoanalisis, descripcion, ctacontable)"
            sql += " VALUES ( @tipo"
            sql += "         ,@codana"
            sql += "         ,@nomana"
            sql += "         ,@ctacontable"
            sql += " )"
        End If
        ' Nothing in nomana or ctacontable is stored as an empty string; the result is True
        ' whenever the statement ran without error, even if an UPDATE matched no row.
        Grabar = _bd.EjecutarSQL(sql, New SqlParameter("@tipo", _tipo), New SqlParameter("@codana", _codana), New SqlParameter("@nomana", If(_nomana, "")), New SqlParameter("@ctacontable", If(_ctacontable, "")))
        If Grabar Then _isondatabase = True
    End Function

    Public Function GrabarTipo(Optional ByVal sincod As Boolean = False) As Boolean

        Dim sql As String
        ' The flag is shared with Grabar, so call LeerTipo rather than Leer before this to pick
        ' the mode for conTipoAnalisis.
        If _isondatabase = True Then
            sql = " UPDATE conTipoAnalisis "
            sql += " SET   descripcion = @nomana"
            sql += " WHERE tipoAnalisis = @tipo"
        Else
            sql = " INSERT INTO conTipoAnalisis (tipoAnalisis"
            sql += " ,descripcion "
            sql += " ) "
            sql += " VALUES ( @tipo"
            sql += "         ,@nomana"
            sql += " )"
        End If
        GrabarTipo = _bd.EjecutarSQL(sql, New SqlParameter("@tipo", _tipo), New SqlParameter("@nomana", If(_nomana, "")))
        If GrabarTipo Then _isondatabase = True
    End Function

    Public Function Uso() As String
        Dim sql As String
        sql = "exec sp_ConAnalisis_uso @codana"
        Dim dataReader As SqlDataReader

        ' The stored procedure gets the code with a leading zero added, so a codana of 15 is sent
        ' as 015.
        dataReader = _bd.obtenerDatos(sql, New SqlParameter("@codana", "0" & _codana))

        ' One bulleted line is added per count above zero, each ending in vbCrLf; with TOTVEN 2,
        ' TOTCOT 0 and TOTINV 1 the result is the sales line followed by the inventory line. An
        ' empty string means no use was found or the query failed.
        Dim ret As String = ""
        If IsNothing(dataReader) Then
            Return ""
        End If

        If dataReader.HasRows Then
            If dataReader.Read Then
                If (CInt(dataReader("TOTVEN")) > 0) Then
                    ret += "* Sistema de Ventas" & vbCrLf
                End If
                If (CInt(dataReader("TOTCOT")) > 0) Then
                    ret += "* Cotizaciones" & vbCrLf
                End If

                If (CInt(dataReader("TOTINV")) > 0) Then
                    ret += "* Sistema de Inventario" & vbCrLf
                End If

            End If

        End If
        dataReader.Close()

        Return ret
    End Function

    Public Function LeerEmpresa() As Boolean
        LeerEmpresa = False
        Dim sql As String
        sql = " SELECT empresa, dv FROM peldarex.dbo.Empresas "
        sql += " WHERE rut = @rut"

        Dim dataReader As SqlDataReader
        ' Looks up by rutempresa and writes nomempresa and digempresa, none of which are fields of
        ' this class; the query names its database explicitly, so it reads outside the
        ' connection's default database.
        dataReader = _bd.obtenerDatos(sql, New SqlParameter("@rut", rutempresa))
        If IsNothing(dataReader) Then Exit Function

        If dataReader.Read() Then
            If Not IsDBNull(dataReader("empresa")) Then
                nomempresa = dataReader("empresa")
            End If
            If Not IsDBNull(dataReader("dv")) Then
                digempresa = dataReader("dv")
            End If
            LeerEmpresa = True
        End If
        dataReader.Close()
    End Function
End Class
