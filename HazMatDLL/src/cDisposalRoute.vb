' Looks up a disposal route header by ID through the shared store manager and returns a status
' paired with the header. A blank ID or any exception gives Error with a message and no header. A
' lookup with no match gives Invalid, and only a found header gives Valid.
Imports HazMat.DataObjects
Imports HazMat.DataStore.Abstractions

Public Class cDisposalRoute

    ''' <summary>
    ''' The store manager is resolved once from the Xamarin.Forms dependency service when the class
    ''' is first used, so an implementation must be registered before then.
    ''' </summary>
    Private Shared storeManager As IStoreManager = Xamarin.Forms.DependencyService.Get(Of IStoreManager)()

    Public Shared Async Function GetDisposalRouteHeaderObject(DisposalRouteID As String) As Task(Of Tuple(Of cRetval, HZP_Disposal_Route_Header))

        Try

            If String.IsNullOrWhiteSpace(DisposalRouteID) Then
                Dim sData As String = "Cannot retrieve the [Disposal Route Object] as no [Disposal Route ID] value has been specified."
                Dim rRetVal As New cRetval(eRetval.Error, sData)

                Return New Tuple(Of cRetval, HZP_Disposal_Route_Header)(rRetVal, Nothing)
            End If

            Dim reroutes As IEnumerable(Of HZP_Disposal_Route_Header) = Await storeManager.Disposal_Route_HeaderStore.GetByDisposalRouteID(DisposalRouteID)
            ' Only the first matching header is used; any further matches are ignored.
            Dim reroute As HZP_Disposal_Route_Header = reroutes.FirstOrDefault
            If reroute Is Nothing Then
                Dim sData As String = String.Format("No [Disposal Route Header] was found for the [Disposal Route ID] ({0}).", DisposalRouteID)
                Dim rRetVal As New cRetval(eRetval.Invalid, sData)

                Return New Tuple(Of cRetval, HZP_Disposal_Route_Header)(rRetVal, Nothing)
            Else
                Dim rRetVal As New cRetval(eRetval.Valid)

                Return New Tuple(Of cRetval, HZP_Disposal_Route_Header)(rRetVal, reroute)
            End If

        Catch ex As Exception
            Dim sData As String = "Exception within [cDisposalRoute.GetDisposalRouteHeaderObject()]. Ex = " & ex.Message
            Dim rRetVal As New cRetval(eRetval.Error, sData)

            Return New Tuple(Of cRetval, HZP_Disposal_Route_Header)(rRetVal, Nothing)
        End Try

    End Function

End Class
