''' <summary>
''' Tests for SMS between the board's ports. A message sent from one port to another port's number
''' lands in that port's memory of ten slots. The tests send with Envia, then read, list or delete
''' through txtIndiceMgs and the SMS buttons, and check each port's log.
''' </summary>
Public Class TestesSMS
    Inherits ComForm1

    <Fact>
    Public Sub EnviarSMS_BotaoEsperaEOutraPortaRecebe()
        Prepara()
        f.txtNumero.Text = "2"
        f.memMensagem.Text = "linha um" & vbCrLf & "linha dois"
        f.txtPorta.Text = "1"
        ' The button is clicked without pumping, so the test can see it disabled until the send
        ' events are processed.
        f.btnEnviarSMS.PerformClick()
        Assert.False(f.btnEnviarSMS.Enabled)
        Bombeia()
        Assert.True(f.btnEnviarSMS.Enabled)
        Assert.Matches("\(OnGSMSMSSent\)\r?\n.*\(OnGSMSMSConfirmation\)2", Log(1))
        ' The line break is gone in the received text: "linha um" and "linha dois" run together.
        Assert.Contains("(OnGSMSMSReceived) - GSMSMS - 1,1,linha umlinha dois", Log(2))
    End Sub

    <Fact>
    Public Sub LerEApagarSMS_MostraEApagaIndiceVazioDaErro()
        Prepara()
        Envia("1", "2", "oi")
        f.memLog.Clear()
        f.txtIndiceMgs.Text = "1"
        Clica(f.btnLerSMS, "2")
        Assert.Contains("(OnGSMSMSReceived) - GSMSMS - 1,1,oi", Log(2))
        Clica(f.btnListaSMS)
        ' After the read, the list for port 2 ends with no indices. A second read of index 1 then
        ' gives OnGSMError.
        Assert.Matches("GSMGetIndexListSMS\r?$", Log(2))
        Clica(f.btnLerSMS)
        Assert.Matches("\(OnGSMError\) - State \d+", Log(2))
        Assert.Equal("-73", f.txtSignal.Text)
    End Sub

    <Fact>
    Public Sub ApagarSMS_TiraOIndiceDaLista()
        Prepara()
        Envia("1", "3", "a")
        Envia("2", "3", "b")
        f.txtIndiceMgs.Text = "1"
        Clica(f.btnApagarSMS, "3")
        Clica(f.btnListaSMS)
        ' Messages from ports 1 and 2 take indices 1 and 2. Deleting 1 leaves only "2".
        Assert.Matches("GSMGetIndexListSMS2\r?$", Log(3))
    End Sub

    <Fact>
    Public Sub ApagarTodosSMS_EsvaziaAMemoria()
        Prepara()
        Envia("1", "2", "a")
        Clica(f.btnApagarTodosSMS, "2")
        Clica(f.btnListaSMS)
        ' (?s) lets .* cross lines between the memory count and the empty list.
        Assert.Matches("(?s)\(OnGSMMemory\) - 0/10.*GSMGetIndexListSMS\r?$", Log(2))
    End Sub

    <Fact>
    Public Sub ListaIndicesDeSMS_MostraOsIndices()
        Prepara()
        Envia("1", "3", "a")
        Envia("2", "3", "b")
        Clica(f.btnListaSMS, "3")
        Assert.Contains("(OnGSMReturnOK) - GSMGetIndexListSMS1,2", Log(3))
        ' GSMListSMS nao escreve no buffer: a linha dele fica sem conteudo
        Assert.Matches("(?m)GSMListSMS - \r?$", Log(3))
    End Sub

    <Fact>
    Public Sub ListaQtdeSMS_TodasAsPortasESemSimDaTimeout()
        Prepara("4")
        Envia("1", "2", "a")
        ' The count covers every port. Port 4, left without a SIM, times out instead.
        Clica(f.btnListaQtdeSMS)
        Assert.Contains("(OnGSMMemory) - 0/10", Log(1))
        Assert.Contains("(OnGSMMemory) - 1/10", Log(2))
        Assert.Contains("(OnGSMMemory) - 0/10", Log(3))
        Assert.Matches("\(OnGSMTimeout\) - State \d+", Log(4))
    End Sub

    <Fact>
    Public Sub MemoriaCheia_MostraACaixaDeMensagem()
        Prepara()
        ' A caixa do MsgBox e fechada pelo timer, que anota os textos dela
        Dim caixa As String = ""
        ' Every 50 ms the timer closes each form other than Form1 and joins its private string
        ' fields, which include the MsgBox text.
        Dim t As New Timer With {.Interval = 50, .Enabled = True}
        AddHandler t.Tick, Sub()
                               For Each aberto As Form In Application.OpenForms.Cast(Of Form).Where(Function(a) a IsNot f).ToList()
                                   caixa &= String.Join("|", aberto.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Select(Function(c) TryCast(c.GetValue(aberto), String)))
                                   aberto.Close()
                               Next
                           End Sub
        ' Ten messages fill port 2's ten slots, which raises the full memory box.
        For i As Integer = 1 To 10
            Envia("1", "2", "m" & i)
        Next
        t.Stop()
        Assert.Contains("(OnGSMMemoryFull) - Porta 2 com memoria cheia", caixa)
    End Sub
End Class
