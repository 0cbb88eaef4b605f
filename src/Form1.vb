' Drives the vlib GSM telephony control from a Windows Form. Buttons start the library, set up a
' worker thread and call progress for each port, and then act on the port typed in txtPorta: dial,
' answer, hang up, play and record files, and send, list, read and delete SMS. Most results arrive
' later as vlib events; their handlers copy text out of unmanaged buffers with AllocHGlobal and
' PtrToStringAnsi and hand it to MostraStatus. Setup must come first, in this order:
' btnIniciaVoicerlib, then btnCriaThread, then OnGSMReady, which marks the port in nFlagReady;
' most port buttons refuse to act until that mark is set. btnDestroiThread, btnFinalizaVoicerlib
' and FormClosed undo the setup.
Imports System.Runtime.InteropServices.Marshal
Imports System.Drawing.Printing
Imports System.Threading


''' <summary>
''' Every handler shares the vlib control and these fields. The UI thread services the vlib events
''' as well as the buttons, so the fields are read and written there.
''' </summary>
Public Class Form1
    ' Cria constante para saber o numero maximo de canais
    Public Const MAXCANAIS = 4
    ' Cria flag de inicializacao
    Private nFlagReady(MAXCANAIS) As Integer
    ''' <summary>
    ''' Restriction value for ConfigGSMThread: 1 from optSim, 0 from optNao, 2 from optIgnora or
    ''' when no option is checked. The option handlers keep it current, and btnConfigurar recomputes
    ''' it before use.
    ''' </summary>
    Private nRestricao As Integer
    ''' <summary>
    ''' Gates the diagnostic reads in vlib_OnGSMMessage; while it keeps its initial 0 that handler
    ''' does nothing.
    ''' </summary>
    Private nDebug As Integer = 0

    ''' <summary>
    ''' Chooses the configuration folder and then starts the library. StartVoicerLib runs after
    ''' ConfigPath is set, so the path is in place when the library starts.
    ''' </summary>
    Private Sub btnIniciaVoicerlib_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIniciaVoicerlib.Click
        Dim Ret As Short
        ' --- Arquivo essencial para rodar em win: voicerlib.dll
        ' --- Em CE: vllpnd.dll - placa x86 (View ativex wrapper class ctrl + alt + x)
        ' --- Em CE: voicelib.dll - device android ou windows CE do sistema da zaltanex
        ' Coloca caminho de instalacao (se instalou em outro diretorio mude este caminho)
        If System.IO.Directory.Exists("\Arquivos de Programas") = True Then
            ' The paths begin with a backslash, so they resolve against the root of the current
            ' drive. If neither folder exists, ConfigPath keeps whatever value the control already
            ' had.
            vlib.ConfigPath = "\Arquivos de Programas\VoicerLib4"
        ElseIf System.IO.Directory.Exists("\Program Files") = True Then
            vlib.ConfigPath = "\Program Files\VoicerLib4"
        End If
        ' Inicializa vlib - Leia netmanual para ver os diretorios para serem checados 
        Ret = vlib.StartVoicerLib()
        ' Ret goes to MostraRetorno even when it is 0. The send-SMS button is enabled afterwards
        ' whatever Ret was.
        MostraRetorno(0, Ret, "VoicerLib ok")
        ' Habilita leitura de SMS
        btnEnviarSMS.Enabled = True
    End Sub
    ''' <summary>
    ''' Shuts the library down on close only if the driver reports it is enabled, so closing the
    ''' form before btnIniciaVoicerlib (or after btnFinalizaVoicerlib succeeded) makes no shutdown
    ''' call.
    ''' </summary>
    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Dim Ret As Short
        If vlib.DriverEnabled = True Then
            Ret = vlib.ShutdownVoicerLib()
            If Ret <> 0 Then
                MostraStatus(0, "(FormClosed) - Erro ao finalizar a VoicerLib.nRet " & CStr(Ret))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads two version strings into one 100-byte unmanaged buffer. Selector 0 is labelled as the
    ''' DLL version and 1 as the OCX version. The second call overwrites the first text, which has
    ''' already been copied into a managed string, and the buffer is freed only after both reads.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Ret As Short
        Dim sRet As String = " "
        Dim pRet As IntPtr
        pRet = AllocHGlobal(100)
        Ret = vlib.GetLibVersion(pRet, 0)
        sRet = PtrToStringAnsi(pRet)
        MostraStatus(0, "(OnFormLoad) - Versao Lib DLL:" & sRet)
        Ret = vlib.GetLibVersion(pRet, 1)
        sRet = PtrToStringAnsi(pRet)
        MostraStatus(0, "(OnFormLoad) - Versao Lib OCX:" & sRet)
        FreeHGlobal(pRet)
        ' Coloca um arquivo como exemplo
        txtArquivo.Text = System.AppDomain.CurrentDomain.BaseDirectory() & "teste.wav"
    End Sub
    ''' <summary>
    ''' Process.Start with a file path opens LeiaMe.txt from the executable's folder in the program
    ''' associated with .txt files. It throws if the file is missing.
    ''' </summary>
    Private Sub btnLeiaMe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLeiaMe.Click
        Process.Start(System.AppDomain.CurrentDomain.BaseDirectory() & "LeiaMe.txt")
    End Sub

    ''' <summary>
    ''' Sets up every port that GetPortsCount reports, from 1 to the count. Each port is configured,
    ''' has its ready flag cleared, gets its GSM thread and call progress (from cp_default.cfg), and
    ''' then has its formats and input buffer set.
    ''' </summary>
    Private Sub btnCriaThread_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCriaThread.Click
        MostraStatus(0, "Inicializando os modulos GSM aguarde...")
        Dim Ret As Short
        Dim i As Integer
        Dim totalPortas As Short
        totalPortas = vlib.GetPortsCount()
        'faz o laço pois podem existir mais que um modulo conectado.
        'Eh aconselhavel efetuar uma pesquisa antes para verificar o numero de ports e
        'para verificar se existe um modulo conectado.
        For i = 1 To totalPortas
            ' Configura a restricao do Voice-Over-Data quando o cliente é desligado (mensagem GSM de Bina)
            Ret = vlib.ConfigGSMThread(i, 6, 1)
            ' A ConfigGSMThread failure is only reported and the loop carries on. Every later step
            ' instead leaves the whole handler on its first failure. Ports before the failing one
            ' stay set up, and later ports are not touched.
            If Ret <> 0 Then
                MostraRetorno(i, Ret, "ConfigGSMThread")
            End If
            ' Valida que o evento GSM_READY ainda não ocorreu para o canal em questao
            nFlagReady(i) = 0
            ' Cria thread GSM
            Ret = vlib.CreateGSMThread(i)
            If Ret <> 0 Then
                MostraRetorno(i, Ret, "CreateGSMThread")
                Exit Sub
            End If
            ' Inicializa call progress
            Ret = vlib.CreateCallProgress(i, "cp_default.cfg")
            If Ret <> 0 Then
                MostraRetorno(i, Ret, "CreateCallProgress")
                Exit Sub
            End If
            '' OBSERVACAO
            ' Formato de gravacao e play deste ponto é sobreposto pelo codigo
            ' Ele habilita a voicerlib a utilizar-se do buffer disponibilizado para
            ' reproducao
            'o formato direto de reproducao para o analogico é linear PCM 8bits 6kHz
            Ret = vlib.SetRecordFormat(i, 0)
            ' Record and play formats are set after the thread and call progress exist, and the
            ' input buffer is enabled last. The labels passed on failure name WaveULaw for format
            ' 0.
            If Ret <> 0 Then
                MostraRetorno(i, Ret, "SetRecordFormat WaveULaw")
                Exit Sub
            End If
            Ret = vlib.SetPlayFormat(i, 0)
            If Ret <> 0 Then
                MostraRetorno(i, Ret, "SetPlayFormat WaveULaw")
                Exit Sub
            End If
            Ret = vlib.EnableInputBuffer(i, 1)
            If Ret <> 0 Then
                MostraRetorno(i, Ret, "EnableInputBuffer")
                Exit Sub
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Calls ShutdownVoicerLib without checking DriverEnabled, unlike Form1_FormClosed, and passes
    ''' the result, including 0, to MostraRetorno.
    ''' </summary>
    Private Sub btnFinalizaVoicerlib_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFinalizaVoicerlib.Click
        ' Finaliza VoicerLib
        Dim Ret As Short
        Ret = vlib.ShutdownVoicerLib()
        MostraRetorno(0, Ret, "ShutdownVoicerLib")
    End Sub

    ''' <summary>
    ''' Tears down ports 1 to GetPortsCount in roughly the reverse order of btnCriaThread: call
    ''' progress first, then the GSM thread, then the input buffer. The first failure ends the loop
    ''' and leaves the remaining ports as they were.
    ''' </summary>
    Private Sub btnDestroiThread_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDestroiThread.Click
        ' Para cada canal
        Dim Ret As Short
        Dim i, totalportas As Short
        totalportas = vlib.GetPortsCount()
        For i = 1 To totalportas
            Ret = vlib.DestroyCallProgress(i)
            If Ret <> 0 Then
                MostraRetorno(i, Ret, "DestroyCallProgress")
                Exit Sub
            End If
            Ret = vlib.DestroyGSMThread(i)
            If Ret <> 0 Then
                MostraRetorno(i, Ret, "DestroyGSMThread")
                Exit Sub
            End If
            ' Runs only when DestroyGSMThread returned 0, so it reports the success code for that
            ' port.
            MostraRetorno(i, Ret, "DestroyGSMThread")
            Ret = vlib.DisableInputBuffer(i)
            If Ret <> 0 Then
                MostraRetorno(i, Ret, "DisableInputBuffer")
                Exit Sub
            End If
        Next i
        ' Reached only when every port was torn down without error.
        btnEnviarSMS.Enabled = True
    End Sub
    ''' <summary>
    ''' Runs once a Dial has completed. Call progress is enabled here, for each outgoing call.
    ''' btnDesligar_Click disables it again after hang-up, so the two calls bracket a call.
    ''' </summary>
    Private Sub vlib_OnAfterDial(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnAfterDialEvent) Handles vlib.OnAfterDial
        Dim Ret As Short
        MostraStatus(e.port, "(OnAfterDial) - Discou com sucesso")
        ' A partir daI ja se pode fazer qualquer analise de chamada com a workingtone
        ' para determinar busy, ring, voz. Nesse ponto, logo depois do dial, eh habilitado o call progress para 
        ' qualquer chamada de saida.
        Ret = vlib.EnableCallProgress(e.port, 1)
        If Ret <> 0 Then
            MostraRetorno(e.port, Ret, "(OnAfterDial) - Habilitou supervisao de linha ALL")
        End If
    End Sub

    Private Sub vlib_OnAnswerDetected(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnAnswerDetectedEvent) Handles vlib.OnAnswerDetected
        MostraStatus(e.port, "(OnAnswerDetected) - Atendeu")
    End Sub

    Private Sub vlib_OnBusyDetected(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnBusyDetectedEvent) Handles vlib.OnBusyDetected
        MostraStatus(e.port, "(OnBusyDetected) - Ocupado")
    End Sub

    Private Sub vlib_OnCallerID(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnCallerIDEvent) Handles vlib.OnCallerID
        MostraStatus(e.port, "(OnCallerID) ID: " & e.number)
    End Sub

    Private Sub vlib_OnCalling(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnCallingEvent) Handles vlib.OnCalling
        MostraStatus(e.port, "(OnCalling) - Chamando...")
    End Sub

    ''' <summary>
    ''' Besides logging the error state, asks for the signal quality. The request only starts the
    ''' check; the value arrives later in vlib_OnGSMSignalQuality, which writes txtSignal.
    ''' </summary>
    Private Sub vlib_OnGSMError(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnGSMErrorEvent) Handles vlib.OnGSMError
        Dim Ret As Short
        MostraStatus(e.port, "(OnGSMError) - State " & e.state.ToString())
        ' Aqui podemos checar se algum problema acontece com o sinal da antenna
        Ret = vlib.GSMCheckSignalQuality(e.port)
        If Ret <> 0 Then
            MostraRetorno(e.port, Ret, "(OnGSMError) - Erro ao solicitar a qualidade do sinal")
        End If
    End Sub

    ''' <summary>
    ''' Copies the memory report into a 300-byte buffer. The return code of GSMGetMemory is ignored,
    ''' so the buffer's contents are logged whatever happened.
    ''' </summary>
    Private Sub vlib_OnGSMMemory(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnGSMMemoryEvent) Handles vlib.OnGSMMemory
        Dim sRet As String = " "
        Dim pRet As IntPtr
        pRet = AllocHGlobal(300)
        vlib.GSMGetMemory(e.port, pRet)
        sRet = PtrToStringAnsi(pRet)
        MostraStatus(e.port, "(OnGSMMemory) - " & sRet)
        FreeHGlobal(pRet)
    End Sub

    Private Sub vlib_OnGSMMemoryFull(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnGSMMemoryFullEvent) Handles vlib.OnGSMMemoryFull
        MsgBox("(OnGSMMemoryFull) - Porta " & e.port.ToString() & " com memoria cheia")
    End Sub

    ''' <summary>
    ''' The block below runs only when nDebug is nonzero. Both 300-byte buffers are allocated inside
    ''' it and freed at its end.
    ''' </summary>
    Private Sub vlib_OnGSMMessage(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnGSMMessageEvent) Handles vlib.OnGSMMessage
        ' Le Comando ultima mensagem GSM enviada
        Dim Ret As Short
        Dim sGSMComando As String = " "
        Dim sGSMMsg As String = " "
        Dim pGSMComando, pGSMMsg As IntPtr
        ' Mostra esta mensagem caso o debug esteja habilitado
        If nDebug <> 0 Then
            pGSMComando = AllocHGlobal(300)
            pGSMMsg = AllocHGlobal(300)
            ' Each read's text is logged even when the read returned an error; the error is
            ' reported first through MostraRetornoGSM.
            Ret = vlib.GSMGetLastCommand(e.port, pGSMComando)
            sGSMComando = PtrToStringAnsi(pGSMComando)
            If Ret <> 0 Then
                MostraRetornoGSM(e.port, Ret, "(OnGSMMessage) - LastCommand")
            End If
            MostraStatus(e.port, "(OnGSMMessage) - LastCommand -" & sGSMComando)
            ' Nao mostra para não poluir a tela - Faca voce um teste
            ' some a chamada desta funcao abaixo no seu programa
            Ret = vlib.GSMGetMessage(e.port, pGSMMsg)
            sGSMMsg = PtrToStringAnsi(pGSMMsg)
            If Ret <> 0 Then
                MostraRetornoGSM(e.port, Ret, "(OnGSMMessage) - Message")
            End If
            MostraStatus(e.port, "(OnGSMMessage) - Message - " & sGSMMsg)
            FreeHGlobal(pGSMMsg)
            FreeHGlobal(pGSMComando)
        End If

    End Sub

    ''' <summary>
    ''' Unlike the buffer-based getters in this file, GetCallerID returns a managed string directly,
    ''' so no unmanaged memory is needed.
    ''' </summary>
    Private Sub vlib_OnGSMOtherCall(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnGSMOtherCallEvent) Handles vlib.OnGSMOtherCall
        Dim sRet As String
        sRet = vlib.GetCallerID(e.port)
        MostraStatus(e.port, "(OnGSMOtherCall) - CallerID ->>" & sRet)
    End Sub

    ''' <summary>
    ''' The only place that sets the readiness flag to 1. State 0 clears it, and any other state
    ''' value, for example 2, marks the port ready. Every button that checks nFlagReady depends on
    ''' this event having arrived for its port.
    ''' </summary>
    Private Sub vlib_OnGSMReady(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnGSMReadyEvent) Handles vlib.OnGSMReady
        If e.state = 0 Then
            MostraStatus(e.port, "(OnGSMReady) - Porta nao OK")
            nFlagReady(e.port) = 0
        Else
            MostraStatus(e.port, "(OnGSMReady) - Porta OK")
            nFlagReady(e.port) = 1
        End If
    End Sub
    ''' <summary>
    ''' The 300-byte buffer is allocated for every OK event but filled only when e.state is 43. It
    ''' is freed on every path, including the branch that skips the read.
    ''' </summary>
    Private Sub vlib_OnGSMReturnOK(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnGSMReturnOKEvent) Handles vlib.OnGSMReturnOK
        Dim Ret As Short
        Dim sRet As String = " "
        Dim pRet As IntPtr
        pRet = AllocHGlobal(300)
        ' lista de indices de mensagens SMS
        ' chamada desde lista
        If e.state = 43 Then
            Ret = vlib.GSMGetIndexList(e.port, pRet)
            sRet = PtrToStringAnsi(pRet)
            If Ret <> 0 Then
                MostraRetorno(e.port, Ret, "(OnGSMReturnOK) - GSMGetIndexListSMS")
            End If
            ' The index list is logged even when GSMGetIndexList failed. It follows the label with
            ' no separator.
            MostraStatus(e.port, "(OnGSMReturnOK) - GSMGetIndexListSMS" & sRet)
        End If
        FreeHGlobal(pRet)
    End Sub
    ''' <summary>
    ''' The 300-byte buffer belongs to this handler and is freed once its text is read.
    ''' </summary>
    Private Sub vlib_OnGSMSignalQuality(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnGSMSignalQualityEvent) Handles vlib.OnGSMSignalQuality
        ' Result of a signal-quality request made by btnSignal, OnGSMError or OnGSMTimeout.
        Dim Ret As Short
        Dim sRet As String = " "
        Dim pRet As IntPtr
        pRet = AllocHGlobal(300)
        Ret = vlib.GSMGetSignalQuality(e.port, pRet)
        sRet = PtrToStringAnsi(pRet)
        FreeHGlobal(pRet)
        If Ret <> 0 Then
            MostraRetornoGSM(e.port, Ret, "(OnGSMSignalQuality)")
        End If
        ' Converts the returned text with -113 + 2 * n; for example a reply of "15" gives -113 +
        ' 30 = -83 in txtSignal. Convert.ToInt16 throws FormatException if the text is not a
        ' number.
        txtSignal.Text = (-113 + (2 * Convert.ToInt16(sRet))).ToString()
    End Sub

    ''' <summary>
    ''' State 0 is logged as a SIM removal. Any other state counts as an insertion and restarts the
    ''' port through GSMRestartPort.
    ''' </summary>
    Private Sub vlib_OnGSMSIM(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnGSMSIMEvent) Handles vlib.OnGSMSIM
        Dim Ret As Short
        If e.state = 0 Then
            MostraStatus(e.port, "(OnGSMSIM) - Retirou SIM Card")
        Else
            MostraStatus(e.port, "(OnGSMSIM) - Inseriu SIM Card")
            Ret = vlib.GSMRestartPort(e.port)
            If Ret <> 0 Then
                MostraRetorno(e.port, Ret, "(OnGSMSIM) - GSMRestartPort")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Logs the SMS confirmation text right after the label. The return code of
    ''' GSMGetSMSConfirmation is ignored.
    ''' </summary>
    Private Sub vlib_OnGSMSMSConfirmation(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnGSMSMSConfirmationEvent) Handles vlib.OnGSMSMSConfirmation
        Dim sRet As String = " "
        Dim pRet As IntPtr
        pRet = AllocHGlobal(300)
        vlib.GSMGetSMSConfirmation(e.port, pRet)
        sRet = PtrToStringAnsi(pRet)
        MostraStatus(e.port, "(OnGSMSMSConfirmation)" & sRet)
        FreeHGlobal(pRet)
    End Sub

    ''' <summary>
    ''' Reads the received SMS into a 300-byte buffer and logs it. A failing GSMGetSMS is reported,
    ''' but whatever text the buffer holds is still logged.
    ''' </summary>
    Private Sub vlib_OnGSMSMSReceived(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnGSMSMSReceivedEvent) Handles vlib.OnGSMSMSReceived
        Dim Ret As Short
        Dim sRet As String = " "
        Dim pRet As IntPtr
        pRet = AllocHGlobal(300)
        Ret = vlib.GSMGetSMS(e.port, pRet)
        sRet = PtrToStringAnsi(pRet)
        If Ret <> 0 Then
            MostraRetornoGSM(e.port, Ret, "(OnGSMSMSReceived) - GSMGetSMS")
        End If
        MostraStatus(e.port, "(OnGSMSMSReceived) - GSMSMS - " & sRet)
        FreeHGlobal(pRet)
    End Sub

    ''' <summary>
    ''' Re-enables the send button that btnEnviarSMS_Click disabled. This is how the button allows
    ''' one SMS in flight from this form at a time.
    ''' </summary>
    Private Sub vlib_OnGSMSMSSent(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnGSMSMSSentEvent) Handles vlib.OnGSMSMSSent
        MostraStatus(e.port, "(OnGSMSMSSent)")
        btnEnviarSMS.Enabled = True
    End Sub

    ''' <summary>
    ''' Same follow-up as OnGSMError: it asks for the signal quality, which arrives in
    ''' vlib_OnGSMSignalQuality. A failed request is logged through MostraStatus with the code
    ''' appended, not through MostraRetorno.
    ''' </summary>
    Private Sub vlib_OnGSMTimeout(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnGSMTimeoutEvent) Handles vlib.OnGSMTimeout
        Dim Ret As Short
        MostraStatus(e.port, "(OnGSMTimeout) - State " & e.state.ToString())
        Ret = vlib.GSMCheckSignalQuality(e.port)
        If Ret <> 0 Then
            MostraStatus(e.port, "(OnGSMTimeout) - Erro ao solicitar a qualidade do sinal.nRet " & CStr(Ret))
        End If
    End Sub
    Private Sub btnLimpaLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLimpaLog.Click
        memLog.Clear()
    End Sub
    ''' <summary>
    ''' Like most port buttons, refuses to act until OnGSMReady has marked the port. Each use of
    ''' txtPorta.Text goes through Convert.ToInt16, which throws on non-numeric text.
    ''' </summary>
    Private Sub btnDiscar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDiscar.Click
        Dim Ret As Short
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), " (btnDiscar_Click) - Evento OnGSMReady nao OK para a porta especificada")
            Exit Sub
        End If
        MostraStatus(Convert.ToInt16(txtPorta.Text), " (btnDiscar_Click) - Discando para: " & txtNumero.Text)
        ' A return of 0 means only that the dial was accepted. The outcome comes through
        ' OnAfterDial, OnCalling, OnAnswerDetected or OnBusyDetected.
        Ret = vlib.Dial(Convert.ToInt16(txtPorta.Text), txtNumero.Text, 100, 1)
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "Dial")
        End If
    End Sub
    ''' <summary>
    ''' Checks in order: port ready, number present, message present. The first failed check logs a
    ''' message and returns before the button is disabled.
    ''' </summary>
    Private Sub btnEnviarSMS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEnviarSMS.Click
        Dim Ret, i As Integer
        Dim mensagem As String = ""
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnEnviarSMS_Click) - Evento OnGSMReady nao OK para a porta especificada")
            Exit Sub
        End If
        If txtNumero.Text = "" Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnEnviarSMS_Click) - Insira um numero")
            Exit Sub
        End If
        If memMensagem.Text = "" Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnEnviarSMS_Click) - Insira uma mensagem")
            Exit Sub
        End If
        ' Disabled before sending. It is enabled again by vlib_OnGSMSMSSent on success, or just
        ' below when GSMSendSMS returns an error.
        btnEnviarSMS.Enabled = False
        ' Compoe mensagens multiline em uma linha
        For i = 0 To memMensagem.Lines.Count() - 1
            ' Lines are joined with no separator, so lines "Ola" and "mundo" are sent as
            ' "Olamundo".
            mensagem = mensagem + memMensagem.Lines(i)
        Next
        Ret = vlib.GSMSendSMS(Convert.ToInt16(txtPorta.Text), txtNumero.Text, mensagem)
        If Ret <> 0 Then
            MostraRetornoGSM(Convert.ToInt16(txtPorta.Text), Ret, "GSMSendSMS")
            btnEnviarSMS.Enabled = True
        Else
        End If
    End Sub

    ''' <summary>
    ''' Hangs up and then disables call progress, closing the pairing started in vlib_OnAfterDial.
    ''' The second call runs even if HangUp failed.
    ''' </summary>
    Private Sub btnDesligar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDesligar.Click
        Dim Ret As Short
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnDesligar_Click) - Evento OnGSMReady nao OK para a porta especificada")
            Exit Sub
        End If
        Ret = vlib.HangUp(Convert.ToInt16(txtPorta.Text))
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "Hangup")
        End If
        Ret = vlib.DisableCallProgress(Convert.ToInt16(txtPorta.Text))
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "DisableCallProgress")
        End If
    End Sub
    ''' <summary>
    ''' Maps the play stop status 0 to 3 to log text. Any other value matches no case and logs
    ''' nothing.
    ''' </summary>
    Private Sub vlib_OnPlayStop(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnPlayStopEvent) Handles vlib.OnPlayStop
        Select Case e.stopStatus
            Case 0
                MostraStatus(e.port, "(OnPlayStop) - A mensagem foi falada por completo (terminou normalmente)")
            Case 1
                MostraStatus(e.port, "(OnPlayStop) - A mensagem foi interrompida pelo recebimento de um dos digitos passados como parametro para interrupcao da mensagem. O digito deve ser  recuperado na propriedade Digits")
            Case 2
                MostraStatus(e.port, "(OnPlayStop) - A mensagem foi interrompida por causa de algum erro indeterminado")
            Case 3
                MostraStatus(e.port, "(OnPlayStop) - A mensagem foi interrompida pela chamada do metodo StopPlayFile")
        End Select

    End Sub

    Private Sub vlib_OnRecording(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnRecordingEvent) Handles vlib.OnRecording
        MostraStatus(e.port, "(OnRecording) - Gravando...")
    End Sub

    ''' <summary>
    ''' Same mapping for recording stops, which end what btnIniciaGravacao_Click started. Values
    ''' outside 0 to 3 log nothing.
    ''' </summary>
    Private Sub vlib_OnRecordStop(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnRecordStopEvent) Handles vlib.OnRecordStop
        Select Case e.stopStatus
            Case 0
                MostraStatus(e.port, "(OnRecordStop) - A mensagem foi interrompida com sucesso")
            Case 1
                MostraStatus(e.port, "(OnRecordStop) - A mensagem foi interrompida pelo recebimento de um dos digitos passados como parametro para interrupcao da mensagem. O digito deve ser  recuperado na propriedade Digits")
            Case 2
                MostraStatus(e.port, "(OnRecordStop) - A mensagem foi interrompida por causa de algum erro indeterminado")
            Case 3
                MostraStatus(e.port, "(OnRecordStop) - A mensagem foi interrompida pela chamada do metodo StopRecordFile ")
        End Select
    End Sub

    Private Sub vlib_OnRingDetected(ByVal sender As Object, ByVal e As AxvoicerlibLib._DvoicerlibEvents_OnRingDetectedEvent) Handles vlib.OnRingDetected
        MostraStatus(e.port, "(OnRingDetected)...")
    End Sub

    ''' <summary>
    ''' Only starts the signal check; the number is displayed later by vlib_OnGSMSignalQuality.
    ''' </summary>
    Private Sub btnSignal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSignal.Click
        Dim Ret As Short
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnSignal_Click) - Evento OnGSMReady nao OK para a porta especificada")
            Exit Sub
        End If
        Ret = vlib.GSMCheckSignalQuality(Convert.ToInt16(txtPorta.Text))
        If Ret <> 0 Then
            MostraRetornoGSM(Convert.ToInt16(txtPorta.Text), Ret, "GSMCheckSignalQuality")
        End If
    End Sub
    ' Funcao responsavel por configurar a restricao de dados em uma determinada porta
    Private Sub btnConfigurar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigurar.Click
        Dim Ret As Short
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnConfigurar_Click)- Evento OnGSMReady nao OK para a porta especificada")
            Exit Sub
        End If
        ' Para desabilitar BINA
        If optSim.Checked Then
            nRestricao = 1
        ElseIf optNao.Checked Then
            nRestricao = 0
        Else
            nRestricao = 2
        End If
        ' Desabilita thread gsm
        Ret = vlib.DisableGSMThread(Convert.ToInt16(txtPorta.Text))
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "DisableGSMThread")
        End If
        ' Configura thread gsm
        Ret = vlib.ConfigGSMThread(Convert.ToInt16(txtPorta.Text), 1, nRestricao)
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "ConfigGSMThread")
        End If
        ' Pede para habilita de novo
        Ret = vlib.EnableGSMThread(Convert.ToInt16(txtPorta.Text))
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "EnableGSMThread ")
        End If
    End Sub

    Private Sub btnIniciaGravacao_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIniciaGravacao.Click
        Dim Ret As Short
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnIniciaGravacao_Click)- Evento OnGSMReady nao OK para a porta especificada")
            Exit Sub
        End If
        ' Records to the path in txtArquivo, which Form1_Load fills with teste.wav beside the
        ' executable. The end of the recording is reported by vlib_OnRecordStop.
        Ret = vlib.RecordFile(Convert.ToInt16(txtPorta.Text), txtArquivo.Text, "")
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "RecordFile")
        End If
    End Sub

    Private Sub btnParaGravacao_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnParaGravacao.Click
        Dim Ret As Short
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnParaGravacao_Click)- Evento OnGSMReady nao OK para a porta especificada")
            Exit Sub
        End If
        Ret = vlib.StopRecordFile(Convert.ToInt16(txtPorta.Text))
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "StopRecordFile")
        End If
    End Sub

    ''' <summary>
    ''' Plays the file named in txtArquivo. The end of playback is reported by vlib_OnPlayStop. An
    ''' error is passed to MostraRetorno with an empty label.
    ''' </summary>
    Private Sub btnReproduzArquivo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReproduzArquivo.Click
        Dim Ret As Short
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnReproduzArquivo_Click) - Evento OnGSMReady nao OK para a porta especificada")
            Exit Sub
        End If
        Ret = vlib.PlayFile(Convert.ToInt16(txtPorta.Text), txtArquivo.Text, "PlayFile", 0)
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "")
        End If
    End Sub

    Private Sub btnAtender_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAtender.Click
        Dim Ret As Short
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnAtender_Click)- Evento OnGSMReady nao OK para a porta especificada")
            Exit Sub
        End If
        Ret = vlib.PickUp(Convert.ToInt16(txtPorta.Text), 100)
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "Pickup")
        End If
    End Sub

    ''' <summary>
    ''' Reads and deletes the message at the index typed in txtIndiceMgs. That text goes through
    ''' Convert.ToInt16 and throws if it is not a number.
    ''' </summary>
    Private Sub btnLerSMS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLerSMS.Click
        Dim Ret As Short
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnLerSMS_Click)- Evento OnGSMReady nao ok para a porta especificada")
            Exit Sub
        End If
        Ret = vlib.GSMReadAndDeleteSMS(Convert.ToInt16(txtPorta.Text), Convert.ToInt16(txtIndiceMgs.Text))
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "GSMReadAndDeleteSMS")
        End If
    End Sub

    ''' <summary>
    ''' Same restart that vlib_OnGSMSIM triggers on card insertion, but here it runs only on a port
    ''' already marked ready.
    ''' </summary>
    Private Sub btnRestartar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRestartar.Click
        Dim Ret As Short
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnRestartar_Click)- Evento OnGSMReady nao ok para a porta especificada")
            Exit Sub
        End If
        Ret = vlib.GSMRestartPort(Convert.ToInt16(txtPorta.Text))
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "GSMRestartPort")
        End If
    End Sub

    Private Sub btnApagarSMS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApagarSMS.Click
        Dim Ret As Short
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnApagarSMS_Click)- Evento OnGSMReady nao ok para a porta especificada")
            Exit Sub
        End If
        Ret = vlib.GSMDeleteSMS(Convert.ToInt16(txtPorta.Text), Convert.ToInt16(txtIndiceMgs.Text))
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "GSMDeleteSMS")
        End If
    End Sub

    ''' <summary>
    ''' Passes 1 as the second argument. btnListaQtdeSMS_Click calls the same method with 0.
    ''' </summary>
    Private Sub btnApagarTodosSMS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnApagarTodosSMS.Click
        Dim Ret As Short
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnApagarTodosSMS_Click) - Evento OnGSMReady nao OK para a porta especificada")
            Exit Sub
        End If
        Ret = vlib.GSMClearAllSMS(Convert.ToInt16(txtPorta.Text), 1)
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "GSMClearAllSMS")
        End If
    End Sub

    ''' <summary>
    ''' The three call-control buttons skip the nFlagReady check and always pass the result to
    ''' MostraRetorno, including 0. They differ only in the second argument: 2 here, 3 for
    ''' conference, 1 for clearing all calls.
    ''' </summary>
    Private Sub btnColocaEmEspera_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnColocaEmEspera.Click
        Dim Ret As Short
        Ret = vlib.GSMCallControl(Convert.ToInt16(txtPorta.Text), 2, 0) ' Coloca fone em espera
        MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "GSMCallControl")
    End Sub

    Private Sub btnConferencia_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConferencia.Click
        Dim Ret As Short
        Ret = vlib.GSMCallControl(Convert.ToInt16(txtPorta.Text), 3, 0) ' Coloca em modo conferencia até 5 pessoas
        MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "GSMCallControl")
    End Sub

    Private Sub btnDesligaTodas_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDesligaTodas.Click
        Dim Ret As Short
        Ret = vlib.GSMCallControl(Convert.ToInt16(txtPorta.Text), 1, 0) ' Limpa todas chamadas
        MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "GSMCallControl")
    End Sub

    ''' <summary>
    ''' Loops over every port from GetPortsCount, not just the one in txtPorta, and calls
    ''' GSMClearAllSMS with 0 on each. A failure is reported and the loop continues.
    ''' </summary>
    Private Sub btnListaQtdeSMS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnListaQtdeSMS.Click
        Dim Ret As Short
        Dim i, totalports As Short
        totalports = vlib.GetPortsCount()
        For i = 1 To totalports
            Ret = vlib.GSMClearAllSMS(i, 0)
            If Ret <> 0 Then
                MostraRetorno(i, Ret, "GSMClearAllSMS")
            End If
        Next
    End Sub

    ''' <summary>
    ''' The three option handlers keep nRestricao in step with the selection, using the same 1/0/2
    ''' mapping that btnConfigurar_Click recomputes.
    ''' </summary>
    Private Sub optSim_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optSim.CheckedChanged
        If optSim.Checked = True Then
            nRestricao = 1
        End If
    End Sub

    Private Sub optNao_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optNao.CheckedChanged
        If optNao.Checked = True Then
            nRestricao = 0
        End If
    End Sub

    Private Sub optIgnora_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optIgnora.CheckedChanged
        If optIgnora.Checked = True Then
            nRestricao = 2
        End If
    End Sub
    ''' <summary>
    ''' The buffer is allocated before the readiness check, so the early exit must free it too. That
    ''' path calls FreeHGlobal before Exit Sub.
    ''' </summary>
    Private Sub btnListaSMS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnListaSMS.Click
        Dim Ret As Short
        Dim sRet As String = " "
        Dim pRet As IntPtr
        pRet = AllocHGlobal(300)
        WriteByte(pRet, 0) ' GSMListSMS nao escreve no buffer: os indices chegam em vlib_OnGSMReturnOK
        If nFlagReady(Convert.ToInt16(txtPorta.Text)) = 0 Then
            MostraStatus(Convert.ToInt16(txtPorta.Text), "(btnListaSMS_Click) - Evento OnGSMReady nao OK para a porta especificada")
            FreeHGlobal(pRet)
            Exit Sub
        End If
        ' GSMListSMS is not passed the buffer, so the string read next is whatever the zero byte
        ' leaves there. The list itself is logged by vlib_OnGSMReturnOK.
        Ret = vlib.GSMListSMS(Convert.ToInt16(txtPorta.Text), 4)
        sRet = PtrToStringAnsi(pRet)
        If Ret <> 0 Then
            MostraRetorno(Convert.ToInt16(txtPorta.Text), Ret, "GSMListSMS")
        End If
        MostraStatus(Convert.ToInt16(txtPorta.Text), "GSMListSMS - " & sRet)
        FreeHGlobal(pRet)
    End Sub

End Class
