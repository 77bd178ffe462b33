''' <summary>
''' Module members are shared globals; r stays Nothing until assigned.
''' </summary>
Public Module mRetVal
    Public r As cRetval
    Public RetVal As cRetval

    Public Const CrLf As String = vbCrLf
    Public Const Cr As String = vbCr
    Public Const Lf As String = vbLf
    Public Const SystemErrorText As String = "System Error: "

    Public sgFENDELIO_Write_WebServiceLog_Logging_Level As String   '0 - No Logging, 1 = Webservice Send Only, 2 = Webservice Send & Response
End Module
