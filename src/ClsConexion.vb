''' <summary>
''' Sets the shared StrCon from mi_Servidor, the catalog passed to BDD_, user and pass.
''' </summary>
Public Class ClsConexion
    Public SQL_SERVIDOR As String

    Public Sub BDD_(ByVal BDD As String)

        StrCon = "Data Source=" & mi_Servidor & ";Initial Catalog=" & BDD & ";Persist Security Info=True;User ID=" & user & ";Password=" & pass & ";Connect Timeout=40"

    End Sub

End Class
