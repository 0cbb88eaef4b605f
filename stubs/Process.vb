' Stand-in de Process.Start para o Leia Me: o Mono nao abre documentos pelo Process.Start, entao fora do Windows o arquivo vai ao xdg-open.
' Compilado no programa (src/VB0404GSM.vbproj), fica no namespace raiz e o Process do Form1 chega aqui antes do System.Diagnostics.
Public Class Process
    Public Shared Function Start(ByVal fileName As String) As System.Diagnostics.Process
        If System.Environment.OSVersion.Platform = System.PlatformID.Win32NT Then Return System.Diagnostics.Process.Start(fileName)
        Return System.Diagnostics.Process.Start("xdg-open", """" & fileName & """")
    End Function
End Class
