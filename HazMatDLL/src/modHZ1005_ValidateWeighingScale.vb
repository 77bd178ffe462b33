Imports HazMat.DataObjects

Public Class modHZ1005_ValidateWeighingScale
    ''' <summary>
    ''' Requires non-blank Site and ScaleName, checked in that order. MyList is ByRef and is
    ''' replaced on entry.
    ''' </summary>
    Public Function GetmodHZ1005_ValidateWeighingScale(ByRef sLogData As String, _
                                                       ByVal sSite As String, _
                                                       ByVal sScaleName As String, _
                                                       ByRef bProceedToNextScreen As Boolean, ByRef MyList As List(Of Scale)) As Boolean

        ' Set before anything else, so every return path leaves the caller with an empty list,
        ' never Nothing.
        MyList = New List(Of Scale)

        'WRITTEN FOR THE XAMARIN MOBILE PROJECT TO CONSUME FROM VB.
        'NOTES:
        '      - Pass arguments in By Value as required.
        '      - Pass arguments in By Reference as required for values to be passed back to the C# code.

        'assume the best
        sLogData = ""
        Dim iHz_Cls_Dbg_Level As Integer = 0

        Const m_csMethodIdentifier As String = "modHZ1005_ValidateWeighingScale"
        Const m_csControllerMethod As String = "GET"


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

        ' Whitespace-only counts as missing; only the first missing value is reported.
        If (sSite Is Nothing OrElse sSite.Trim = "") Then
            sLogData = "Require Site to proceed"
            Call WriteToLog(sLogData, 2)
            Return False
        End If

        If (sScaleName Is Nothing OrElse sScaleName.Trim = "") Then
            sLogData = "Require ScaleName to proceed"
            Call WriteToLog(sLogData, 2)
            Return False
        End If

        Dim udtWeighingScale As UserDefinedTypes.UDT_WeighingScales = New UserDefinedTypes.UDT_WeighingScales

        Dim bReturn As Boolean = False
        bReturn = False

        sLogData = ""

        sLogData = "modHZ1005.ValidateWeighingScale - Xamarin Mobile VB DLL Project Note: Excluding the cScales class for the moment to get to a compile state ASAP. Need to add logic in modHZ1005.ValidateWeighingScale."
        Call WriteToLog(sLogData, 2)

        sLogData = "ValidateWeighingScale logic not implemented"
        Return False



    End Function

End Class
