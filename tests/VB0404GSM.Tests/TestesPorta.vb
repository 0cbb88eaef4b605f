''' <summary>
''' Tests for per-port calls, using ports 1 to 4 as both callers and callees. Dialing a port's own
''' number makes that port ring with the caller's port number as its ID. Each test runs Prepara and
''' then chains Disca and Clica. The port typed last stays in txtPorta for clicks that give none.
''' </summary>
Public Class TestesPorta
    Inherits ComForm1

    <Fact>
    Public Sub Discar_ForaDaPlacaAtendePortaTocandoDaOcupado()
        Prepara()
        Disca("1", "5551234")
        Assert.Matches("Discando para: 5551234\r?\n.*\(OnAfterDial\).*\r?\n.*\(OnCalling\).*\r?\n.*\(OnAnswerDetected\)", Log(1))
        ' Port 2 makes port 3 ring. Port 4 then dials the same port while it is ringing and gets
        ' busy.
        Disca("2", "3")
        Disca("4", "3")
        Assert.Contains("(OnBusyDetected) - Ocupado", Log(4))
    End Sub

    <Fact>
    Public Sub Atender_ChamadaDeOutraPorta()
        Prepara()
        Disca("1", "2")
        ' The caller ID is the calling port's number. Port 1 only sees an answer after port 2
        ' clicks Atender.
        Assert.Matches("\(OnRingDetected\)\.\.\.\r?\n.*\(OnCallerID\) ID: 1", Log(2))
        Assert.Contains("(OnCalling) - Chamando...", Log(1))
        Assert.DoesNotContain("OnAnswerDetected", Log(1))
        Clica(f.btnAtender, "2")
        Assert.Contains("(OnAnswerDetected) - Atendeu", Log(1))
    End Sub

    <Fact>
    Public Sub Desligar_OutraPortaRecebeOcupadoELiberaAPorta()
        Prepara()
        Disca("1", "2")
        Clica(f.btnAtender, "2")
        Clica(f.btnDesligar, "2")
        Assert.Contains("(OnBusyDetected) - Ocupado", Log(1))
        ' Port 3 reaching port 1 proves that the hang-up freed port 1.
        Disca("3", "1")
        Assert.Contains("(OnRingDetected)", Log(1))
    End Sub

    <Fact>
    Public Sub RestartarPorta_FicaProntaDeNovo()
        Prepara()
        f.memLog.Clear()
        Clica(f.btnRestartar, "3")
        Assert.Contains("(OnGSMReady) - Porta OK", Log(3))
    End Sub

    <Fact>
    Public Sub Configurar_SimEscondeONumeroIgnoraMostra()
        Prepara()
        f.optSim.Checked = True
        Clica(f.btnConfigurar, "1")
        Disca("1", "2")
        ' (?m) with \r?$ matches an ID line that is empty up to the end of the line.
        Assert.Matches("(?m)\(OnCallerID\) ID: \r?$", Log(2))
        Clica(f.btnDesligar, "1")
        f.memLog.Clear()
        f.optIgnora.Checked = True
        Clica(f.btnConfigurar, "1")
        Disca("1", "2")
        Assert.Contains("(OnCallerID) ID: 1", Log(2))
    End Sub

    <Fact>
    Public Sub SignalQuality_MostraDbm()
        Prepara()
        Clica(f.btnSignal, "1")
        Assert.Equal("-73", f.txtSignal.Text)
    End Sub

    <Fact>
    Public Sub ControleDeChamada_EsperaEDesligaTodasOuErroSemLigacao()
        Prepara()
        Disca("1", "5551234")
        f.memLog.Clear()
        ' These clicks pass no port, so they reuse port 1 left in txtPorta by Disca.
        Clica(f.btnColocaEmEspera)
        Clica(f.btnConferencia)
        Clica(f.btnDesligaTodas)
        Clica(f.btnDesligaTodas)
        ' The expected order is: hold succeeds, conference finds no call, hang-up-all succeeds,
        ' and the second hang-up finds no call.
        Assert.Matches("GSMCallControl - Sucesso\r?\n.*GSMCallControl - Nenhuma ligacao.*\r?\n.*GSMCallControl - Sucesso\r?\n.*GSMCallControl - Nenhuma ligacao", Log(1))
    End Sub

    <Fact>
    Public Sub ChamadaEmEspera_TerceiraPortaAguardaEEAtendida()
        Prepara()
        Disca("1", "2")
        Clica(f.btnAtender, "2")
        Disca("3", "2")
        ' A call arriving on a port already in a call is reported as OnGSMOtherCall with the new
        ' caller's port.
        Assert.Contains("(OnGSMOtherCall) - CallerID ->>3", Log(2))
        Clica(f.btnColocaEmEspera, "2")
        Assert.Contains("(OnAnswerDetected) - Atendeu", Log(3))
        Clica(f.btnConferencia, "2")
        Assert.Matches("GSMCallControl - Sucesso\r?\n.*GSMCallControl - Sucesso", Log(2))
    End Sub

    <Fact>
    Public Sub Gravacao_GravaOArquivoDoCampo()
        Prepara()
        ' Deleting the file first ensures the RIFF header comes from this recording.
        IO.File.Delete(f.txtArquivo.Text)
        Clica(f.btnIniciaGravacao, "1")
        Clica(f.btnParaGravacao)
        Assert.Matches("\(OnRecording\) - Gravando\.\.\.\r?\n.*\(OnRecordStop\) .*StopRecordFile", Log(1))
        Assert.Equal("RIFF", IO.File.ReadAllText(f.txtArquivo.Text).Substring(0, 4))
    End Sub

    <Fact>
    Public Sub ReproduzArquivo_FalaOuArquivoFaltando()
        Prepara()
        ' A random name in the temp folder gives a path that does not exist. The same path is then
        ' recorded and played back.
        f.txtArquivo.Text = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        Clica(f.btnReproduzArquivo, "1")
        Assert.Contains("Arquivo nao encontrado", Log(1))
        Clica(f.btnIniciaGravacao)
        Clica(f.btnParaGravacao)
        Clica(f.btnReproduzArquivo)
        Assert.Contains("(OnPlayStop) - A mensagem foi falada por completo", Log(1))
        IO.File.Delete(f.txtArquivo.Text)
    End Sub
End Class
