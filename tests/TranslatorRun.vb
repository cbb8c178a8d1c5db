''' <summary>
''' Does the host's part for one test: writes the export and the config into a new folder, sets
''' up the translator as the host does and calls Translate.
''' </summary>
Public Class TranslatorRun
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Public ReadOnly DataFile As String = IO.Path.Combine(Folder, "export.csv")
    Public ReadOnly Plugin As New dgQDM_DB1_B.dgTranslator_Plugin
    Public Samples() As Dcs_DataPullSession_ChildInfo
    Public Result As Integer

    Public Sub New(ByVal config As String, ByVal data As String)
        IO.Directory.CreateDirectory(Folder)
        IO.File.WriteAllText(DataFile, data)
        IO.File.WriteAllText(DataFile & ".cfg", config)
        Plugin.FileName = DataFile
        Plugin._strOrigFileName = DataFile
        Plugin.LogFile = DataFile & ".log"
        Plugin.ConnString = "test"
        Plugin._HeaderRec.defPLANT = "CFG_MACRO_FILE:" & DataFile & ".cfg"
        Plugin._HeaderRec.defOutFileName = DataFile & ".db.csv"
    End Sub

    Public Function Translate() As Dcs_DataPullSession_ChildInfo()
        Result = Plugin.Translate(Samples)
        Return Samples
    End Function

    ''' <summary>The lines of a file that the translator or ExportData wrote, by file name suffix.</summary>
    Public Function Written(ByVal suffix As String) As String()
        Return IO.File.ReadAllLines(DataFile & suffix)
    End Function
End Class
