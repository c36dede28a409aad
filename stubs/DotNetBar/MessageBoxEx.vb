' Stand-in for MessageBoxEx of the DevComponents DotNetBar control library, which no registry
' serves: it shows the plain Windows Forms message box.
Public Class MessageBoxEx
    Public Shared Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon) As DialogResult
        Return MessageBox.Show(text, caption, buttons, icon)
    End Function
End Class
