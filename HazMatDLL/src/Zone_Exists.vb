''' <summary>
''' Looks up a site's zone/location string with cZone.Exists, which fills zone and location codes
''' and descriptions through ByRef variables. The results are returned as a single Zone_Location in
''' MyList. MyList is replaced with a new empty list before any check, so any False return leaves
''' the caller with an empty list. A failed lookup returns False with the call's message, and
''' success logs a row count at level 3.
''' </summary>
Public Class Zone_Exists
    Public Function GetZone_Exists(ByRef sLogData As String, ByVal sSite As String, ByVal sZoneLocation As String, ByRef MyList As List(Of Zone_Location)) As Boolean
        MyList = New List(Of Zone_Location)()
        sLogData = ""
        Dim iLogType As Integer = 0
        LogController = "Zone_Exists"
        ControllerMethod = "GET"
        mRetVal.r = cCommon.FENDELIOControllerInitialialisation(sLogData)
        If mRetVal.r.IsValid = False Then
            iLogType = 2
            If mRetVal.r.IsError = True Then
                iLogType = 1
            End If
            WriteToLog(sLogData, iLogType)
            Return False
        End If
        If sSite Is Nothing OrElse sSite.Trim = "" Then
            sLogData = "Require Site to proceed"
            WriteToLog(sLogData, 2)
            Return False
        End If
        If sZoneLocation Is Nothing OrElse sZoneLocation.Trim = "" Then
            sLogData = "Require Zone/Location to proceed"
            WriteToLog(sLogData, 2)
            Return False
        End If
        ' These start as empty strings, so any field the lookup leaves unset reaches the list as
        ' an empty string rather than Nothing.
        Dim sZN As String = ""
        Dim sLN As String = ""
        Dim sZNDESC As String = ""
        Dim sLNDESC As String = ""

        mRetVal.r = cZone.Exists(sSite, sZoneLocation, sZN, sLN, sZNDESC, sLNDESC)

        If mRetVal.r.IsValid = False Then
            If mRetVal.r.Message Is Nothing OrElse mRetVal.r.Message.Trim = "" Then
                sLogData = ""
            Else
                sLogData = mRetVal.r.Message
            End If
            Return False
        End If

        ' Exactly one row is added on success, so the count test below takes the True path with a
        ' count of 1.
        MyList.Add(New Zone_Location() With {
            .Zone = sZN, .Zone_Desc = sZNDESC, .Location = sLN, .Location_Desc = sLNDESC
        })

        Dim bReturnNoRows As Boolean = False
        If Not (MyList.Count() > 0) Then

            bReturnNoRows = True

        End If

        If MyList.Count() > 0 Then
            sLogData = NumberOfRowsReturned(MyList.Count())
            WriteToLog(sLogData, 3)
            Return True
        Else
            If Not (bReturnNoRows) Then

                sLogData = "Unexpected error."
                WriteToLog(sLogData, 1)
                Return False
            Else

                sLogData = "No data for selected criteria, returning empty string"
                WriteToLog(sLogData, 3)
                Return True
            End If
        End If

    End Function

End Class
