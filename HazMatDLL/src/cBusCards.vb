''' <summary>
''' Business card lookups against the local database; a site reaches its card through the site's
''' HZ_BusinessCard field.
''' </summary>
Public Class cBusCards

    Private Const BaseTable As String = "HZP_Business_Cards"

    Public Enum eHZT_Business_Cards
        HZ_BusinessCard
        HZ_BusinessDescription
        HZ_Name
        HZ_RegistrationNumber
    End Enum

    Public Class HZT_Business_CardsFieldList : Inherits cFieldList(Of eHZT_Business_Cards)
        Public Sub New()
            MyBase.New(BaseTable)
        End Sub
    End Class

    ''' <summary>
    ''' Reads the fields asked for from the business card of the site; Invalid when the site has no
    ''' card or the card does not exist.
    ''' </summary>
    Public Shared Function GetRowForSite(Site As String, ByRef Row As HZP_Business_Cards, Optional FieldList As HZT_Business_CardsFieldList = Nothing) As cRetval
        If FieldList Is Nothing Then FieldList = New HZT_Business_CardsFieldList
        Dim BusinessCard As String = ""
        mRetVal.r = cSite.GetStringField(Site, cSite.eHZ_Site.HZ_BusinessCard, BusinessCard)
        If Not mRetVal.r.IsValid Then Return mRetVal.r
        If BusinessCard = "" Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Business_Card_not_set_for_Site, Site))

        Dim dt As New List(Of HZP_Business_Cards)
        If Not IMECdb.ExecuteQuery(Query.BusinessCard_SelectField(FieldList.List(True), BusinessCard), dt, "U") Then
            Return New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Looking_up_Business_Card, BusinessCard))
        End If
        If dt.Count = 0 Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Business_Card_Does_not_Exist, BusinessCard))
        Row = dt(0)
        Return New cRetval(eRetval.Valid)
    End Function

End Class
