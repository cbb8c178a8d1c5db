''' <summary>
''' Does the host's part for one export: sets up the translator as the grab engine does, calls
''' Translate and prints what it reports back for each sample.
''' </summary>
Module Program
    ''' <summary>
    ''' Two arguments are needed; exit code 2 means a usage error, 1 means Translate gave back no
    ''' samples, and 0 means the samples were printed.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: Example.exe <data file> <config file> [actual|nominal|trace] [validation rule id] [upload path]")
            Return 2
        End If
        ' Only "nominal" and "trace" change the header below, so a missing or other third argument
        ' runs an actual load; lowercasing lets "Nominal" work too.
        Dim mode As String = If(args.Length > 2, args(2).ToLower, "actual")
        ' At level 1 the translator writes its status messages to the log file set below.
        dcsGrabEngNET.GrabEng.glbDebugLev = 1
        Dim plugin As New dgQDM_DB1_B.dgTranslator_Plugin
        plugin.FileName = args(0)
        plugin._strOrigFileName = args(0)
        plugin.LogFile = args(0) & ".log"
        plugin.ConnString = "example"
        plugin._Sessionid = 1
        plugin._ValidationRule_ID = If(args.Length > 3, CInt(args(3)), 0)
        ' Translate takes the config path from defPLANT after the CFG_MACRO_FILE: prefix; without
        ' the prefix it returns -1 and gives no samples.
        plugin._HeaderRec.defPLANT = "CFG_MACRO_FILE:" & args(1)
        ' An upload path overrides any batch column: "Line3;BATCHID:7" puts ";Line3;BATCHID:7" on
        ' every exported line.
        plugin._HeaderRec.defPath = If(args.Length > 4, args(4), "")
        plugin._HeaderRec.IsNominal = If(mode = "nominal", 1, 0)
        If mode = "trace" Then plugin._HeaderRec.defOutFileType = "dgouthtml"
        ' ExportData skips a sample whose sequence number and date this CSV already holds, so
        ' rerunning the same file adds no lines.
        plugin._HeaderRec.defOutFileName = args(0) & ".db.csv"

        Dim samples() As ErrorsAndEvents.Dcs_DataPullSession_ChildInfo = Nothing
        Console.WriteLine("Translate returned " & plugin.Translate(samples))
        If samples Is Nothing Then Return 1
        For Each sample In samples
            Console.WriteLine("sample {0}  date {1:yyyy-MM-dd HH:mm:ss}  status {2}  {3}  features read {4}, loaded {5}",
                              sample.S_SequenceNumber, sample.S_DateTime, sample.Status, sample.FileFormatValidity, sample.FeaturesRead, sample.FeaturesLoaded)
            ' Headers and values are parallel lists, so index i pairs each header with its value.
            For i = 0 To sample.S_LIST_AUX_HEADERS.Count - 1
                Console.WriteLine("  {0}: {1}", sample.S_LIST_AUX_HEADERS(i), sample.S_LIST_AUX_VALUES(i))
            Next
            If Not String.IsNullOrEmpty(sample.ReportSentMessage) Then Console.WriteLine("  message: " & sample.ReportSentMessage)
        Next
        Return 0
    End Function
End Module
