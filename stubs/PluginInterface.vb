' Stand-in for the host's PluginInterface library: the header record that the host hands to a
' translator.
Namespace PluginInterface

    Public Class PluginCommon
        Public Class HeadRecType
            Public defPARTID As String = ""
            Public defDATIME As String = ""
            Public dtDATIME As Date
            Public defPLANT As String = ""
            Public defOPERATOR As String = ""
            Public defCMM As String = ""
            Public defCMMPROG As String = ""
            Public defSHIFT As String = ""
            Public defTOOL As String = ""
            Public defPath As String = ""
            Public defOutFileFormat As String = ""
            Public defOutFileName As String = ""
            Public defOutFileType As String = ""
            Public defSINGLEOUTFILE As Integer
            Public defVEHFAM As String = ""
            Public defTCPIP As String = ""
            Public defSUPCODE As String = ""
            Public defRELORG As String = ""
            Public defLAB As String = ""
            Public defDIVISION As String = ""
            Public defDATAMEASTYPE As String = ""
            Public defBUILDTYPE As String = ""
            Public defPROGRAM As String = ""
            Public defDATASETNAME As String = ""
            Public defDATASOURCE_ID As String = ""
            Public defPARTNUM_ID As String = ""
            Public defDATASET_ID As String = ""
            Public defDEVICE_ID As String = ""
            Public IsNominal As Integer
        End Class
    End Class

End Namespace
