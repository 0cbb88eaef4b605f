' Stand-in do controle ActiveX VoicerLib (AxvoicerlibLib.Axvoicerlib) e da sua placa GSM.
' Nao e a VoicerLib: e uma placa simples de quatro portas que responde ao Form1 a partir do proprio estado,
' calculado do que o Form1 envia. A porta N atende pelo numero "N"; outro numero so de digitos e uma linha fora da placa.
' Os eventos sao postados na thread da interface e disparados depois que a chamada que os causou retorna.
' Ajustes, lidos em StartVoicerLib: VOICERLIB_NOSIM (portas sem SIM card, separadas por virgula, padrao nenhuma)
' e VOICERLIB_SIGNAL (leitura de sinal de 0 a 31, padrao 20).

Public Class Axvoicerlib
    Inherits System.Windows.Forms.Control
    Implements System.ComponentModel.ISupportInitialize

    Private Const NPORTAS As Short = 4
    Private Const CAPACIDADE As Integer = 10

    ' Codigos de retorno: 0 e sucesso, cada falha tem o seu; Textos esta na mesma ordem
    Private Enum Erro As Short
        Sucesso
        JaIniciada
        NaoIniciada
        PortaInvalida
        ThreadJaCriada
        SemThread
        ThreadDesabilitada
        CallProgressJaCriado
        SemCallProgress
        NumeroInvalido
        EmLigacao
        SemLigacao
        EnvioPendente
        JaGravando
        NaoGravando
        ArquivoNaoEncontrado
        ArquivoNaoWave
        ArquivoNaoGravado
    End Enum

    Private Shared ReadOnly Textos() As String = {"Sucesso", "VoicerLib ja iniciada", "VoicerLib nao iniciada", _
        "Porta invalida", "Thread GSM ja criada", "Thread GSM nao criada", "Thread GSM desabilitada", _
        "Call progress ja criado", "Call progress nao criado", "Numero invalido", "Porta ja esta em ligacao", _
        "Nenhuma ligacao para esta operacao", "Envio de SMS pendente na porta", "Porta ja esta gravando", _
        "Porta nao esta gravando", "Arquivo nao encontrado", "Arquivo nao e WAVE", "Erro ao gravar o arquivo"}

    ' Numero de cada comando GSM, que vai em state de OnGSMError e OnGSMTimeout; listar SMS e 43, como o Form1 espera
    Private Enum Comando As Short
        Discar = 11
        Atender = 12
        Desligar = 13
        ControleChamada = 14
        ReiniciaPorta = 21
        QualidadeSinal = 22
        EnviaSMS = 41
        LeApagaSMS = 42
        ListaSMS = 43
        ApagaSMS = 44
        ApagaTodosSMS = 45
    End Enum

    ' Estado de uma porta: modulo GSM, call progress, ligacoes (pelos numeros das outras pontas), SMS e gravacao
    Private Class Porta
        Public N As Short
        Public Numero As String
        Public Sim, Thread, Desabilitada, Pronta, CallProgress, Deteccao, EnvioPendente As Boolean
        Public Config As New Dictionary(Of Short, Short)
        Public FormatoGravacao, FormatoReproducao, BufferEntrada As Short
        Public Saindo, Tocando, Aguardando As String ' numero chamado; quem toca aqui; quem aguarda (chamada em espera)
        Public Ativas As New List(Of String)
        Public EmEspera As New List(Of String)
        Public UltimoChamador As String = ""
        Public Sms(CAPACIDADE) As String ' indices 1 a 10: "remetente,texto"
        Public UltimaSMS, Confirmacao, UltimoComando, Resposta, Gravando As String
        Public InicioGravacao As DateTime
    End Class

    Private bIniciada As Boolean
    Private nSinal As Short
    Private Portas(NPORTAS) As Porta

    Public Event OnAfterDial(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnAfterDialEvent)
    Public Event OnAnswerDetected(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnAnswerDetectedEvent)
    Public Event OnBusyDetected(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnBusyDetectedEvent)
    Public Event OnCallerID(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnCallerIDEvent)
    Public Event OnCalling(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnCallingEvent)
    Public Event OnGSMError(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnGSMErrorEvent)
    Public Event OnGSMMemory(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnGSMMemoryEvent)
    Public Event OnGSMMemoryFull(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnGSMMemoryFullEvent)
    Public Event OnGSMMessage(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnGSMMessageEvent)
    Public Event OnGSMOtherCall(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnGSMOtherCallEvent)
    Public Event OnGSMReady(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnGSMReadyEvent)
    Public Event OnGSMReturnOK(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnGSMReturnOKEvent)
    Public Event OnGSMSignalQuality(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnGSMSignalQualityEvent)
    Public Event OnGSMSIM(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnGSMSIMEvent)
    Public Event OnGSMSMSConfirmation(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnGSMSMSConfirmationEvent)
    Public Event OnGSMSMSReceived(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnGSMSMSReceivedEvent)
    Public Event OnGSMSMSSent(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnGSMSMSSentEvent)
    Public Event OnGSMTimeout(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnGSMTimeoutEvent)
    Public Event OnPlayStop(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnPlayStopEvent)
    Public Event OnRecording(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnRecordingEvent)
    Public Event OnRecordStop(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnRecordStopEvent)
    Public Event OnRingDetected(ByVal sender As Object, ByVal e As _DvoicerlibEvents_OnRingDetectedEvent)

    ' Guardado e sem uso: o stand-in nao tem estado de OCX
    Public Property OcxState As AxHost.State
    Public Property ConfigPath As String

    Public ReadOnly Property DriverEnabled() As Boolean
        Get
            Return bIniciada
        End Get
    End Property

    Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
    End Sub

    ' ---- Biblioteca ----

    ' Versao da DLL (0) e do OCX (1): as duas sao a versao deste assembly
    Public Function GetLibVersion(ByVal buf As IntPtr, ByVal tipo As Short) As Short
        Escreve(buf, GetType(Axvoicerlib).Assembly.GetName().Version.ToString(), 100)
        Return Erro.Sucesso
    End Function

    Public Function StartVoicerLib() As Short
        If bIniciada Then Return Erro.JaIniciada
        Dim semSim() As String = (Environment.GetEnvironmentVariable("VOICERLIB_NOSIM") & "").Split(","c).Select(Function(s) s.Trim()).ToArray()
        If Not Short.TryParse(Environment.GetEnvironmentVariable("VOICERLIB_SIGNAL"), nSinal) Then nSinal = 20
        For i As Short = 1 To NPORTAS
            Portas(i) = New Porta With {.N = i, .Numero = i.ToString(), .Sim = Not semSim.Contains(i.ToString())}
        Next
        bIniciada = True
        Return Erro.Sucesso
    End Function

    ' Encerra tudo: as portas (ligacoes, threads, SMS) sao criadas de novo no proximo StartVoicerLib
    Public Function ShutdownVoicerLib() As Short
        If Not bIniciada Then Return Erro.NaoIniciada
        bIniciada = False
        Return Erro.Sucesso
    End Function

    Public Function GetPortsCount() As Short
        Return If(bIniciada, NPORTAS, 0)
    End Function

    Public Function ReturnCodeToString(ByVal code As Short, ByVal buf As IntPtr) As Short
        If code >= 0 AndAlso code < Textos.Length Then
            Escreve(buf, Textos(code), 100)
        Else
            Escreve(buf, "codigo desconhecido " & code, 100)
        End If
        Return Erro.Sucesso
    End Function

    Public Function ReturnCodeGSMToString(ByVal code As Short, ByVal buf As IntPtr) As Short
        Return ReturnCodeToString(code, buf)
    End Function

    ' ---- Thread GSM ----

    ' Parametro 1 e a restricao de BINA como no AT+CLIR (1 esconde o numero, 0 e 2 mostram); os outros so ficam guardados
    Public Function ConfigGSMThread(ByVal port As Short, ByVal param As Short, ByVal value As Short) As Short
        Return Guarda(port, Sub(p) p.Config(param) = value)
    End Function

    Public Function CreateGSMThread(ByVal port As Short) As Short
        Dim Ret As Short
        Dim p As Porta = Abre(port, Ret)
        If p Is Nothing Then Return Ret
        If p.Thread Then Return Erro.ThreadJaCriada
        p.Thread = True
        p.Desabilitada = False
        Posta(Sub() RaiseEvent OnGSMSIM(Me, New _DvoicerlibEvents_OnGSMSIMEvent With {.port = port, .state = If(p.Sim, 1, 0)}))
        Return Erro.Sucesso
    End Function

    Public Function DestroyGSMThread(ByVal port As Short) As Short
        Dim Ret As Short
        Dim p As Porta = ComThread(port, Ret)
        If p Is Nothing Then Return Ret
        EncerraLigacoes(p, True)
        p.Thread = False
        p.Pronta = False
        Return Erro.Sucesso
    End Function

    Public Function DisableGSMThread(ByVal port As Short) As Short
        Dim Ret As Short
        Dim p As Porta = ComThread(port, Ret)
        If p Is Nothing Then Return Ret
        p.Desabilitada = True
        p.Pronta = False
        Return Erro.Sucesso
    End Function

    Public Function EnableGSMThread(ByVal port As Short) As Short
        Dim Ret As Short
        Dim p As Porta = ComThread(port, Ret)
        If p Is Nothing Then Return Ret
        p.Desabilitada = False
        Reinicia(p)
        Return Erro.Sucesso
    End Function

    Public Function GSMRestartPort(ByVal port As Short) As Short
        Dim Ret As Short
        Dim p As Porta = AbreGSM(port, Comando.ReiniciaPorta, "AT+CFUN=1,1", Ret)
        If p IsNot Nothing Then Reinicia(p)
        Return Ret
    End Function

    ' ---- Call progress e formatos ----

    Public Function CreateCallProgress(ByVal port As Short, ByVal file As String) As Short
        Dim Ret As Short
        Dim p As Porta = Abre(port, Ret)
        If p Is Nothing Then Return Ret
        If p.CallProgress Then Return Erro.CallProgressJaCriado
        p.CallProgress = True
        Return Erro.Sucesso
    End Function

    Public Function DestroyCallProgress(ByVal port As Short) As Short
        Return Deteccao(port, False, True)
    End Function

    Public Function EnableCallProgress(ByVal port As Short, ByVal tipo As Short) As Short
        Return Deteccao(port, True, False)
    End Function

    Public Function DisableCallProgress(ByVal port As Short) As Short
        Return Deteccao(port, False, False)
    End Function

    Public Function SetRecordFormat(ByVal port As Short, ByVal format As Short) As Short
        Return Guarda(port, Sub(p) p.FormatoGravacao = format)
    End Function

    Public Function SetPlayFormat(ByVal port As Short, ByVal format As Short) As Short
        Return Guarda(port, Sub(p) p.FormatoReproducao = format)
    End Function

    Public Function EnableInputBuffer(ByVal port As Short, ByVal value As Short) As Short
        Return Guarda(port, Sub(p) p.BufferEntrada = value)
    End Function

    Public Function DisableInputBuffer(ByVal port As Short) As Short
        Return EnableInputBuffer(port, 0)
    End Function

    ' ---- Ligacoes ----

    Public Function Dial(ByVal port As Short, ByVal number As String, ByVal timeout As Short, ByVal tipo As Short) As Short
        Dim Ret As Short
        Dim p As Porta = AbreGSM(port, Comando.Discar, "ATD" & number, Ret)
        If p Is Nothing Then Return Ret
        If Not SoDigitos(number) Then Return Falha(p, Erro.NumeroInvalido)
        If Not Livre(p) Then Return Falha(p, Erro.EmLigacao)
        Posta(Sub() RaiseEvent OnAfterDial(Me, New _DvoicerlibEvents_OnAfterDialEvent With {.port = port}))
        Dim q As Porta = Destino(number)
        If q Is Nothing Then
            ' Linha fora da placa: chama e atende
            p.Ativas.Add(number)
            Chamando(p)
            Atendeu(p)
        ElseIf q Is p OrElse Not q.Pronta OrElse q.Tocando IsNot Nothing OrElse q.Aguardando IsNot Nothing Then
            Ocupado(p)
        Else
            Dim id As String = If(p.Config.ContainsKey(1) AndAlso p.Config(1) = 1, "", p.Numero)
            q.UltimoChamador = id
            p.Saindo = q.Numero
            If Livre(q) Then
                q.Tocando = p.Numero
                Posta(Sub() RaiseEvent OnRingDetected(Me, New _DvoicerlibEvents_OnRingDetectedEvent With {.port = q.N}))
                Posta(Sub() RaiseEvent OnCallerID(Me, New _DvoicerlibEvents_OnCallerIDEvent With {.port = q.N, .number = id}))
            Else
                q.Aguardando = p.Numero
                Posta(Sub() RaiseEvent OnGSMOtherCall(Me, New _DvoicerlibEvents_OnGSMOtherCallEvent With {.port = q.N}))
            End If
            Chamando(p)
        End If
        Return Erro.Sucesso
    End Function

    ' Atende a chamada que toca; sem nada tocando nao faz nada
    Public Function PickUp(ByVal port As Short, ByVal timeout As Short) As Short
        Dim Ret As Short
        Dim p As Porta = AbreGSM(port, Comando.Atender, "ATA", Ret)
        If p Is Nothing OrElse p.Tocando Is Nothing Then Return Ret
        Dim c As Porta = Destino(p.Tocando)
        p.Tocando = Nothing
        Liga(p, c)
        Return Erro.Sucesso
    End Function

    ' Encerra a ligacao ativa (ou a que chama ou toca); as em espera ficam
    Public Function HangUp(ByVal port As Short) As Short
        Dim Ret As Short
        Dim p As Porta = AbreGSM(port, Comando.Desligar, "ATH", Ret)
        If p Is Nothing Then Return Ret
        EncerraLigacoes(p, False)
        Return Erro.Sucesso
    End Function

    ' 1 encerra todas as ligacoes; 2 poe a ativa em espera e atende a que aguarda; 3 junta a em espera com a ativa
    Public Function GSMCallControl(ByVal port As Short, ByVal op As Short, ByVal index As Short) As Short
        Dim Ret As Short
        Dim p As Porta = AbreGSM(port, Comando.ControleChamada, "AT+CHLD=" & op, Ret)
        If p Is Nothing Then Return Ret
        Select Case op
            Case 1
                If Not EncerraLigacoes(p, True) Then Return Falha(p, Erro.SemLigacao)
            Case 2
                If p.Ativas.Count = 0 Then Return Falha(p, Erro.SemLigacao)
                p.EmEspera.AddRange(p.Ativas)
                p.Ativas.Clear()
                If p.Aguardando IsNot Nothing Then
                    Dim c As Porta = Destino(p.Aguardando)
                    p.Aguardando = Nothing
                    Liga(p, c)
                End If
            Case 3
                If p.Ativas.Count = 0 OrElse p.EmEspera.Count = 0 Then Return Falha(p, Erro.SemLigacao)
                p.Ativas.AddRange(p.EmEspera)
                p.EmEspera.Clear()
        End Select
        Return Erro.Sucesso
    End Function

    ' Numero de quem chamou a porta por ultimo ("" quando restrito)
    Public Function GetCallerID(ByVal port As Short) As String
        Dim Ret As Short
        Dim p As Porta = Abre(port, Ret)
        Return If(p Is Nothing, "", p.UltimoChamador)
    End Function

    ' ---- Sinal e mensagens do modulo ----

    Public Function GSMCheckSignalQuality(ByVal port As Short) As Short
        Dim Ret As Short
        Dim p As Porta = AbreGSM(port, Comando.QualidadeSinal, "AT+CSQ", Ret)
        If p IsNot Nothing Then Posta(Sub() RaiseEvent OnGSMSignalQuality(Me, New _DvoicerlibEvents_OnGSMSignalQualityEvent With {.port = port}))
        Return Ret
    End Function

    Public Function GSMGetSignalQuality(ByVal port As Short, ByVal buf As IntPtr) As Short
        Return Le(port, buf, Function(p) nSinal.ToString())
    End Function

    Public Function GSMGetLastCommand(ByVal port As Short, ByVal buf As IntPtr) As Short
        Return Le(port, buf, Function(p) p.UltimoComando)
    End Function

    Public Function GSMGetMessage(ByVal port As Short, ByVal buf As IntPtr) As Short
        Return Le(port, buf, Function(p) p.Resposta)
    End Function

    ' ---- SMS ----

    ' Para outra porta com SIM, a mensagem fica no menor indice livre; com a memoria cheia ela recebe OnGSMMemoryFull
    Public Function GSMSendSMS(ByVal port As Short, ByVal number As String, ByVal text As String) As Short
        Dim Ret As Short
        Dim p As Porta = AbreGSM(port, Comando.EnviaSMS, "AT+CMGS=""" & number & """", Ret)
        If p Is Nothing Then Return Ret
        If Not SoDigitos(number) Then Return Falha(p, Erro.NumeroInvalido)
        If p.EnvioPendente Then Return Falha(p, Erro.EnvioPendente)
        p.EnvioPendente = True
        Posta(Sub()
                  p.EnvioPendente = False
                  RaiseEvent OnGSMSMSSent(Me, New _DvoicerlibEvents_OnGSMSMSSentEvent With {.port = port})
              End Sub)
        Posta(Sub()
                  p.Confirmacao = number
                  RaiseEvent OnGSMSMSConfirmation(Me, New _DvoicerlibEvents_OnGSMSMSConfirmationEvent With {.port = port})
              End Sub)
        Dim q As Porta = Destino(number)
        If q Is Nothing OrElse q Is p OrElse Not q.Sim Then Return Erro.Sucesso
        Dim i As Integer = Array.IndexOf(q.Sms, Nothing, 1)
        If i > 0 Then
            q.Sms(i) = p.Numero & "," & text
            Recebida(q, i & "," & q.Sms(i))
        End If
        If Array.IndexOf(q.Sms, Nothing, 1) < 0 Then
            Posta(Sub() RaiseEvent OnGSMMemoryFull(Me, New _DvoicerlibEvents_OnGSMMemoryFullEvent With {.port = q.N}))
        End If
        Return Erro.Sucesso
    End Function

    Public Function GSMReadAndDeleteSMS(ByVal port As Short, ByVal index As Short) As Short
        Dim Ret As Short
        Dim p As Porta = AbreGSM(port, Comando.LeApagaSMS, "AT+CMGR=" & index, Ret)
        If p Is Nothing Then Return Ret
        If Not Guardada(p, index) Then Return Vazia(p, Comando.LeApagaSMS)
        Recebida(p, index & "," & p.Sms(index))
        p.Sms(index) = Nothing
        Return Erro.Sucesso
    End Function

    Public Function GSMDeleteSMS(ByVal port As Short, ByVal index As Short) As Short
        Dim Ret As Short
        Dim p As Porta = AbreGSM(port, Comando.ApagaSMS, "AT+CMGD=" & index, Ret)
        If p Is Nothing Then Return Ret
        If Not Guardada(p, index) Then Return Vazia(p, Comando.ApagaSMS)
        p.Sms(index) = Nothing
        Return Erro.Sucesso
    End Function

    ' Com 1 apaga todas, com 0 nenhuma; as duas informam a memoria (OnGSMMemory)
    Public Function GSMClearAllSMS(ByVal port As Short, ByVal flag As Short) As Short
        Dim Ret As Short
        Dim p As Porta = AbreGSM(port, Comando.ApagaTodosSMS, "AT+CMGD=1," & flag, Ret)
        If p Is Nothing Then Return Ret
        If flag = 1 Then Array.Clear(p.Sms, 0, p.Sms.Length)
        Posta(Sub() RaiseEvent OnGSMMemory(Me, New _DvoicerlibEvents_OnGSMMemoryEvent With {.port = port}))
        Return Erro.Sucesso
    End Function

    Public Function GSMListSMS(ByVal port As Short, ByVal tipo As Short) As Short
        Dim Ret As Short
        Dim p As Porta = AbreGSM(port, Comando.ListaSMS, "AT+CMGL=" & tipo, Ret)
        If p IsNot Nothing Then Posta(Sub() RaiseEvent OnGSMReturnOK(Me, New _DvoicerlibEvents_OnGSMReturnOKEvent With {.port = port, .state = Comando.ListaSMS}))
        Return Ret
    End Function

    Public Function GSMGetSMS(ByVal port As Short, ByVal buf As IntPtr) As Short
        Return Le(port, buf, Function(p) p.UltimaSMS)
    End Function

    Public Function GSMGetSMSConfirmation(ByVal port As Short, ByVal buf As IntPtr) As Short
        Return Le(port, buf, Function(p) p.Confirmacao)
    End Function

    Public Function GSMGetMemory(ByVal port As Short, ByVal buf As IntPtr) As Short
        Return Le(port, buf, Function(p) p.Sms.Count(Function(s) s IsNot Nothing) & "/" & CAPACIDADE)
    End Function

    Public Function GSMGetIndexList(ByVal port As Short, ByVal buf As IntPtr) As Short
        Return Le(port, buf, Function(p) String.Join(",", Enumerable.Range(1, CAPACIDADE).Where(Function(i) p.Sms(i) IsNot Nothing)))
    End Function

    ' ---- Gravacao e reproducao ----

    Public Function RecordFile(ByVal port As Short, ByVal file As String, ByVal digits As String) As Short
        Dim Ret As Short
        Dim p As Porta = Abre(port, Ret)
        If p Is Nothing Then Return Ret
        If p.Gravando IsNot Nothing Then Return Erro.JaGravando
        p.Gravando = file
        p.InicioGravacao = DateTime.Now
        Posta(Sub() RaiseEvent OnRecording(Me, New _DvoicerlibEvents_OnRecordingEvent With {.port = port}))
        Return Erro.Sucesso
    End Function

    ' Grava o arquivo: WAVE de 8 kHz, mono, u-law, com silencio do tamanho da gravacao
    Public Function StopRecordFile(ByVal port As Short) As Short
        Dim Ret As Short
        Dim p As Porta = Abre(port, Ret)
        If p Is Nothing Then Return Ret
        If p.Gravando Is Nothing Then Return Erro.NaoGravando
        Dim n As Integer = CInt((DateTime.Now - p.InicioGravacao).TotalSeconds * 8000)
        Dim arquivo As String = p.Gravando
        p.Gravando = Nothing
        Try
            Using w As New IO.BinaryWriter(IO.File.Create(arquivo))
                w.Write("RIFF".ToCharArray())
                w.Write(38 + n)
                w.Write("WAVEfmt ".ToCharArray())
                w.Write(18)
                w.Write(7S) ' u-law
                w.Write(1S)
                w.Write(8000)
                w.Write(8000)
                w.Write(1S)
                w.Write(8S)
                w.Write(0S)
                w.Write("data".ToCharArray())
                w.Write(n)
                w.Write(Enumerable.Repeat(CByte(&HFF), n).ToArray()) ' silencio em u-law
            End Using
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
            Return Erro.ArquivoNaoGravado
        End Try
        Posta(Sub() RaiseEvent OnRecordStop(Me, New _DvoicerlibEvents_OnRecordStopEvent With {.port = port, .stopStatus = 3}))
        Return Erro.Sucesso
    End Function

    Public Function PlayFile(ByVal port As Short, ByVal file As String, ByVal digits As String, ByVal tipo As Short) As Short
        Dim Ret As Short
        Dim p As Porta = Abre(port, Ret)
        If p Is Nothing Then Return Ret
        If Not IO.File.Exists(file) Then Return Erro.ArquivoNaoEncontrado
        Dim cabecalho As String = System.Text.Encoding.ASCII.GetString(IO.File.ReadAllBytes(file).Take(12).ToArray())
        If Not (cabecalho.StartsWith("RIFF") AndAlso cabecalho.EndsWith("WAVE")) Then Return Erro.ArquivoNaoWave
        Posta(Sub() RaiseEvent OnPlayStop(Me, New _DvoicerlibEvents_OnPlayStopEvent With {.port = port, .stopStatus = 0}))
        Return Erro.Sucesso
    End Function

    ' ---- Apoio ----

    ' Posta na thread da interface: dispara depois que a chamada atual retorna, na ordem em que foi postado
    Private Sub Posta(ByVal acao As Action)
        BeginInvoke(acao)
    End Sub

    ' A porta (1 a 4) com a biblioteca iniciada, ou Nothing com o codigo de erro em Ret
    Private Function Abre(ByVal port As Short, ByRef Ret As Short) As Porta
        Ret = Erro.Sucesso
        If Not bIniciada Then
            Ret = Erro.NaoIniciada
        ElseIf port < 1 OrElse port > NPORTAS Then
            Ret = Erro.PortaInvalida
        Else
            Return Portas(port)
        End If
        Return Nothing
    End Function

    ' Guarda um valor na porta (erro antes de iniciar ou numa porta invalida)
    Private Function Guarda(ByVal port As Short, ByVal acao As Action(Of Porta)) As Short
        Dim Ret As Short
        Dim p As Porta = Abre(port, Ret)
        If p IsNot Nothing Then acao(p)
        Return Ret
    End Function

    Private Function ComThread(ByVal port As Short, ByRef Ret As Short) As Porta
        Dim p As Porta = Abre(port, Ret)
        If p IsNot Nothing AndAlso Not p.Thread Then Ret = Erro.SemThread
        Return If(Ret = Erro.Sucesso, p, Nothing)
    End Function

    ' Envia um comando GSM pela thread da porta (OnGSMMessage). Sem SIM card so sinal e reinicio respondem;
    ' os outros dao OnGSMTimeout com o numero do comando, e a porta volta Nothing com Ret 0.
    Private Function AbreGSM(ByVal port As Short, ByVal nComando As Comando, ByVal sComando As String, ByRef Ret As Short) As Porta
        Dim p As Porta = ComThread(port, Ret)
        If p Is Nothing Then Return Nothing
        If p.Desabilitada Then
            Ret = Erro.ThreadDesabilitada
            Return Nothing
        End If
        p.UltimoComando = sComando
        p.Resposta = "OK"
        Posta(Sub() RaiseEvent OnGSMMessage(Me, New _DvoicerlibEvents_OnGSMMessageEvent With {.port = port}))
        If p.Sim OrElse nComando = Comando.QualidadeSinal OrElse nComando = Comando.ReiniciaPorta Then Return p
        p.Resposta = "ERROR"
        Posta(Sub() RaiseEvent OnGSMTimeout(Me, New _DvoicerlibEvents_OnGSMTimeoutEvent With {.port = port, .state = nComando}))
        Return Nothing
    End Function

    Private Shared Function Falha(ByVal p As Porta, ByVal codigo As Erro) As Short
        p.Resposta = "ERROR"
        Return codigo
    End Function

    ' Indice vazio: o modulo responde com erro (OnGSMError com o numero do comando)
    Private Function Vazia(ByVal p As Porta, ByVal nComando As Comando) As Short
        p.Resposta = "ERROR"
        Posta(Sub() RaiseEvent OnGSMError(Me, New _DvoicerlibEvents_OnGSMErrorEvent With {.port = p.N, .state = nComando}))
        Return Erro.Sucesso
    End Function

    Private Function Deteccao(ByVal port As Short, ByVal ligada As Boolean, ByVal destroi As Boolean) As Short
        Dim Ret As Short
        Dim p As Porta = Abre(port, Ret)
        If p Is Nothing Then Return Ret
        If Not p.CallProgress Then Return Erro.SemCallProgress
        p.Deteccao = ligada
        p.CallProgress = Not destroi
        Return Erro.Sucesso
    End Function

    Private Sub Reinicia(ByVal p As Porta)
        p.Pronta = p.Sim
        Posta(Sub() RaiseEvent OnGSMReady(Me, New _DvoicerlibEvents_OnGSMReadyEvent With {.port = p.N, .state = If(p.Sim, 1, 0)}))
    End Sub

    ' OnCalling, OnAnswerDetected e OnBusyDetected so chegam enquanto a deteccao do call progress esta ligada
    Private Sub Chamando(ByVal p As Porta)
        Posta(Sub() If p.Deteccao Then RaiseEvent OnCalling(Me, New _DvoicerlibEvents_OnCallingEvent With {.port = p.N}))
    End Sub

    Private Sub Atendeu(ByVal p As Porta)
        Posta(Sub() If p.Deteccao Then RaiseEvent OnAnswerDetected(Me, New _DvoicerlibEvents_OnAnswerDetectedEvent With {.port = p.N}))
    End Sub

    Private Sub Ocupado(ByVal p As Porta)
        Posta(Sub() If p.Deteccao Then RaiseEvent OnBusyDetected(Me, New _DvoicerlibEvents_OnBusyDetectedEvent With {.port = p.N}))
    End Sub

    Private Sub Recebida(ByVal p As Porta, ByVal texto As String)
        Posta(Sub()
                  p.UltimaSMS = texto
                  RaiseEvent OnGSMSMSReceived(Me, New _DvoicerlibEvents_OnGSMSMSReceivedEvent With {.port = p.N})
              End Sub)
    End Sub

    ' A porta p atende o chamador c: os dois ficam na ligacao e c recebe OnAnswerDetected
    Private Sub Liga(ByVal p As Porta, ByVal c As Porta)
        p.Ativas.Add(c.Numero)
        c.Saindo = Nothing
        c.Ativas.Add(p.Numero)
        Atendeu(c)
    End Sub

    ' Tira a ligacao de p com o numero outro; se o outro e uma porta da placa, ela sai tambem e recebe OnBusyDetected
    Private Sub Encerra(ByVal p As Porta, ByVal outro As String)
        Solta(p, outro)
        Dim q As Porta = Destino(outro)
        If q Is Nothing Then Return
        Solta(q, p.Numero)
        Ocupado(q)
    End Sub

    ' Encerra as ligacoes da porta (as de Partes); diz se havia alguma
    Private Function EncerraLigacoes(ByVal p As Porta, ByVal todas As Boolean) As Boolean
        Dim outros As List(Of String) = Partes(p, todas)
        For Each outro As String In outros
            Encerra(p, outro)
        Next
        Return outros.Count > 0
    End Function

    Private Shared Sub Solta(ByVal p As Porta, ByVal outro As String)
        p.Ativas.Remove(outro)
        p.EmEspera.Remove(outro)
        If p.Saindo = outro Then p.Saindo = Nothing
        If p.Tocando = outro Then p.Tocando = Nothing
        If p.Aguardando = outro Then p.Aguardando = Nothing
    End Sub

    ' As outras pontas das ligacoes da porta: a ativa, a que chama e a que toca; com todas, tambem em espera e aguardando
    Private Shared Function Partes(ByVal p As Porta, ByVal todas As Boolean) As List(Of String)
        Dim l As New List(Of String)(p.Ativas)
        If p.Saindo IsNot Nothing Then l.Add(p.Saindo)
        If p.Tocando IsNot Nothing Then l.Add(p.Tocando)
        If todas Then l.AddRange(p.EmEspera)
        If todas AndAlso p.Aguardando IsNot Nothing Then l.Add(p.Aguardando)
        Return l
    End Function

    Private Shared Function Livre(ByVal p As Porta) As Boolean
        Return Partes(p, True).Count = 0
    End Function

    ' A porta da placa que atende pelo numero, ou Nothing para uma linha fora da placa
    Private Function Destino(ByVal number As String) As Porta
        For i As Integer = 1 To NPORTAS
            If Portas(i).Numero = number Then Return Portas(i)
        Next
        Return Nothing
    End Function

    Private Shared Function SoDigitos(ByVal number As String) As Boolean
        Return number <> "" AndAlso number.All(Function(c) Char.IsDigit(c))
    End Function

    Private Shared Function Guardada(ByVal p As Porta, ByVal index As Short) As Boolean
        Return index >= 1 AndAlso index <= CAPACIDADE AndAlso p.Sms(index) IsNot Nothing
    End Function

    ' Os Get*: escrevem o texto da porta no buffer de 300 bytes do Form1
    Private Function Le(ByVal port As Short, ByVal buf As IntPtr, ByVal texto As Func(Of Porta, String)) As Short
        Dim Ret As Short
        Dim p As Porta = Abre(port, Ret)
        Escreve(buf, If(p Is Nothing, "", texto(p)), 300)
        Return Ret
    End Function

    ' Escreve o texto como ANSI da plataforma (o que PtrToStringAnsi le) com o zero final, sem passar de tamanho bytes:
    ' o texto perde caracteres do fim ate caber
    Private Shared Sub Escreve(ByVal buf As IntPtr, ByVal texto As String, ByVal tamanho As Integer)
        Dim ansi As IntPtr = Marshal.StringToHGlobalAnsi(If(texto, ""))
        Dim n As Integer = 0
        Do While Marshal.ReadByte(ansi, n) <> 0
            n += 1
        Loop
        If n < tamanho Then
            Dim bytes(n) As Byte
            Marshal.Copy(ansi, bytes, 0, n + 1)
            Marshal.Copy(bytes, 0, buf, n + 1)
        End If
        Marshal.FreeHGlobal(ansi)
        If n >= tamanho Then Escreve(buf, texto.Substring(0, texto.Length - 1), tamanho)
    End Sub

End Class
