' Reads and saves one bank row in conBancos, keyed by idBanco, through the instance's own BD
' connection. Leer only checks that the codban row exists and records the result in _isondatabase,
' which Grabar uses to choose UPDATE or INSERT. Set codban and call Leer before filling the other
' properties and saving.
Imports System.Data.SqlClient

Public Class Bancos
    Private _codban As String
    Private _nomban As String
    Private _codsbif As String
    Private _bd As BD
    ''' <summary>
    ''' False until Leer finds the row or a save succeeds, so a new instance inserts unless Leer ran
    ''' first.
    ''' </summary>
    Private _isondatabase As Boolean

    Public Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub

    Public Property codban() As String
        Get
            Return _codban
        End Get
        Set(ByVal value As String)
            _codban = value
        End Set
    End Property

    Public Property codsbif() As String
        Get
            Return _codsbif
        End Get
        Set(ByVal value As String)
            _codsbif = value
        End Set
    End Property

    Public Property nomban() As String
        Get
            Return _nomban
        End Get
        Set(ByVal value As String)
            _nomban = value
        End Set
    End Property
    Public Function Leer() As Boolean
        ' Reset before querying so that a failed lookup falls back to insert mode.
        _isondatabase = False

        Leer = False

        Dim sql = " SELECT * FROM conBancos "
        sql += "WHERE idBanco = @codban"

        Dim dataReader As SqlDataReader
        ' Only existence is checked: nombre and codsbif from the found row are not loaded into the
        ' properties.
        dataReader = _bd.obtenerDatos(sql, New SqlParameter("@codban", _codban))
        If IsNothing(dataReader) Then Exit Function

        If dataReader.Read() Then
            _isondatabase = True
            Leer = True
        End If
        ' Closing frees the shared connection for the command that Grabar runs.
        dataReader.Close()
    End Function

    Public Function Grabar() As Boolean
        Dim sql As String
        If _isondatabase = True Then
            sql = " UPDATE conBancos "
            sql += " SET    nombre = @nomban"
            sql += "       ,codsbif = @codsbif"
            sql += " WHERE  idBanco = @codban"
        Else
            sql = " INSERT INTO conBancos (idBanco "
            sql += "                   ,nombre "
            sql += "                   ,codsbif "
            sql += ")"
            sql += " VALUES ( @codban"
            sql += "         ,@nomban"
            sql += "         ,@codsbif"
            sql += " )"
        End If
        ' Nothing in nomban or codsbif is stored as an empty string, while codban is sent as it
        ' is; True means the statement raised no error, not that a row changed.
        Grabar = _bd.EjecutarSQL(sql, New SqlParameter("@codban", _codban), New SqlParameter("@nomban", If(_nomban, "")), New SqlParameter("@codsbif", If(_codsbif, "")))
        ' A successful save marks the row as stored, so a second Grabar on the same instance issues
        ' an UPDATE.
        If Grabar Then _isondatabase = True
    End Function
End Class
