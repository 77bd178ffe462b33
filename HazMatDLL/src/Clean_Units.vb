' Cleans a batch of storage units at the user's site and returns the outcome as a list of screen
' messages. It also stamps received dates on a unit's tracking records that still lack them.
' CleanUnits calls the cleaning subroutine once per moved unit and records a message, tagged with
' that unit's ID, for each failure. It then appends one summary message.
' TrackingID_SetDateReceivedIfNotSetAlready works on its own and does not depend on CleanUnits.
Imports HazMat.DataObjects
Imports HazMat.DataObjects.HelperObjects
Imports HazMat.DataStore.Abstractions
Imports HazMatDLL.cEnums


Public Class Clean_Units
#Region "Clean Units"
    Public Async Function CleanUnits(ByVal cleanObject As MoveUnitObject, ByVal user As HZT_Users) As Task(Of List(Of Msg_Action))

        Dim msgs As New List(Of Msg_Action)

        FENDELIOModelClass.LogController = "CleanUnits"
        FENDELIOModelClass.ControllerMethod = "POST"

        ' A failed unit does not stop the loop, so every unit is attempted and each failure adds
        ' exactly one message.
        For Each unit As Storage_Xref_Waste In cleanObject.movedUnits
            mRetVal.r = Await SubRoutines.HZ5005.CleanStorageUnit(user.HZ_Site, unit.HZ_Unit, 0, "", "")
            If mRetVal.r.IsValid = False Then
                msgs.Add(New Msg_Action() With {.Style = Style.Success, .ErrorTargetID = unit.HZ_Unit, .Type = mRetVal.r.Type, .Message = mRetVal.r.Message, .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
            End If
        Next
        ' The summary is always the last message. With no failures the list holds only a Valid
        ' message; two failed units give three messages, the last one a Warning.
        If msgs.Count = 0 Then msgs.Add(New Msg_Action() With {.Style = Style.Success, .Type = eRetval.Valid, .Message = "Unit(s) Cleaned Successfully", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"}) Else msgs.Add(New Msg_Action() With {.Style = Style.Success, .Type = eRetval.Warning, .Message = "Unit(s) Cleaned With Warnings.", .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"})
        Return msgs

    End Function
#End Region
#Region "TrackingID"
    Public Async Function TrackingID_SetDateReceivedIfNotSetAlready(ByVal UnitID As String) As Task(Of cRetval)
        Try
            Dim results As New List(Of HZP_TrackingID)
            Dim storeManager = Xamarin.Forms.DependencyService.Get(Of IStoreManager)()

            ' Only records returned for this unit with the False flag are changed; an empty result
            ' skips the loop and returns Valid.
            results = CType(Await storeManager.TrackingidStore.GetTrackingIDWhereReceivedIfNotSetAlready(False, UnitID), List(Of HZP_TrackingID))
            For index = 0 To results.Count - 1
                ' Each record is saved on its own, so an exception partway through leaves earlier
                ' records updated and returns Error.
                results(index).HZ_OriginalDateReceived = Date.UtcNow
                results(index).HZ_CurrentDateReceived = Date.UtcNow
                Await storeManager.TrackingidStore.UpdateAsync(results(index))
            Next
            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            Return New cRetval(eRetval.[Error], "Exception within 'frmHZ1006_A.TrackingID_SetDateReceivedIfNotSetAlready()'. Ex = " & ex.Message)
        End Try
    End Function
#End Region
End Class
