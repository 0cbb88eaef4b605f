' Stand-in da VoicerLib: argumentos dos eventos do controle Axvoicerlib (ver Axvoicerlib.vb).
' Cada classe tem a porta e, onde o Form1 le, state, number ou stopStatus.

Public Class _DvoicerlibEvents_OnAfterDialEvent
    Public port As Short
End Class

Public Class _DvoicerlibEvents_OnAnswerDetectedEvent
    Public port As Short
End Class

Public Class _DvoicerlibEvents_OnBusyDetectedEvent
    Public port As Short
End Class

Public Class _DvoicerlibEvents_OnCallerIDEvent
    Public port As Short
    Public number As String
End Class

Public Class _DvoicerlibEvents_OnCallingEvent
    Public port As Short
End Class

Public Class _DvoicerlibEvents_OnGSMErrorEvent
    Public port, state As Short
End Class

Public Class _DvoicerlibEvents_OnGSMMemoryEvent
    Public port As Short
End Class

Public Class _DvoicerlibEvents_OnGSMMemoryFullEvent
    Public port As Short
End Class

Public Class _DvoicerlibEvents_OnGSMMessageEvent
    Public port As Short
End Class

Public Class _DvoicerlibEvents_OnGSMOtherCallEvent
    Public port As Short
End Class

Public Class _DvoicerlibEvents_OnGSMReadyEvent
    Public port, state As Short
End Class

Public Class _DvoicerlibEvents_OnGSMReturnOKEvent
    Public port, state As Short
End Class

Public Class _DvoicerlibEvents_OnGSMSignalQualityEvent
    Public port As Short
End Class

Public Class _DvoicerlibEvents_OnGSMSIMEvent
    Public port, state As Short
End Class

Public Class _DvoicerlibEvents_OnGSMSMSConfirmationEvent
    Public port As Short
End Class

Public Class _DvoicerlibEvents_OnGSMSMSReceivedEvent
    Public port As Short
End Class

Public Class _DvoicerlibEvents_OnGSMSMSSentEvent
    Public port As Short
End Class

Public Class _DvoicerlibEvents_OnGSMTimeoutEvent
    Public port, state As Short
End Class

Public Class _DvoicerlibEvents_OnPlayStopEvent
    Public port, stopStatus As Short
End Class

Public Class _DvoicerlibEvents_OnRecordingEvent
    Public port As Short
End Class

Public Class _DvoicerlibEvents_OnRecordStopEvent
    Public port, stopStatus As Short
End Class

Public Class _DvoicerlibEvents_OnRingDetectedEvent
    Public port As Short
End Class
