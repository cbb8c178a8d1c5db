' Stand-in for the host's dgBASE_TRANS library: the base class of a translator plug-in, with the
' members that the host sets before it calls Translate. ExportData stands in for the system's
' database and writes the measurements to a CSV file instead.
Namespace dgBASE_TRANS

    Public MustInherit Class dgBASE_TRANS_Plugin
        Public FileName As String
        Public _strOrigFileName As String
        Public LogFile As String
        Public ConnString As String
        Public _Sessionid As Integer
        Public _ValidationRule_ID As Integer
        Public _HeaderRec As New PluginInterface.PluginCommon.HeadRecType
        ''' <summary>
        ''' The part's known nominals; slot 0 is Nothing when none are known.
        ''' </summary>
        Public _ValidMeasArray(0) As ErrorsAndEvents.Dcs_DataPullSessionInfo.MEASTYPE

        Public ReadOnly Property OriginalFileName As String
            Get
                Return _strOrigFileName
            End Get
        End Property

        Public ReadOnly Property defHeader As PluginInterface.PluginCommon.HeadRecType
            Get
                Return _HeaderRec
            End Get
        End Property

        Public MustOverride Function Translate(ByRef SampleArray() As ErrorsAndEvents.Dcs_DataPullSession_ChildInfo) As Integer

        ''' <summary>
        ''' Appends one line per measurement to the header's defOutFileName and returns the number
        ''' written. When that file already holds a sample with the same sequence number and date,
        ''' nothing is written and 0 is returned.
        ''' </summary>
        Public Function ExportData(ByVal samples() As ErrorsAndEvents.Dcs_DataPullSession_ChildInfo, ByVal measArray() As ErrorsAndEvents.Dcs_DataPullSessionInfo.MEASTYPE,
                                   ByVal sequenceNumber As String, ByVal sampleDate As String, ByVal header As PluginInterface.PluginCommon.HeadRecType,
                                   ByVal logfile As String, ByVal origFileName As String, ByVal connString As String, ByVal isNominal As Boolean) As Integer
            Dim key As String = sequenceNumber & "," & sampleDate & ","
            If IO.File.Exists(header.defOutFileName) AndAlso IO.File.ReadAllLines(header.defOutFileName).Any(Function(l) l.StartsWith(key)) Then Return 0
            Dim aux As String = ""
            For Each value In samples(0).S_LIST_AUX_VALUES
                aux &= "," & value
            Next
            Dim lines As New List(Of String)
            For Each m In measArray
                lines.Add(key & String.Join(",", header.defPath, MeasText(m), If(isNominal, "Nominal", "Actual")) & aux)
            Next
            IO.File.AppendAllLines(header.defOutFileName, lines)
            Return lines.Count
        End Function

        ''' <summary>
        ''' Appends one line per measurement to outFileName, creating the file when absent.
        ''' </summary>
        Public Sub ExportData_DB2CSV(ByVal samples() As ErrorsAndEvents.Dcs_DataPullSession_ChildInfo, ByVal measArray() As ErrorsAndEvents.Dcs_DataPullSessionInfo.MEASTYPE,
                                     ByVal sequenceNumber As String, ByVal sampleDate As String, ByVal header As PluginInterface.PluginCommon.HeadRecType,
                                     ByVal logfile As String, ByVal origFileName As String, ByVal outFileName As String)
            IO.File.AppendAllLines(outFileName, measArray.Select(Function(m) String.Join(",", sequenceNumber, sampleDate, MeasText(m))))
        End Sub

        ' name, direction, nominal, lower and upper limit, actual
        Private Shared Function MeasText(ByVal m As ErrorsAndEvents.Dcs_DataPullSessionInfo.MEASTYPE) As String
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Return String.Join(",", m.MeasName, m.MeasDir, m.nom.ToString(inv), m.ldl.ToString(inv), m.udl.ToString(inv), m.actl.ToString(inv))
        End Function
    End Class

End Namespace
