<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Apoio dos testes: o Form1 padrao (My.Forms.Form1, em que o Module1 escreve), com a fila de mensagens bombeada
Public MustInherit Class ComForm1
    Implements IDisposable

    Protected ReadOnly f As VB0404GSM.Form1 = VB0404GSM.My.MyProject.Forms.Form1

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not f.IsDisposed Then f.Close()
        f.Dispose()
    End Sub

    ' Processa os eventos postados pela placa e os que eles causam
    Protected Sub Bombeia()
        For i As Integer = 1 To 20
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Next
    End Sub

    Protected Sub Clica(ByVal b As Button, Optional ByVal porta As String = Nothing)
        If porta IsNot Nothing Then f.txtPorta.Text = porta
        b.PerformClick()
        Bombeia()
    End Sub

    ' Mostra o Form1, Inicia VoicerLib e Cria Thread GSM; as portas em semSim ficam sem SIM card
    Protected Sub Prepara(Optional ByVal semSim As String = "")
        f.Show()
        Environment.SetEnvironmentVariable("VOICERLIB_NOSIM", semSim)
        Clica(f.btnIniciaVoicerlib)
        Environment.SetEnvironmentVariable("VOICERLIB_NOSIM", Nothing)
        Clica(f.btnCriaThread)
    End Sub

    Protected Sub Disca(ByVal porta As String, ByVal numero As String)
        f.txtNumero.Text = numero
        Clica(f.btnDiscar, porta)
    End Sub

    Protected Sub Envia(ByVal porta As String, ByVal numero As String, ByVal texto As String)
        f.txtNumero.Text = numero
        f.memMensagem.Text = texto
        Clica(f.btnEnviarSMS, porta)
    End Sub

    ' As linhas do log da porta; com 0, as linhas sem porta
    Protected Function Log(ByVal porta As Integer) As String
        Return String.Join(vbLf, f.memLog.Lines.Where(Function(l) l.Contains(If(porta > 0, "(Porta " & porta & ")", "(Porta ")) = (porta > 0)))
    End Function
End Class
