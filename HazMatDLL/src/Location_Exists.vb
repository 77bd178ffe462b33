Imports HazMat.DataObjects

Public Class Location_Exists

    ''' <summary>
    ''' Returns True only when Site, Zone and Location are all non-blank and cLocation.Exists
    ''' reports valid. sLocationDesc is filled only on that path.
    ''' </summary>
    Public Function GetLocation_Exists(ByRef sLogData As String, _
                                       ByVal sSite As String, _
                                       ByVal sZone As String, _
                                       ByVal sLocation As String, _
                                       ByRef sLocationDesc As String) As Boolean

        'WRITTEN FOR THE XAMARIN MOBILE PROJECT TO CONSUME FROM VB.
        'NOTES:
        '      - Pass arguments in By Value as required.
        '      - Pass arguments in By Reference as required for values to be passed back to the C# code.

        'assume the best
        sLogData = ""
        Dim iHz_Cls_Dbg_Level As Integer = 0

        Const m_csMethodIdentifier As String = "Location_Exists"
        Const m_csControllerMethod As String = "GET"


        ' These shared properties are set before any other step. Every method in this library sets
        ' its own pair in the same way.
        FENDELIOModelClass.LogController = m_csMethodIdentifier
        FENDELIOModelClass.ControllerMethod = m_csControllerMethod

        'establish a connection to the db.
        retVal = cCommon.FENDELIOControllerInitialialisation(sLogData)
        If Not retVal.IsValid Then
            '28/11/17 ccordingly, no point proceeding.
            iHz_Cls_Dbg_Level = 2
            ' Level 1 when the result is an error, 2 otherwise. This level goes to WriteToLog.
            If retVal.IsError Then iHz_Cls_Dbg_Level = 1

            'add to any other data to be returned to atypical user.
            Call WriteToLog(sLogData, iHz_Cls_Dbg_Level)
            Return False
        End If

        ' Whitespace-only counts as missing. Site, Zone and Location are checked in that order, so
        ' only the first missing one is reported.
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

        If (sLocation Is Nothing OrElse sLocation.Trim = "") Then
            sLogData = "Require Location to proceed"
            Call WriteToLog(sLogData, 2)
            Return False
        End If

        ' Cleared first so a value passed in by the caller is never handed back.
        sLocationDesc = ""
        retVal = cLocation.Exists(sSite, sZone, sLocation, sLocationDesc)
        If retVal.IsValid Then
            ' On success the description is never blank; a placeholder text replaces it.
            If sLocationDesc Is Nothing OrElse sLocationDesc.Trim = "" Then
                sLocationDesc = "Location description is not defined"
            End If
            Return True
        Else
            ' A blank failure message is returned as "", never Nothing.
            If retVal.Message Is Nothing OrElse retVal.Message.Trim = "" Then
                sLogData = ""
            Else
                sLogData = retVal.Message
            End If

            Return False
        End If

    End Function


End Class
