' Finds the default printer for a site and zone. The method sets the shared controller fields,
' runs the common initialisation and rejects blank inputs. It then asks
' modCommonFunctions.Printer_RetrieveDefaultWithinZone for the printer, which is returned through
' the ByRef sDefaultPrinter.
Imports HazMat.DataObjects

Public Class Default_Printer_For_Zone

    Public Function GetDefault_Printer_For_Zone(ByRef sLogData As String, _
                ByVal sSite As String, _
                ByVal sZone As String, _
                ByRef sDefaultPrinter As String _
                ) As Boolean

        sLogData = ""
        Dim iLogType As Integer = 0

        'Set ModelClass.LogController
        FENDELIOModelClass.LogController = "Default_Printer_For_Zone"
        'Set ModelClass.ControllerMethod
        FENDELIOModelClass.ControllerMethod = "GET"
        'Call Standard Controller initialisation procedures
        mRetVal.r = cCommon.FENDELIOControllerInitialialisation(sLogData)
        If Not mRetVal.r.IsValid() Then
            'Initialisation failure
            If mRetVal.r.IsError() Then iLogType = 1 Else iLogType = 2
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, iLogType)
            Return False
        ElseIf sSite Is Nothing OrElse sSite.Trim() = "" Then
            sLogData = "Require Site to proceed"
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, 2)
            Return False
        ElseIf sZone Is Nothing OrElse sZone.Trim() = "" Then
            sLogData = "Require Zone to proceed"
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, 2)
            Return False
        Else
            ' The printer name is cleared only after validation passes. An early return therefore
            ' leaves the caller's value as it was.
            sDefaultPrinter = ""
            Dim bPrinterFound As Boolean = False
            ' AndAlso means bPrinterFound is only consulted when the lookup itself succeeds. Both
            ' must be True for success.
            If modCommonFunctions.Printer_RetrieveDefaultWithinZone(sSite,
                                                                     sZone,
                                                                     sDefaultPrinter,
                                                                     bPrinterFound
                                                               ) AndAlso bPrinterFound Then
                ' A found printer with a missing or blank name is returned as an empty string,
                ' never Nothing.
                If sDefaultPrinter Is Nothing OrElse sDefaultPrinter.Trim() = "" Then sDefaultPrinter = ""
                Return True
            Else
                Return False
            End If
        End If

    End Function

End Class
