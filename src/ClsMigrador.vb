Imports System.IO
Imports System.Text

Public Class ClsMigrador

    Private _bd As BD

    Public Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub

    ''' <summary>
    ''' Returns the number of lines in archivo, or -1 after a message box when the file does not
    ''' exist. The count starts at -1 because the loop runs once more after the last ReadLine
    ''' returns Nothing; a three-line file runs the loop four times and ends at 3.
    ''' </summary>
    Public Function CantidadLineas(ByRef archivo As String) As Integer
        Dim Linea As String

        CantidadLineas = -1
        If Not File.Exists(archivo) Then
            MsgBox("El Archivo " & archivo & " No Existe", vbCritical, "Atención")
        Else
            Dim objReader As StreamReader = Nothing
            Dim fs As Stream = File.OpenRead(archivo)
            Linea = 0

            objReader = New StreamReader(fs, System.Text.Encoding.Default)
            Do While Not Linea Is Nothing
                CantidadLineas = CantidadLineas + 1
                Linea = objReader.ReadLine()
            Loop

            objReader.Close()
        End If

    End Function

    Public Function Leer() As Boolean
        Leer = True
    End Function
End Class
