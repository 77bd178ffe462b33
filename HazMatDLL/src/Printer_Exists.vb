Imports HazMat.DataObjects

Public Class Printer_Exists

    ''' <summary>
    ''' Requires non-blank Site, Zone and PrinterName, checked in that order. Only the first missing
    ''' one is returned in sLogData.
    ''' </summary>
    Public Function GetLocation_Exists(ByRef sLogData As String, _
                                       ByVal sSite As String, _
                                       ByVal sZone As String, _
                                       ByVal sPrinterName As String) As Boolean

        'WRITTEN FOR THE XAMARIN MOBILE PROJECT TO CONSUME FROM VB.
        'NOTES:
        '      - Pass arguments in By Value as required.
        '      - Pass arguments in By Reference as required for values to be passed back to the C# code.

        'assume the best
        sLogData = ""
        Dim iHz_Cls_Dbg_Level As Integer = 0

        Const m_csMethodIdentifier As String = "Printer_Exists"
        Const m_csControllerMethod As String = "GET"


        ' The shared log properties are set before initialisation, as in the other methods here.
        FENDELIOModelClass.LogController = m_csMethodIdentifier
        FENDELIOModelClass.ControllerMethod = m_csControllerMethod

        'establish a connection to the db.
        retVal = cCommon.FENDELIOControllerInitialialisation(sLogData)
        If Not retVal.IsValid Then
            '28/11/17 ccordingly, no point proceeding.
            iHz_Cls_Dbg_Level = 2
            ' Level 1 when initialisation reports an error, 2 otherwise.
            If retVal.IsError Then iHz_Cls_Dbg_Level = 1

            'add to any other data to be returned to atypical user.
            Call WriteToLog(sLogData, iHz_Cls_Dbg_Level)
            Return False
        End If

        ' Whitespace-only counts as missing.
        If (sSite Is Nothing OrElse sSite.Trim = "") Then
            sLogData = "Require Site to proceed"
            Call WriteToLog(sLogData, 2)
            Return False
        End If

        If (sZone Is Nothing OrElse sZone.Trim = "") Then
            sLogData = "Require Zone to proceed"
            Call WriteToLog(sLogData, 2)
            Return False
        End If

        If (sPrinterName Is Nothing OrElse sPrinterName.Trim = "") Then
            sLogData = "Require PrinterName to proceed"
            Call WriteToLog(sLogData, 2)
            Return False
        End If

        sLogData = "Printer_Exists function - Xamarin Mobile VB DLL Project Note: Excluding the cPrinters class for the moment to get to a compile state ASAP. Need to add cPrinters.Exists logic. "
        Call WriteToLog(sLogData, 2)

        sLogData = "Printer logic not implemented"
        Return False

    End Function

End Class
