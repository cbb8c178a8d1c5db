Imports ErrorsAndEvents
Imports PluginInterface
Imports dcsGrabEngNET
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports dgBASE_TRANS.dgBASE_TRANS_Plugin

''' <summary>
''' Translator for column-mapped measurement exports. It finds the header row named in the config,
''' then turns each data row into a sample with JSN, date, batch, aux values and one actual per
''' feature column.
''' </summary>
Public Class dgTranslator_Plugin
    Inherits dgBASE_TRANS.dgBASE_TRANS_Plugin

    Public ReadOnly TranslatorName As String = "dgQdm_DB1_B"
    Public ReadOnly Version As String = "1.0.0.3" 'this version handles all reading from the config file

    Private _dgTYPE As String = "DGMACROINTERPRETV1"
    Protected _dataspecific_configfile As String
    Protected _deviationbased As Boolean = False
    Protected MAX_AUX_FIELDS As Integer = 10
    Protected fRequired_Proximity As Double = 30.0
    Protected fRequired_InProximityPercentage As Double = 80.0
    Protected fRequired_MeasNameMatch As Double = 80.0
    Protected fRequired_InSpec As Double = 0.0 'no listing of required nominals
    Private DECIMAL_SEPERATOR As Char = "."c
    Private LIST_SEPERATOR As Char = ","c
    'GLOBAL TRANSLATOR SETTINGS AND VARIABLES: 
    Dim LoggingSB As New StringBuilder
    Dim TRACE_COLOR As String = "class='trace'"
    Dim MEASNAME_COLOR As String = "class='measname'"
    Dim MEASDIR_COLOR As String = "class='measdir'"
    Dim MEASACTL_COLOR As String = "class='actl'"
    Dim MEASNOM_COLOR As String = "class='nom'"
    Dim MEASLSL_COLOR As String = "class='lsl'"
    Dim MEASUSL_COLOR As String = "class='usl'"
    Dim MEASDESC_COLOR As String = "class='description'"
    ''' <summary>
    ''' This is the actual given to features whose cell is empty.
    ''' </summary>
    Private dblNULLVALUE As Double = 99999999.0

    Private Enum error_code As Integer
        general_failure = -1
        config_missing = -20
        config_invalid = -21
    End Enum

    Public Property dgTYPE() As String
        Get
            Return Me._dgTYPE
        End Get
        Set(ByVal value As String)
            Me._dgTYPE = value
        End Set
    End Property
    Public Property VALIDATION_Required_Proximity() As Double
        Get
            Return fRequired_Proximity
        End Get
        Set(ByVal value As Double)
            fRequired_Proximity = value
        End Set
    End Property
    Public Property VALIDATION_Required_MeasNameMatch() As Double
        Get
            Return fRequired_MeasNameMatch
        End Get
        Set(ByVal value As Double)
            fRequired_MeasNameMatch = value
        End Set
    End Property

    Public Property VALIDATION_Required_InProximityPercentage() As Double
        Get
            Return fRequired_InProximityPercentage
        End Get
        Set(ByVal value As Double)
            fRequired_InProximityPercentage = value
        End Set
    End Property
    Public Property VALIDATION_Required_Required_InSpec() As Double
        Get
            Return fRequired_InSpec
        End Get
        Set(ByVal value As Double)
            fRequired_InSpec = value
        End Set
    End Property
    Public Property DATASPECIFIC_CONFIGFILE() As String
        Get
            Return Me._dataspecific_configfile
        End Get
        Set(ByVal value As String)
            Me._dataspecific_configfile = value
        End Set
    End Property
    Public Property DEVIATIONBASED() As Boolean
        Get
            Return Me._deviationbased
        End Get
        Set(ByVal value As Boolean)
            Me._deviationbased = value
        End Set
    End Property
    ''' <summary>
    ''' Sets the list and decimal separators from XPOS lines, and ignores every line before the
    ''' first one. The ByRef parameters shadow the fields of the same name, so only the caller's
    ''' variables change. Returns True once a value showed a decimal mark or a line started with
    ''' XPOS,,,.
    ''' </summary>
    Private Function determineAndSet_FileCulture(ByVal FileName As String, ByRef DECIMAL_SEPERATOR As Char, ByRef LIST_SEPERATOR As Char) As Boolean
        'Use the XPOS data to determine the decimal and list seperators used in the file
        Dim tmp_str As String = ""
        Dim rVal As Boolean = False

        Using rStr As New StreamReader(FileName)
            Do Until rStr.EndOfStream
                tmp_str = rStr.ReadLine
                ' DCSDB2 header lines are skipped before the XPOS check.
                If tmp_str.StartsWith("DCSDB2 v") Then
                    Continue Do
                End If
                If tmp_str.StartsWith("XPOS") Then
                    ' XPOS,,, means a comma-separated file whose numbers use a dot. A dot anywhere
                    ' in the line ends the scan.
                    If tmp_str.StartsWith("XPOS,,,") Then 'this header describes a column seperator that is the comma
                        LIST_SEPERATOR = ","c
                        'this file indicates that the numbers in DB1 format will separate the decimal with . even in non US language versions
                        DECIMAL_SEPERATOR = "."c
                        rVal = True
                        If Not (tmp_str.Contains(".")) Then
                            'check for special condition of XPOS,,,,; or XPOS;;; - the contents of the first data field will tell us something about the decimal seperator 
                        Else
                            rVal = True
                            Exit Do
                        End If
                    ElseIf tmp_str.StartsWith("XPOS;;;") Then
                        ' Any other XPOS line keeps the list separator passed in.
                        LIST_SEPERATOR = ";"c
                    End If

                    Dim tmp_arr() As String = tmp_str.Split(LIST_SEPERATOR)
                    For Each val As String In tmp_arr
                        If val.Trim = "XPOS" OrElse val.Trim = "" Then
                            Continue For
                        End If
                        ' The dot is tested first, and the first value with any mark decides, so
                        ' XPOS;;;12,5 gives list ; and decimal comma.
                        If val.Contains(".") Then 'if any decimal mark is present - mark it
                            DECIMAL_SEPERATOR = "."c
                            rVal = True
                            Exit Do
                        ElseIf val.Contains(",") Then
                            'one might need to user geman culture to convert the number then?
                            DECIMAL_SEPERATOR = ","c
                            rVal = True
                            Exit Do
                        End If
                    Next

                End If
            Loop
        End Using

        Return rVal
    End Function

#Region "Compliance Validation"
    Public Overrides Function Translate(ByRef SampleArray() As ErrorsAndEvents.Dcs_DataPullSession_ChildInfo) As Integer
        Return dgTranslate(SampleArray)
    End Function

#End Region

    ''' <summary>
    ''' Reads one measurement export into SampleArray, one sample per data row after the header row,
    ''' or only the first row for nominal loads and trace runs. It returns -1 before any sample is
    ''' made when defPLANT, the config file or FileName is missing. Otherwise it returns the result
    ''' of the last exportSample call, or 0 if none ran.
    ''' </summary>
    Private Function dgTranslate(ByRef SampleArray() As ErrorsAndEvents.Dcs_DataPullSession_ChildInfo) As Integer
        Dim rVal As Integer = -1
        AddStatusLog("Translator:" & TranslatorName & "v." & Version, LogFile, dcs_Stdio.dcsLogLevel.minimal, dcs_Stdio.dcsLogLevel.minimal)

        'COMPLETE - parse the dataspecific config information which will be loaded into a structure listing the column of interest
        'COMPLETE - parse each line and determine the JSN/Serial number to look for... - for DB1 format, this will be in the 'serial' column.
        'record the date field of the data

        If defHeader.defPLANT Is Nothing Then
            ' defPLANT carries the config file path, so without it nothing can be read and no
            ' sample entry is made.
            Return error_code.general_failure '-1
        End If
        If defHeader.defPLANT.Contains("CFG_MACRO_FILE:") Then
            ' The path is everything after the first 15 characters, so CFG_MACRO_FILE: is expected
            ' at the start of defPLANT; CFG_MACRO_FILE: x.cfg gives x.cfg.
            _dataspecific_configfile = defHeader.defPLANT.Substring("CFG_MACRO_FILE:".Length).Trim
        Else
            _dataspecific_configfile = ""
        End If
        AddStatusLog("##DEBUG##  config_file:" & _dataspecific_configfile, LogFile, dcs_Stdio.dcsLogLevel.extensive)

        Dim custcfg As New trans_cust_config
        Try
            If String.IsNullOrEmpty(_dataspecific_configfile) Then
                Throw New Exception("This translator requires a configuration file")
            End If
            If System.IO.File.Exists(_dataspecific_configfile) = False Then
                Throw New Exception("Required configuration file not found: " & _dataspecific_configfile)
            End If
            If String.IsNullOrEmpty(FileName) Then
                Throw New Exception("Parameter 'FileName' is blank")
            End If
        Catch ex As Exception
            AddStatusLog("***error: " & ex.Message, LogFile, dcs_Stdio.dcsLogLevel.minimal)
            AddStatusLog("***error: " & ex.StackTrace, LogFile, dcs_Stdio.dcsLogLevel.minimal)
            Return error_code.general_failure
        End Try

        Dim DATE_FORMAT As String = "dd/MM/yyyy HH:mm:ss" 'default value - you can override this with settings from the Defaults section of the config file
        AddStatusLog("   Expecting date time in format: " & DATE_FORMAT, LogFile, dcs_Stdio.dcsLogLevel.minimal)


        'DEBUGGING VERSION
        Dim dgtrace_csv As New StringBuilder
        dgtrace_csv.Length = 0
        Dim create_dgtrace_file As Boolean = False
        ' An output type beginning with dgouthtml switches to trace mode: cell spans are recorded
        ' and only the first data row is exported.
        If _HeaderRec.defOutFileType.ToString.ToLower.StartsWith("dgouthtml") Then
            create_dgtrace_file = True
        End If

        Dim parse_array As New List(Of ParseArrayType)
        Dim bAllrecords_get_positions As Boolean
        If create_dgtrace_file Then
            parse_array = New List(Of ParseArrayType)
            bAllrecords_get_positions = True
        End If

        Dim FileEncoding As System.Text.Encoding = System.Text.Encoding.UTF8 'default value - GCF file uses "iso-8859-1"
        FileEncoding = System.Text.Encoding.GetEncoding("iso-8859-1")

        Dim DEFAULT_SEPERATOR As Char = ","c
        Dim SEPERATOR As Char = DEFAULT_SEPERATOR 'default value - however the config can set this to the SEMICOLON ";"

        'make sure that the parse array is repopulated if there is more than one record in the file 


        Dim bGather_nominal_info = False
        If defHeader.IsNominal = 1 Or _ValidMeasArray(0) Is Nothing Then
            'Gather dimension descriptions and USL/LSL/Nom information
            bGather_nominal_info = True
        End If

        Dim linedata As String = "" 'the data from the current record

        Dim FeatList_with_nominals = 0

        Dim bSingleFile As Boolean = defHeader.defSINGLEOUTFILE <> 0

        '**************************************************************************************************
        '**************************************************************************************************
        '****** NEW parsing code for this custom translator ***** with output to DCSDB2v5              ****
        '**************************************************************************************************
        '**************************************************************************************************

        'Data structures used to hold all the values for each of the samples - used to fill in the sampleArray() at the end of the translation
        Dim MeasListI As New List(Of meas_with_index)

        Dim LastWriteTime As String
        ' The source file's write time is the fallback sample date when a row has no date or its
        ' date cannot be parsed.
        LastWriteTime = System.IO.File.GetLastWriteTime(_strOrigFileName).ToString
        Dim FileWriteTime As String = LastWriteTime
        Dim S_DateTime As DateTime = Now() 'will b e overriden by the JSN date/time in the file itself

        Dim JSN_col_index = -1
        Dim date_col_index = -1
        Dim datetime_col_index = -1
        Dim time_col_index = -1
        Dim firstmeas_col_index = -1
        Dim lastmeas_col_index = -1
        Dim S_SequenceNumber = ""
        Dim sample_jsn As String = ""
        Dim filebase As String = IO.Path.GetFileName(_strOrigFileName)
        Dim record_count As Integer = -1
        Dim S_LIST_AUX_HEADERS As New ArrayList
        Dim S_LIST_AUX_VALUES As New ArrayList
        Dim DATE_PARSING_FORMAT As String = ""
        Dim TIME_PARSING_FORMAT As String = ""
        Dim SAMPLE_DATE_FORMAT As String = ""
        Dim datestring As String = ""

        Dim aux_col_index = -1
        Dim batch_col_index = -1
        Dim feat_dir = "m"

        '1 - Parse any parameters in the config file - set variables to default values or override if present
        If custcfg.ReadConfig(_dataspecific_configfile) >= 0 Then
            'update any variables that custcfg contains...
            If custcfg.JSN_COL.column_index > -1 Then JSN_col_index = custcfg.JSN_COL.column_index
            If custcfg.DATETIME_COL.column_index > -1 Then datetime_col_index = custcfg.DATETIME_COL.column_index
            If custcfg.DATE_COL.column_index > -1 Then date_col_index = custcfg.DATE_COL.column_index
            If custcfg.TIME_COL.column_index > -1 Then time_col_index = custcfg.TIME_COL.column_index
            If custcfg.COL_FIRSTMEAS > -1 Then firstmeas_col_index = custcfg.COL_FIRSTMEAS - 1 'array is 0 based - config is 1 based.
            If custcfg.COL_LASTMEAS > -1 Then lastmeas_col_index = custcfg.COL_LASTMEAS
            DATE_PARSING_FORMAT = custcfg.DATE_COL.format_string
            TIME_PARSING_FORMAT = custcfg.TIME_COL.format_string
            SAMPLE_DATE_FORMAT = custcfg.DATETIME_COL.format_string

            AddStatusLog(" ReadConfig() Ok", LogFile, dcs_Stdio.dcsLogLevel.extensive)
        Else
            AddStatusLog("##DEBUG##  Error in config file", LogFile, dcs_Stdio.dcsLogLevel.extensive)
            ' This throw is outside the Try below, so it reaches the caller and no sample entry is
            ' created for the file.
            Throw New Exception("Error in config file")
        End If

        Dim iCurrentSampleJSN As Integer = 0
        '2 - Gather sample, meas name, avg, LSL, USL
        '2.5 - Setup Mapping for nominal file - read JSN of each sample.
        ';%!;Set up export mapping'
        Dim idSingleOutFile As Integer = 8
        ' This is a field-by-field copy of the incoming header. Only its defPath is rewritten per
        ' row, with the batch appended.
        Dim newHeader As New PluginInterface.PluginCommon.HeadRecType
        newHeader.defPARTID = defHeader.defPARTID
        newHeader.defDATIME = defHeader.defDATIME
        newHeader.dtDATIME = defHeader.dtDATIME
        newHeader.defPLANT = defHeader.defPLANT
        newHeader.defOPERATOR = defHeader.defOPERATOR
        newHeader.defCMM = defHeader.defCMM
        newHeader.defCMMPROG = defHeader.defCMMPROG
        newHeader.defSHIFT = defHeader.defSHIFT ' : Shift
        newHeader.defTOOL = defHeader.defTOOL
        newHeader.defPath = defHeader.defPath
        newHeader.defOutFileFormat = defHeader.defOutFileFormat
        newHeader.defOutFileName = defHeader.defOutFileName
        newHeader.defOutFileType = defHeader.defOutFileType
        newHeader.defSINGLEOUTFILE = defHeader.defSINGLEOUTFILE
        newHeader.defVEHFAM = defHeader.defVEHFAM ' FAM
        newHeader.defTCPIP = defHeader.defTCPIP ' IPADDRESS
        newHeader.defSUPCODE = defHeader.defSUPCODE ' Supplier Manufacturing Code
        newHeader.defRELORG = defHeader.defRELORG ' Releasing Organization
        newHeader.defLAB = defHeader.defLAB 'LAB
        newHeader.defDIVISION = defHeader.defDIVISION ' Unit Number
        newHeader.defDATAMEASTYPE = defHeader.defDATAMEASTYPE ' XYZMeas
        newHeader.defBUILDTYPE = defHeader.defBUILDTYPE ' Build Type
        newHeader.defPROGRAM = defHeader.defPROGRAM '  Program name
        newHeader.defDATASETNAME = defHeader.defDATASETNAME ' Data SET
        newHeader.defDATASOURCE_ID = defHeader.defDATASOURCE_ID
        newHeader.defPARTNUM_ID = defHeader.defPARTNUM_ID
        newHeader.defDATASET_ID = defHeader.defDATASET_ID
        newHeader.defDEVICE_ID = defHeader.defDEVICE_ID
        newHeader.IsNominal = defHeader.IsNominal 'IsNominal

        Dim newBatchID As Int32 = 1
        ' batchID_as_int64 starts at 1 and is not reset per row. A row with an empty batch cell
        ' keeps the previous row's value, and without a batch column every sample gets BATCHID:1
        ' unless the upload path named one.
        Dim batchID_as_int64 As Int64 = newBatchID
        'for each row - use  #8 to Parse out the date, time, JSN, and DESCRIPTION of each measurement...
        'if there is a date_time column/s - use that rather than the LastWriteTime
        Dim defpathnobatchID = newHeader.defPath
        Dim batchID_from_uploadname As Boolean = False
        AddStatusLog("DefPath - looking for BATCH name: " & newHeader.defPath, LogFile, dcs_Stdio.dcsLogLevel.extensive)
        If newHeader.defPath.Contains(";BATCHID:") Then
            defpathnobatchID = ""

            For Each tmpSection As String In newHeader.defPath.Split(";"c)
                If tmpSection.Contains("BATCHID:") Then
                    ' With defPath A;B;BATCHID:7 the batch becomes 7 and defpathnobatchID becomes
                    ' ;A;B, since each kept section gains a leading semicolon. If the number does
                    ' not parse, TryParse sets newBatchID to 0 and the section is still dropped.
                    If Int32.TryParse(tmpSection.Substring("BATCHID:".Length), newBatchID) Then
                        batchID_from_uploadname = True
                        Debug.Print("LINE 238 BATCH ID: " & newBatchID)
                        AddStatusLog("BATCH ID from upload: " & newBatchID, LogFile, dcs_Stdio.dcsLogLevel.extensive)
                    End If
                Else
                    defpathnobatchID &= ";" & tmpSection
                End If
            Next
        End If

        Dim MeasName As String = ""
        Dim MeasDir As String
        Dim MeasDescr As String

        Try
            ' record_count goes from -1 to 0 so a sample entry exists in slot 0, giving the Catch
            ' an entry to mark if reading fails.
            record_count += 1

            '3 - foreach unique dataset - pass a call to 'translation'
            ReDim Preserve SampleArray(record_count) 'increment the number of samples in the array 
            AddStatusLog("###DEBUG### currentSample=" & record_count, LogFile, dcs_Stdio.dcsLogLevel.extensive)
            SampleArray(record_count) = New Dcs_DataPullSession_ChildInfo
            SampleArray(record_count).TranslationStartDateTime = Now
            SampleArray(record_count).TranslationEndDateTime = Now
            SampleArray(record_count).FileFormatValidity = "Invalid"
            SampleArray(record_count).DPSessionParentID = _Sessionid
            SampleArray(record_count).InitChild(ConnString)
            If _HeaderRec.IsNominal = 1 Then SampleArray(record_count).LoadType = "Nominal" Else SampleArray(record_count).LoadType = "Actual"

            SampleArray(record_count).S_SequenceNumber = sample_jsn
            AddStatusLog("###DEBUG### LoadType=" & SampleArray(record_count).LoadType, LogFile, dcs_Stdio.dcsLogLevel.extensive)
            AddStatusLog("###DEBUG### S_SequenceNumber=" & SampleArray(record_count).S_SequenceNumber, LogFile, dcs_Stdio.dcsLogLevel.extensive)


            'Set header and get ready to gather samples...
            Dim file_line_number As Integer = 0
            Dim bGathering_samples As Boolean = False 'finished setting up 

            Dim seperator_char As Char = ","c

            Dim aData() As String 'holds the split up data array
            Dim MeasCol() As String 'holds the header arary with meas names and descriptors

            Dim _ColumnCount_Max As Integer = -1

            Using rStr As New StreamReader(FileName, FileEncoding)

                ' record_count is set back to -1 here, so the first data row raises it to 0 and
                ' replaces the initial entry in slot 0. If the header row is never matched,
                ' record_count stays -1 until the check after the loop.
                record_count = -1
                Do Until rStr.EndOfStream

                    linedata = rStr.ReadLine()
                    file_line_number += 1

                    ' Spans are rebuilt for every line before it is used, so trace positions
                    ' always refer to the current line. They split on the same comma as
                    ' linedata.Split, so span n matches cell n.
                    If create_dgtrace_file = True Then
                        'create seperate delimiter character array based on the table delimiter (if define din the config file)
                        'this will set a global variable ParseArray()
                        GetColumnsStartEndFromString_consecutiveDelimiters(parse_array, linedata, SEPERATOR)

                    End If

                    Dim bDataHeaderFound As Boolean = False

                    ' Once the header row has been matched, every later line is a data row. This
                    ' block always ends with Exit Do or Continue Do, so the header check below
                    ' only runs until then.
                    If bGathering_samples Then 'this is probably a tab or some other delimited file with a single header area
                        ' Blank lines and rows whose first cell is empty are skipped and make no
                        ' sample.
                        If linedata.Trim = "" Or linedata.Trim.StartsWith(",") = True Then Continue Do
                        ';%!;Load the meas name information'

                        aData = linedata.Split(seperator_char)
                        ' Each data row grows SampleArray by one, and the first row reuses slot 0.
                        record_count += 1 'start first sample
                        AddStatusLog("###DEBUG### currentSample=" & record_count, LogFile, dcs_Stdio.dcsLogLevel.extensive)
                        'start marking samples
                        ReDim Preserve SampleArray(record_count) 'increment the number of samples in the array 
                        SampleArray(record_count) = New Dcs_DataPullSession_ChildInfo
                        SampleArray(record_count).TranslationStartDateTime = Now
                        SampleArray(record_count).TranslationEndDateTime = Now
                        SampleArray(record_count).FileFormatValidity = "Invalid"
                        SampleArray(record_count).DPSessionParentID = _Sessionid
                        SampleArray(record_count).InitChild(ConnString)
                        If _HeaderRec.IsNominal = 1 Then SampleArray(record_count).LoadType = "Nominal" Else SampleArray(record_count).LoadType = "Actual"
                        AddStatusLog("###DEBUG### LoadType=" & SampleArray(record_count).LoadType, LogFile, dcs_Stdio.dcsLogLevel.extensive)
                        AddStatusLog("###DEBUG### S_SequenceNumber=" & SampleArray(record_count).S_SequenceNumber, LogFile, dcs_Stdio.dcsLogLevel.extensive)

HandleStartData:        'add all the samples as samples with new measurement indexes
                        'for each sample - get "meaningful" column name - export with the current JSN only - obtain the Nominal specs from the JSN from the previous line as well...

                        '@@@@@@@@@@@@@@@@ Line by line parsing:
                        'parse the row data - for each row, the JSN = S_SEQUENCENUMBER, the date = 'S_datetime, 
                        ';%!; Parse the data

                        sample_jsn = aData(JSN_col_index)
                        datestring = ""
                        LastWriteTime = FileWriteTime

                        If create_dgtrace_file = True Then
                            dgtrace_csv.AppendFormat("{0},{1},{2},{3},{4};", file_line_number - 1, parse_array(JSN_col_index).ColumnStart, parse_array(JSN_col_index).ColumnEnd, "JSN", TRACE_COLOR)
                        End If
                        ' A separate date column wins over a combined date-time column. With
                        ' neither mapped, datestring stays empty and the sample keeps
                        ' LastWriteTime.
                        If date_col_index >= 0 Then
                            Dim datevalue As String = aData(date_col_index)
                            ' With no time column or an empty time cell the sample gets midnight,
                            ' so a date alone still parses.
                            Dim timevalue As String = "00:00:00" 'this is the default value if no column is defined in the file for time
                            If time_col_index >= 0 Then
                                Dim tmpval As String = aData(time_col_index)
                                If tmpval.Length > 0 Then timevalue = tmpval
                                If create_dgtrace_file = True Then
                                    dgtrace_csv.AppendFormat("{0},{1},{2},{3},{4};", file_line_number - 1, parse_array(time_col_index).ColumnStart, _
                                                                                     parse_array(time_col_index).ColumnEnd, "TIME", TRACE_COLOR)
                                End If
                            End If
                            If datevalue.Trim.Length > 0 Then datestring = datevalue.Trim & " " & timevalue.Trim
                            If create_dgtrace_file = True Then
                                dgtrace_csv.AppendFormat("{0},{1},{2},{3},{4};", file_line_number - 1, parse_array(date_col_index).ColumnStart, _
                                                                                 parse_array(date_col_index).ColumnEnd, "DATE", TRACE_COLOR)
                            End If
                        ElseIf datetime_col_index >= 0 Then
                            Dim datetimevalue As String = aData(datetime_col_index)
                            If datetimevalue.Length > 0 Then datestring = datetimevalue
                            If create_dgtrace_file = True Then
                                dgtrace_csv.AppendFormat("{0},{1},{2},{3},{4};", file_line_number - 1, parse_array(datetime_col_index).ColumnStart, _
                                                                                 parse_array(datetime_col_index).ColumnEnd, "DATETIME", TRACE_COLOR)
                            End If
                        End If
                        ' Format order is SAMPLE_DATE_FORMAT, then DATE_PARSING_FORMAT with
                        ' TIME_PARSING_FORMAT or HH:mm:ss. When both are empty, DATE_FORMAT keeps
                        ' the default above.
                        If datestring.Trim.Length > 0 Then
                            Dim time_format As String = "HH:mm:ss"
                            If SAMPLE_DATE_FORMAT.Length > 0 Then
                                DATE_FORMAT = SAMPLE_DATE_FORMAT
                            Else
                                If DATE_PARSING_FORMAT.Length > 0 Then
                                    DATE_FORMAT = DATE_PARSING_FORMAT
                                    If TIME_PARSING_FORMAT.Trim.Length > 0 Then
                                        DATE_FORMAT = DATE_FORMAT & " " & TIME_PARSING_FORMAT.Trim
                                    Else
                                        DATE_FORMAT = DATE_FORMAT & " " & time_format
                                    End If
                                End If
                            End If
                            Dim dtime As New Date
                            ' An exact match with the invariant culture is tried first, then a
                            ' free invariant parse. LastWriteTime is reset to the file time for
                            ' each row, so a row whose date fails to parse gets the file time.
                            If Date.TryParseExact(datestring, DATE_FORMAT, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtime) Then
                                LastWriteTime = dtime.ToString
                            Else
                                If Date.TryParse(datestring, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtime) Then
                                    LastWriteTime = dtime.ToString
                                Else
                                    AddStatusLog("ERROR:DateTime format not recognized. " & datestring & "     Defaulting to the File DateTime: " & LastWriteTime, LogFile, dcs_Stdio.dcsLogLevel.minimal)
                                End If
                            End If
                        End If


                        'insert every sample date information into the array:
                        'new code to store the aux values in a list
                        S_LIST_AUX_VALUES = New ArrayList
                        Dim aux_val As String
                        ' There is one value per configured aux column in config order, so values
                        ' line up with S_LIST_AUX_HEADERS by position. A column not found on the
                        ' header row gives an empty value.
                        For Each aux_col In custcfg.AUX_COL_lst
                            aux_val = ""
                            If aux_col.column_index >= 0 Then
                                aux_val = aData(aux_col.column_index).Trim
                            End If
                            S_LIST_AUX_VALUES.Add(aux_val)
                            If create_dgtrace_file = True AndAlso aux_col.column_index >= 0 Then
                                dgtrace_csv.AppendFormat("{0},{1},{2},{3},{4};", file_line_number - 1, parse_array(aux_col.column_index).ColumnStart, _
                                                                                 parse_array(aux_col.column_index).ColumnEnd, "AUX Value", TRACE_COLOR)
                            End If
                        Next

                        'handle batchname or batchID number overrides here
                        Dim batchname As String = ""
                        If batch_col_index >= 0 Then
                            Dim tmp_batchname As String = aData(batch_col_index).Trim
                            If tmp_batchname.Length > 0 Then
                                batchID_as_int64 = newBatchID 'reset the batch id to the original defaullt set
                                ' A batch number from the upload path overrides the batch column,
                                ' and the cell is then ignored.
                                If batchID_from_uploadname = False Then
                                    If tmp_batchname.Contains("_") Then
                                        Dim tmp_batchID As String = tmp_batchname.Substring(0, tmp_batchname.IndexOf("_"))
                                        Dim cell_batchID As Integer = -1
                                        If Int32.TryParse(tmp_batchID, cell_batchID) Then
                                            batchID_as_int64 = cell_batchID
                                            'a number before the underscore is the batch number, and the name after it is dropped
                                            tmp_batchname = tmp_batchID
                                        End If
                                    End If
                                    Try
                                        Dim cell_batchID As Integer = -1
                                        ' A whole-number cell becomes the batch number. Anything
                                        ' else is kept as a batch name, with batchID_as_int64 set
                                        ' to -1.
                                        If Int32.TryParse(tmp_batchname, cell_batchID) Then
                                            batchname = ""
                                            batchID_as_int64 = cell_batchID
                                        Else
                                            'Continue - this is a batch name string
                                            batchID_as_int64 = -1
                                            batchname = tmp_batchname
                                        End If
                                    Catch ex As Exception
                                        AddStatusLog(" Error: " & ex.Message, LogFile, dcs_Stdio.dcsLogLevel.minimal)
                                    End Try
                                End If
                            End If

                        End If
                        'handle batch overrides here
                        If batchID_from_uploadname = True Then
                            newHeader.defPath = defpathnobatchID & ";BATCHID:" & newBatchID
                        Else
                            If batchname <> "" Then
                                newHeader.defPath = defpathnobatchID & ";BATCHONLY:" & batchname
                            Else
                                If batchID_as_int64 = -1 Then
                                    If newBatchID = -1 Then
                                        newHeader.defPath = defpathnobatchID
                                    Else
                                        newHeader.defPath = defpathnobatchID & ";BATCHID:" & newBatchID
                                    End If
                                Else
                                    newHeader.defPath = defpathnobatchID & ";BATCHID:" & batchID_as_int64.ToString
                                End If
                            End If
                        End If


                        AddStatusLog("newHeader.defPath: " & newHeader.defPath, LogFile, dcs_Stdio.dcsLogLevel.extensive)

                        ' The raw JSN cell, untrimmed, becomes the sample's sequence number.
                        SampleArray(record_count).S_SequenceNumber = sample_jsn

                        SampleArray(record_count).S_DateTime = LastWriteTime

                        ';%!;Load the measurement data'
                        For Each meas_item In MeasListI
                            ' Every feature's actual is overwritten from this row. An empty cell
                            ' gives dblNULLVALUE, and text after the first space is dropped, so
                            ' 12.5 mm reads as 12.5.
                            meas_item.actl = _cdbl(aData(meas_item.Index), dblNULLVALUE)
                            If create_dgtrace_file = True Then
                                dgtrace_csv.AppendFormat("{0},{1},{2},{3},{4};", file_line_number - 1, parse_array(meas_item.Index).ColumnStart, _
                                                                                 parse_array(meas_item.Index).ColumnEnd, "Actual", MEASACTL_COLOR)
                            End If
                        Next
                        '4 - on code entry - call 'done translation' once everything is exported.
                        'SampleArray is not yet populated.  populate with the nominals only for the given sample...
                        SampleArray(record_count).S_LIST_AUX_HEADERS = S_LIST_AUX_HEADERS
                        SampleArray(record_count).S_LIST_AUX_VALUES = S_LIST_AUX_VALUES

                        'save everything for the current sample
                        iCurrentSampleJSN = exportSample(MeasListI, SampleArray, record_count, SampleArray(record_count).S_DateTime, SampleArray(record_count).S_SequenceNumber, newHeader)

                        Debug.Print("exportSample completed")
                        ' A trace run only needs the mappings of one row, so it stops after the
                        ' first sample.
                        If create_dgtrace_file Then 'writing a DGTRACE.HTML file indicates that we are "explaining" the translation and we will show results directly instead of building a data file 
                            'stop at the first sample because we only need to do a single sample - to show the mappings clearly.  Also, the CMM file cannot handle more than 1 record.
                            Exit Do 'need this to break out of the loop at the first back parse item

                        End If
                        ' A nominal load keeps only the first data row; an actual load makes one
                        ' sample per row.
                        If _HeaderRec.IsNominal <> 0 Then
                            Exit Do 'need this to break out of the loop at the first back parse item
                        Else
                            Continue Do
                        End If

                    End If 'end of bGathering_samples

                    Dim bGetHeaderRow As Boolean = False 'ONLY compare to a row with a comma at the beginning
                    If custcfg.DATAHEADER_ROWNUM >= 0 Then
                        'check the header row number to see if this is the data header 
                        If file_line_number = custcfg.DATAHEADER_ROWNUM Then bGetHeaderRow = True
                    Else
                        If linedata.Contains(custcfg.DATAHEADER_ROWSTRING) Then bGetHeaderRow = True
                    End If
                    If bGetHeaderRow = True Then

                        'This line looks like the possible header line - try to match specific strings to find the data section begin:
                        If linedata.Trim = "" Or linedata.Trim.StartsWith(",") = True Then Continue Do

                        ';%!;Load the meas name information'
                        ';%!;Load the descriptor information'
                        MeasCol = linedata.Split(seperator_char)
                        ' This is the highest cell index of the header, so a 12-cell header gives
                        ' 11.
                        _ColumnCount_Max = MeasCol.GetUpperBound(0)

                        ' A header text match overrides the configured index. Array.IndexOf needs
                        ' an exact, case-sensitive match with the untrimmed cell and returns -1
                        ' when the text is absent.
                        If custcfg.JSN_COL.column_header_text.Length > 0 Then
                            JSN_col_index = Array.IndexOf(MeasCol, custcfg.JSN_COL.column_header_text)
                        ElseIf custcfg.JSN_COL.column_index > -1 Then
                            JSN_col_index = custcfg.JSN_COL.column_index
                        End If
                        If create_dgtrace_file = True Then
                            dgtrace_csv.AppendFormat("{0},{1},{2},{3},{4};", file_line_number - 1, parse_array(JSN_col_index).ColumnStart, _
                                                                             parse_array(JSN_col_index).ColumnEnd, "JSN", TRACE_COLOR)
                        End If

                        ' A date-time column mapping wins. The date column is looked up only when
                        ' no date-time column is mapped, while the time column is always looked
                        ' up.
                        If custcfg.DATETIME_COL.column_header_text.Length > 0 Then
                            datetime_col_index = Array.IndexOf(MeasCol, custcfg.DATETIME_COL.column_header_text)
                        ElseIf custcfg.DATETIME_COL.column_index > -1 Then
                            datetime_col_index = custcfg.DATETIME_COL.column_index
                        ElseIf custcfg.DATE_COL.column_header_text.Length > 0 Then
                            date_col_index = Array.IndexOf(MeasCol, custcfg.DATE_COL.column_header_text)
                        ElseIf custcfg.DATE_COL.column_index > -1 Then
                            date_col_index = custcfg.DATE_COL.column_index
                        End If
                        If custcfg.TIME_COL.column_header_text.Length > 0 Then
                            time_col_index = Array.IndexOf(MeasCol, custcfg.TIME_COL.column_header_text)
                        ElseIf custcfg.TIME_COL.column_index > -1 Then
                            time_col_index = custcfg.TIME_COL.column_index
                        End If

                        If custcfg.BATCH_COL.column_header_text.Length > 0 Then
                            batch_col_index = Array.IndexOf(MeasCol, custcfg.BATCH_COL.column_header_text)
                        End If
                        'Marking the position of all aux columns in the lines is kinda of a waste of effort here:
                        If create_dgtrace_file = True Then
                            If date_col_index > 0 Then
                                dgtrace_csv.AppendFormat("{0},{1},{2},{3},{4};", file_line_number - 1, parse_array(date_col_index).ColumnStart, _
                                                                                     parse_array(date_col_index).ColumnEnd, "DATE", TRACE_COLOR)
                            End If
                            If time_col_index > 0 Then
                                dgtrace_csv.AppendFormat("{0},{1},{2},{3},{4};", file_line_number - 1, parse_array(time_col_index).ColumnStart, _
                                                                                     parse_array(time_col_index).ColumnEnd, "TIME", TRACE_COLOR)
                            End If
                            If datetime_col_index > 0 Then
                                dgtrace_csv.AppendFormat("{0},{1},{2},{3},{4};", file_line_number - 1, parse_array(datetime_col_index).ColumnStart, _
                                                                                     parse_array(datetime_col_index).ColumnEnd, "DATETIME", TRACE_COLOR)
                            End If

                        End If


                        ';%!;Load the additional information headers '
                        For Each auxcol_item In custcfg.AUX_COL_lst
                            ' Aux column positions are taken from this header row. The header
                            ' label is the aux format string when one is given, else the column
                            ' header text.
                            auxcol_item.column_index = Array.IndexOf(MeasCol, auxcol_item.column_header_text)
                            If auxcol_item.format_string.Length > 0 Then
                                S_LIST_AUX_HEADERS.Add(auxcol_item.format_string)
                            Else
                                S_LIST_AUX_HEADERS.Add(auxcol_item.column_header_text)
                            End If
                            If create_dgtrace_file = True AndAlso auxcol_item.column_index >= 0 Then
                                dgtrace_csv.AppendFormat("{0},{1},{2},{3},{4};", file_line_number - 1, parse_array(auxcol_item.column_index).ColumnStart, _
                                                                                     parse_array(auxcol_item.column_index).ColumnEnd, auxcol_item.column_header_text, TRACE_COLOR)
                            End If
                        Next

                        ' A JSN column plus a date or date-time column are required. Otherwise the
                        ' Catch marks the file with status -9.
                        If JSN_col_index >= 0 And (date_col_index >= 0 Or datetime_col_index >= 0) Then
                            'start marking samples 
                            bGathering_samples = True
                        Else
                            Throw New Exception("Data file format does not match expected mapping")
                        End If

                        ' With a first-measure column, every non-blank header cell from there to
                        ' the last-measure column becomes a feature, and named Q_MEAS columns are
                        ' not used. Without a last-measure column the range ends at the last
                        ' header cell. First column 4 with 8 cells covers indexes 3 to 7.
                        If firstmeas_col_index >= 0 Then
                            'AUX_COL_lst: these columns were handled already (see aux_headers_lst())
                            'FEATURE_COL_lst: these columns are mapped already
                            If lastmeas_col_index < 0 Then
                                lastmeas_col_index = _ColumnCount_Max
                            End If
                            For col As Integer = firstmeas_col_index To lastmeas_col_index
                                If MeasCol(col).Trim.Length > 0 Then
                                    'enter this into the list of features:
                                    Dim newm_with_index As New meas_with_index 'instantiate the object.
                                    If (Not custcfg.measname_parsing_obj Is Nothing) Then
                                        ' The cell is split at the last delimiter: BORE_X with
                                        ' delimiter _ gives name BORE and direction X. A cell
                                        ' without the delimiter keeps its whole text as the name,
                                        ' and the direction falls back to m. With no delimiter
                                        ' configured, Parse leaves both empty.
                                        custcfg.measname_parsing_obj.Parse(MeasCol(col), newm_with_index.MeasName, newm_with_index.MeasDir)
                                        If newm_with_index.MeasDir = "" Then newm_with_index.MeasDir = feat_dir
                                    Else
                                        newm_with_index.MeasName = MeasCol(col)
                                        newm_with_index.MeasDir = feat_dir
                                    End If
                                    Dim tmp_attrib_name As String = Nothing
                                    ' attrib_mapping renames the direction; directions without an
                                    ' entry keep their text.
                                    If custcfg.attrib_mapping.TryGetValue(newm_with_index.MeasDir, tmp_attrib_name) Then
                                        newm_with_index.MeasDir = tmp_attrib_name
                                    End If
                                    ' Nominal and limits start at zero, and only the actual is
                                    ' filled from data rows. The actual holds dblNULLVALUE until a
                                    ' row is read.
                                    newm_with_index.nom = 0.0
                                    newm_with_index.ldl = 0.0
                                    newm_with_index.udl = 0.0
                                    newm_with_index.lrl = newm_with_index.ldl
                                    newm_with_index.url = newm_with_index.udl
                                    newm_with_index.Index = col
                                    newm_with_index.actl = dblNULLVALUE 'initialize this value in case the value is missing from section. 
                                    MeasListI.Add(newm_with_index)
                                    If create_dgtrace_file = True Then
                                        dgtrace_csv.AppendFormat("{0},{1},{2},{3},{4};", file_line_number - 1, parse_array(col).ColumnStart, _
                                                                             parse_array(col).ColumnEnd, newm_with_index.MeasName, MEASNAME_COLOR)

                                    End If
                                End If
                            Next

                        Else
                            For Each mcol_item In custcfg.FEATURE_COL_lst
                                Dim newfeat_col As Integer = -1
                                ' Mapped feature columns missing from the header are skipped
                                ' without error. Names keep the header text, and the direction is
                                ' m.
                                newfeat_col = Array.IndexOf(MeasCol, mcol_item.column_header_text)
                                If newfeat_col > -1 Then
                                    Dim newm_with_index As New meas_with_index 'instantiate the object.
                                    newm_with_index.MeasName = MeasCol(newfeat_col)
                                    newm_with_index.MeasDir = feat_dir
                                    newm_with_index.nom = 0.0
                                    newm_with_index.ldl = 0.0
                                    newm_with_index.udl = 0.0
                                    newm_with_index.lrl = newm_with_index.ldl
                                    newm_with_index.url = newm_with_index.udl
                                    mcol_item.column_index = newfeat_col
                                    newm_with_index.Index = newfeat_col
                                    newm_with_index.actl = dblNULLVALUE 'initialize this value in case the value is missing from section. 
                                    MeasListI.Add(newm_with_index)
                                    If create_dgtrace_file = True Then
                                        dgtrace_csv.AppendFormat("{0},{1},{2},{3},{4};", file_line_number - 1, parse_array(newfeat_col).ColumnStart, _
                                                                                         parse_array(newfeat_col).ColumnEnd, newm_with_index.MeasName, MEASNAME_COLOR)
                                    End If
                                End If
                            Next
                        End If

                    End If

                Loop 'read next file line

            End Using

            ' Raising record_count to 0 before the throw makes the Catch mark the initial entry in
            ' slot 0 rather than build a new one.
            If record_count < 0 Then
                'no records - throw an error
                record_count += 1
                Throw New Exception("No samples found")
            End If

        Catch ex As Exception
            '8 - catch errors and log to the summary file
            If record_count < 0 Then ' this happens when the summary file is created before the translator runs
                record_count = 0
                ReDim Preserve SampleArray(record_count)
                SampleArray(record_count) = New Dcs_DataPullSession_ChildInfo
                SampleArray(record_count).TranslationStartDateTime = Now
                SampleArray(record_count).TranslationEndDateTime = Now
                SampleArray(record_count).FileFormatValidity = "Invalid"
                SampleArray(record_count).DPSessionParentID = _Sessionid
                SampleArray(record_count).NumNominals = _ValidMeasArray.Length
                SampleArray(record_count).InitChild(ConnString)
                If _HeaderRec.IsNominal = 1 Then SampleArray(record_count).LoadType = "Nominal" Else SampleArray(record_count).LoadType = "Actual"
            End If
            ' Every failure inside the Try marks the current sample with status -9 and the error
            ' text.
            SampleArray(record_count).TranslationEndDateTime = Now
            SampleArray(record_count).LoadEndDateTime = Now
            SampleArray(record_count).Status = -9
            SampleArray(record_count).ReportSentMessage = "File could not be read:" & FileName & ", error: " & ex.Message
        Finally
            'Catch-all section to mark results and prepare infomation to be saved in the DB...
            AddStatusLog("###DEBUG### finally block.       Samples=" & SampleArray.GetUpperBound(0), LogFile, dcs_Stdio.dcsLogLevel.level1)
            AddStatusLog("###DEBUG### finally block. CurrentSample=" & record_count, LogFile, dcs_Stdio.dcsLogLevel.level1)
            For i = 0 To SampleArray.GetUpperBound(0)
                AddStatusLog("###DEBUG### SAMPLE:" & i, LogFile, dcs_Stdio.dcsLogLevel.level1)
                If SampleArray(i) Is Nothing Then
                    AddStatusLog("###DEBUG### SAMPLE:" & i & " is nothing.", LogFile, dcs_Stdio.dcsLogLevel.level1)
                ElseIf SampleArray(i).S_SequenceNumber Is Nothing Then
                    AddStatusLog("###DEBUG### SampleArray(" & i & ").S_SequenceNumber=NOTHING", LogFile, dcs_Stdio.dcsLogLevel.level1)
                Else
                    AddStatusLog("###DEBUG### SampleArray(" & i & ").S_SequenceNumber=" & SampleArray(i).S_SequenceNumber, LogFile, dcs_Stdio.dcsLogLevel.level1)
                End If
            Next
        End Try
        ' In trace mode the trace text replaces ReportSentMessage of the current sample, including
        ' any error message set in the Catch. Each entry is line,start,end,label,class; with a
        ' zero-based line, for example 2,0,6,JSN,class='trace';
        If create_dgtrace_file Then
            'log the csv into one of the string variables:
            If record_count < 0 Then
                record_count = 0
            End If
            SampleArray(record_count).ReportSentMessage = dgtrace_csv.ToString
        End If
        rVal = iCurrentSampleJSN 'this will return -1 when only the first sample can be exported.  ... not when there are multiple samples to export.  that will be O<= E >= _ValidMeasArray.Length

        Return rVal

    End Function

    Private Function AddStatusLog(ByVal szStatus As String, ByVal logfile As String, Optional ByVal LogLevel As dcs_Stdio.dcsLogLevel = dcs_Stdio.dcsLogLevel.minimal, Optional ByVal overideLevel As dcs_Stdio.dcsLogLevel = dcs_Stdio.dcsLogLevel.minimal) As String

        dcs_Stdio.AddStatusLog(szStatus, logfile, LogLevel)

        ' Text starting with NODATE is kept without a timestamp, so NODATE done becomes done.
        If szStatus.StartsWith("NODATE") Then
            LoggingSB.AppendLine(szStatus.Substring("NODATE".Length).Trim)
        Else
            'Add a date to the string being entered into the log file string variable (below)
            LoggingSB.AppendLine(DateTime.Now.ToString("MM-dd-yy HH:mm:ss") & " | " & szStatus.Trim)
        End If

        Return ""
    End Function

    Private Function _cdbl(ByVal str As String, ByVal defval As Double) As Double
        Dim tmpval As Double = defval
        If str.Trim = "" Then Return tmpval
        If str.Trim.Contains(" ") Then
            str = str.Split(" "c)(0)
        End If
        ' Parsing uses the current culture. Blank or non-numeric text yields defval.
        If Not Double.TryParse(str.Trim, tmpval) Then tmpval = defval
        _cdbl = tmpval
    End Function

    'Returns JSN or -1 if unable to load any measurements, 0 if there is an error, 
    Private Function exportSample(ByRef measListI As List(Of meas_with_index), ByRef SampleArray() As ErrorsAndEvents.Dcs_DataPullSession_ChildInfo, _
                                    ByRef currentSample As Integer, ByRef MeasDate As DateTime, _
                                            ByVal SampleJSN As String, ByVal newdefheader As PluginInterface.PluginCommon.HeadRecType) As Integer
        ' Errors below are logged and passed on, so dgTranslate marks the sample with status -9.
        Dim rVal As Integer = -1
        Dim bGather_nominal_info As Integer = 1

        Try

            ' meas_with_index inherits MEASTYPE, so the list converts directly. The array holds
            ' the same objects that the next row overwrites.
            Dim MeasArray() As ErrorsAndEvents.Dcs_DataPullSessionInfo.MEASTYPE = measListI.ToArray

            If MeasArray.Length = 0 Then
                'no data points were exported
                Throw New Exception("No measurements found")
            End If

            SampleArray(currentSample).FileFormatValidity = "Valid"
            'insert the date:
            SampleArray(currentSample).FeaturesRead = MeasArray.GetLength(0)
            SampleArray(currentSample).TranslationEndDateTime = Now
            ' If the date cannot be assigned, the sample gets the current time.
            Try
                SampleArray(currentSample).S_DateTime = MeasDate
            Catch
                SampleArray(currentSample).S_DateTime = Now
            End Try

            SampleArray(currentSample).S_SequenceNumber = SampleJSN
            'eventually check the HolesArray() for Nominals only if there are more than zero holes indicated in the config file
            SampleArray(currentSample).NumFeatureMatch = 0 'cant really populate this with this translator yet...
            SampleArray(currentSample).NumProximityMatch = 0
            SampleArray(currentSample).NumInSpecMatch = 0

            ' ExportData receives a one-element array so only the current sample is written.
            Dim tmpSampleBuilder(0) As Dcs_DataPullSession_ChildInfo
            tmpSampleBuilder(0) = SampleArray(currentSample)

            If rVal > -2 Then
                rVal = Me.ExportData(tmpSampleBuilder, MeasArray, SampleArray(currentSample).S_SequenceNumber, SampleArray(currentSample).S_DateTime.ToString, newdefheader, _
                                            LogFile, OriginalFileName, ConnString, (bGather_nominal_info = defHeader.IsNominal))
                'mark that there was no data added reported if this is an actual.  For most nominals - there is already data in the database
                If rVal <= 0 And defHeader.IsNominal <> 1 Then
                    SampleArray(currentSample).ReportSentMessage = " SampleID: [" & SampleJSN & "] -Data not inserted to database. Possible duplicate file."
                    SampleArray(currentSample).Status = rVal
                Else
                    SampleArray(currentSample).Status = 1
                End If


                ' Nominal loads also write the source file name plus .NOM. Actual loads write the
                ' source file name plus .ACTL only when _ValidationRule_ID is 2 or more.
                If defHeader.IsNominal = 1 Then
                    ExportData_DB2CSV(SampleArray, MeasArray, SampleArray(currentSample).S_SequenceNumber, SampleArray(currentSample).S_DateTime.ToString, newdefheader, LogFile, _strOrigFileName, _strOrigFileName & ".NOM")

                End If
                If defHeader.IsNominal = 0 And _ValidationRule_ID >= 2 Then
                    ExportData_DB2CSV(SampleArray, MeasArray, SampleArray(currentSample).S_SequenceNumber, SampleArray(currentSample).S_DateTime.ToString, newdefheader, LogFile, _strOrigFileName, _strOrigFileName & ".ACTL")

                End If
                SampleArray(currentSample).LoadEndDateTime = Now
                SampleArray(currentSample).FeaturesLoaded = rVal
            Else
                SampleArray(currentSample).Status = rVal
                '-2 - success with warning -not loaded because this is the data reference check.  
            End If
        Catch ex As Exception
            AddStatusLog("error during exportSample: " & ex.Message, LogFile)
            Throw
        End Try

        exportSample = rVal

    End Function

    ''' <summary>
    ''' Records the character span of each delimited cell. Cells before the last have an inclusive
    ''' ColumnEnd, and the last one ends at the line length. For ab,,cd this gives 0-1, then 3-2 for
    ''' the empty cell, then 4-6. A line without the delimiter leaves the list empty, and quotes get
    ''' no special handling.
    ''' </summary>
    Private Sub GetColumnsStartEndFromString_consecutiveDelimiters(ByRef ParseList As List(Of ParseArrayType), ByVal txtLineOfData As String, ByVal delimiterTbl As String)
        Dim firstchar As Integer = 0 'this variable gets advanced by the length of the cell + 1
        ParseList.Clear()
        Dim newitem As ParseArrayType

        'clear the previous values
        Dim ParseArray(10) As String ' eventually use some adaptive method to avoid throwing an error here?  some files may put excel in the CSV with hundreds of columns - for most test result files, the total number of columns remains manageable.

        Dim i As Long = 0
        Dim j As Long = 0
        'populate the 'ParseList() array with 
        For i = 0 To txtLineOfData.Length - 1 'count the characters in the line of text
            If txtLineOfData(i) = delimiterTbl Then 'got to the next delimiter character...
                If firstchar > -1 Then
                    newitem = New ParseArrayType
                    newitem.ColumnEnd = CInt(i - 1) 'set the last character to the position left of the current delimiter
                    newitem.ColumnStart = firstchar
                    ParseList.Add(newitem)
                    firstchar = CInt(i + 1) 'tell wer remembering the current character
                End If
            Else 'nothing needs to be marked with what types of characters were in the string (whitespace, letters, numbers, or special character - though this information could be useful to have...
                'NOTHING:it will come back next back and be part of the next cell with the string info.
            End If
        Next

        If firstchar = 0 Then
            'This section would have to be moved outside of this method to make more sense
        Else
            ' add the last item to the list...
            newitem = New ParseArrayType
            newitem.ColumnEnd = Len(txtLineOfData)
            newitem.ColumnStart = firstchar
            ParseList.Add(newitem)
            j += 1
        End If

    End Sub

#Region "Inner classes"
    Private Class AuxField
        Public _ColumnName As String
        Public _Value As String
        Public _Description As String
    End Class

    ''' <summary>
    ''' A feature plus Index, the 0-based cell position in each data row that its actual is read
    ''' from.
    ''' </summary>
    Private Class meas_with_index
        Inherits ErrorsAndEvents.Dcs_DataPullSessionInfo.MEASTYPE
        Public Index As Integer
        Public samp_list As New List(Of Double)
    End Class

    ''' <summary>
    ''' Maps one config line to a data column; column_index -1 means not located on the header row.
    ''' </summary>
    Private Class column_mapping_cls
        Public Sub New()

        End Sub
        Public column_index As Integer = -1
        Public data_type As String = "" ' or string - when string - the field becomes a variable line in the INFO block
        Public column_header_text As String = "" 'matched column name
        Public DCS_variable_name As String = "" 'DCSDB3 variables are :aux_, meas
        Public format_string As String = ""
    End Class

    Private Class Q_mapping

    End Class

    ''' <summary>
    ''' Splits a header cell into feature name and direction at the last occurrence of
    ''' namestring_delimiter.
    ''' </summary>
    Private Class measname_parsing
        Public Sub New()

        End Sub

        Public namestring_to_parse As String = ""
        Public attrib_name As String = ""
        Public meas_name As String = ""
        Public meas_max_length As Integer = -1
        Public meas_first_indx As Integer = -1
        Public attrib_max_length As Integer = -1
        Public attrib_first_indx As Integer = -1
        Private _namestring_delimiter As String = ""
        Public Property namestring_delimiter As String
            Get
                Return _namestring_delimiter
            End Get
            Set(value As String)
                ' Double quotes are removed, so a quoted _ in the config gives _.
                _namestring_delimiter = value.Replace("""", "")
            End Set
        End Property
        Public remove_non_alpha As Boolean = False

        'this function will split up the measname and attribname string according to the parameters set in the object:
        Public Function Parse(ByVal str As String, ByRef measname As String, ByRef attrib As String) As Integer
            Dim rVal As Integer = -1
            Try
                measname = ""
                attrib = ""

                ' Empty input, or no configured delimiter, returns -1 with both outputs empty. A
                ' return of 1 means a split was attempted, even if the delimiter was absent.
                If String.IsNullOrEmpty(str) Then Throw New Exception("empty string")
                namestring_to_parse = str
                If namestring_to_parse.Length = 0 Then Throw New Exception("empty string")

                If _namestring_delimiter.Length > 0 Then
                    Dim ptmp() As String = namestring_to_parse.Split(_namestring_delimiter)
                    measname = ptmp(0)
                    If namestring_to_parse.Contains(_namestring_delimiter) Then
                        ' LastIndexOf keeps earlier delimiters in the name: A_B_X gives A_B and X.
                        measname = namestring_to_parse.Substring(0, namestring_to_parse.LastIndexOf(_namestring_delimiter))
                        attrib = namestring_to_parse.Substring(namestring_to_parse.LastIndexOf(_namestring_delimiter) + 1)
                    End If
                    rVal = 1 'success state
                End If

            Catch ex As Exception

            End Try

            Return rVal

        End Function

    End Class

    ''' <summary>
    ''' Column mapping read by ReadConfig. Header texts become indexes only when dgTranslate reaches
    ''' the header row.
    ''' </summary>
    Private Class trans_cust_config
        Public def_DATETIME As String
        Public DefaultJsn As String
        Public MULTISAMPLE As Boolean = False
        Public DELIMITER As String = ","
        Public TABLE_SAMPLESBYROW As Integer
        Public DATAHEADER_ROWNUM As Integer 'the row that we expect to start the header 
        Public DATAHEADER_ROWSTRING As String 'the row that we expect to start the header 'alternative to DATAHEADER_ROWNUM
        Public JSN_COL As New column_mapping_cls
        Public DATE_COL As New column_mapping_cls
        Public TIME_COL As New column_mapping_cls
        Public DATETIME_COL As New column_mapping_cls
        Public FIRSTMEAS_COL As column_mapping_cls
        Public COL_FIRSTMEAS As Integer = -1 'contains the (1-based integer) index for the first meas column - if defined for a file with many columns - all AFTER the Q_MEASFIRSTCOLUMN columns are assumed to be measure columns.  
        Public COL_LASTMEAS As Integer = -1

        Public FEATURE_COL_lst As New List(Of column_mapping_cls)
        Public AUX_COL_lst As New List(Of column_mapping_cls)
        Public BATCH_COL As New column_mapping_cls
        Public FEATNAME_COL As column_mapping_cls
        Public MEASDIR_COL As column_mapping_cls
        Public DESCR_COL As column_mapping_cls
        Public MEAS_NOM As column_mapping_cls
        Public XPOS_COL As column_mapping_cls
        Public YPOS_COL As column_mapping_cls
        Public ZPOS_COL As column_mapping_cls
        Public MEASDEV_COL As column_mapping_cls
        Public MEASACTL_COL As column_mapping_cls
        Public FEATCLASS_COL As column_mapping_cls
        Public measname_parsing_obj As measname_parsing
        Public attrib_mapping As New System.Collections.Generic.Dictionary(Of String, String)

        ''' <summary>
        ''' Reads the mapping config. Returns 0 when the file was read and the checks at the end
        ''' pass, and -1 on any read error, short line or failed check.
        ''' </summary>
        Public Function ReadConfig(ByVal cfgfile As String) As Integer
            Dim rVal As Integer
            Dim MAX_AUX_FIELDS As Integer = 10
            'DATA SUPPORTED in FEATURE SECTION: (Q_ commented out lines are uneccessary and will be treated as AUX fields.

            Try
                Using rStr As New StreamReader(cfgfile)
                    Dim bIs_header_pstn_line As Boolean = False
                    Dim bIs_data_pstn_line As Boolean = False
                    Dim bIs_defaults_line As Boolean = False
                    Dim bIs_aux_line As Boolean = False
                    Dim seperator As Char = ","c
                    Dim index_col_no As Integer = 0
                    Dim descr_col_no As Integer = 1
                    Dim optional_format_string_col As Integer = 2
                    Dim optional_type_index As Integer = 2 'used by the [DATA SECTION] type of line - the third column is an optional notation to help determine what type of data is in the column - currently only "SKIP" is supported.
                    Dim optional_format_string_col_for_data As Integer = 2
                    Dim line As String = ""

                    Do While rStr.EndOfStream = False
                        line = rStr.ReadLine
                        ' Lines starting with ## are comments. The marker and keyword checks below
                        ' run in this order, and the first one that matches decides the line.
                        If line.StartsWith("##") Then Continue Do
                        If line.ToUpper.StartsWith("HEADER") Then

                            If line.ToUpper.StartsWith("HEADER ROW") Then
                                ' HEADER ROW,3 selects the third line of the data file, because
                                ' file_line_number counts from 1. Lines after this marker are
                                ' skipped until another section marker appears.
                                Dim rownum As String = line.Split(seperator)(1) ' row number is the 2nd column in the line
                                If IsNumeric(rownum) Then
                                    DATAHEADER_ROWNUM = Convert.ToInt32(rownum)
                                Else
                                    DATAHEADER_ROWSTRING = rownum
                                    DATAHEADER_ROWNUM = -1
                                End If
                                bIs_header_pstn_line = True

                            End If

                        ElseIf line.ToUpper.StartsWith("DEFAULTS,") Then
                            ' DEFAULTS lines only skip their JSN and DateTime entries; no value
                            ' from this section is stored.
                            bIs_defaults_line = True
                            bIs_header_pstn_line = False
                        ElseIf line.ToUpper.StartsWith("DATA,QDMMAPPING") Then
                            bIs_aux_line = True
                            bIs_header_pstn_line = False
                        ElseIf line.ToUpper.StartsWith("FILECOLUMN,Q_CODES,Q_PARAMETERS") Then
                            bIs_aux_line = True
                            bIs_header_pstn_line = False
                        ElseIf line.ToUpper.StartsWith("Q_MEASPARSING") Then
                            Dim s() As String = line.Split(seperator)
                            If s.Length >= 4 Then
                                measname_parsing_obj = New measname_parsing
                                If s(1) = "Q_FEATNAME" Then
                                    measname_parsing_obj.meas_first_indx = 100
                                ElseIf s(1) = "Q_ATTRIB" Then
                                    measname_parsing_obj.attrib_first_indx = 100
                                End If
                                ' Field 2 is the name delimiter unless it is a Q_ code. Fewer than
                                ' four fields leaves measname_parsing_obj unset, so header cells
                                ' are used as names unchanged.
                                If Not s(2).StartsWith("Q_") Then measname_parsing_obj.namestring_delimiter = s(2)

                            Else
                                'no fields added - the default parse arrangement is applied for the Feature + attribute fields
                            End If

                        ElseIf line.ToUpper.Contains("Q_ATTRIBRENAME") Then
                            ' This test looks for the word anywhere in the line and runs before
                            ' the section flags are checked. Any line mentioning Q_ATTRIBRENAME is
                            ' handled here and never as a column mapping, and the same holds for
                            ' Q_BATCH below.
                            Dim s() As String = line.Split(seperator)
                            If s.Length >= 3 Then
                                ' M,Q_ATTRIBRENAME,Diameter renames direction M to Diameter. Field
                                ' 1 must be exactly Q_ATTRIBRENAME, and the first entry for a
                                ' direction wins.
                                If s(0).Length > 0 And s(1) = "Q_ATTRIBRENAME" And s(2).Length > 0 Then
                                    If Not attrib_mapping.ContainsKey(s(0)) Then
                                        attrib_mapping.Add(s(0), s(2))
                                    End If
                                End If
                            End If

                        ElseIf line.ToUpper.Contains("Q_BATCH") Then
                            'read the BATCH FIELD name and indicate that there will be instances where it will overide 
                            Dim s() As String = line.Split(seperator)
                            If s.Length >= 2 Then
                                ' Lot,Q_BATCH names the batch column. Only the header text is
                                ' stored, and it is looked up on the header row.
                                If s(0).Length > 0 And s(1) = "Q_BATCH" Then
                                    BATCH_COL.column_header_text = s(0).Trim
                                    BATCH_COL.DCS_variable_name = "BATCHSTR"

                                End If
                            End If
                        ElseIf bIs_header_pstn_line = True Then
                            Continue Do
                        ElseIf bIs_defaults_line = True Then
                            Dim sfields() As String = line.Split(seperator)
                            If sfields.GetUpperBound(0) >= descr_col_no Then
                                'skip lines where the key word JSN is in the second column
                                If sfields(descr_col_no) = "JSN" Or sfields(descr_col_no) = "DateTime" Then
                                    Continue Do
                                End If
                            End If

                        ElseIf bIs_aux_line = True Or bIs_data_pstn_line = True Then
                            Dim sfields() As String = line.Split(seperator)
                            If sfields.GetUpperBound(0) >= descr_col_no Then
                                ' The keyword in field 1 is matched case-insensitively. Field 0
                                ' holds the column header text exactly as it must appear in the
                                ' data file.
                                Select Case sfields(descr_col_no).ToUpper
                                    Case "IGNORE", "Q_IGNORE"
                                        'skip this line - it will be handled by another object
                                        Continue Do
                                    Case "JSN", "Q_JSN"
                                        JSN_COL.column_header_text = sfields(index_col_no)
                                        ' Field 2 is read for every mapped keyword. A mapping line
                                        ' with fewer than three fields throws here, and the whole
                                        ' config is rejected with -1.
                                        JSN_COL.format_string = sfields(optional_format_string_col_for_data).Trim
                                    Case "DATE", "Q_DATE"
                                        DATE_COL.column_header_text = sfields(index_col_no)
                                        DATE_COL.format_string = sfields(optional_format_string_col_for_data).Trim
                                    Case "TIME", "Q_TIME"
                                        TIME_COL.column_header_text = sfields(index_col_no)
                                        TIME_COL.format_string = sfields(optional_format_string_col_for_data).Trim
                                    Case "DATETIME", "Q_DATETIME"
                                        'NOTE: dte and time are added together in the XmlCmmConvert object in SP_CmmxProcessInputXmlByValue
                                        DATETIME_COL.column_header_text = sfields(index_col_no)
                                        DATETIME_COL.format_string = sfields(optional_format_string_col_for_data).Trim
                                    Case "MEAS", "Q_MEAS"
                                        Dim fc As New column_mapping_cls
                                        fc.column_header_text = sfields(index_col_no)
                                        fc.data_type = "measure" 'indicate that the column will contain feature data
                                        fc.format_string = sfields(optional_format_string_col_for_data).Trim
                                        FEATURE_COL_lst.Add(fc)
                                    Case "FIRSTMEAS", "Q_MEASSTARTCOLUMN"
                                        If sfields(index_col_no).Trim.Length > 0 Then
                                            'contains the column number for the first measurement column in the file.
                                            If IsNumeric(sfields(optional_format_string_col)) Then
                                                ' The first-measure column is a 1-based number taken
                                                ' from field 2, not field 0.
                                                ' FIRST,Q_MEASSTARTCOLUMN,5 gives 5, which
                                                ' dgTranslate turns into index 4. Field 0 only has
                                                ' to be non-blank.
                                                COL_FIRSTMEAS = CType(sfields(optional_format_string_col), Integer)
                                            End If

                                        End If

                                    Case "LASTMEAS", "Q_MEASLASTCOLUMN"
                                        If sfields(index_col_no).Trim.Length > 0 AndAlso IsNumeric(sfields(index_col_no)) Then
                                            ' Unlike the first column, this reads the number from
                                            ' field 0 and stores it already shifted to 0-based, so
                                            ' 8 becomes 7.
                                            COL_LASTMEAS = CInt(CDbl(sfields(index_col_no)) - 1)
                                        End If
                                    Case Else 'all other keywords are treated as "QDM AUX" fields
                                        'handle all other aux types of fields
                                        If sfields(descr_col_no).StartsWith("AUX") Or sfields(descr_col_no).StartsWith("Q_AUX") Then
                                            'aux type of field
                                            If AUX_COL_lst.Count < MAX_AUX_FIELDS Then
                                                ' At most MAX_AUX_FIELDS columns are kept; later aux
                                                ' lines are dropped.
                                                Dim auxcol As New column_mapping_cls
                                                auxcol.column_header_text = sfields(index_col_no)
                                                auxcol.data_type = "AUX"
                                                ' Unlike the Select Case above, the AUX and Q_AUX
                                                ' prefix test is case-sensitive, so an aux keyword
                                                ' written in lower case is ignored.
                                                auxcol.DCS_variable_name = sfields(descr_col_no)
                                                auxcol.format_string = sfields(optional_format_string_col_for_data).Trim
                                                AUX_COL_lst.Add(auxcol)
                                            End If
                                        End If
                                End Select

                            End If

                        End If
                    Loop
                End Using
            Catch ex As Exception
                rVal = -1
                Return rVal
            End Try

            Try
                ' A JSN mapping is required. Without it ReadConfig returns -1, and dgTranslate
                ' then throws.
                If String.IsNullOrEmpty(JSN_COL.column_header_text) Then Throw New Exception("JSN/SERIAL not mapped.")
                If String.IsNullOrEmpty(DATE_COL.column_header_text) And String.IsNullOrEmpty(DATETIME_COL.column_header_text) Then Throw New Exception("DATE/TIME not mapped.")
                ' Features need either named Q_MEAS columns or a first-measure column number.
                If FEATURE_COL_lst.Count = 0 And COL_FIRSTMEAS < 0 Then Throw New Exception("FEATURE DATA columns not mapped.")
            Catch ex As Exception
                rVal = -1
                Return rVal
            End Try

            rVal = 0 ' success state
            Return rVal
        End Function

    End Class


#End Region

    ''' <summary>
    ''' Character span of one cell in the current line, used only for the trace output.
    ''' </summary>
    Private Structure ParseArrayType
        Public ColumnStart As Integer
        Public ColumnEnd As Integer
        Public VariableRecordSpan As Integer
        Public DataFormat As String
        Public VAL_Renamed As String
    End Structure

End Class
