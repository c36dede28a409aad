' Holds one chart-of-accounts row in memory and reads, saves and deletes it in two SQL Server
' tables: conPlanCuentas and conPlanIFRS. In both tables a row is identified by cuenta and
' periodo. Each statement is built as text from the fields, with single quotes in strings doubled
' and the nullable levels passed through Nulo. Every statement runs through the BD object made in
' the constructor. The _isondatabase flag ties the calls together: the lookup methods set or clear
' it, Grabar and Grabar_IFRS choose UPDATE or INSERT from it and set it on success, and Borrar
' clears it. The Eliminar methods delete whole groups of rows by Naturaleza, Clase and Subclase,
' and Uso counts references to the account.
Imports System.Data.SqlClient
Public Class ClsPlandeCuentas
    ''' <summary>
    ''' Built once per instance from the connection string in New. Every lookup, save and delete in
    ''' the class runs through it, and the reading methods call CerrarBD once their reader is
    ''' closed.
    ''' </summary>
    Private _bd As BD
    ''' <summary>
    ''' True when the last lookup found the row or a save succeeded. Grabar and Grabar_IFRS send an
    ''' UPDATE when it is True and an INSERT when it is False, so call Leer or Leer_IFRS before
    ''' saving a row that already exists.
    ''' </summary>
    Private _isondatabase As Boolean
    ''' <summary>
    ''' _periodo and _cuenta together are the row key in every WHERE here. If they change between
    ''' Leer and a save, the flag still says UPDATE, but the WHERE then targets the new key.
    ''' </summary>
    Dim _periodo As Integer
    Dim _cuenta, _descripcion As String
    ''' <summary>
    ''' The marca and tipo fields go into the statements as bare numbers through ToString, so one
    ''' that was never set is stored as 0.
    ''' </summary>
    Dim _marcaCtacte As Integer
    Dim _marcaDocumento As Integer
    Dim _marcaItem As Integer
    Dim _marcaMoneda As Integer
    Dim _marcaNegocio As Integer
    Dim _marcaAnalisis As Integer
    Dim _tipoAnalisis As Integer
    ''' <summary>
    ''' These strings are written between single quotes with any quote doubled, so a value such as
    ''' d'Or reaches the statement as 'd''Or'.
    ''' </summary>
    Dim _ifrs, _clasForm1847, _codForm22 As String
    ''' <summary>
    ''' These fields start at 0, so a property never set is saved as 0, and one set to Nothing is
    ''' saved as NULL.
    ''' </summary>
    Dim _naturaleza As Integer? = 0, _clase As Integer? = 0, _subclase As Integer? = 0, _imputacion As Integer? = 0
    ''' <summary>
    ''' Only Grabar_IFRS reads _loging and _logmod, while Grabar writes login_id instead. The date
    ''' columns always get getdate() from the server, so _fecing and _fecmod are never sent.
    ''' </summary>
    Dim _loging As String
    Dim _fecing As Date
    Dim _logmod As String
    Dim _fecmod As Date

    Public Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub

    Public Overridable Property Periodo() As Integer
        Get
            Return _periodo
        End Get
        Set(ByVal value As Integer)
            _periodo = value
        End Set
    End Property

    Public Overridable Property Cuenta() As String
        Get
            Return _cuenta
        End Get
        Set(ByVal value As String)
            _cuenta = value
        End Set
    End Property

    Public Overridable Property Descripcion() As String
        Get
            Return _descripcion
        End Get
        Set(ByVal value As String)
            _descripcion = value
        End Set
    End Property

    Public Overridable Property MarcaCtacte() As Integer
        Get
            Return _marcaCtacte
        End Get
        Set(ByVal value As Integer)
            _marcaCtacte = value
        End Set
    End Property

    Public Overridable Property MarcaDocumento() As Integer
        Get
            Return _marcaDocumento
        End Get
        Set(ByVal value As Integer)
            _marcaDocumento = value
        End Set
    End Property

    Public Overridable Property MarcaItem() As Integer
        Get
            Return _marcaItem
        End Get
        Set(ByVal value As Integer)
            _marcaItem = value
        End Set
    End Property

    Public Overridable Property MarcaMoneda() As Integer
        Get
            Return _marcaMoneda
        End Get
        Set(ByVal value As Integer)
            _marcaMoneda = value
        End Set
    End Property

    Public Overridable Property MarcaNegocio() As Integer
        Get
            Return _marcaNegocio
        End Get
        Set(ByVal value As Integer)
            _marcaNegocio = value
        End Set
    End Property

    Public Overridable Property marcaAnalisis() As Integer
        Get
            Return _marcaAnalisis
        End Get
        Set(ByVal value As Integer)
            _marcaAnalisis = value
        End Set
    End Property

    Public Overridable Property TipoAnalisis() As Integer
        Get
            Return _tipoAnalisis
        End Get
        Set(ByVal value As Integer)
            _tipoAnalisis = value
        End Set
    End Property

    Public Overridable Property Ifrs() As String
        Get
            Return _ifrs
        End Get
        Set(ByVal value As String)
            _ifrs = value
        End Set
    End Property

    Public Overridable Property ClasForm1847() As String
        Get
            Return _clasForm1847
        End Get
        Set(ByVal value As String)
            _clasForm1847 = value
        End Set
    End Property

    Public Overridable Property CodForm22() As String
        Get
            Return _codForm22
        End Get
        Set(value As String)
            _codForm22 = value
        End Set
    End Property

    Public Overridable Property Naturaleza() As Integer?
        Get
            Return _naturaleza
        End Get
        Set(ByVal value As Integer?)
            _naturaleza = value
        End Set
    End Property

    Public Overridable Property Clase() As Integer?
        Get
            Return _clase
        End Get
        Set(ByVal value As Integer?)
            _clase = value
        End Set
    End Property

    Public Overridable Property Subclase() As Integer?
        Get
            Return _subclase
        End Get
        Set(ByVal value As Integer?)
            _subclase = value
        End Set
    End Property

    Public Overridable Property Imputacion() As Integer?
        Get
            Return _imputacion
        End Get
        Set(ByVal value As Integer?)
            _imputacion = value
        End Set
    End Property

    Public Overridable Property Loging() As String
        Get
            Return _loging
        End Get
        Set(ByVal value As String)
            _loging = value
        End Set
    End Property

    Public Overridable Property Fecing() As Date
        Get
            Return _fecing
        End Get
        Set(ByVal value As Date)
            _fecing = value
        End Set
    End Property

    Public Overridable Property Logmod() As String
        Get
            Return _logmod
        End Get
        Set(ByVal value As String)
            _logmod = value
        End Set
    End Property

    Public Overridable Property Fecmod() As Date
        Get
            Return _fecmod
        End Get
        Set(ByVal value As Date)
            _fecmod = value
        End Set
    End Property

    ''' <summary>
    ''' Checks only whether a conPlanCuentas row exists for the current Cuenta and Periodo, and sets
    ''' the flag to match. No column is copied into the properties, so a following Grabar overwrites
    ''' the stored row with whatever the properties hold.
    ''' </summary>
    Public Function Leer() As Boolean
        ' Clearing the flag first means an empty result, or no reader at all, makes the next
        ' Grabar send an INSERT.
        _isondatabase = False
        Leer = False
        Dim strSQL As String
        strSQL = " SELECT * FROM conPlanCuentas "
        ' Example: Cuenta 1101 and Periodo 2024 give WHERE cuenta = '1101' AND periodo = 2024.
        strSQL = strSQL & " WHERE cuenta  = '" & Replace(_cuenta, "'", "''") & "'"
        strSQL = strSQL & " AND   periodo = " & _periodo.ToString
        Dim dr As SqlDataReader = _bd.obtenerDatos(strSQL)
        ' When no reader comes back, the function returns False without calling CerrarBD.
        If IsNothing(dr) Then Exit Function
        If dr.Read Then
            Leer = True
            _isondatabase = True
        End If
        dr.Close()
        Me._bd.CerrarBD()
    End Function

    ''' <summary>
    ''' Does the same existence check as Leer, but against conPlanIFRS, and the flag it sets steers
    ''' Grabar_IFRS. Unlike Leer, it does not clear the flag before querying. So when no reader
    ''' comes back, the result is False and the flag keeps its earlier value.
    ''' </summary>
    Public Function Leer_IFRS() As Boolean
        Dim strSQL As String
        strSQL = " SELECT * FROM conPlanIFRS WHERE "
        strSQL = strSQL & "     cuenta = '" & Replace(_cuenta, "'", "''") & "'"
        strSQL = strSQL & " AND periodo = " & _periodo.ToString
        Dim dr As SqlDataReader = _bd.obtenerDatos(strSQL)
        If IsNothing(dr) Then Exit Function
        If dr.Read Then
            Leer_IFRS = True
            _isondatabase = True
        Else
            _isondatabase = False
            Leer_IFRS = False
        End If
        dr.Close()
        Me._bd.CerrarBD()
    End Function

    ''' <summary>
    ''' Builds a single UPDATE or INSERT for conPlanIFRS from the current fields, using the same
    ''' column order as Grabar except for marcaAnalisis.
    ''' </summary>
    Public Function Grabar_IFRS() As Boolean
        Dim strSQL As String

        If Me._isondatabase = True Then
            ' The SET list rewrites periodo and cuenta with the same values the WHERE matches, so
            ' a row's key never changes through this method. Every other listed column is replaced
            ' by the current field value.
            strSQL = " UPDATE conPlanIFRS "
            strSQL = strSQL & "   SET [periodo] = " & _periodo.ToString
            strSQL = strSQL & "  ,[cuenta] = '" & Replace(_cuenta, "'", "''") & "'"
            strSQL = strSQL & "  ,[descripcion] ='" & Replace(_descripcion, "'", "''") & "'"
            strSQL = strSQL & "  ,[marcaCtacte] = " & _marcaCtacte.ToString
            strSQL = strSQL & "  ,[marcaDocumento] = " & _marcaDocumento.ToString
            strSQL = strSQL & "  ,[marcaItem] = " & _marcaItem.ToString
            strSQL = strSQL & "  ,[marcaMoneda] =" & _marcaMoneda.ToString
            strSQL = strSQL & "  ,[marcaNegocio] = " & _marcaNegocio.ToString
            strSQL = strSQL & "  ,[tipoAnalisis] = " & _tipoAnalisis.ToString
            strSQL = strSQL & "  ,[Ifrs] = '" & Replace(_ifrs, "'", "''") & "'"
            strSQL = strSQL & "  ,[ClasForm1847] = '" & Replace(_clasForm1847, "'", "''") & "'"
            strSQL = strSQL & "  ,[CodForm22] = '" & Replace(Me.CodForm22, "'", "''") & "'"
            strSQL = strSQL & "  ,[Naturaleza] = " & Nulo(_naturaleza)
            strSQL = strSQL & "  ,[Clase] = " & Nulo(_clase)
            strSQL = strSQL & "  ,[Subclase] = " & Nulo(_subclase)
            strSQL = strSQL & "  ,[Imputacion] = " & Nulo(_imputacion)
            ' An update leaves loging and fecing as stored and writes Logmod, as the insert does.
            ' Only fecmod takes the server time.
            strSQL = strSQL & "  ,[logmod] = '" & Replace(_logmod, "'", "''") & "'"
            strSQL = strSQL & "  ,[fecmod] =getdate()"
            strSQL = strSQL & "    WHERE cuenta = '" & Replace(_cuenta, "'", "''") & "'"
            strSQL = strSQL & "    AND periodo= " & CStr(_periodo)
        Else
            ' The insert stamps both fecing and fecmod with the server time and takes loging from
            ' the Loging property.
            strSQL = " INSERT INTO [conPlanIFRS]"
            strSQL = strSQL & " ([periodo]"
            strSQL = strSQL & " ,[cuenta]"
            strSQL = strSQL & " ,[descripcion]"
            strSQL = strSQL & " ,[marcaCtacte]"
            strSQL = strSQL & " ,[marcaDocumento]"
            strSQL = strSQL & " ,[marcaItem]"
            strSQL = strSQL & " ,[marcaMoneda]"
            strSQL = strSQL & " ,[marcaNegocio]"
            strSQL = strSQL & " ,[tipoAnalisis]"
            strSQL = strSQL & " ,[Ifrs]"
            strSQL = strSQL & " ,[ClasForm1847]"
            strSQL = strSQL & " ,[CodForm22]"
            strSQL = strSQL & " ,[Naturaleza]"
            strSQL = strSQL & " ,[Clase]"
            strSQL = strSQL & " ,[Subclase]"
            strSQL = strSQL & " ,[Imputacion]"
            strSQL = strSQL & " ,[loging]"
            strSQL = strSQL & " ,[fecing]"
            strSQL = strSQL & " ,[logmod]"
            strSQL = strSQL & " ,[fecmod])"
            strSQL = strSQL & " VALUES("
            strSQL = strSQL & _periodo.ToString
            strSQL = strSQL & ", '" & Replace(_cuenta, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(_descripcion, "'", "''") & "'"
            strSQL = strSQL & " ," & _marcaCtacte.ToString
            strSQL = strSQL & " ," & _marcaDocumento.ToString
            strSQL = strSQL & " ," & _marcaItem.ToString
            strSQL = strSQL & " ," & _marcaMoneda.ToString
            strSQL = strSQL & " ," & _marcaNegocio.ToString
            strSQL = strSQL & " ," & _tipoAnalisis.ToString
            strSQL = strSQL & " ,'" & Replace(_ifrs, "'", "''") & "'"
            strSQL = strSQL & " ,'" & Replace(_clasForm1847, "'", "''") & "'"
            strSQL = strSQL & " ,'" & Replace(_codForm22, "'", "''") & "'"
            strSQL = strSQL & " ," & Nulo(_naturaleza)
            strSQL = strSQL & " ," & Nulo(_clase)
            strSQL = strSQL & " ," & Nulo(_subclase)
            strSQL = strSQL & " ," & Nulo(_imputacion)
            strSQL = strSQL & " ,'" & Replace(_loging, "'", "''") & "'"
            strSQL = strSQL & " ,getdate()"
            strSQL = strSQL & " ,'" & Replace(_logmod, "'", "''") & "'"
            strSQL = strSQL & " ,getdate()"
            strSQL = strSQL & ")"
        End If
        ' The flag turns True after a successful statement, so a second save of the same object
        ' updates. The method returns False when the statement fails.
        Grabar_IFRS = Me._bd.EjecutarSQL(strSQL)
        If Grabar_IFRS Then _isondatabase = True
        Return Grabar_IFRS
    End Function

    ''' <summary>
    ''' Saves to conPlanCuentas, choosing UPDATE or INSERT from the flag set by the last lookup or
    ''' successful save. Returns False when the statement fails.
    ''' </summary>
    Public Function Grabar() As Boolean

        If Me._isondatabase = True Then
            Dim strSQL As String

            strSQL = " UPDATE conPlanCuentas "
            strSQL = strSQL & "   SET [periodo] = " & _periodo.ToString
            strSQL = strSQL & "  ,[cuenta] = '" & Replace(_cuenta, "'", "''") & "'"
            strSQL = strSQL & "  ,[descripcion] ='" & Replace(_descripcion, "'", "''") & "'"
            strSQL = strSQL & "  ,[marcaCtacte] = " & _marcaCtacte.ToString
            strSQL = strSQL & "  ,[marcaDocumento] = " & _marcaDocumento.ToString
            strSQL = strSQL & "  ,[marcaItem] = " & _marcaItem.ToString
            strSQL = strSQL & "  ,[marcaMoneda] =" & _marcaMoneda.ToString
            strSQL = strSQL & "  ,[marcaNegocio] = " & _marcaNegocio.ToString
            ' conPlanCuentas takes marcaAnalisis in both the update and the insert, while
            ' Grabar_IFRS never sends it.
            strSQL = strSQL & "  ,[marcaAnalisis] = " & _marcaAnalisis.ToString
            strSQL = strSQL & "  ,[tipoAnalisis] = " & _tipoAnalisis.ToString
            strSQL = strSQL & "  ,[Ifrs] = '" & Replace(_ifrs, "'", "''") & "'"
            strSQL = strSQL & "  ,[ClasForm1847] = '" & Replace(_clasForm1847, "'", "''") & "'"
            strSQL = strSQL & "  ,[CodForm22] = '" & Replace(Me.CodForm22, "'", "''") & "'"
            strSQL = strSQL & "  ,[Naturaleza] = " & Nulo(_naturaleza)
            strSQL = strSQL & "  ,[Clase] = " & Nulo(_clase)
            strSQL = strSQL & "  ,[Subclase] = " & Nulo(_subclase)
            strSQL = strSQL & "  ,[Imputacion] = " & Nulo(_imputacion)
            ' loging stays as stored; logmod takes login_id, as the insert does.
            strSQL = strSQL & "  ,[logmod] = '" & Replace(login_id, "'", "''") & "'"
            strSQL = strSQL & "  ,[fecmod] =getdate()"
            strSQL = strSQL & "    WHERE cuenta = '" & Replace(_cuenta, "'", "''") & "'"
            strSQL = strSQL & "    AND periodo= " & CStr(_periodo)
            Grabar = Me._bd.EjecutarSQL(strSQL)
        Else
            Dim strSQL As String
            ' The insert writes login_id into both loging and logmod and server time into both
            ' date columns, so a new row starts with its creator recorded as the last modifier.
            strSQL = " INSERT INTO [conPlanCuentas]"
            strSQL = strSQL & " ([periodo]"
            strSQL = strSQL & " ,[cuenta]"
            strSQL = strSQL & " ,[descripcion]"
            strSQL = strSQL & " ,[marcaCtacte]"
            strSQL = strSQL & " ,[marcaDocumento]"
            strSQL = strSQL & " ,[marcaItem]"
            strSQL = strSQL & " ,[marcaMoneda]"
            strSQL = strSQL & " ,[marcaNegocio]"
            strSQL = strSQL & " ,[marcaAnalisis]"
            strSQL = strSQL & " ,[tipoAnalisis]"
            strSQL = strSQL & " ,[Ifrs]"
            strSQL = strSQL & " ,[ClasForm1847]"
            strSQL = strSQL & " ,[CodForm22]"
            strSQL = strSQL & " ,[Naturaleza]"
            strSQL = strSQL & " ,[Clase]"
            strSQL = strSQL & " ,[Subclase]"
            strSQL = strSQL & " ,[Imputacion]"
            strSQL = strSQL & " ,[loging]"
            strSQL = strSQL & " ,[fecing]"
            strSQL = strSQL & " ,[logmod]"
            strSQL = strSQL & " ,[fecmod])"
            strSQL = strSQL & " VALUES("
            strSQL = strSQL & _periodo.ToString
            strSQL = strSQL & ", '" & Replace(_cuenta, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(_descripcion, "'", "''") & "'"
            strSQL = strSQL & " ," & _marcaCtacte.ToString
            strSQL = strSQL & " ," & _marcaDocumento.ToString
            strSQL = strSQL & " ," & _marcaItem.ToString
            strSQL = strSQL & " ," & _marcaMoneda.ToString
            strSQL = strSQL & " ," & _marcaNegocio.ToString
            strSQL = strSQL & " ," & _marcaAnalisis.ToString
            strSQL = strSQL & " ," & _tipoAnalisis.ToString
            strSQL = strSQL & " ,'" & Replace(_ifrs, "'", "''") & "'"
            strSQL = strSQL & " ,'" & Replace(_clasForm1847, "'", "''") & "'"
            strSQL = strSQL & " ,'" & Replace(_codForm22, "'", "''") & "'"
            strSQL = strSQL & " ," & Nulo(_naturaleza)
            strSQL = strSQL & " ," & Nulo(_clase)
            strSQL = strSQL & " ," & Nulo(_subclase)
            strSQL = strSQL & " ," & Nulo(_imputacion)
            strSQL = strSQL & " ,'" & Replace(login_id, "'", "''") & "'"
            strSQL = strSQL & " ,getdate()"
            strSQL = strSQL & " ,'" & Replace(login_id, "'", "''") & "'"
            strSQL = strSQL & " ,getdate()"
            strSQL = strSQL & ")"
            Grabar = Me._bd.EjecutarSQL(strSQL)
        End If
        ' Only success sets the flag. A failed insert leaves it False, so retrying sends another
        ' INSERT.
        If Grabar Then Me._isondatabase = True
        Return Grabar

    End Function

    ''' <summary>
    ''' tipo 1 deletes from the local chart and any other value deletes from the IFRS chart, for
    ''' this cuenta and periodo only. Returns what EjecutarSQL returns. A delete that ran clears the
    ''' flag, so a later save inserts.
    ''' </summary>
    Public Function Borrar(ByVal tipo As Integer) As Boolean
        Borrar = False
        Dim strSQL As String
        If tipo = 1 Then
            strSQL = " DELETE conPlanCuentas "
            strSQL = strSQL & " WHERE  cuenta = '" & Replace(_cuenta, "'", "''") & "'"
            strSQL = strSQL & " AND  periodo = " & _periodo.ToString
        Else
            strSQL = " DELETE conPlanIFRS "
            strSQL = strSQL & " WHERE  cuenta = '" & Replace(_cuenta, "'", "''") & "'"
            strSQL = strSQL & " AND  periodo = " & _periodo.ToString
        End If

        Borrar = _bd.EjecutarSQL(strSQL)
        If Borrar Then _isondatabase = False
    End Function
    ''' <summary>
    ''' Has no periodo filter, so the account is removed from every period of conPlanIFRS. Returns
    ''' what EjecutarSQL returns.
    ''' </summary>
    Public Function Borrar_IFRS() As Boolean
        Borrar_IFRS = False
        Dim strSQL As String
        strSQL = " DELETE conPlanIFRS "
        strSQL = strSQL & " WHERE  cuenta = '" & Replace(_cuenta, "'", "''") & "'"

        ' The flag is not touched here, unlike in Borrar, so a save right after this still sends
        ' an UPDATE unless Leer_IFRS runs first.
        Borrar_IFRS = Me._bd.EjecutarSQL(strSQL)
    End Function

    ''' <summary>
    ''' Deletes every row of the chosen table whose Naturaleza matches, across all accounts and
    ''' periods. tipo 1 picks conPlanCuentas and any other value picks conPlanIFRS. The flag is not
    ''' changed.
    ''' </summary>
    Public Function Eliminar_Naturaleza(ByVal tipo As Integer) As Boolean
        Eliminar_Naturaleza = False
        Dim strSQL As String
        strSQL = IIf(tipo = 1, " DELETE conPlanCuentas ", "DELETE conPlanIFRS ")
        strSQL = strSQL & " WHERE  Naturaleza = " & _naturaleza.ToString
        Eliminar_Naturaleza = _bd.EjecutarSQL(strSQL)
    End Function

    ''' <summary>
    ''' Narrows the delete to one Naturaleza and Clase pair in every period. Example: Naturaleza 1
    ''' and Clase 2 give WHERE Naturaleza = 1 AND Clase = 2.
    ''' </summary>
    Public Function Eliminar_Clase(ByVal tipo As Integer) As Boolean
        Eliminar_Clase = False
        Dim strSQL As String
        strSQL = IIf(tipo = 1, " DELETE conPlanCuentas ", "DELETE conPlanIFRS ")
        strSQL = strSQL & " WHERE Naturaleza = " & _naturaleza.ToString
        strSQL = strSQL & " AND Clase = " & _clase.ToString
        Eliminar_Clase = _bd.EjecutarSQL(strSQL)
    End Function

    ''' <summary>
    ''' Narrows once more, to one Subclase within that Naturaleza and Clase. Cuenta and Periodo play
    ''' no part in which rows go.
    ''' </summary>
    Public Function Eliminar_Subclase(ByVal tipo As Integer) As Boolean
        Eliminar_Subclase = False
        Dim strSQL As String
        strSQL = IIf(tipo = 1, " DELETE conPlanCuentas ", "DELETE conPlanIFRS ")
        strSQL = strSQL & " WHERE Naturaleza = " & _naturaleza.ToString
        strSQL = strSQL & " AND Clase = " & _clase.ToString
        strSQL = strSQL & " AND SubClase = " & _subclase.ToString
        Eliminar_Subclase = _bd.EjecutarSQL(strSQL)

    End Function
    ''' <summary>
    ''' Tells whether the current Cuenta is referenced. tipo 1 counts conComprobantes rows for the
    ''' account in the year given by Periodo. Any other tipo counts conPlanCuentas rows of that
    ''' Periodo whose IFRS column holds this Cuenta.
    ''' </summary>
    Public Function Uso(ByVal tipo As Integer) As Boolean
        Uso = False
        Dim strSQL As String
        If tipo = 1 Then
            strSQL = " SELECT COUNT(numero) as Total FROM conComprobantes WHERE cuenta = '" & Replace(_cuenta, "'", "''") & "'"
            ' The 0 and the period are joined as text, so Periodo 2024 gives year(fecha) =02024,
            ' which SQL Server reads as the number 2024.
            strSQL = strSQL & " AND year(fecha) =0" & _periodo
        Else
            strSQL = " SELECT COUNT(*) as Total FROM conPlanCuentas WHERE IFRS = '" & Replace(_cuenta, "'", "''") & "'"
            strSQL = strSQL & " AND PERIODO =0" & _periodo
        End If

        Dim dr As SqlDataReader = _bd.obtenerDatos(strSQL)
        If IsNothing(dr) Then Exit Function
        ' A COUNT query returns one row even when nothing matches, so the answer comes from Total.
        ' A total above 0 sets the flag True, so a following Grabar updates. A total of 0 leaves
        ' the flag as it was.
        If dr.HasRows Then
            dr.Read()
            If dr.Item("Total") > 0 Then
                Uso = True
                _isondatabase = True
            End If
        Else
            _isondatabase = False
            Uso = False
        End If
        dr.Close()
        _bd.CerrarBD()
    End Function
    ''' <summary>
    ''' The value as SQL: the number, or NULL when it has none.
    ''' </summary>
    Private Shared Function Nulo(ByVal valor As Integer?) As String
        Return If(valor.HasValue, valor.Value.ToString, "NULL")
    End Function

    ''' <summary>
    ''' Tells whether the chosen chart holds any row at all, with tipo 1 reading conPlanCuentas and
    ''' other values conPlanIFRS. The periodo argument only decides whether a filter is used; the
    ''' filter itself compares against the Periodo property.
    ''' </summary>
    Public Function Existen(ByVal periodo As Integer, ByVal tipo As Integer) As Boolean
        Existen = False
        Dim strSQL As String
        If periodo = 0 Then
            strSQL = " SELECT top 1 cuenta FROM conPlanCuentas"
        End If
        If tipo = 1 Then
            If periodo = 0 Then
                strSQL = " SELECT top 1 cuenta FROM conPlanCuentas"
            Else
                ' Example: Existen(1, 1) with Periodo set to 2024 asks for any conPlanCuentas row
                ' of 2024, while Existen(0, 1) ignores Periodo.
                strSQL = " SELECT top 1 cuenta FROM conPlanCuentas WHERE periodo = " & _periodo
            End If

        Else
            If periodo = 0 Then
                strSQL = " SELECT top 1 cuenta FROM conPlanifrs"
            Else
                strSQL = " SELECT top 1 cuenta FROM conPlanifrs WHERE periodo = " & _periodo
            End If
        End If

        Dim dr As SqlDataReader = _bd.obtenerDatos(strSQL)
        If IsNothing(dr) Then Exit Function
        ' An empty result clears the flag; a hit leaves it unchanged.
        If dr.HasRows Then
            Existen = True
        Else
            _isondatabase = False
            Existen = False
        End If
        dr.Close()
        _bd.CerrarBD()
    End Function

End Class
