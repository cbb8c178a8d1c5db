' Provides status-log and XML helpers. RotateLogFile renames a log last written before today.
' StatusLog_Init makes sure the log file exists as an XML document, then records a start entry
' through AddStatusLog. AddStatusLog filters by the global debug level and picks a write mode from
' dash, underscore or NODATE markers. loadXMLFile applies XSLT text to an XML file through the COM
' XML DOM and returns the result.
Imports System.IO
Imports dcsGrabEngNET
Imports ErrorsAndEvents

Module dcs_Stdio


#Region "Enumeration"
    Public Enum dcsLogLevel
        minimal = 1
        level1 = 2
        extensive = 3
    End Enum
#End Region

#Region "Types"

    Public Class MEASTYPE
        Public MeasName As String
        Public MeasDir As String
        Public xnom As Double
        Public ynom As Double
        Public znom As Double
        Public veci As Double
        Public vecj As Double
        Public veck As Double
        Public nom As Double
        Public udl As Double
        Public ldl As Double
        Public actl As Double
        Public valid_featmatch As Integer
        Public valid_proximity As Integer
        Public valid_InSpec As Integer
    End Class

#End Region

#Region "ROTATE LOG FILES"

    Sub RotateLogFile(ByVal logfile As String)
        'CHECK LOGFILE FOR A DATE 
        If IO.File.Exists(logfile) = True Then
            ' Only the dates are compared, so a log last written yesterday at 23:59 is rotated on
            ' the first call today.
            If IO.File.GetLastWriteTime(logfile).Date < Today.Date Then
                ' The suffix is the last-write date as yyyyMMdd, one name per day. File.Move throws
                ' if that name already exists.
                System.IO.File.Move(logfile, logfile & "_" & IO.File.GetLastWriteTime(logfile).ToString("yyyyMMdd"))
            End If
        End If
    End Sub
#End Region

#Region "ADDSTATUSLOG"


    Public Sub AddStatusLog(ByRef szStatus As String, ByRef logfile As String, Optional ByVal LogLev As Integer = 0)

        ' The default LogLev of 0 passes whenever glbDebugLev is zero or more.
        If GrabEng.glbDebugLev >= LogLev Then
            ' Any exception while writing is swallowed, so a logging failure never reaches the
            ' caller.
            Try
                Dim errLogger As New ErrorLogger
                ' check to see if we are dealing with a single line entry or a block entry
                If szStatus.IndexOf("---") = 0 Then 'block start
                    errLogger.WriteToStatusLogFile(logfile, szStatus.TrimStart("-"), -1)
                ElseIf szStatus.Length >= 3 AndAlso szStatus.LastIndexOf("---") = (szStatus.Length - 3) Then 'block end
                    errLogger.WriteToStatusLogFile(logfile, szStatus.TrimEnd("-"), 1)
                ElseIf szStatus.Length >= 3 AndAlso szStatus.LastIndexOf("___") = (szStatus.Length - 3) Then 'block end
                    errLogger.WriteToStatusLogFile(logfile, szStatus.TrimEnd("_"), 3)
                Else
                    If szStatus.IndexOf("NODATE") = 0 Then  'check for NODATE keyword
                        ' "NODATE" is six characters, so Substring(6) removes exactly the keyword.
                        errLogger.WriteToStatusLogFile(logfile, szStatus.Substring(6), 2)
                    Else
                        errLogger.WriteToStatusLogFile(logfile, szStatus, 0)
                    End If

                End If
            Catch
            End Try
        End If
    End Sub

#End Region

#Region "STATUS LOG INIT"
    Public Sub StatusLog_Init(ByRef logfile As String)


        Dim FileName As String, oX

        FileName = logfile
        oX = CreateObject("Microsoft.XMLDOM")
        ' Synchronous loading makes Load finish before Save runs.
        oX.async = False

        ' Dir returns "" for a missing file, so a document holding only the root element is
        ' written.
        If Dir(FileName) = "" Then
            oX.loadXML("<GDMWEB_STATUS/>")
        Else
            oX.Load(FileName)
        End If

        oX.Save(FileName)

        AddStatusLog(My.Application.Info.ProductName & " Started: " & Now, FileName)

    End Sub
#End Region

    Public Function loadXMLFile(ByRef strXMLFile, ByRef strXSLTEXT)
        Dim XMLOX As Object, XSLTOX As Object
        XMLOX = CreateObject("Microsoft.XMLDOM")
        XMLOX.async = False
        XMLOX.Load(strXMLFile)
        XSLTOX = CreateObject("Microsoft.XMLDOM")
        XSLTOX.async = False
        XSLTOX.loadXML(strXSLTEXT)
        ' transformNode returns the transform output as a string.
        loadXMLFile = XMLOX.transformNode(XSLTOX)
        Return loadXMLFile
    End Function

End Module
