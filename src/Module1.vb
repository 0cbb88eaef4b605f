''' <summary>
''' Every procedure writes straight to Form1's controls, so as with any Windows Forms control,
''' callers must be on the form's UI thread.
''' </summary>
Module Module1

    ' Este módulo contém procedimentos para atualizar a caixa de texto (do form1) para ações executadas.
    ' Isso é necessário porque nos utilizamos objeto asyncrono ActiveX para comunicação serial com o sistema de
    ' voz da Voicer e necessitamos de atualizar informações assim que estas ocorram, pois a execução é paralela.
    ' Se utilizassemos a DLL nativa da Voicer, nao seria necessária a utilização deste módulo.

    ' Com uma porta em Filtrar pela porta, so entram no log as linhas dessa porta e as sem porta
    Private Function ForaDoFiltro(ByVal nPorta As Short) As Boolean
        Return Form1.txtPortaFiltro.Text <> "" And nPorta > 0 And Val(Form1.txtPortaFiltro.Text) <> nPorta
    End Function

    ' Procedimento para atualizar caixa de texto Form1.memLog com timer de mensagens: informação e porta serial
    Public Sub MostraStatus(ByVal nPorta As Short, ByVal sMess As String)
        If ForaDoFiltro(nPorta) Then Exit Sub
        Dim sCompleto As String

        ' A port of zero or less leaves out the port part; port 3 adds "(Porta 3)" after the time.
        If nPorta > 0 Then
            sCompleto = "<" & TimeOfDay() & "> - (Porta " & nPorta & ") - " & sMess
        Else
            sCompleto = "<" & TimeOfDay() & "> - " & sMess
        End If

        ' Atualiza codigo de retorno em Form1
        Form1.memLog.Text = Form1.memLog.Text & sCompleto & vbCrLf
        ' The caret must sit at the end before ScrollToCaret so that the newest line is shown.
        Form1.memLog.SelectionStart = Len(Form1.memLog.Text) ' Faz a caixa scrollar automaticamente
        Form1.memLog.ScrollToCaret()

    End Sub

    ' Procedimento para atualizar caixa de texto Form1.memLog com timer de mensagens: codigo de retorno, porta serial e mensagem
    Public Sub MostraRetorno(ByVal nPorta As Short, ByVal nRet As Integer, ByVal sTitulo As String)
        If ForaDoFiltro(nPorta) Then Exit Sub
        Dim sCompleto, sRetInfo As String
        Dim BufRet As IntPtr

        sRetInfo = " " ' Inicializa com espaco

        ' Converte codigo de retorno para string
        BufRet = Runtime.InteropServices.Marshal.AllocHGlobal(100)
        ' nRet must fit in a Short, from -32768 to 32767, or Convert.ToInt16 throws an
        ' OverflowException.
        Form1.vlib.ReturnCodeToString(Convert.ToInt16(nRet), BufRet)
        ' This reads up to the first null byte, so the text written into the 100-byte buffer must
        ' end with a null inside it.
        sRetInfo = Runtime.InteropServices.Marshal.PtrToStringAnsi(BufRet)

        If nPorta > 0 Then
            ' Mensagem completa
            sCompleto = "<" & TimeOfDay() & "> - (Porta " & nPorta.ToString() & ") - " & sTitulo & " - " & sRetInfo
        Else
            ' Mensagem completa
            sCompleto = "<" & TimeOfDay() & "> - " & sTitulo & " - " & sRetInfo
        End If

        ' Atualiza codigo de retorno em Form1
        Form1.memLog.Text = Form1.memLog.Text & sCompleto & vbCrLf
        Form1.memLog.SelectionStart = Len(Form1.memLog.Text) ' Faz a caixa scrollar automaticamente
        Form1.memLog.ScrollToCaret()

        ' The buffer is freed only after its text has been copied into sRetInfo.
        Runtime.InteropServices.Marshal.FreeHGlobal(BufRet)
    End Sub

    ' Procedimento para atualizar caixa de texto Form1.memLog com timer de mensagens: codigo de retorno, porta serial e mensagem
    Public Sub MostraRetornoGSM(ByVal nPorta As Short, ByVal nRet As Integer, ByVal sTitulo As String)
        If ForaDoFiltro(nPorta) Then Exit Sub
        Dim sCompleto, sRetInfo As String
        Dim BufRet As IntPtr

        sRetInfo = " " ' Inicializa com espaco

        ' Converte codigo de retorno para string
        BufRet = Runtime.InteropServices.Marshal.AllocHGlobal(100)
        ' GSM codes use their own conversion, with the same buffer rules as MostraRetorno.
        Form1.vlib.ReturnCodeGSMToString(Convert.ToInt16(nRet), BufRet)
        sRetInfo = Runtime.InteropServices.Marshal.PtrToStringAnsi(BufRet)

        If nPorta > 0 Then
            ' Mensagem completa
            sCompleto = "<" & TimeOfDay() & "> - (Porta " & nPorta.ToString() & ") - " & sTitulo & " - " & sRetInfo
        Else
            ' Mensagem completa
            sCompleto = "<" & TimeOfDay() & "> - " & sTitulo & " - " & sRetInfo
        End If

        ' Atualiza codigo de retorno em Form1
        Form1.memLog.Text = Form1.memLog.Text & sCompleto & vbCrLf
        Form1.memLog.SelectionStart = Len(Form1.memLog.Text) ' Faz a caixa scrollar automaticamente
        Form1.memLog.ScrollToCaret()

        Runtime.InteropServices.Marshal.FreeHGlobal(BufRet)
    End Sub


End Module
