''' <summary>
''' Printer lookups against the local database; failures come back as a cRetval.
''' </summary>
Public Class cPrinters

    ''' <summary>
    ''' Each member name is also the column name: GetField passes Field.ToString() to the query
    ''' builder, so renaming a member changes which column is read.
    ''' </summary>
    Public Enum eHZT_Printers
        HZ_Printer
        HZ_Description
        HZ_MacAddress
        HZ_Enabled
        HZ_PrinterLanguage
        HZ_Comms
    End Enum

    ''' <summary>
    ''' Reads one column of the site's printer as a scalar. Only a failed query returns Error;
    ''' Exists treats a Value of Nothing as no matching printer.
    ''' </summary>
    Private Shared Function GetField(Site As String, Printer As String, Field As eHZT_Printers, ByRef Value As Object, Optional WhereEnabled As Boolean = False) As cRetval
        If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.Printer_SelectField(Field.ToString, Site, Printer, WhereEnabled), Value, "U") Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Printer_Field, Field.ToString()))
        End If
        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' A Nothing column comes back as "", so callers never receive Nothing in Value.
    ''' </summary>
    Public Shared Function GetStringField(Site As String, Printer As String, Field As eHZT_Printers, ByRef Value As String) As cRetval
        Dim thisValue As Object = Nothing
        mRetVal.r = GetField(Site, Printer, Field, thisValue)
        If Not mRetVal.r.IsValid() Then Return mRetVal.r
        If thisValue Is Nothing Then thisValue = ""
        Value = thisValue.ToString()
        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' Valid when the printer is set up for the site (and enabled, when asked) and talks by the
    ''' comms method asked for; its comms method and description come back through the ByRef
    ''' arguments.
    ''' </summary>
    Public Shared Function Exists(Printer As String, Site As String, ByRef Comms As cEnums.ePrinterComms, ByRef Description As String, WhereEnabled As Boolean, ByRef MacAddress As String, CommsRequired As cEnums.ePrinterComms) As cRetval
        Dim thisValue As Object = Nothing
        ' WhereEnabled is passed only to this first lookup of the printer's own key column.
        ' Nothing here is reported as Invalid, and the later reads are skipped.
        mRetVal.r = GetField(Site, Printer, eHZT_Printers.HZ_Printer, thisValue, WhereEnabled)
        If Not mRetVal.r.IsValid() Then Return mRetVal.r
        If thisValue Is Nothing Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Printer_Does_not_Exist, Printer, Site))

        ' Description and MacAddress are written to the caller's ByRef arguments even when a later
        ' step returns Invalid or Error.
        mRetVal.r = GetStringField(Site, Printer, eHZT_Printers.HZ_Description, Description)
        If Not mRetVal.r.IsValid() Then Return mRetVal.r
        mRetVal.r = GetStringField(Site, Printer, eHZT_Printers.HZ_MacAddress, MacAddress)
        If Not mRetVal.r.IsValid() Then Return mRetVal.r
        Dim sComms As String = ""
        mRetVal.r = GetStringField(Site, Printer, eHZT_Printers.HZ_Comms, sComms)
        If Not mRetVal.r.IsValid() Then Return mRetVal.r
        ' Blank or unrecognised comms text falls back to WindowsDriver. For example, "ip " is
        ' trimmed and parsed without regard to case into IP.
        If Not [Enum].TryParse(sComms.Trim(), True, Comms) Then Comms = cEnums.ePrinterComms.WindowsDriver

        ' NotWindowsDriver accepts any comms except WindowsDriver, and the other three cases need
        ' an exact match. Any other CommsRequired value skips the check and returns Valid.
        Select Case CommsRequired
            Case cEnums.ePrinterComms.NotWindowsDriver
                If Comms = cEnums.ePrinterComms.WindowsDriver Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.INFO_Printer_is_a_Windows_Printer, Printer))
            Case cEnums.ePrinterComms.WindowsDriver
                If Comms <> CommsRequired Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.INFO_Printer_must_be_Windows_Printer, Printer))
            Case cEnums.ePrinterComms.Bluetooth
                If Comms <> CommsRequired Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.INFO_Printer_must_be_Bluetooth_Printer, Printer))
            Case cEnums.ePrinterComms.IP
                If Comms <> CommsRequired Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.INFO_Printer_must_be_an_IP_Printer, Printer))
        End Select
        Return New cRetval(eRetval.Valid)
    End Function

End Class
