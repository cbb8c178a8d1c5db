' Stand-in for the host's dcsGrabEngNET library (the grab engine): only its shared log level.
Namespace dcsGrabEngNET

    Public Class GrabEng
        ''' <summary>
        ''' The host's log level: a status message is written when this is at least its level.
        ''' </summary>
        Public Shared glbDebugLev As Integer
    End Class

End Namespace
