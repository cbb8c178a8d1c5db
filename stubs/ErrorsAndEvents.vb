' Stand-in for the host's ErrorsAndEvents library: its status log writer and the session records
' that the host hands to a translator and reads back after a translation.
Namespace ErrorsAndEvents

    Public Class ErrorLogger
        ''' <summary>
        ''' Appends one line to the log file. Mode -1 opens a block, 1 and 3 close one, and 2 writes
        ''' the text without a timestamp.
        ''' </summary>
        Public Sub WriteToStatusLogFile(ByVal logfile As String, ByVal text As String, ByVal mode As Integer)
            Dim line As String = text
            If mode = -1 Then line = "[begin] " & line
            If mode = 1 Or mode = 3 Then line = "[end] " & line
            If mode <> 2 Then line = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & line
            IO.File.AppendAllText(logfile, line & Environment.NewLine)
        End Sub
    End Class

    Public Class Dcs_DataPullSessionInfo
        Public Class MEASTYPE
            Public MeasName As String
            Public MeasDir As String
            Public nom As Double
            Public ldl As Double
            Public udl As Double
            Public lrl As Double
            Public url As Double
            Public actl As Double
        End Class
    End Class

    ''' <summary>
    ''' One sample of a data pull session, as the translator reports it back to the host.
    ''' </summary>
    Public Class Dcs_DataPullSession_ChildInfo
        Public TranslationStartDateTime As Date
        Public TranslationEndDateTime As Date
        Public LoadEndDateTime As Date
        Public FileFormatValidity As String
        Public DPSessionParentID As Integer
        Public LoadType As String
        Public S_SequenceNumber As String
        Public S_DateTime As Date
        Public S_LIST_AUX_HEADERS As New ArrayList
        Public S_LIST_AUX_VALUES As New ArrayList
        Public NumNominals As Integer
        Public Status As Integer
        Public ReportSentMessage As String
        Public FeaturesRead As Integer
        Public FeaturesLoaded As Integer
        Public NumFeatureMatch As Integer
        Public NumProximityMatch As Integer
        Public NumInSpecMatch As Integer
        Public ConnString As String

        Public Sub InitChild(ByVal connString As String)
            Me.ConnString = connString
        End Sub
    End Class

End Namespace
