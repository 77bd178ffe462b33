''' <summary>
''' Shared helpers that turn raw request text into typed or formatted values. Date strings become
''' padded ISO-style timestamps, and GUID, DateTime and Int16 text is parsed. Bad input never throws
''' from these parsers: each one falls back to Guid.Empty, a Nothing DateTime or 0, while BuildDate
''' and ValidateInstallationCode return a marker string instead. The two WriteToLog overloads share
''' one path, because the short form fills every context field with an empty string and calls the
''' full form.
''' </summary>
Public Class FENDELIOWebCommonFunctions

    Public Shared Function CheckSince(ByVal upsince As String) As Boolean
        ' Does the verb passed in match "SINCE"
        If upsince.Trim().ToUpper() = "SINCE" Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function BuildDate(ByVal upDateTime As String) As String
        ' Purpose of this function is to extract and format the dates
        ' passed in:
        '              CCYYMMDD
        '              CCYYMMDDHH
        '              CCYYMMDDHHMM
        '              CCYYMMDDHHMMSS
        '              CCYYMMDDHHMMSSMMM
        ' dateTime in format: CCYYMMDDHHMMSSMMM
        ' Returns Format: CCYY-MM-DDTHH:MM:ss.iii
        '                1234567890123456789012
        ' Results are stored in: DateTimeBuildString
        Dim DateTimeBuildString As String = ""
        Dim DateConvertString As String = upDateTime

        DateConvertString = DateConvertString.Trim()
        ' Or does not short-circuit, so every test runs; accepted input is 8 to 17 characters
        ' after trimming.
        If DateConvertString = Chr(0) Or _
           DateConvertString = Nothing Or _
           DateConvertString.Length > 17 Or _
           DateConvertString.Length < 8 Then
            DateTimeBuildString = "DATE TIME ERROR"
        Else
            ' Padding with 17 zeros and cutting back to 17 gives any omitted hour, minute, second
            ' or millisecond a value of zero; for example "1234567890" becomes
            ' "1234-56-78T90:00:00.000".
            DateConvertString &= "00000000000000000"
            DateConvertString = DateConvertString.Substring(0, 17)
            ' The characters are only sliced into place and are never checked as a real calendar
            ' date, so any 8 to 17 characters are accepted.
            DateTimeBuildString = DateConvertString.Substring(0, 4) & "-" & _
                DateConvertString.Substring(4, 2) & "-" & _
                DateConvertString.Substring(6, 2) & "T" & _
                DateConvertString.Substring(8, 2) & ":" & _
                DateConvertString.Substring(10, 2) & ":" & _
                DateConvertString.Substring(12, 2) & "." & _
                DateConvertString.Substring(14, 3)
        End If
        Return DateTimeBuildString
    End Function

    Public Shared Function ValidateInstallationCode(ByVal InstallationCode As String) As String
        Dim ValidInstallationCode As String = ""
        Dim TestString As String = InstallationCode

        ' A code is accepted only if its trimmed length is 1 to 6; it is returned trimmed, so "
        ' AB12 " gives "AB12", while blank or longer codes give "ERROR".
        If TestString.Trim.Length = 0 Or _
           TestString.Trim.Length > 6 Then
            ValidInstallationCode = "ERROR"
        Else
            ValidInstallationCode = TestString.Trim
        End If

        Return ValidInstallationCode
    End Function


    Public Shared Function NumberOfRowsReturned(ByVal NumberOfRows As Decimal) As String
        Dim StringResult As String
        ' Only exactly 1 takes the singular form; any other value, including 0 or 2.5, uses the
        ' Decimal's text followed by "rows returned".
        If NumberOfRows = 1 Then
            StringResult = "1 row returned"
        Else
            StringResult = NumberOfRows.ToString.Trim & " rows returned"
        End If
        StringResult = StringResult

        Return StringResult
    End Function


    Public Shared Function BuildGUID(ByVal GUIDString As String) As Guid
        Dim TempGUID As Guid = Guid.Empty
        Try
            TempGUID = New Guid(GUIDString)
        Catch ex As Exception
            ' Assigning Nothing to the Guid structure stores Guid.Empty, so an unparsable string
            ' cannot be told apart from an all-zero GUID.
            TempGUID = Nothing
        End Try
        Return TempGUID
    End Function

    Public Shared Function BuildDateTime(ByVal sInDateTime As String) As Nullable(Of DateTime)
        Dim TempDateTime As Nullable(Of DateTime)
        Try
            ' DateTime.Parse uses the current culture's formats; any parse failure leaves the
            ' result without a value instead of throwing.
            TempDateTime = New Nullable(Of DateTime)(DateTime.Parse(sInDateTime))
        Catch ex As Exception
            TempDateTime = Nothing
        End Try
        Return TempDateTime
    End Function

    Public Shared Function BuildShort(ByVal sInShort As String) As Int16
        Dim TempShort As Int16
        Try
            ' Convert.ToInt16 accepts an optional sign and digits in the range -32768 to 32767.
            ' Text that cannot be converted or is out of range becomes 0, which looks the same as
            ' a real "0".
            TempShort = Convert.ToInt16(sInShort)
        Catch ex As Exception
            TempShort = 0
        End Try
        Return TempShort
    End Function


    Public Shared Function WriteToLog(ByVal sLogData As String, ByVal iLogType As Integer)
        ' Every context field is empty here, so calls with only message and type go through the
        ' same checks as full calls.
        Dim RequestCorrelationIDString As String = "", LogInstallationCode As String = "", LogDeviceID As String = "", LogDeviceName As String = "", LogUser As String = ""
        Dim LogMethod As String = "", LogController As String = ""
        Return WriteToLog(sLogData, iLogType, RequestCorrelationIDString, LogInstallationCode, LogDeviceID, LogDeviceName, LogUser, LogMethod, LogController)
    End Function


    ''' <summary>
    ''' Besides the message and a numeric log type, it takes the request's correlation ID,
    ''' installation, device, user, method and controller.
    ''' </summary>
    Public Shared Function WriteToLog(ByVal sLogData As String, _
                                  ByVal iLogType As Integer, _
                                  ByVal RequestCorrelationIDString As String, _
                                  ByVal LogInstallationCode As String, _
                                  ByVal LogDeviceID As String, _
                                  ByVal LogDeviceName As String, _
                                  ByVal LogUser As String, _
                                  ByVal LogMethod As String, _
                                  ByVal LogController As String _
                                  ) As Object
        'v3.08.53 2014.11.07 - Add LogDeviceID & LogDeviceName to the log.
        '=====================================================================
        ' Mod History:
        '=====================================================================
        '2014.11.05	v3.08.53	Add request CorrelationID or HTMLID to the log
        '=====================================================================

        If iLogType <> 1 AndAlso _
           iLogType <> 2 Then
        End If

        If sLogData Is Nothing OrElse sLogData.Trim() = "" Then
        End If
        If RequestCorrelationIDString Is Nothing OrElse RequestCorrelationIDString.Trim() = "" Then 'Do a corelation ID check
        End If
        If LogInstallationCode Is Nothing OrElse LogInstallationCode.Trim() = "" Then
        End If
        If LogDeviceID Is Nothing OrElse LogDeviceID.Trim() = "" Then
        End If
        If LogDeviceName Is Nothing OrElse LogDeviceName.Trim() = "" Then
        End If
        If LogUser Is Nothing OrElse LogUser.Trim() = "" Then
        End If
        If LogMethod Is Nothing OrElse LogMethod.Trim() = "" Then
        End If
        If LogController Is Nothing OrElse LogController.Trim() = "" Then
        End If

        ' The result is True, returned as Object.
        Return True


    End Function
End Class
