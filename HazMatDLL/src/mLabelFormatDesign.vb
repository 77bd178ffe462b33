' Provides a lazily created shared cLabelFormatDesign and queries on HZP_LabelFormatDesign, where
' each row is keyed by format name and printer language. Exists and the four-argument
' GetStringField build their SQL as text and double any single quotes in the inputs. The
' five-argument GetStringField first reads a printer's language through cPrinters and then calls
' the four-argument form. Enum member names are used as column names, so renaming an eField member
' changes the SQL.
Imports HazMatDLL.My.Resources

Public Module mLabelFormatDesign
    Private _LabelFormatDesign As cLabelFormatDesign = Nothing
    ''' <summary>
    ''' The getter creates an instance on first use, and setting the property to Nothing makes the
    ''' next read create a new one.
    ''' </summary>
    Public Property LabelFormatDesign() As cLabelFormatDesign
        Get
            If _LabelFormatDesign Is Nothing Then
                _LabelFormatDesign = New cLabelFormatDesign
            End If
            Return _LabelFormatDesign
        End Get
        Set(ByVal lg As cLabelFormatDesign)
            _LabelFormatDesign = lg
        End Set
    End Property
End Module
Public Class cLabelFormatDesign

    Private Shared BaseTable As String = "HZP_LabelFormatDesign"

    ''' <summary>
    ''' Ties the generic field list to BaseTable, so every instance targets HZP_LabelFormatDesign.
    ''' </summary>
    Public Class cFieldList
        Inherits HazMatDLL.cFieldList(Of eField)
        Public Sub New()
            MyBase.New(BaseTable)
        End Sub
        Public Sub New(ParamArray Fields() As eField)
            MyBase.New(BaseTable, Fields)
        End Sub
    End Class

    Public Enum eField
        HZ_FormatName
        HZ_PrinterLanguage
        HZ_Revision
        HZ_FormatDesign
        HZ_FormatDesignText
        HZ_HandlesIncrement
    End Enum

    ''' <summary>
    ''' Builds the format-name and printer-language key pair. Only two distinct keys are added, so
    ''' Add cannot hit a duplicate here.
    ''' </summary>
    Public Function ToDictionary(Format As String, PrinterLanguage As String) As Dictionary(Of eField, String)
        Dim sn As New Dictionary(Of eField, String)
        sn.Add(eField.HZ_FormatName, Format)
        sn.Add(eField.HZ_PrinterLanguage, PrinterLanguage)
        Return sn
    End Function

    Public Function Exists(Format As String, PrinterLanguage As String) As cRetval

        ' This query uses plain equality, so case sensitivity depends on the database collation,
        ' unlike GetStringField, which uppercases both sides. Quotes are doubled, so O'Brien
        ' becomes 'O''Brien', and Nothing becomes an empty string.
        Dim sSQL As String = String.Format("SELECT {0} FROM {1} WHERE {0} = '{2}' AND {3} = '{4}'", eField.HZ_FormatName.ToString, BaseTable, If(Format, "").Replace("'", "''"), eField.HZ_PrinterLanguage.ToString, If(PrinterLanguage, "").Replace("'", "''"))
        Dim v As Object = Nothing
        If Not IMECdb.ExecuteScalar(Of String)(sSQL, v, "U") Then
            Return New cRetval(eRetval.Error, String.Format(ResourcesNew.ERROR_Verifying_Label_Format_Design_Exists, Format))
        End If

        ' A Nothing scalar means no row matched.
        If v Is Nothing Then
            Return New cRetval(eRetval.Invalid, String.Format(ResourcesNew.ERROR_Label_Format_Design_Does_not_Exist, Format))
        Else
            Return New cRetval(eRetval.Valid)
        End If

    End Function

    Public Function GetStringField(ByRef ReturnValue As String, Format As String, PrinterLanguage As String, Field As eField) As cRetval

        Dim sSQL As String = String.Format("SELECT {1} FROM {2} WHERE UPPER({0}) = UPPER('{3}') AND UPPER({4}) = UPPER('{5}')", eField.HZ_FormatName.ToString, Field.ToString, BaseTable, If(Format, "").Replace("'", "''"), eField.HZ_PrinterLanguage.ToString, If(PrinterLanguage, "").Replace("'", "''"))
        Dim v As Object = Nothing
        If Not IMECdb.ExecuteScalar(Of String)(sSQL, v, "U") Then
            Return New cRetval(eRetval.Error, String.Format(ResourcesNew.ERROR_Retrieving_Printer_Field, Field.ToString))
        End If

        ' ReturnValue is changed only when a row is found.
        If v Is Nothing Then
            Return New cRetval(eRetval.Invalid, String.Format(ResourcesNew.ERROR_Not_Valid_Label_Format_Design, Format))
        Else
            ReturnValue = v
            Return New cRetval(eRetval.Valid)
        End If

    End Function

    Public Function GetStringField(ByRef ReturnValue As String, Format As String, Printer As String, PrinterSite As String, Field As eField) As cRetval

        Dim l As String = ""
        ' The printer's language comes from cPrinters, and any result that is not valid throws
        ' instead of returning.
        mRetVal.r = cPrinters.GetStringField(PrinterSite, Printer, cPrinters.eHZT_Printers.HZ_PrinterLanguage, l)
        If Not mRetVal.r.IsValid Then Throw New Exception(mRetVal.r.Message & " cLabelFormats.HandlesIncrementing 2.")

        mRetVal.r = GetStringField(ReturnValue, Format, l, Field)
        ' Invalid here means no design exists for this format in the printer's language, so the
        ' message is replaced by one that names the format, the language and the printer. Errors
        ' pass through unchanged.
        If mRetVal.r.IsInvalid Then
            Return New cRetval(eRetval.Invalid, String.Format(ResourcesNew.ERROR_Label_Format_not_Compatible_with_Printer_Language_of_Printer, Format, l, Printer))
        End If
        Return mRetVal.r
    End Function

    Private Shared Function GetField(Site As String, Printer As String, Field As cPrinters.eHZT_Printers, ByRef Value As Object) As cRetval
        ' Value receives the requested field first, and the second query then confirms that the
        ' printer row exists. Value may already be set even when Invalid is returned.
        If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.Printer_SelectField(Field.ToString, Site, Printer, False), Value, "U") Then
            Return New cRetval(eRetval.Error, String.Format(ResourcesNew.ERROR_Retrieving_Printer_Field, Field.ToString))
        End If
        'need to check that the printer is actually within the database.
        Dim v As Object = ""
        If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.Printer_SelectField("HZ_Printer", Site, Printer, False), v, "U") Then
            Return New cRetval(eRetval.Error, String.Format(ResourcesNew.ERROR_Retrieving_Printer_Field, Field.ToString))
        End If

        If v Is Nothing Then
            Return New cRetval(eRetval.Invalid, String.Format(ResourcesNew.ERROR_Site_Printer_Not_Valid, Site, Printer))
        Else
            Return New cRetval(eRetval.Valid)
        End If
    End Function

End Class
