Public Class TranslatorTests
    Const Config As String = "HEADER ROW,2" & vbLf & "DATA,QDMMAPPING" & vbLf & "Serial,Q_JSN," & vbLf & "Date,Q_DATE," & vbLf &
                             "Time,Q_TIME," & vbLf & "Operator,Q_AUX," & vbLf & "FIRST,Q_MEASSTARTCOLUMN,5" & vbLf
    Const Header As String = "Line export" & vbLf & "Serial,Date,Time,Operator,BORE_X,BORE_Y" & vbLf

    <Fact>
    Public Sub ActualLoadMakesOneExportedSamplePerDataRow()
        Dim run As New TranslatorRun(Config, Header & "A1,13/01/2026,08:15:00,Ann,1.5,2.25" & vbLf & "A2,14/01/2026,09:00:00,Bob,1.75," & vbLf)
        Dim samples = run.Translate()

        Assert.Equal(2, samples.Length)
        Assert.Equal({"A1", "A2"}, samples.Select(Function(s) s.S_SequenceNumber))
        Assert.All(samples, Sub(s) Assert.Equal(1, s.Status))
        Dim lines = run.Written(".db.csv").Select(Function(l) l.Split(","c)).ToArray()
        Assert.Equal({"A1", "A1", "A2", "A2"}, lines.Select(Function(f) f(0)))
        Assert.Equal({"BORE_X", "BORE_Y", "BORE_X", "BORE_Y"}, lines.Select(Function(f) f(3)))
        Assert.Equal({"1.5", "2.25", "1.75", "99999999"}, lines.Select(Function(f) f(8)))
        Assert.Equal("Actual", lines(0)(9))
    End Sub
End Class
