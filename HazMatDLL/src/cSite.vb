' Reads single columns of a site record and checks whether a site code exists, all through shared
' methods over the database helper. GetStringField goes through GetField, which reads the
' requested column and then reads the site key column again to tell a missing site apart from an
' empty value. Exists loads the full site list and matches the trimmed code instead. Database
' failures come back as error results from the field readers but are thrown as exceptions by
' Sites.
Imports HazMat.DataObjects

Public Class cSite

    Public Const ALLSITES As String = "All Sites"

    ''' <summary>
    ''' Each member's name is passed through ToString to the query builder as the column to select,
    ''' so renaming a member changes which column is read.
    ''' </summary>
    Public Enum eHZ_Site
        HZ_Site
        HZ_Description
        HZ_BusinessCard
        HZ_Route
        HZ_RouteSeq
        HZ_CertWarningDays
        HZ_CertEmail
        HZ_RecoveryTarget
        HZ_ShippedZone
    End Enum

    Private Shared Function GetField(Site As String, Field As eHZ_Site, ByRef Value As Object) As cRetval
        If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.Site_SelectField(Field.ToString, Site), Value, "U") Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Site_Field, Field.ToString()))
        Else
            Dim TestResult As Object = ""
            ' The second read of the key column decides validity: a null result there means no row
            ' matched, which is reported as Invalid rather than Valid with an empty value.
            If Not IMECdb.ExecuteScalar(Of String)(SQLs.Query.Site_SelectField(eHZ_Site.HZ_Site.ToString, Site), TestResult, "U") Then
                Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Site_Field, Field.ToString()))
            Else
                If TestResult Is Nothing Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Not_a_Valid_Site, Site))
                Return New cRetval(eRetval.Valid)
            End If
        End If
    End Function

    Public Shared Function GetStringField(Site As String, Field As eHZ_Site, ByRef Value As String) As cRetval
        Dim thisValue As Object = Nothing
        mRetVal.RetVal = GetField(Site, Field, thisValue)
        If Not mRetVal.RetVal.IsValid() Then Return mRetVal.RetVal
        If thisValue Is Nothing OrElse thisValue Is vbNullChar OrElse thisValue Is Nothing Then thisValue = ""
        Value = thisValue.ToString()
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function Sites() As List(Of HZP_Site)
        Dim retlist As New List(Of HZP_Site)
        If IMECdb.ExecuteQuery(Of HZP_Site)(SQLs.Query.Site_SelectAll(), retlist, "U") Then
            Return retlist
        Else
            Throw New Exception(My.Resources.ResourcesNew.ERROR_Retrieving_Sites)
        End If
    End Function

    Public Shared Function Exists(Site As String) As cRetval
        ' Only the argument is trimmed and stored codes are compared as they are; an exception
        ' from Sites reaches the caller unchanged.
        Dim F As List(Of HZP_Site) = Sites().FindAll(Function(column) column.HZ_Site = Site.Trim())
        If F.Count > 0 Then
            Return New cRetval(eRetval.Valid)
        Else
            Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Site_Does_not_Exist, Site))
        End If
    End Function

End Class
