' Converts date text to UTC text just before it is saved; the Date overload returns its argument
' unchanged.
Imports HazMat.Utils

Public Class cTimeZone

    Public Shared Function ConvertToUTC(DateToConvert As String) As String
        If String.IsNullOrEmpty(DateToConvert) Then Return DateToConvert
        'this is called just before saving data to the database 
        Try
            Dim tmpDateToConvert As DateTime
            tmpDateToConvert = Nothing
            ' GETDATE or GETDATE() in any case, with surrounding spaces, takes the current UTC
            ' time instead of being parsed.
            If DateToConvert.Trim().ToUpper() = "GETDATE" Or DateToConvert.Trim().ToUpper() = "GETDATE()" Then
                tmpDateToConvert = DateTime.UtcNow
            Else
                ' Parsing uses the current culture and treats text with no offset as local time
                ' before shifting it to UTC; text that cannot be parsed is logged and rethrown
                ' with the original text in the message.
                tmpDateToConvert = DateTime.Parse(DateToConvert).ToUniversalTime()
            End If
            Return tmpDateToConvert.ToString("yyyy-MMM-dd HH:mm:ss")
        Catch ex As Exception
            Dim ErrorMessage As String = String.Format(My.Resources.ResourcesNew.ERROR_Failed_to_Convert_Date_to_UTC, DateToConvert) & " " & ex.Message
            cLog.WriteLine("ConvertToUTC - cTimeZone - " + ErrorMessage, cEnums.eLogType.Err)
            Throw New Exception(ErrorMessage)
        End Try
    End Function
    Public Shared Function ConvertToUTC(DateToConvert As Date) As Date
        'this is called just before saving data to the database 
        Return DateToConvert
    End Function

End Class
