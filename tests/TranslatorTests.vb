''' <summary>
''' Tests the translator end to end through TranslatorRun, which writes a config and an export into
''' a fresh temporary folder and then calls Translate as the host would. Each test builds a config
''' with Cfg and checks the returned samples, and most also check the CSV that ExportData appended.
''' They split each CSV line on commas: field 0 is the sequence number, 2 the path or batch, 3 and 4
''' the feature name and direction, 8 the actual, 9 Actual or Nominal, and the fields after that the
''' auxiliary values. The shared log level is the only static state a test changes, and that test
''' restores it.
''' </summary>
Public Class TranslatorTests
    ''' <summary>
    ''' HEADER ROW,2 makes the second line the headers, and start column 5 is 1-based too, so BORE_X
    ''' and BORE_Y are the features and Operator is the one auxiliary value.
    ''' </summary>
    Shared ReadOnly Config As String = Cfg("HEADER ROW,2", "DATA,QDMMAPPING", "Serial,Q_JSN,", "Date,Q_DATE,", "Time,Q_TIME,", "Operator,Q_AUX,", "FIRST,Q_MEASSTARTCOLUMN,5")
    Const Header As String = "Line export" & vbLf & "Serial,Date,Time,Operator,BORE_X,BORE_Y" & vbLf

    <Fact>
    Public Sub ActualLoadMakesOneExportedSamplePerDataRow()
        ' The blank line and the line with no serial give no sample; A2's empty last cell still
        ' gives a sample, with BORE_Y loaded as 99999999.
        Dim run As New TranslatorRun(Config, Header & "A1,13/01/2026,08:15:00,Ann,1.5,2.25" & vbLf & vbLf & ",skipped" & vbLf & "A2,14/01/2026,09:00:00,Bob,1.75," & vbLf)
        Dim samples = run.Translate()

        Assert.Equal({"A1", "A2"}, samples.Select(Function(s) s.S_SequenceNumber))
        Assert.Equal({New Date(2026, 1, 13, 8, 15, 0), New Date(2026, 1, 14, 9, 0, 0)}, samples.Select(Function(s) s.S_DateTime))
        Assert.Equal({"Operator"}, samples(0).S_LIST_AUX_HEADERS.Cast(Of String))
        Assert.Equal({"Ann", "Bob"}, samples.Select(Function(s) s.S_LIST_AUX_VALUES(0)))
        Assert.All(samples, Sub(s) Assert.Equal(1, s.Status))
        Assert.All(samples, Sub(s) Assert.Equal(2, s.FeaturesLoaded))
        Dim lines = run.Written(".db.csv").Select(Function(l) l.Split(","c)).ToArray()
        Assert.Equal({"A1", "A1", "A2", "A2"}, lines.Select(Function(f) f(0)))
        Assert.Equal({"BORE_X", "BORE_Y", "BORE_X", "BORE_Y"}, lines.Select(Function(f) f(3)))
        Assert.Equal({"1.5", "2.25", "1.75", "99999999"}, lines.Select(Function(f) f(8)))
        ' The load type comes in field 9, and the auxiliary value follows it.
        Assert.Equal({"Actual", "Ann"}, lines(0).Skip(9))
    End Sub

    Private Shared Function Cfg(ParamArray lines() As String) As String
        Return String.Join(vbLf, lines) & vbLf
    End Function

    <Fact>
    Public Sub HeaderRowIsFoundByItsText()
        ' A non-numeric HEADER ROW is matched as text, so the third line, which holds Serial,
        ' becomes the header, and the title and notes lines are passed over.
        Dim run As New TranslatorRun(Cfg("HEADER ROW,Serial", "DATA,QDMMAPPING", "Serial,Q_JSN,", "Date,Q_DATE,", "FIRST,Q_MEASSTARTCOLUMN,3"),
                                     "Title" & vbLf & "Notes" & vbLf & "Serial,Date,D1" & vbLf & "A1,13/01/2026,1.5" & vbLf)
        Dim sample = run.Translate().Single()
        Assert.Equal("A1", sample.S_SequenceNumber)
        Assert.Equal(1, sample.Status)
    End Sub

    <Fact>
    Public Sub ConfigMustMapJsnAndDateOrDateTime()
        ' Mapping both Q_DATE and Q_DATETIME is accepted even when the Stamp cell is empty.
        Dim both As New TranslatorRun(Cfg("HEADER ROW,1", "DATA,QDMMAPPING", "Serial,Q_JSN,", "Date,Q_DATE,", "Stamp,Q_DATETIME,", "M1,Q_MEAS,"),
                                      "Serial,Date,Stamp,M1" & vbLf & "A1,13/01/2026,,2" & vbLf)
        Assert.Equal(1, both.Translate().Single().Status)
        Dim noDate As New TranslatorRun(Cfg("HEADER ROW,1", "DATA,QDMMAPPING", "Serial,Q_JSN,", "M1,Q_MEAS,"), "Serial,M1" & vbLf & "A1,2" & vbLf)
        ' A config missing the date mapping or the JSN mapping makes Translate throw instead of
        ' returning a status.
        Assert.Equal("Error in config file", Assert.Throws(Of Exception)(Sub() noDate.Translate()).Message)
        Dim noJsn As New TranslatorRun(Cfg("HEADER ROW,1", "DATA,QDMMAPPING", "Date,Q_DATE,", "M1,Q_MEAS,"), "Date,M1" & vbLf & "13/01/2026,2" & vbLf)
        Assert.Equal("Error in config file", Assert.Throws(Of Exception)(Sub() noJsn.Translate()).Message)
    End Sub

    <Fact>
    Public Sub FeatureColumnsEndAtTheLastMeasureColumn()
        ' Q_MEASLASTCOLUMN takes its column, 4, from the first field, so the features span columns
        ' 3 to 4 and Note is left out.
        Dim run As New TranslatorRun(Cfg("HEADER ROW,1", "DATA,QDMMAPPING", "Serial,Q_JSN,", "Date,Q_DATE,", "FIRST,Q_MEASSTARTCOLUMN,3", "4,Q_MEASLASTCOLUMN,"),
                                     "Serial,Date,D1,D2,Note" & vbLf & "A1,13/01/2026,1,2,x" & vbLf)
        Assert.Equal(2, run.Translate().Single().FeaturesRead)
        Assert.Equal({"D1", "D2"}, run.Written(".db.csv").Select(Function(l) l.Split(","c)(3)))
    End Sub

    <Fact>
    Public Sub DateAndTimeFormatsComeFromTheConfig()
        ' The third config field is the parse format: dd.MM.yyyy plus HH.mm gives 13 January 2026
        ' 08:15.
        Dim split As New TranslatorRun(Cfg("HEADER ROW,1", "DATA,QDMMAPPING", "Serial,Q_JSN,", "Date,Q_DATE,dd.MM.yyyy", "Time,Q_TIME,HH.mm", "M1,Q_MEAS,"),
                                       "Serial,Date,Time,M1" & vbLf & "A1,13.01.2026,08.15,2" & vbLf)
        Assert.Equal(New Date(2026, 1, 13, 8, 15, 0), split.Translate().Single().S_DateTime)
        ' A single Q_DATETIME column in yyyyMMddHHmm reads 202601130815 as the same moment.
        Dim joined As New TranslatorRun(Cfg("HEADER ROW,1", "DATA,QDMMAPPING", "Serial,Q_JSN,", "Stamp,Q_DATETIME,yyyyMMddHHmm", "M1,Q_MEAS,"),
                                        "Serial,Stamp,M1" & vbLf & "A1,202601130815,2" & vbLf)
        Assert.Equal(New Date(2026, 1, 13, 8, 15, 0), joined.Translate().Single().S_DateTime)
    End Sub

    <Fact>
    Public Sub AtMostTenAuxColumnsAreKept()
        ' Eleven auxiliary mappings leave ten headers, even though none of these columns is in the
        ' data.
        Dim auxLines = Enumerable.Range(1, 11).Select(Function(i) "X" & i & ",Q_AUX,")
        Dim run As New TranslatorRun(Cfg({"HEADER ROW,1", "DATA,QDMMAPPING", "Serial,Q_JSN,", "Date,Q_DATE,", "M1,Q_MEAS,"}.Concat(auxLines).ToArray()),
                                     "Serial,Date,M1" & vbLf & "A1,13/01/2026,2" & vbLf)
        Assert.Equal(10, run.Translate().Single().S_LIST_AUX_HEADERS.Count)
    End Sub

    <Fact>
    Public Sub DatesAreDayFirstAndUnreadableOnesTakeTheFileTime()
        Dim run As New TranslatorRun(Cfg("HEADER ROW,1", "DATA,QDMMAPPING", "Serial,Q_JSN,", "Date,Q_DATE,", "Time,Q_TIME,", "M1,Q_MEAS,"),
                                     "Serial,Date,Time,M1" & vbLf & "A1,13/01/2026,08:15:00,1" & vbLf & "A2,05/02/2026,09:00:00,1" & vbLf &
                                     "A3,someday,,1" & vbLf & "A4,,,1" & vbLf)
        ' The file time is set before Translate, and A3's unreadable date and A4's empty one both
        ' fall back to it; 05/02/2026 is read day first, as 5 February.
        Dim fileTime As New Date(2025, 6, 1, 12, 0, 0)
        IO.File.SetLastWriteTime(run.DataFile, fileTime)
        Assert.Equal({New Date(2026, 1, 13, 8, 15, 0), New Date(2026, 2, 5, 9, 0, 0), fileTime, fileTime}, run.Translate().Select(Function(s) s.S_DateTime))
    End Sub

    <Fact>
    Public Sub ActualsTakeTheLeadingNumberElseTheNullValue()
        ' "12.5 mm" keeps its leading number 12.5, while "n/a" and the empty cell both become
        ' 99999999.
        Dim run As New TranslatorRun(Cfg("HEADER ROW,1", "DATA,QDMMAPPING", "Serial,Q_JSN,", "Date,Q_DATE,", "M1,Q_MEAS,", "M2,Q_MEAS,", "M3,Q_MEAS,"),
                                     "Serial,Date,M1,M2,M3" & vbLf & "A1,13/01/2026,12.5 mm,n/a," & vbLf)
        run.Translate()
        Assert.Equal({"12.5", "99999999", "99999999"}, run.Written(".db.csv").Select(Function(l) l.Split(","c)(8)))
    End Sub

    Const TwoRows As String = Header & "A1,13/01/2026,08:15:00,Ann,1.5,2.25" & vbLf & "A2,14/01/2026,09:00:00,Bob,1.75,2" & vbLf

    <Fact>
    Public Sub NominalLoadExportsTheFirstRowAsNominalAndWritesNomFile()
        Dim run As New TranslatorRun(Config, TwoRows)
        ' A nominal load takes only the first data row, so only A1 comes back.
        run.Plugin._HeaderRec.IsNominal = 1
        Assert.Equal("A1", run.Translate().Single().S_SequenceNumber)
        Assert.All(run.Written(".db.csv"), Sub(l) Assert.Contains(",Nominal,", l))
        ' A .NOM file also gets one line for each of A1's features, with the first row's readings
        ' in field 7.
        Assert.Equal({"A1,1.5", "A1,2.25"}, run.Written(".NOM").Select(Function(l) l.Split(","c)(0) & "," & l.Split(","c)(7)))
    End Sub

    <Fact>
    Public Sub ValidationRuleTwoWritesActlFile()
        Dim run As New TranslatorRun(Config, TwoRows)
        ' Validation rule 2 adds a .ACTL file with one line per feature per row.
        run.Plugin._ValidationRule_ID = 2
        run.Translate()
        Assert.Equal({"A1", "A1", "A2", "A2"}, run.Written(".ACTL").Select(Function(l) l.Split(","c)(0)))
    End Sub

    <Fact>
    Public Sub TraceReportsTheCellSpansOfTheFirstRow()
        Dim run As New TranslatorRun(Config, TwoRows)
        run.Plugin._HeaderRec.defOutFileType = "dgouthtml"
        Dim message = run.Translate().Single().ReportSentMessage
        Assert.Contains("1,0,5,JSN,class='trace';", message)
        Assert.Contains("2,0,1,JSN,class='trace';", message)
        Assert.Contains("2,27,29,Actual,class='actl';", message)
    End Sub

    <Fact>
    Public Sub StatusLogHoldsMessagesUpToTheHostsLevel()
        Dim run As New TranslatorRun(Config, TwoRows)
        ' glbDebugLev is shared, so Finally resets it to 0 whatever Translate does, and later
        ' tests are not affected.
        dcsGrabEngNET.GrabEng.glbDebugLev = 1
        Try
            run.Translate()
        Finally
            dcsGrabEngNET.GrabEng.glbDebugLev = 0
        End Try
        Dim log = IO.File.ReadAllText(run.Plugin.LogFile)
        ' At level 1 the version line is logged, but no DEBUG messages are.
        Assert.Contains("Translator:dgQdm_DB1_Bv.1.0.0.3", log)
        Assert.DoesNotContain("DEBUG", log)
    End Sub

    <Fact>
    Public Sub NoConfigFileReturnsMinusOneAndNoSample()
        Dim run As New TranslatorRun(Config, TwoRows)
        ' A defPLANT without the prefix, and then a prefix that points at a missing file, each
        ' return -1 and leave Samples as Nothing.
        run.Plugin._HeaderRec.defPLANT = "PLANT 3"
        run.Translate()
        run.Plugin._HeaderRec.defPLANT = "CFG_MACRO_FILE:" & run.DataFile & ".missing"
        Dim missing As Integer = run.Plugin.Translate(run.Samples)
        Assert.Equal({-1, -1}, {run.Result, missing})
        Assert.Null(run.Samples)
    End Sub

    <Fact>
    Public Sub UnreadableOrUnexportableFileMarksOneSampleWithStatusMinusNine()
        ' Id and When don't match the mapped Serial and Date, so one sample comes back with status
        ' -9.
        Dim unmapped = New TranslatorRun(Config, "Line export" & vbLf & "Id,When,Time,Who,BORE_X" & vbLf & "A1,13/01/2026,08:15:00,Ann,1.5" & vbLf).Translate().Single()
        Assert.Equal(-9, unmapped.Status)
        Assert.EndsWith("error: Data file format does not match expected mapping", unmapped.ReportSentMessage)
        ' A file holding only the title line has no header row and also gives a single -9 sample.
        Dim headerless = New TranslatorRun(Config, "Line export" & vbLf).Translate().Single()
        Assert.Equal(-9, headerless.Status)
        Assert.EndsWith("error: No samples found", headerless.ReportSentMessage)
        Dim failedExport As New TranslatorRun(Config, TwoRows)
        ' When the output folder doesn't exist, ExportData's append fails, and Translate reports
        ' status -9 instead of throwing.
        failedExport.Plugin._HeaderRec.defOutFileName = IO.Path.Combine(failedExport.Folder, "missing", "db.csv")
        Assert.Equal(-9, failedExport.Translate().Single().Status)
    End Sub

    <Fact>
    Public Sub TranslatingTheSameFileTwiceReportsAPossibleDuplicate()
        Dim run As New TranslatorRun(Config, TwoRows)
        run.Translate()
        ' The second run finds every key already in the CSV, so ExportData returns 0, each sample
        ' gets status 0, and the file keeps its four lines.
        Dim again = run.Translate()
        Assert.All(again, Sub(s) Assert.Equal(0, s.Status))
        Assert.Contains("Possible duplicate file", again(0).ReportSentMessage)
        Assert.Equal(4, run.Written(".db.csv").Length)
    End Sub

    <Fact>
    Public Sub BatchComesFromTheUploadPathElseTheBatchColumn()
        Dim lotConfig = Cfg("HEADER ROW,1", "DATA,QDMMAPPING", "Serial,Q_JSN,", "Date,Q_DATE,", "Lot,Q_BATCH", "M1,Q_MEAS,")
        Dim data = "Serial,Date,Lot,M1" & vbLf & "A1,13/01/2026,42,1" & vbLf & "A2,13/01/2026,LotB,1" & vbLf & "A3,13/01/2026,Lot_C,1" & vbLf & "A4,13/01/2026,_D,1" & vbLf & "A5,13/01/2026,12_LotE,1" & vbLf
        Dim fromColumn As New TranslatorRun(lotConfig, data)
        fromColumn.Translate()
        ' A number before an underscore becomes BATCHID, as 42 and the 12 of 12_LotE do; otherwise
        ' the whole value becomes BATCHONLY, as Lot_C and _D do.
        Assert.Equal({";BATCHID:42", ";BATCHONLY:LotB", ";BATCHONLY:Lot_C", ";BATCHONLY:_D", ";BATCHID:12"}, fromColumn.Written(".db.csv").Select(Function(l) l.Split(","c)(2)))
        Dim fromPath As New TranslatorRun(lotConfig, data)
        ' The header path replaces the column and appears after a leading semicolon on every line.
        fromPath.Plugin._HeaderRec.defPath = "Line3;BATCHID:7"
        fromPath.Translate()
        Assert.Equal(Enumerable.Repeat(";Line3;BATCHID:7", 5), fromPath.Written(".db.csv").Select(Function(l) l.Split(","c)(2)))
    End Sub

    <Fact>
    Public Sub FeatureHeadersAreSplitIntoNameAndRenamedDirection()
        ' Q_MEASPARSING splits each feature header at the underscore into name and direction, and
        ' Q_ATTRIBRENAME renames direction X; FLAT has no underscore and gets direction m.
        Dim run As New TranslatorRun(Cfg("HEADER ROW,1", "DATA,QDMMAPPING", "Serial,Q_JSN,", "Date,Q_DATE,", "Q_MEASPARSING,Q_FEATNAME,_,",
                                         "X,Q_ATTRIBRENAME,X position", "FIRST,Q_MEASSTARTCOLUMN,3"),
                                     "Serial,Date,BORE_X,BORE_Y,FLAT" & vbLf & "A1,13/01/2026,1,2,3" & vbLf)
        run.Translate()
        Assert.Equal({"BORE,X position", "BORE,Y", "FLAT,m"}, run.Written(".db.csv").Select(Function(l) String.Join(",", l.Split(","c), 3, 2)))
    End Sub

    <Fact>
    Public Sub NamedFeatureColumnsAreMatchedInTheLatin1ExportAndMissingOnesSkipped()
        ' The config is UTF-8 but the data is rewritten in ISO-8859-1, and Höhe still matches; M9
        ' has no column and is skipped, so one feature is read.
        Dim run As New TranslatorRun(Cfg("HEADER ROW,1", "DATA,QDMMAPPING", "Serial,Q_JSN,", "Date,Q_DATE,", "Höhe,Q_MEAS,", "M9,Q_MEAS,"), "")
        IO.File.WriteAllText(run.DataFile, "Serial,Date,Höhe" & vbLf & "A1,13/01/2026,1" & vbLf, Text.Encoding.GetEncoding("iso-8859-1"))
        Dim sample = run.Translate().Single()
        Assert.Equal({1, 1}, {sample.Status, sample.FeaturesRead})
    End Sub
End Class
