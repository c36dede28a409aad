Imports System.Windows.Forms
Imports System.IO
Imports System.Security.Cryptography
Imports DevComponents.DotNetBar

Module MdlGlobales
    Public number_ex As Integer
    Public mensaje_ex As String = ""
    Public mensajes_exp() As String
    Public bdempresa As String
    Public rutempresa As String
    Public nomempresa As String = ""
    Public digempresa As String = ""
    Public login_id As String
    Public mi_Servidor As String
    Public user As String
    Public pass As String
    Public puerto As String
    Public server_version As String

    Public informar_errores As Boolean = True         'Mensaje de error directo
    Public dirdellog As String = My.Application.Info.DirectoryPath & "\" & "log" & "\" & "migrador_log.txt"

    Public sErrorTime As String                  'Se usa para el nombre del fichero
    Public sLogFormat As String                  'Se usa para el encabezado
    Public logfile As String
    Public msg_error_bd As Boolean = True


    Public StrCon As String
    Public FechaSrv As String
    Public msjballoon1, msjballoon2 As String
    Public tit_ballon, msj_ballon1, msj_ballon2, tablatemp As String
    Public passencryp As String

    Sub Log(ByVal sPathName As String, ByVal sMsg As String, Optional ByVal sMsg2 As String = Nothing, _
            Optional ByVal MostrarMsgBox As Boolean = False, Optional ByVal TipoDeMsgBox As MessageBoxIcon = MessageBoxIcon.Information, Optional ByVal titulo As String = "Cuadro de Mensaje", _
            Optional ByVal info_error As Boolean = True)
        ' The entry is written before the modal box, so it is on disk even while the box is still
        ' open.
        ErrorLog(sPathName, sMsg, sMsg2)                         'Guarda el mensaje en el archivo de log
        If MostrarMsgBox Then                                    'Esto determina si se debe o no mostrar un mensaje al usuario
            MessageBoxEx.Show(sMsg, titulo, MessageBoxButtons.OK, TipoDeMsgBox)
        End If
        ' Reporting happens only when both the global switch and the per-call flag are True.
        If informar_errores And info_error Then
            Application.DoEvents()
            Enviar_inf_error()
        End If
    End Sub

    Sub ErrorLog(ByVal sPathName As String, ByVal sErrMsg1 As String, Optional ByVal sErrMsg2 As String = Nothing)
        Dim sFecha As String
        Try

            ' Only "/" is stripped, and the short date follows the current culture, so other
            ' separators stay in the file name.
            sErrorTime = DateTime.Now.ToShortDateString().Replace("/", "")
            ' The header timestamp shows "/" even where the culture writes dates with "-".
            sLogFormat = DateTime.Now.ToShortDateString().Replace("-", "/") & " " & DateTime.Now.ToLongTimeString() & " ==> "

            ' The date goes before the file name's extension, so a dot in a folder name stays. For
            ' example, "log\migrador_log.txt" with short date "05/03/2024" becomes
            ' "log\migrador_log_05032024.txt", giving one file per day.
            sFecha = Path.ChangeExtension(sPathName, Nothing) & "_" & sErrorTime & Path.GetExtension(sPathName)
            ' Creo el archivo si es que no existe
            If Not File.Exists(sFecha) Then
                ' Adquiero la información que pertenece a la cabecera
                ' de la aplicación y se la paso para que conste en el log
                sErrMsg2 = vbCrLf & "                        INFO: " + Application.ProductName + " Version: " & Application.ProductVersion
                ' Only the first entry of a new file gets this machine header, and it replaces any
                ' sErrMsg2 the caller passed.
                sErrMsg2 += vbCrLf & "                        OS:" & My.Computer.Info.OSFullName & IIf(IntPtr.Size = 8, " 64 Bits", " 32 Bits")
                sErrMsg2 = sErrMsg2 + vbCrLf & "                        RAM: " & My.Computer.Info.TotalPhysicalMemory
                sErrMsg2 = sErrMsg2 + vbCrLf & "                        PC Name: " + My.Computer.Name
                sErrMsg2 = sErrMsg2 + vbCrLf & "                        User Name: " + My.User.Name
                sErrMsg2 = sErrMsg2 + vbCrLf & "                        Framework: " + System.Runtime.InteropServices.RuntimeEnvironment.GetSystemVersion()
                sErrMsg2 = sErrMsg2 + vbCrLf & "                        Instalación: " + My.Application.Info.DirectoryPath
            End If
            ' Abrimos el archivo y escribimos
            Using sw As New StreamWriter(sFecha, True)
                sw.WriteLine(sLogFormat & sErrMsg1)

                ' Verifico que no venga vacío el parámetro sErrMsg2
                If sErrMsg2 <> Nothing Then
                    sw.WriteLine("                        " & sErrMsg2)
                End If

                sw.Flush()
                sw.Close()
            End Using
            ' Holds the full dated path of the last file written.
            logfile = sFecha

        Catch ex As Exception
            ' The retry passes no sErrMsg2, so the caller's second message is not logged, and
            ' errors while creating the directory are swallowed. Only a missing directory is
            ' retried: a file that can't be written in an existing one is given up.
            Try
                ' Hubieron inconvenientes, casi siempre por falta
                ' del directorio donde se pondrá el Log
                Dim fi As New System.IO.FileInfo(sPathName)
                If IO.Directory.Exists(fi.DirectoryName) Then Exit Sub
                ' Creamos el directorio, sólo la parte "Directory"
                IO.Directory.CreateDirectory(fi.DirectoryName)
                ' Hacemos una llamada recursiva
                ErrorLog(sPathName, sErrMsg1)
            Catch iex As Exception

            End Try
        End Try
    End Sub

    Private Sub Enviar_inf_error()
    End Sub
    Sub Error_Msgbox(ByVal mensaje As String, Optional ByVal titulo As String = "Error")
        MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)

    End Sub
    Sub Alerta_Msgbox(ByVal mensaje As String, Optional ByVal titulo As String = "Alerta")
        MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.OK, MessageBoxIcon.Warning)

    End Sub
    Sub Info_Msgbox(ByVal mensaje As String, Optional ByVal titulo As String = "Información")
        MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Returns the DialogResult as an Integer: 6 for Yes, 7 for No, 2 for Cancel.
    ''' </summary>
    Function Pregunta_Msgbox(ByVal mensaje As String, Optional ByVal titulo As String = "Confirmación") As Integer
        Dim resp As Integer = MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
        Return resp
    End Function

End Module
