''' <summary>
''' Tests for the library-wide buttons: startup through My.Application, starting and stopping
''' VoicerLib, creating and destroying the GSM thread, the Leia Me, the log and its port filter, and
''' the input checks. Each test drives the shared Form1 through the ComForm1 helpers and reads the
''' result back from memLog, split by port with Log. Prepara must run before any port action.
''' Environment variables and the default form are shared, so the assembly turns off test
''' parallelization.
''' </summary>
Public Class TestesBiblioteca
    Inherits ComForm1

    <Fact>
    Public Sub Inicio_MyApplicationAbreForm1ComAsVersoes()
        Dim log As String = "", arquivo As String = ""
        ' The timer fires inside the loop that Run starts. It copies the log and the file box,
        ' then closes every open form so that Run returns. ToList copies OpenForms because closing
        ' a form changes that collection.
        Dim t As New Timer With {.Interval = 300, .Enabled = True}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               log = f.memLog.Text
                               arquivo = f.txtArquivo.Text
                               For Each aberto As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   aberto.Close()
                               Next
                           End Sub
        VB0404GSM.My.MyProject.Application.Run(New String() {})
        ' Both the DLL line and the OCX line are expected to show the version of the interop
        ' assembly.
        Dim versao As String = GetType(AxvoicerlibLib.Axvoicerlib).Assembly.GetName().Version.ToString()
        Assert.Contains("(OnFormLoad) - Versao Lib DLL:" & versao, log)
        Assert.Contains("(OnFormLoad) - Versao Lib OCX:" & versao, log)
        ' The expected path is the base directory followed directly by "teste.wav", with no
        ' separator added.
        Assert.Equal(AppDomain.CurrentDomain.BaseDirectory & "teste.wav", arquivo)
    End Sub

    <Fact>
    Public Sub IniciaVoicerLib_SegundaVezJaIniciada()
        f.Show()
        Clica(f.btnIniciaVoicerlib)
        Clica(f.btnIniciaVoicerlib)
        ' Log(0) is used because these lines carry no port. \r?\n requires the two messages on
        ' consecutive lines.
        Assert.Matches("VoicerLib ok - Sucesso\r?\n.*VoicerLib ok - VoicerLib ja iniciada", Log(0))
    End Sub

    <Fact>
    Public Sub FinalizaVoicerLib_PeloBotaoEAoFechar()
        Prepara()
        Clica(f.btnFinalizaVoicerlib)
        Clica(f.btnFinalizaVoicerlib)
        Assert.Matches("ShutdownVoicerLib - Sucesso\r?\n.*ShutdownVoicerLib - VoicerLib nao iniciada", Log(0))
        Clica(f.btnIniciaVoicerlib)
        ' The reference is taken before Close, so DriverEnabled can still be read afterwards. This
        ' shows that closing the form shuts the driver down.
        Dim vlib As AxvoicerlibLib.Axvoicerlib = f.vlib
        f.Close()
        Assert.False(vlib.DriverEnabled)
    End Sub

    <Fact>
    Public Sub CriaThread_PortaComSimFicaProntaESemSimNao()
        ' O laco configura as suas portas, nao a da caixa: vazia, ela nao impede nenhuma
        f.txtPorta.Text = ""
        ' Prepara("4") leaves only port 4 without a SIM. Ports 1 to 3 must log the SIM insertion
        ' and then be ready.
        Prepara("4")
        For porta As Integer = 1 To 3
            Assert.Matches("Inseriu SIM Card\r?\n.*\(OnGSMReady\) - Porta OK", Log(porta))
        Next
        Assert.Contains("(OnGSMSIM) - Retirou SIM Card", Log(4))
        Clica(f.btnRestartar, "4")
        ' Restarting is refused on port 4 because it never got OnGSMReady.
        Assert.Contains("(btnRestartar_Click)- Evento OnGSMReady nao ok para a porta especificada", Log(4))
    End Sub

    <Fact>
    Public Sub DestroiThread_CadaPortaESegundaVezDaErro()
        Prepara()
        Clica(f.btnDestroiThread)
        For porta As Integer = 1 To 4
            Assert.Contains("DestroyGSMThread - Sucesso", Log(porta))
        Next
        ' A second destroy fails. Only port 1 is checked for the call progress error.
        Clica(f.btnDestroiThread)
        Assert.Contains("DestroyCallProgress - Call progress nao criado", Log(1))
    End Sub

    <Fact>
    Public Sub LeiaMe_AbreOLeiaMeDoProgramaPeloXdgOpen()
        ' Um xdg-open falso, primeiro no PATH, anota o arquivo que recebe
        Dim pasta As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(pasta)
        Dim anotado As String = IO.Path.Combine(pasta, "aberto")
        ' printf '%s' writes the first argument with no trailing newline, so the file holds
        ' exactly the path the program passed.
        IO.File.WriteAllText(IO.Path.Combine(pasta, "xdg-open"), "#!/bin/sh" & vbLf & "printf '%s' ""$1"" > '" & anotado & "'" & vbLf)
        ' The script must be executable to be found through PATH. WaitForExit makes sure chmod is
        ' done before the click.
        Diagnostics.Process.Start("chmod", "+x " & IO.Path.Combine(pasta, "xdg-open")).WaitForExit()
        Dim path As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", pasta & IO.Path.PathSeparator & path)
        ' Sob o xunit a pasta base do dominio nao termina em "/", como termina quando o programa roda no Mono
        Dim dominio As AppDomainSetup = GetType(AppDomain).GetProperty("SetupInformationNoCopy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(AppDomain.CurrentDomain)
        Dim base As String = dominio.ApplicationBase
        ' TrimEnd followed by "/" leaves exactly one slash, for example "/a/bin" and "/a/bin/"
        ' both become "/a/bin/".
        dominio.ApplicationBase = base.TrimEnd("/"c) & "/"
        Try
            f.Show()
            Clica(f.btnLeiaMe)
            ' xdg-open runs as a separate process, so the loop pumps up to 250 times. It waits for
            ' a non-empty file because the shell creates the file before printf writes to it.
            For i As Integer = 1 To 250
                If IO.File.Exists(anotado) AndAlso IO.File.ReadAllText(anotado) <> "" Then Exit For
                Bombeia()
            Next
        Finally
            ' PATH and ApplicationBase are restored before the assertions, so a failure cannot
            ' affect later tests.
            Environment.SetEnvironmentVariable("PATH", path)
            dominio.ApplicationBase = base
        End Try
        Dim leiaMe As String = IO.File.ReadAllText(anotado)
        ' LeiaMe.txt is expected next to the program assembly, whose CodeBase URI is turned into a
        ' local path.
        Assert.Equal(IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(VB0404GSM.Form1).Assembly.CodeBase).LocalPath), "LeiaMe.txt"), leiaMe)
        Assert.Contains("Inicia VoicerLib", IO.File.ReadAllText(leiaMe))
        Assert.True(f.Visible)
        IO.Directory.Delete(pasta, True)
    End Sub

    <Fact>
    Public Sub LimpaLog_EsvaziaOLog()
        f.Show()
        Clica(f.btnLimpaLog)
        Assert.Equal("", f.memLog.Text)
    End Sub

    <Fact>
    Public Sub FiltrarPelaPorta_SoAPortaEAsLinhasSemPorta()
        Prepara()
        ' The filter is set before the clicks, so it applies to every line they write.
        f.txtPortaFiltro.Text = "2"
        f.memLog.Clear()
        For Each porta As String In {"1", "2"}
            Clica(f.btnRestartar, porta)
            Clica(f.btnDesligaTodas, porta)
            Envia(porta, "x", "oi")
        Next
        Clica(f.btnFinalizaVoicerlib)
        ' Everything from port 1 is hidden, while port 2 and lines with no port still appear.
        Assert.Equal("", Log(1))
        Assert.Matches("Porta OK\r?\n.*GSMCallControl - .*\r?\n.*GSMSendSMS - Numero invalido", Log(2))
        Assert.Contains("ShutdownVoicerLib - Sucesso", Log(0))
        f.txtPortaFiltro.Text = ""
        Clica(f.btnDesligaTodas, "1")
        ' With the filter cleared, port 1 shows up again. Hanging up after shutdown reports that
        ' the library is not started.
        Assert.Contains("GSMCallControl - VoicerLib nao iniciada", Log(1))
    End Sub

    <Fact>
    Public Sub Depuracao_DesligadaNaoMostraOnGSMMessage()
        Prepara()
        Clica(f.btnSignal, "1")
        Assert.DoesNotContain("OnGSMMessage", f.memLog.Text)
    End Sub

    <Fact>
    Public Sub EnganosQueOCodigoVerifica()
        f.Show()
        ' Creating the thread before starting VoicerLib must write no per-port line.
        Clica(f.btnCriaThread)
        Assert.DoesNotContain("(Porta", f.memLog.Text)
        Clica(f.btnIniciaVoicerlib)
        Disca("1", "2")
        Assert.Contains("(btnDiscar_Click) - Evento OnGSMReady nao OK para a porta especificada", Log(1))
        Clica(f.btnCriaThread)
        Envia("1", "", "oi")
        Envia("1", "2", "")
        Assert.Matches("Insira um numero\r?\n.*Insira uma mensagem", Log(1))
        ' Refused input leaves the button enabled, unlike a real send, which disables it.
        Assert.True(f.btnEnviarSMS.Enabled)
    End Sub
End Class
