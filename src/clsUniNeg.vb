' Holds one conUnidadNegocio row, with codcen stored as idunineg and nomcen as descripcion, and
' works on it through a BD object built from the connection string. Leer sets the _isondatabase
' flag and can fill nomcen from the row. Grabar picks UPDATE or INSERT from the flag and sets it
' on success. Borrar deletes only while the flag is True and then clears it. Uso asks a stored
' procedure for reference counts and turns them into a text list.
Imports System.Data.SqlClient
Public Class ClsUniNeg
    Private _codcen As String
    Private _nomcen As String
    Private _coment As String
    Private _bd As BD
    Private _isondatabase As Boolean

    Public Sub New(strCon As String)
        _bd = New BD(strCon)
    End Sub
    Public Property codcen() As String
        Get
            Return Me._codcen
        End Get
        Set(ByVal value As String)
            Me._codcen = value
        End Set
    End Property
    Public Property nomcen() As String
        Get
            Return Me._nomcen
        End Get
        Set(ByVal value As String)
            Me._nomcen = value
        End Set
    End Property
    Public Property coment() As String
        Get
            Return Me._coment
        End Get
        Set(ByVal value As String)
            Me._coment = value
        End Set
    End Property

    Public Function Leer() As Boolean

        ' Clearing the flag first means a missing row, or no reader, makes the next Grabar send an
        ' INSERT.
        _isondatabase = False
        Dim func As Boolean = False

        Dim strSQL As String
        strSQL = " SELECT * FROM conUnidadNegocio "
        strSQL = strSQL & "WHERE idunineg = '" & Replace(Me._codcen, "'", "''") & "'"

        Dim dr As SqlDataReader = _bd.obtenerDatos(strSQL)
        If IsNothing(dr) Then Return func

        If dr.Read Then
            _isondatabase = True
            func = True
            ' A description the caller has not set is taken from the row, so Grabar keeps it.
            If Me._nomcen Is Nothing AndAlso Not IsDBNull(dr("descripcion")) Then Me._nomcen = dr("descripcion")
        End If
        dr.Close()

        Return func
    End Function

    Public Function Grabar() As Boolean

        Dim strSQL As String

        If Me._isondatabase = True Then
            ' Only descripcion is updated; idunineg stays as the key in the WHERE.
            strSQL = " UPDATE conUnidadNegocio "
            strSQL = strSQL & " SET    descripcion  = '" & Replace(Me._nomcen, "'", "''") & "'"
            strSQL = strSQL & " WHERE  idunineg  = '" & Replace(Me._codcen, "'", "''") & "'"
        Else
            strSQL = " INSERT INTO conUnidadNegocio (idunineg "
            strSQL = strSQL & "                   ,descripcion "
            strSQL = strSQL & ")"
            strSQL = strSQL & " VALUES ( '" & Replace(Me._codcen, "'", "''") & "'"
            strSQL = strSQL & "        ,'" & Replace(Me._nomcen, "'", "''") & "'"
            strSQL = strSQL & " )"
        End If

        Dim func As Boolean = Me._bd.EjecutarSQL(strSQL)
        If func Then _isondatabase = True
        Return func

    End Function

    Public Function Borrar() As Boolean

        Borrar = False

        ' Without a prior successful Leer or Grabar the flag is False, so no statement runs and
        ' False is returned. Example: setting codcen on a new object and calling Borrar gives
        ' False.
        If Me._isondatabase = True Then
            Dim strSQL As String
            strSQL = " DELETE conUnidadNegocio "
            strSQL = strSQL & " WHERE  idunineg = '" & Replace(Me._codcen, "'", "''") & "'"
            Borrar = Me._bd.EjecutarSQL(strSQL)
        End If
        If Borrar Then _isondatabase = False

        Return Borrar

    End Function

    ''' <summary>
    ''' Returns one "* " line ending in CRLF for each system that still uses the unit, or an empty
    ''' string when none does or no reader comes back.
    ''' </summary>
    Public Function Uso() As String
        ' The argument is '0' followed by codcen as text, so codcen 12 sends '012' to
        ' sp_conUnidadNegocio_uso.
        Dim strSQL As String = "exec sp_conUnidadNegocio_uso '0" & Replace(_codcen, "'", "''") & "'"
        Dim rs As SqlDataReader = Me._bd.obtenerDatos(strSQL)
        Dim resp As String = ""
        If Not IsNothing(rs) Then
            If rs.HasRows Then
                ' Only the first row is read. Each of TOTVEN, TOTCOT and TOTINV that is above 0
                ' adds its line, in that order. Example: counts 3, 0 and 1 give the Ventas line
                ' and then the Inventario line.
                If rs.Read Then
                    If CInt(rs.Item("TOTVEN")) > 0 Then
                        resp = resp & "* Sistema de Ventas" & vbCrLf
                    End If
                    If CInt(rs.Item("TOTCOT")) > 0 Then
                        resp = resp & "* Cotizaciones" & vbCrLf
                    End If
                    If CInt(rs.Item("TOTINV")) > 0 Then
                        resp = resp & "* Sistema de Inventario" & vbCrLf
                    End If
                End If

            End If
            rs.Close()
        End If
        Uso = resp
    End Function
End Class
