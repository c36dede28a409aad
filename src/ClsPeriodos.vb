' Keeps one VenPeriodos row per year, with a Boolean flag for each of the twelve month columns.
' LeerPeriodo checks by año whether that row exists and sets _isondatabase. GrabarPeriodo then
' updates that year or inserts it, writing each flag as 1 or 0 along with the user and date audit
' columns. LeerPeriodo does not fill the month properties, so the caller must set all twelve
' before saving, or the unset ones are written as 0.
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Globalization

Public Class ClsPeriodos
#Region "Variables"
    ''' <summary>
    ''' Year key held as text. It must parse through Numero, otherwise both reading and saving throw
    ''' before any SQL is sent.
    ''' </summary>
    Private _año As String
    ''' <summary>
    ''' One flag per month column, mes01 to mes12. A flag left at its default False is stored as 0.
    ''' </summary>
    Private _mes01 As Boolean
    Private _mes02 As Boolean
    Private _mes03 As Boolean
    Private _mes04 As Boolean
    Private _mes05 As Boolean
    Private _mes06 As Boolean
    Private _mes07 As Boolean
    Private _mes08 As Boolean
    Private _mes09 As Boolean
    Private _mes10 As Boolean
    Private _mes11 As Boolean
    Private _mes12 As Boolean

    Private _bd As BD
    ''' <summary>
    ''' Set by LeerPeriodo and by a successful GrabarPeriodo, and it alone chooses between UPDATE
    ''' and INSERT.
    ''' </summary>
    Private _isondatabase As Boolean

#End Region

#Region "Contructor"

    ''' <summary>
    ''' Each instance owns a BD built from the given connection string, and all SQL goes through it.
    ''' </summary>
    Public Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub

#End Region

#Region "Propiedades"

    Public Property año() As String
        Get
            Return _año
        End Get
        Set(ByVal value As String)
            _año = value
        End Set
    End Property

    Public Property mes01() As Boolean
        Get
            Return _mes01
        End Get
        Set(ByVal value As Boolean)
            _mes01 = value
        End Set
    End Property
    Public Property mes02() As Boolean
        Get
            Return _mes02
        End Get
        Set(ByVal value As Boolean)
            _mes02 = value
        End Set
    End Property
    Public Property mes03() As Boolean
        Get
            Return _mes03
        End Get
        Set(ByVal value As Boolean)
            _mes03 = value
        End Set
    End Property
    Public Property mes04() As Boolean
        Get
            Return _mes04
        End Get
        Set(ByVal value As Boolean)
            _mes04 = value
        End Set
    End Property
    Public Property mes05() As Boolean
        Get
            Return _mes05
        End Get
        Set(ByVal value As Boolean)
            _mes05 = value
        End Set
    End Property
    Public Property mes06() As Boolean
        Get
            Return _mes06
        End Get
        Set(ByVal value As Boolean)
            _mes06 = value
        End Set
    End Property
    Public Property mes07() As Boolean
        Get
            Return _mes07
        End Get
        Set(ByVal value As Boolean)
            _mes07 = value
        End Set
    End Property
    Public Property mes08() As Boolean
        Get
            Return _mes08
        End Get
        Set(ByVal value As Boolean)
            _mes08 = value
        End Set
    End Property
    Public Property mes09() As Boolean
        Get
            Return _mes09
        End Get
        Set(ByVal value As Boolean)
            _mes09 = value
        End Set
    End Property
    Public Property mes10() As Boolean
        Get
            Return _mes10
        End Get
        Set(ByVal value As Boolean)
            _mes10 = value
        End Set
    End Property
    Public Property mes11() As Boolean
        Get
            Return _mes11
        End Get
        Set(ByVal value As Boolean)
            _mes11 = value
        End Set
    End Property
    Public Property mes12() As Boolean
        Get
            Return _mes12
        End Get
        Set(ByVal value As Boolean)
            _mes12 = value
        End Set
    End Property


#End Region

#Region "Métodos"

    ''' <summary>
    ''' Only tests whether a row for the year exists; no columns are loaded. Returns False when none
    ''' is found or when obtenerDatos returns Nothing.
    ''' </summary>
    Public Function LeerPeriodo() As Boolean
        ' Reset first so that a missing row or a failed query makes the next GrabarPeriodo insert.
        _isondatabase = False
        Dim ret As Boolean = False

        Dim sql As String
        ' An empty or Nothing year throws here, before the query is built.
        sql = " SELECT * FROM VenPeriodos WHERE año = " & Numero(Me._año)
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
    ''' Returns False when the statement fails.
    ''' </summary>
    Public Function GrabarPeriodo() As Boolean
        If _isondatabase Then
            Dim sql As String
            sql = " UPDATE VenPeriodos "


            ' IIf maps each flag to the literal 1 or 0, so a True month is written as 1 and a
            ' False one as 0.
            sql += " SET    mes01 = " & IIf(_mes01, "1", "0")
            sql += ",          mes02 = " & IIf(_mes02, "1", "0")
            sql += ",          mes03 = " & IIf(_mes03, "1", "0")
            sql += ",          mes04 = " & IIf(_mes04, "1", "0")
            sql += ",          mes05 = " & IIf(_mes05, "1", "0")
            sql += ",          mes06 = " & IIf(_mes06, "1", "0")
            sql += ",          mes07 = " & IIf(_mes07, "1", "0")
            sql += ",          mes08 = " & IIf(_mes08, "1", "0")
            sql += ",          mes09 = " & IIf(_mes09, "1", "0")
            sql += ",          mes10 = " & IIf(_mes10, "1", "0")
            sql += ",          mes11 = " & IIf(_mes11, "1", "0")
            sql += ",          mes12 = " & IIf(_mes12, "1", "0")

            sql = sql & ",          logmod = '" & login_id & "'"
            ' Dates are sent as yyyyMMdd text with no time part, which the server reads the same in
            ' every language and date format.
            sql = sql & ",          fecmod = '" & Now.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "'"

            ' The year is the only key, so the update changes only that year's row.
            sql = sql & " WHERE año = " & Numero(_año)
            GrabarPeriodo = _bd.EjecutarSQL(sql)
        Else
            Dim sql As String
            ' The insert lists año first, then mes01 to mes12 and the four audit columns, and the
            ' VALUES below follow exactly that order.
            sql = " INSERT INTO VenPeriodos ( "
            sql += "        año "
            sql += "       ,mes01 "
            sql += "       ,mes02 "
            sql += "       ,mes03 "
            sql += "       ,mes04 "
            sql += "       ,mes05 "
            sql += "       ,mes06 "
            sql += "       ,mes07 "
            sql += "       ,mes08 "
            sql += "       ,mes09 "
            sql += "       ,mes10 "
            sql += "       ,mes11 "
            sql += "       ,mes12 "
            sql += ",          loging "
            sql += ",          fecing "
            sql += ",          logmod "
            sql += ",          fecmod "
            sql += ")"
            sql += " VALUES ( "

            sql += "          " & Numero(_año)
            sql += "         ," & IIf(_mes01, "1", "0")
            sql += "         ," & IIf(_mes02, "1", "0")
            sql += "         ," & IIf(_mes03, "1", "0")
            sql += "         ," & IIf(_mes04, "1", "0")
            sql += "         ," & IIf(_mes05, "1", "0")
            sql += "         ," & IIf(_mes06, "1", "0")
            sql += "         ," & IIf(_mes07, "1", "0")
            sql += "         ," & IIf(_mes08, "1", "0")
            sql += "         ," & IIf(_mes09, "1", "0")
            sql += "         ," & IIf(_mes10, "1", "0")
            sql += "         ," & IIf(_mes11, "1", "0")
            sql += "         ," & IIf(_mes12, "1", "0")
            ' The creation and modification columns receive the same user and today's date in
            ' yyyyMMdd form, so a new row starts with matching audit stamps.
            sql += ",          '" & login_id & "'"
            sql += ",          '" & Now.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "'"
            sql += ",          '" & login_id & "'"
            sql += ",          '" & Now.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "'"
            sql += " )"

            GrabarPeriodo = _bd.EjecutarSQL(sql)
        End If
        ' After a successful insert the year exists, so the next save on this object updates.
        If GrabarPeriodo Then _isondatabase = True
        Return GrabarPeriodo
    End Function

    ''' <summary>
    ''' Accepts surrounding whitespace, a leading sign and a dot as the decimal point under the
    ''' invariant culture. So " 7 " yields 7, while "7,0" or an empty string throws FormatException.
    ''' </summary>
    Private Shared Function Numero(ByVal valor As String) As String
        Return Decimal.Parse(valor, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function


#End Region


End Class
