Imports HazMat.DataObjects

Public Class Printers_For_Site_And_Optionally_For_Zone

    ''' <summary>
    ''' Lists printer names for a site. The zone may be blank, and then no zone value is passed on.
    ''' </summary>
    Public Function GetPrinters_For_Site_And_Optionally_For_Zone(ByRef sLogData As String, _
                                                                 ByVal sSite As String, _
                                                                 ByVal sZone As String, _
                                                                 ByRef MyList As List(Of Printers)) As Boolean

        ' Set first, so every return path leaves MyList as a list, never Nothing.
        MyList = New List(Of Printers)

        'WRITTEN FOR THE XAMARIN MOBILE PROJECT TO CONSUME FROM VB.
        'NOTES:
        '      - Pass arguments in By Value as required.
        '      - Pass arguments in By Reference as required for values to be passed back to the C# code.

        'assume the best
        sLogData = ""
        Dim iHz_Cls_Dbg_Level As Integer = 0

        Const m_csMethodIdentifier As String = "Printers_For_Site_And_Optionally_For_Zone"
        Const m_csControllerMethod As String = "GET"


        FENDELIOModelClass.LogController = m_csMethodIdentifier
        FENDELIOModelClass.ControllerMethod = m_csControllerMethod

        'establish a connection to the db.
        retVal = cCommon.FENDELIOControllerInitialialisation(sLogData)
        If Not retVal.IsValid Then
            '28/11/17 ccordingly, no point proceeding.
            iHz_Cls_Dbg_Level = 2
            If retVal.IsError Then iHz_Cls_Dbg_Level = 1

            'add to any other data to be returned to atypical user.
            Call WriteToLog(sLogData, iHz_Cls_Dbg_Level)
            Return False
        End If

        If (sSite Is Nothing OrElse sSite.Trim = "") Then
            sLogData = "Require Site to proceed"
            Call WriteToLog(sLogData, 2)
            Return False
        End If

        ' Nothing and whitespace-only zones both become "", so the retrieval call never receives
        ' Nothing.
        Dim sOptZone As String = ""
        If (sZone Is Nothing OrElse sZone.Trim = "") Then
            'no need to do anything, we will pass "" to printer_RetrieveAll_WithinSite_ZoneOptional
        Else
            sOptZone = sZone
        End If

        Dim myArr As List(Of ArrayPrinters) = New List(Of ArrayPrinters)
        Dim bNoData As Boolean = False
        If Not Printer_RetrieveAll_WithinSite_ZoneOptional(sSite, myArr, bNoData, sOptZone) Then
            Return False
        End If

        If bNoData = Nothing OrElse bNoData = False Then
            Return False
        End If

        If myArr Is Nothing Then
            Return False
        End If

        ' Only the Printer field is copied from each row.
        For bRowCntRs As Integer = 0 To myArr.Count - 1 Step 1
            MyList.Add(New Printers With {.Printer = myArr(bRowCntRs).Printer})
        Next bRowCntRs

        Dim bNoRowsToReturn As Boolean = False
        ' On success the row count message is logged at level 3 and also returned in sLogData.
        If MyList.Count > 0 Then
            '26/07/18 return the row count.
            sLogData = NumberOfRowsReturned(MyList.Count)
            Call WriteToLog(sLogData, 3)
            Return True
        Else
            bNoRowsToReturn = True
        End If

        If bNoRowsToReturn = False Then
            sLogData = "Unexpected error."
            Call WriteToLog(sLogData, 1)
            Return False
        Else
            ' An empty result still returns True, with an empty MyList.
            sLogData = "No data for selected criteria, returning empty string"
            Call WriteToLog(sLogData, 3)
            Return True
        End If

    End Function


End Class
