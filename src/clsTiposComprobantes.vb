' Holds one conTipoComprobante row, keyed by codigo, and reads, saves and deletes it through a BD
' object built from the connection string. Leer sets the _isondatabase flag from a lookup. Grabar
' uses the flag to choose UPDATE or INSERT and sets it on success. Borrar deletes by a code passed
' as an argument instead of the stored one.
Imports System.Data.SqlClient
Public Class ClsTiposComprobantes

    Private _codigo As String
    Private _descripcion As String
    Private _codsbif As String
    Private _bd As BD
    Private _isondatabase As Boolean

    Public Sub New(strCon As String)
        _bd = New BD(strCon)
    End Sub

    Public Property codigo() As String
        Get
            Return Me._codigo
        End Get
        Set(ByVal value As String)
            Me._codigo = value
        End Set
    End Property
    Public Property codsbif() As String
        Get
            Return Me._codsbif
        End Get
        Set(ByVal value As String)
            Me._codsbif = value
        End Set
    End Property
    Public Property descripcion() As String
        Get
            Return Me._descripcion
        End Get

        Set(ByVal value As String)
            Me._descripcion = value
        End Set
    End Property


    ''' <summary>
    ''' Only checks that the code exists and sets the flag. descripcion is not loaded from the row,
    ''' so a following Grabar writes whatever the property holds.
    ''' </summary>
    Public Function Leer() As Boolean

        ' Clearing the flag first means a missing row, or no reader, makes the next Grabar send an
        ' INSERT.
        _isondatabase = False
        Dim func As Boolean = False

        Dim strSQL As String
        strSQL = " SELECT * FROM conTipoComprobante "
        strSQL = strSQL & "WHERE codigo = '" & Replace(Me._codigo, "'", "''") & "'"
        Dim dr As SqlDataReader = _bd.obtenerDatos(strSQL)
        If IsNothing(dr) Then Return func

        If dr.Read Then
            func = True
            _isondatabase = True
        End If
        dr.Close()
        Return func
    End Function

    Public Function Grabar() As Boolean

        Dim func As Boolean = False
        Dim strSQL As String

        If Me._isondatabase = True Then
            ' The update changes only descripcion. codigo serves as the key in the WHERE and stays
            ' as it is.
            strSQL = " UPDATE conTipoComprobante "
            strSQL = strSQL & " SET    descripcion = '" & Replace(Me._descripcion, "'", "''") & "'"
            strSQL = strSQL & " WHERE  codigo = '" & Replace(Me._codigo, "'", "''") & "'"
        Else
            strSQL = " INSERT INTO conTipoComprobante (codigo "
            strSQL = strSQL & "                   ,descripcion "
            strSQL = strSQL & ")"
            strSQL = strSQL & " VALUES ('" & Replace(Me._codigo, "'", "''") & "'"
            strSQL = strSQL & "         ,'" & Replace(Me._descripcion, "'", "''") & "'"
            strSQL = strSQL & ")"
        End If

        ' The flag is set after a successful save, so a second Grabar updates the row it inserted.
        func = Me._bd.EjecutarSQL(strSQL)
        If func Then _isondatabase = True

        Return func
    End Function

    ''' <summary>
    ''' codigo is quoted, as in Leer and Grabar. Returns what EjecutarSQL returns.
    ''' </summary>
    Public Function Borrar(ByRef codigo As Integer) As Boolean

        Borrar = False

        Dim strSQL As String
        strSQL = " DELETE conTipoComprobante "
        ' Example: codigo 7 gives WHERE codigo = '7'. Neither _codigo nor the flag is read or
        ' changed here.
        strSQL = strSQL & " WHERE  codigo = '" & codigo.ToString & "'"
        Borrar = Me._bd.EjecutarSQL(strSQL)

        Return Borrar

    End Function

End Class
