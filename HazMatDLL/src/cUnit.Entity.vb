' Creates, moves and classifies storage units and links them to waste categories, each through a
' shared async method that returns a result object. Creating or moving a unit writes to the
' storage unit table through the SQL insert and update helpers, records the event in system
' history and then recalculates the unit's age. A move also refreshes the unit's last-seen time.
' The classification methods add no logic of their own and both pass through to the unit-level
' hazard analysis routine. The shared mRetVal.r slot holds intermediate results, and every method
' except the two classification ones overwrites it.
Imports Microsoft.VisualBasic
Imports HazMatDLL.cEnums
Imports Xamarin.Forms

Partial Public Class cUnit

#Region "Entity Methods"


    ''' <summary>
    ''' Inserts row in Storage Unit table, records the creation in system history and sets the unit's age.
    ''' Returns an error result if insertion fails or a valid result if insertion was successful.
    ''' </summary>
    Public Async Shared Function CreateUnit(ByVal UnitID As String, ByVal Site As String,
                                            ByVal WasteZone As String, ByVal Location As String,
                                            ByVal UnitType As String, ByVal Clean As String,
                                            ByVal TopHazard As String, ByVal Reference As String,
                                            ByVal Tare As Decimal, ByVal TareUOM As String,
                                            ByVal PercentLoadLimit As Short, ByVal CleaningNeededYN As String,
                                            ByVal Status As String,
                                            Optional ByVal BusinessUnit As String = "",
                                            Optional ByVal WIMS_CurrentJobTicketNo As String = "",
                                            Optional ByVal DisposalRouteID As String = "",
                                            Optional ByVal ReceiptComment As String = "",
                                            Optional ByVal Unit_MaterialType_ID As String = "",
                                            Optional ByVal Unit_GPS As String = "") As Task(Of cRetval)


        ' Only a True from the insert counts as success. The four literal flags are fixed for
        ' every new unit and cannot be set by callers.
        If Await SQLs.Insert.StorageUnit_CreateEntryInStorageUnitTable(UnitID, Site, WasteZone, UnitType, Tare, TareUOM, PercentLoadLimit, CleaningNeededYN, Clean, Location, TopHazard, True, False, False, True, Reference, Status, BusinessUnit, WIMS_CurrentJobTicketNo, DisposalRouteID, ReceiptComment, Unit_MaterialType_ID, Unit_GPS) Then

            ' History is recorded only after a successful insert. Its result is not checked, so a
            ' history failure does not change the outcome.
            Await cAuditing.cSystemHistory.RecordStorageUnitCreated(UnitID, Site, "")

            ' Age is worked out from the new unit's site, zone and location. The result lands in
            ' mRetVal.r, but the method still returns Valid below, whatever that result holds.
            mRetVal.r = Await SubRoutines.HZ5024.SetAgeForUnit(UnitID, Site, WasteZone, Location, Nothing, True, Nothing)

            Return New cRetval(eRetval.Valid)

        End If

        ' Reached only when the insert reports failure, so neither the history step nor the age
        ' step has run.
        Return New cRetval(eRetval.Error, "Error inserting Storage Unit record.", "cUnit\CreateUnit")

    End Function

    ''' <summary>
    ''' Moves Unit
    ''' </summary>
    Public Async Shared Function Move(ByVal Unit As String, ByVal ToSite As String, ByVal ToZone As String, Optional ByVal ToLocation As String = "", Optional ByVal LogToSystemHistory As Boolean = True, Optional ByVal CommentForSystemHistory As String = "") As Task(Of cRetval)

        ' History is written before the table update. With logging on, a failed history call
        ' returns that failure unchanged and the unit is not moved.
        If LogToSystemHistory Then

            mRetVal.r = Await cAuditing.cSystemHistory.RecordStorageUnitMovedBetweenZones(Unit, ToZone, CommentForSystemHistory)
            If Not mRetVal.r.IsValid Then Return mRetVal.r
        End If

        ' Any non-empty ToLocation is passed through, and the empty string default is passed as is
        ' when none is given.
        If Await SQLs.Update.StorageUnit_Move(Unit, ToSite, ToZone, ToLocation, "") Then

            ' Age and last-seen updates run only after the move succeeds. Unlike CreateUnit, this
            ' call passes an empty string rather than Nothing as its fifth argument.
            mRetVal.r = Await SubRoutines.HZ5024.SetAgeForUnit(Unit, ToSite, ToZone, ToLocation, "", True, Nothing)
            If Not mRetVal.r.IsValid Then
                ' A failed age update only shows a warning box, and the move is still reported as
                ' Valid.
                FENDELIOHazCommonFunctions.FENDELIOMsg_Box("Error updating age (Transaction unaffected).", cEnums.MsgBoxStyle.Exclamation, "")
            End If
            'Will ALWAYS update date last seen
            mRetVal.r = Await cUnit.SetDateTimeLastSeen(Unit)
            If Not mRetVal.r.IsValid Then
                ' The same applies to the last-seen update: the warning is shown, but the result
                ' below stays Valid.
                FENDELIOHazCommonFunctions.FENDELIOMsg_Box("Error updating last seen date (Transaction unaffected).", cEnums.MsgBoxStyle.Exclamation, "")
            End If


            Return New cRetval(eRetval.Valid)
        End If

        ' Reached when the update returns False. With logging on, the move has already been
        ' written to history by this point.
        Return New cRetval(eRetval.Error, "Error moving storage Unit " & Unit & ".")

    End Function


#End Region

#Region "Classification"

    Public Async Shared Function AnalyseUnitHazard(ByVal PARAM_TypeOfClassification As eTypeOfClassification, ByVal Unit As String, Optional ByVal TopHazardUNNumber As String = Nothing, Optional ByVal TopHazardWasteCode As String = Nothing, Optional ByVal PARAM_UnitIsSourceOrTarget As eIsSourceOrTarget = eIsSourceOrTarget.NotSpecified, Optional ByVal WhatIfWaste As String = Nothing, Optional ByVal DebugInfo As String = "") As Task(Of SubRoutines.HZ5010.ResponseMessage)

        ' Fixes the analysis at unit level with an empty fourth argument and passes the caller's
        ' hazard hints, source or target role and what-if waste straight through.
        Return Await SubRoutines.HZ5014.AnalyseStorageUnitHazard(PARAM_TypeOfClassification,
                                                       Unit,
                                                       SubRoutines.HZ5014.eLevelToProcess.ProcessUnitLevel,
                                                       "",
                                                       TopHazardUNNumber,
                                                       TopHazardWasteCode,
                                                       PARAM_UnitIsSourceOrTarget,
                                                       WhatIfWaste,
                                                       DebugInfo)

    End Function

    Public Async Shared Function GetTopHazardWasteCode(ByVal PARAM_TypeOfClassification As eTypeOfClassification, ByVal Unit As String, ByVal TopHazardWasteCode As String, Optional ByVal PARAM_UnitIsSourceOrTarget As eIsSourceOrTarget = eIsSourceOrTarget.NotSpecified, Optional ByVal AdditionalSpecificWasteCode As String = Nothing) As Task(Of SubRoutines.HZ5010.ResponseMessage)
        ' Sends the additional waste code as the what-if waste, leaves the top hazard UN number as
        ' Nothing and uses the default debug info.
        Return Await AnalyseUnitHazard(PARAM_TypeOfClassification:=PARAM_TypeOfClassification, Unit:=Unit, TopHazardWasteCode:=TopHazardWasteCode, PARAM_UnitIsSourceOrTarget:=PARAM_UnitIsSourceOrTarget, WhatIfWaste:=AdditionalSpecificWasteCode)

    End Function


#End Region

#Region "Waste Categories"


    ''' <summary>
    ''' [HZ5xxx]
    ''' </summary>
    Public Async Shared Function CreateUnitWasteCategoryXRef_IfDoesntExist(ByVal UnitID As String, ByVal WasteCategoryID As String, Optional ByVal WasteCategoryDesc As String = "") As Task(Of cRetval)

        mRetVal.r = Await SQLs.Update.CreateUnitWasteCategoryXRef_IfDoesntExist(UnitID, WasteCategoryID, WasteCategoryDesc)
        ' On failure the result is tagged with this method's name before it is returned. A valid
        ' result passes back unchanged.
        If Not mRetVal.r.IsValid Then mRetVal.r.PrefixWith("cUnit.CreateUnitWasteCategoryXRef_IfDoesntExist()]")

        Return mRetVal.r

    End Function

#End Region

End Class
