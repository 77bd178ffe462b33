' Disposes hazardous-waste storage units and tracked items by stamping them with a newly issued
' disposition ID, then uses that ID for history logging, costing, archiving and the on-site
' disposition record. DisposeUnits drives the flow: it counts permanent and non-permanent units in
' scope, obtains the new ID, and routes to one of the SetDispositionIDfor* helpers according to
' the disposal method. It then queries cost and hazard status by that same ID before moving
' everything to history. Every later step finds its rows only through the ID stamped in the
' assignment step, so that step must come first. Failures come back as messages in a returned
' list; some end the run at once, while others are recorded and the run continues.
Option Explicit On

Imports System.Threading.Tasks
Imports System.Linq
Imports HazMat.Utils.Helpers
Imports HazMat.DataObjects
Imports HazMatDLL.SQLs
Imports HazMat.DataObjects.HelperObjects
Imports HazMat.DataStore.Abstractions
Imports Xamarin.Forms

''' <summary>
''' Holds no fields of its own. DisposeUnits takes the user explicitly for ID issuance and the
''' on-site record, but the helpers scope their queries and updates by Globals.user.HZ_Site, so both
''' must refer to the same site for the stamped rows to match.
''' </summary>
Public Class Dispose_Units

#Region " Enumerations "
    ''' <summary>
    ''' Selects which value of the unit type's HZ_PermanentUnit flag
    ''' DetermineIfAnyPermanentOrNonPermanentUnitBeingDisposed counts. Permanent maps to 'Y' and
    ''' NonPermanent maps to 'N'.
    ''' </summary>
    Enum ePermanentNonPermanent
        Permanent = 0
        NonPermanent = 1
    End Enum
    ''' <summary>
    ''' The numeric values matter: DisposeUnits converts the chosen method to a numeric string with
    ''' CStr and compares that string back against these members, and later converts it back with
    ''' CType.
    ''' </summary>
    Enum eDisposalMethod
        ByBatchNo = 0
        ByStorageUnit = 1
        ByTrackedItem = 2
        ByZone = 3
    End Enum
#End Region

#Region " Public Functions "
    ''' <summary>
    ''' Doubles every single quote so a text value can sit inside a '...' SQL literal; for example,
    ''' O'Neil becomes O''Neil. A Nothing input is returned as Nothing, which String.Format renders
    ''' as nothing between the quotes.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function
    ''' <summary>
    ''' Returns Valid at once for tracked-item disposals. Otherwise it looks up units that are
    ''' listed in HZP_Storage_Unit_Missing. Only a failed query or an exception yields Error; any
    ''' number of matches, including none, yields Valid.
    ''' </summary>
    Private Function FlagUnitsAsFoundIfMissing(ByVal CreateNewUnitForDisposedWaste As Boolean, ByVal DisposalMethod As eDisposalMethod, ByVal DispositionID As String, ByVal BatchNo As String, ByVal Zone As String, ByVal OriginalUnitID As String) As cRetval
        Dim sErrorMessage As String = ""
        Dim sQuery As String = ""
        Dim FoundUnits As List(Of HZP_Storage_Units) = Nothing

        If DisposalMethod = eDisposalMethod.ByTrackedItem Then
            Return New cRetval(eRetval.Valid)
        Else
            Try
                ' The flag DisposeUnits passes here is IsDispositionByPercentage. Percentage
                ' disposals check only the single original unit. Other disposals find units
                ' through HZ_DispositionID, so this must run after the new disposition ID has been
                ' stamped on the units.
                If CreateNewUnitForDisposedWaste = True Then
                    sQuery = String.Format("SELECT HZ_Unit FROM HZP_Storage_Unit_Missing WHERE HZ_Unit = '{0}'",
                                           SqlText(OriginalUnitID))
                Else
                    sQuery = String.Format("SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_DispositionID = '{0}' AND HZ_Unit IN (SELECT HZ_Unit FROM HZP_Storage_Unit_Missing)",
                                           SqlText(DispositionID))
                End If

                ' ExecuteQuery fills FoundUnits through its ByRef argument and returns False when
                ' the query itself fails.
                If IMECdb.ExecuteQuery(Of HZP_Storage_Units)(sQuery, FoundUnits, "U") = False Then
                    sErrorMessage = "There was an error retrieving a list of possible [Missing] Units."
                    Return New cRetval(eRetval.[Error], sErrorMessage)
                End If

                If FoundUnits IsNot Nothing AndAlso FoundUnits.Count > 0 Then
                    For Each row As HZP_Storage_Units In FoundUnits
                        Dim UnitID As String = row.HZ_Unit.ToString().Trim()
                    Next
                End If

                Return New cRetval(eRetval.Valid)
            Catch ex As Exception
                sErrorMessage = "Exception within [frmDispose_A.FlagMissingUnitsAsFound()]. Ex = " & ex.Message
                Return New cRetval(eRetval.[Error], sErrorMessage)
            End Try
        End If
    End Function
    ''' <summary>
    ''' Builds one COUNT(*) query that is scoped to the current user's site and to unit types whose
    ''' HZ_PermanentUnit equals the requested Y/N flag, with the unit filter chosen by the disposal
    ''' method. DisposeUnits calls this twice, once per flag, and uses the two outcomes only to pick
    ''' the wording of its closing message.
    ''' </summary>
    Private Function DetermineIfAnyPermanentOrNonPermanentUnitBeingDisposed(ByVal disposalUnitsObject As DisposeUnitObject, ByVal CheckPermanentOrNonPermanent As ePermanentNonPermanent, ByRef ThereIsSuchAUnit As Boolean) As cRetval
        Dim sErrorMessage As String = ""
        Dim RecordCount As Object = Nothing
        Dim sQuery As String = ""
        Dim PermanentOrNonPermanent As String = ""

        ' Reset first so that an error or an exception leaves the caller's flag False rather than
        ' holding a stale True.
        ThereIsSuchAUnit = False

        ' 'Y' is matched for permanent unit types and 'N' for non-permanent ones.
        PermanentOrNonPermanent = "Y"
        If CheckPermanentOrNonPermanent = ePermanentNonPermanent.NonPermanent Then
            PermanentOrNonPermanent = "N"
        End If

        Try
            '' Lot/Batch # disposal
            '' ======================
            If disposalUnitsObject.DisposalMethod = eDisposalMethod.ByBatchNo Then

                ' Counts units whose own lot number matches, plus units that hold any tracked item
                ' carrying that lot number. A unit holding mixed lots is therefore still counted
                ' when one of its items matches.
                sQuery = String.Format("SELECT COUNT(*) FROM HZP_Storage_Units " &
                                       "WHERE HZ_Site = '{0}' AND ( HZ_LotNumber = '{1}' " &
                                             "OR HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID " &
                                                                "WHERE HZ_LotNumber = '{1}' ) ) " &
                                             "AND HZ_UnitType IN (SELECT ut.HZ_UnitType FROM HZP_Storage_Unit_Types ut " &
                                                                    "WHERE ut.HZ_PermanentUnit = '{2}')",
                                       SqlText(Globals.user.HZ_Site), SqlText(disposalUnitsObject.FromBatch), PermanentOrNonPermanent)

            ElseIf disposalUnitsObject.DisposalMethod = eDisposalMethod.ByStorageUnit Then

                ' Builds a quoted IN list from the selected containers. For example, units A1 and
                ' B2 give "('A1','B2',", the trailing comma is trimmed, and ") " is appended to
                ' produce "('A1','B2') ".
                Dim Units As String = "("
                For Each unit As Storage_Xref_Waste In disposalUnitsObject.containersToDispose
                    Units = Units & String.Format("'{0}',", SqlText(unit.HZ_Unit.ToString().Trim()))
                Next
                Units = Units.Trim(","c)
                Units = Units & ") "

                sQuery = String.Format("SELECT COUNT(*) FROM HZP_Storage_Units " &
                                       "WHERE HZ_Site = '{0}' AND HZ_Unit IN {1} " &
                                             "AND HZ_UnitType IN (SELECT ut.HZ_UnitType FROM HZP_Storage_Unit_Types ut " &
                                                                    "WHERE ut.HZ_PermanentUnit = '{2}')",
                                       SqlText(Globals.user.HZ_Site), Units, PermanentOrNonPermanent)

            ElseIf disposalUnitsObject.DisposalMethod = eDisposalMethod.ByZone Then

                ' By zone, the units counted are those currently sitting in the source zone
                ' (FromZone), not the destination zone.
                sQuery = String.Format("SELECT COUNT(*) FROM HZP_Storage_Units " &
                                       "WHERE HZ_Site = '{0}' AND HZ_Zone = '{1}' " &
                                            "AND HZ_UnitType IN (SELECT ut.HZ_UnitType FROM HZP_Storage_Unit_Types ut " &
                                                                   "WHERE ut.HZ_PermanentUnit = '{2}')",
                                       SqlText(Globals.user.HZ_Site), SqlText(disposalUnitsObject.FromZone), PermanentOrNonPermanent)
            End If

            ' ExecuteScalar returns the count through RecordCount. A False return means the query
            ' failed, and the error text names whichever kind of unit was being checked.
            If IMECdb.ExecuteScalar(Of String)(sQuery, RecordCount, "U") = False Then
                If CheckPermanentOrNonPermanent = ePermanentNonPermanent.NonPermanent Then
                    sErrorMessage = "Error determining if any non-permanent Units are being disposed."
                Else
                    sErrorMessage = "Error determining if any permanent Units are being disposed."
                End If

                Return New cRetval(eRetval.[Error], sErrorMessage)
            End If

            ' The scalar arrives as an Object and is converted with CInt. For example, "3" becomes
            ' 3, which is greater than 0, so the flag is set; a count of "0" leaves it False.
            If RecordCount IsNot Nothing AndAlso CInt(RecordCount) > 0 AndAlso CInt(RecordCount) > 0 Then
                ThereIsSuchAUnit = True
            End If

            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            sErrorMessage = "Exception within [DetermineIfAnyPermanentUnitBeingDisposed()]. Ex = " & ex.Message
            Return New cRetval(eRetval.[Error], sErrorMessage)
        End Try
    End Function
    ''' <summary>
    ''' Enforces two rules within a lot, counting only units that are neither shipped nor disposed.
    ''' First, either all such units carry a Seq # or none do. Second, a sequenced unit may go only
    ''' when no other such unit has a lower Seq #. Rule breaks return Invalid with a user-facing
    ''' message; query failures return Error. The ByRef flag is only ever set to True here, so the
    ''' caller must initialise it.
    ''' </summary>
    Private Function Unit_ValidateBatchSequence(ByVal UnitID As String, ByVal BatchNo As String, ByVal UnitSeqNo As String, ByRef UnitIsAssignedToASequencedBatch As Boolean) As cRetval
        Dim sErrorMessage As String = ""
        Dim RecordsFound As List(Of HZP_Storage_Units) = Nothing
        Dim sQuery As String = ""

        Try
            ' => One of the Units in this Batch # has been assigned a Seq # while others in the Batch # have not.
            If String.IsNullOrEmpty(UnitSeqNo) = True Then
                ' This unit has no Seq #, so any other active unit in the lot that does have one
                ' means the batch is only partly sequenced.
                sQuery = String.Format("SELECT unit.* FROM HZP_Storage_Units unit LEFT OUTER JOIN HZP_Waste_Master waste ON waste.HZ_Waste = unit.HZ_LastWaste " &
                                           "WHERE unit.HZ_LotNumber = '{0}' AND unit.HZ_Unit <> '{1}'  AND unit.HZ_Seq IS NOT NULL AND unit.HZ_DateTimeShipped IS NULL AND unit.HZ_DateTimeDisposed IS NULL",
                                           SqlText(BatchNo), SqlText(UnitID))
            Else
                ' => Another Unit (with a Seq # on it) is being disposed.
                UnitIsAssignedToASequencedBatch = True

                ' This unit has a Seq #, so the flag is raised at once, and any other active unit
                ' in the lot still lacking a Seq # means the batch is only partly sequenced.
                sQuery = String.Format("SELECT unit.* FROM HZP_Storage_Units unit LEFT OUTER JOIN HZP_Waste_Master waste ON waste.HZ_Waste = unit.HZ_LastWaste " &
                                           "WHERE unit.HZ_LotNumber = '{0}' AND unit.HZ_Unit <> '{1}'  AND unit.HZ_Seq IS NULL AND unit.HZ_DateTimeShipped IS NULL AND unit.HZ_DateTimeDisposed IS NULL",
                                           SqlText(BatchNo), SqlText(UnitID))
            End If

            If IMECdb.ExecuteQuery(Of HZP_Storage_Units)(sQuery, RecordsFound, "U") = False Then
                sErrorMessage = String.Format("(1) - Error validating the Batch Sequencing for the Unit ({0}) and Batch # ({1}).", UnitID, BatchNo)
                Return New cRetval(eRetval.Error, sErrorMessage)
            End If

            ' Any row found by the first query breaks the all-or-none rule. The message wording
            ' depends on which side lacks the Seq #.
            If RecordsFound IsNot Nothing AndAlso RecordsFound.Count > 0 Then
                UnitIsAssignedToASequencedBatch = True

                If String.IsNullOrEmpty(UnitSeqNo) = True Then
                    sErrorMessage = String.Format("The Batch Sequencing for the Batch # ({1}) is incomplete.{0}{0}" & _
                                                  "The Unit ({2}) has not been assigned a Seq # whereas other Unit(s) for this Batch # have been.", _
                                                  vbCrLf, BatchNo, UnitID)
                Else
                    sErrorMessage = String.Format("The Batch Sequencing for the Batch # ({1}) is incomplete.{0}{0}" & _
                                                  "The Unit ({2}) has been assigned a Seq # whereas other Unit(s) for this Batch # have not.", _
                                                  vbCrLf, BatchNo, UnitID)
                End If

                Return New cRetval(eRetval.Invalid, sErrorMessage)
            End If

            '' Now verify that no Unit within the same Batch has a lower Seq #
            ''   versus the Unit being considered for disposal.
            If String.IsNullOrEmpty(UnitSeqNo) = False Then
                ' UnitSeqNo is inserted unquoted, so it must be numeric text and is compared
                ' numerically. For example, Seq 3 finds any active units in the lot with Seq 1 or
                ' 2, ordered by Seq.
                sQuery = String.Format("SELECT unit.* FROM HZP_Storage_Units unit LEFT OUTER JOIN HZP_Waste_Master waste ON waste.HZ_Waste = unit.HZ_LastWaste " &
                                           "WHERE unit.HZ_LotNumber = '{0}' AND unit.HZ_Unit <> '{1}'  AND (unit.HZ_Seq IS NOT NULL AND unit.HZ_Seq < {2}) AND unit.HZ_DateTimeShipped IS NULL AND unit.HZ_DateTimeDisposed IS NULL ORDER BY unit.HZ_Seq",
                                           SqlText(BatchNo), SqlText(UnitID), UnitSeqNo)
            End If

            ' With no Seq #, sQuery still holds the first query, which has just returned no rows.
            ' This run therefore finds none again and the method falls through to Valid.
            If IMECdb.ExecuteQuery(Of HZP_Storage_Units)(sQuery, RecordsFound, "U") = False Then
                sErrorMessage = String.Format("(2) - Error validating the Batch Sequencing for the Unit ({0}) and Batch # ({1}).", UnitID, BatchNo)
                Return New cRetval(eRetval.Error, sErrorMessage)
            End If

            ' For example, if two earlier-sequenced units remain, the message reads "2 Unit(s) ...
            ' were found to have a Batch Sequencing lower than the Unit".
            If RecordsFound IsNot Nothing AndAlso RecordsFound.Count > 0 Then

                sErrorMessage = String.Format("Batch Sequence Processing Issue.{0}{0}" &
                                              "{1} Unit(s) for the Batch # ({2}) were found to have a Batch Sequencing lower than the Unit ({3}).",
                                              vbCrLf, RecordsFound.Count.ToString().Trim(), BatchNo, UnitID)
                Return New cRetval(eRetval.Invalid, sErrorMessage)
            End If

            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            Return New cRetval(eRetval.Error, "Exception within 'frmDispose_A.Unit_ValidateBatchSequence()'. Ex = " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Runs the cost query and reads the sum back as a string. A non-empty result is converted with
    ''' CDec; otherwise dCost keeps the 0 set on entry. It returns False only when the query itself
    ''' fails.
    ''' </summary>
    Public Function DispositionCalculateCost(ByVal sDisposition As String, ByRef dCost As Decimal) As Boolean
        dCost = 0
        Dim sError As String = ""
        Dim sQuery As String = DispositionID_CalculateCost(sDisposition)

        If IMECdb.ExecuteScalar(Of String)(sQuery, sError, "U") = False Then
            Return False
        End If

        If sError <> "" Then
            dCost = CDec(sError)
        End If

        Return True
    End Function
    Public Function DispositionID_CalculateCost(ByVal sDispositionID As String) As String
        ' Cost is the sum, over the tracked items stamped with this ID, of quantity times the
        ' waste's default cost (cast to decimal(15,9)), rounded to 4 places. For example, qty 10
        ' at 1.5 plus qty 4 at 0.25 gives 15 + 1 = 16.0000.
        Return String.Format("SELECT ROUND(SUM(HZP_TrackingID.HZ_Qty * CAST(HZP_Waste_Master.HZ_DefaultCost AS decimal(15, 9))), 4) AS TrackingIDCost " &
                             "FROM HZP_TrackingID INNER JOIN HZP_Waste_Master ON HZP_TrackingID.HZ_Waste = HZP_Waste_Master.HZ_Waste " &
                             "WHERE (HZP_TrackingID.HZ_DispositionID = '{0}')", SqlText(sDispositionID))
    End Function

    ''' <summary>
    ''' A disposition counts as hazardous as soon as any tracked item stamped with its ID references
    ''' a waste master row whose HZ_IsHazardous is 'Y'. When the existence query fails, the method
    ''' returns False and leaves bIsHazardous untouched.
    ''' </summary>
    Public Function DispositionCheckIsHazardous(ByVal sDisposition As String, ByRef bIsHazardous As Boolean) As Boolean
        Dim IsHazardous As Boolean

        If IMECdb.RecordExist(Of HZP_TrackingID)(DispositionID_IsHazardous(sDisposition, True), IsHazardous, "U") = False Then
            Return False
        End If

        bIsHazardous = IsHazardous

        Return True
    End Function
    ''' <summary>
    ''' When Top1 is True, LIMIT 1 is appended so the existence check can stop at the first matching
    ''' row. The trailing spaces keep the clause separated from the WHERE condition.
    ''' </summary>
    Public Function DispositionID_IsHazardous(ByVal sDispositionID As String, ByVal Top1 As Boolean) As String
        Return "SELECT HZP_Waste_Master.HZ_IsHazardous FROM HZP_TrackingID INNER JOIN HZP_Waste_Master ON HZP_TrackingID.HZ_Waste = HZP_Waste_Master.HZ_Waste " &
               "WHERE HZP_Waste_Master.HZ_IsHazardous = 'Y' AND HZP_TrackingID.HZ_DispositionID = '" & SqlText(sDispositionID) & "'  " &
               If(Top1 = True, "LIMIT 1 ", "")
    End Function
#End Region

    ''' <summary>
    ''' Runs the whole disposal and returns the messages collected along the way, ending with a
    ''' summary entry. The run stops early if ID issuance, ID stamping, destroy-flagging or
    ''' archiving fails. Failures in the permanence checks, history logging, costing, the hazard
    ''' check or on-site record creation are only appended, and the run continues.
    ''' </summary>
    Public Async Function DisposeUnits(ByVal disposalUnitsObject As DisposeUnitObject, ByVal user As HZT_Users) As Task(Of List(Of HelperObjects.Msg_Action))
        Dim retList As New List(Of HelperObjects.Msg_Action)
        Dim error_message As String = ""
        FENDELIOModelClass.LogController = "DisposeUnits"
        FENDELIOModelClass.ControllerMethod = "POST"
        Dim ThereAreAnyPermanentUnitsAvailableForDisposal As Boolean = False
        Dim ThereAreAnyNonPermanentUnitsAvailableForDisposal As Boolean = False
        Dim PerformDisposition As Boolean = True
        ' Percentage mode applies only to storage-unit disposals that have the estimate flag set
        ' and an estimate under 100. For example, 40 selects percentage mode, while 100 takes the
        ' normal full-unit path.
        Dim IsDispositionByPercentage As Boolean = (disposalUnitsObject.DisposalMethod = eDisposalMethod.ByStorageUnit AndAlso disposalUnitsObject.gbIsPercentageEstimage AndAlso disposalUnitsObject.PercentageEstimateToDispose < 100)
        ' The destination zone object supplies the HZ_Zone, HZ_DRCode and HZ_DestroyUnit_YN values
        ' used by every later step.
        Dim zone As HZP_Zone = disposalUnitsObject.ToZoneObject
        Dim NewDispositionID As String = ""
        Dim sDisposeByMethod As String = CStr(disposalUnitsObject.DisposalMethod)
        Dim sMissingOriginalUnitID As String = ""
        Dim UnitBeingDisposed As String = ""

        ' Check if there are any permanent Units that are being disposed (to determine if the Zone's destroy unit attribute should be observed)
        retval = Me.DetermineIfAnyPermanentOrNonPermanentUnitBeingDisposed(disposalUnitsObject, ePermanentNonPermanent.Permanent, _
                                                                              ThereAreAnyPermanentUnitsAvailableForDisposal)
        ' A failed check only adds a message. Its flag stays False, which affects only the wording
        ' of the closing summary.
        If Not retval.IsValid Then
            retList.Add(New Msg_Action With {
                .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                .Message = retval.Message,
                .Instruction = ""
            })
        End If

        ' Check if there are any non-permanent Units that are being disposed (to determine if the Zone's destroy unit attribute should be observed)
        retval = Me.DetermineIfAnyPermanentOrNonPermanentUnitBeingDisposed(disposalUnitsObject, ePermanentNonPermanent.NonPermanent, _
                                                                              ThereAreAnyNonPermanentUnitsAvailableForDisposal)
        If Not retval.IsValid Then
            retList.Add(New Msg_Action With {
                        .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                        .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                        .Message = retval.Message,
                        .Instruction = ""
                        })
        End If

        ''============================================================================================================================
        '' Create a new Disposition ID that will be used for the waste/units to be disposed.
        ''============================================================================================================================
        If PerformDisposition = True Then
            ' The new ID is requested for the user's site before any other work, because every
            ' later update and query finds its rows by this ID. When the request is invalid, the
            ' run ends before anything has been stamped.
            Dim nextDispositionTask = cClientNextIDs.NextShipDispID(NewDispositionID, user.HZ_Site)
            Dim nextDispositionResult = Await nextDispositionTask
            NewDispositionID = nextDispositionResult.NextID
            If Not nextDispositionResult.retval.IsValid Then
                retList.Add(New Msg_Action With {
                            .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                            .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                            .Message = nextDispositionResult.retval.Message,
                            .Instruction = ""
                            })
                Return retList
            End If
        End If

        '' Process and assign the disposed Units (and their tracked item(s)) here to the Disposition ID that was just above
        '' (Units always need to be part of a "Disposition" where as only tracked item(s) do not).
        If sDisposeByMethod <> eDisposalMethod.ByTrackedItem Then
            '' By Storage Unit(s), Zone or Batch (Lot #)
            If IsDispositionByPercentage = True Then
                ' Dispositions using % do not currently allow for a destroyed container.
                retval = Await Me.SetDispositionIDforStorageUnit(UnitBeingDisposed, _
                                                    NewDispositionID, _
                                                    zone.HZ_Zone, zone.HZ_DRCode)
                If Not retval.IsValid Then
                    retList.Add(New Msg_Action With {
                            .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                            .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                            .Message = retval.Message,
                            .Instruction = ""
                            })
                    Return retList
                End If
            ElseIf sDisposeByMethod = eDisposalMethod.ByZone Then
                ' The source zone's tracked items and units are stamped with the new ID, and the
                ' units are also given the destination zone and DR code.
                retval = Await Me.SetDispositionIDforZone(disposalUnitsObject.FromZone, _
                                                    NewDispositionID, _
                                                    zone.HZ_Zone, zone.HZ_DRCode)
                If Not retval.IsValid Then
                    retList.Add(New Msg_Action With {
                            .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                            .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                            .Message = retval.Message,
                            .Instruction = ""
                            })
                    Return retList
                End If
            ElseIf sDisposeByMethod = eDisposalMethod.ByBatchNo Then
                ' Units tied to the lot, and their tracked items, are stamped with the new ID.
                retval = Await Me.SetDispositionIDforBatch(disposalUnitsObject.FromBatch, _
                                                    NewDispositionID, _
                                                    zone.HZ_Zone, zone.HZ_DRCode)
                If Not retval.IsValid Then
                    retList.Add(New Msg_Action With {
                            .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                            .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                            .Message = retval.Message,
                            .Instruction = ""
                            })
                    Return retList
                End If
            Else
                ' Full-unit disposal stamps each selected container in list order. The first
                ' failure ends the run, leaving the containers processed before it already
                ' stamped.
                For Each UnitToDispose As Storage_Xref_Waste In disposalUnitsObject.containersToDispose

                    ' => Update the Tracked Item(s) with the Disposition ID for the Unit being disposed
                    retval = Await Me.SetDispositionIDforStorageUnit(UnitToDispose.HZ_Unit.ToString().Trim(), _
                                                          NewDispositionID, _
                                                          zone.HZ_Zone, _
                                                          zone.HZ_DRCode)
                    If Not retval.IsValid Then
                        retList.Add(New Msg_Action With {
                            .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                            .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                            .Message = retval.Message,
                            .Instruction = ""
                            })
                        Return retList
                    End If
                Next UnitToDispose
            End If

            ' Runs after stamping, because its non-percentage query finds units through the new
            ' disposition ID.
            retval = Me.FlagUnitsAsFoundIfMissing(IsDispositionByPercentage, CType(sDisposeByMethod, eDisposalMethod), NewDispositionID, disposalUnitsObject.FromBatch, disposalUnitsObject.FromZone, sMissingOriginalUnitID)

            ''=================================================================================
            ''  Remove any NON-PERMANENT Units for this Zone that should be destroyed.
            ''=================================================================================
            If zone.HZ_DestroyUnit_YN = "Y" Then

                Dim NonPermDisposedSuccess As Boolean = Await Update.StorageUnit_SetDestroyedIfNonPermanentUnitType_ByDispositionID(NewDispositionID)

                If NonPermDisposedSuccess = False Then
                    error_message = "There was an error setting the non-permanent Storage Unit(s) as destroyed."
                    retList.Add(New Msg_Action With {
                        .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                        .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                        .Message = error_message,
                        .Instruction = ""
                        })
                    Return retList
                End If
            End If
        Else
            '' By Tracked Item(s): each tracked item, and its Unit, is assigned the Disposition ID.
            For Each ItemToDispose As Storage_Xref_Waste In disposalUnitsObject.containersToDispose
                ' Each tracked item is stamped, and then its unit is stamped with no disposal
                ' zone. The first failure ends the run, leaving the earlier items already stamped.
                retval = Await Me.SetDispositionIDforTrackedItem(ItemToDispose.HZ_Trackingid.ToString().Trim(), _
                                                      ItemToDispose.HZ_Unit.ToString().Trim(), _
                                                      NewDispositionID, _
                                                      zone.HZ_DRCode)
                If Not retval.IsValid Then
                    retList.Add(New Msg_Action With {
                        .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                        .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                        .Message = retval.Message,
                        .Instruction = ""
                        })
                    Return retList
                End If
            Next ItemToDispose
        End If

        '' ==========================================================================================================================
        '' Record the disposal in the system history.
        '' ==========================================================================================================================
        If sDisposeByMethod = eDisposalMethod.ByTrackedItem Then
            retval = Await Me.SystemActivity_RecordDisposalOfTrackedItem(NewDispositionID, zone.HZ_Zone)
            If Not retval.IsValid Then
                retList.Add(New Msg_Action With {
                        .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                        .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                        .Message = retval.Message,
                        .Instruction = ""
                        })
            End If

        ElseIf sDisposeByMethod = eDisposalMethod.ByStorageUnit AndAlso disposalUnitsObject.UnitIsAssignedToASequencedBatch = True Then
            ' This reads containersToDispose(0), so the list must hold at least one container on
            ' this path.
            retval = Await cAuditing.cSystemHistory.RecordUnitDisposed("", zone.HZ_Zone,
                                                                       disposalUnitsObject.containersToDispose(0).HZ_Unit.ToString().Trim(),
                                                                       user.HZ_Site, "")

            If Not retval.IsValid Then
                retList.Add(New Msg_Action With {
                        .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                        .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                        .Message = retval.Message,
                        .Instruction = ""
                        })
            End If
        Else
            retval = Await SystemActivity_RecordDisposalOfUnitAsync(NewDispositionID, zone.HZ_Zone)

            If Not retval.IsValid Then
                retList.Add(New Msg_Action With {
                        .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                        .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                        .Message = retval.Message,
                        .Instruction = ""
                        })
            End If
        End If

        ' Diposal costing
        Dim TotalDispositionCost As Decimal = 0

        ' => Calculate the disposal cost of the Disposition that was just created.
        If Me.DispositionCalculateCost(NewDispositionID, TotalDispositionCost) = False Then
            error_message = "There was an error calculating the (Allocated Cost) for the Disposition."
            retList.Add(New Msg_Action With {
                    .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                    .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                    .Message = error_message,
                    .Instruction = ""
                    })
        End If

        Dim DispositionIsHazardous As Boolean = False

        ' => Determine if the disposal just created should be set as Hazardous (or not)
        '    as based off the Waste Master record.
        If Me.DispositionCheckIsHazardous(NewDispositionID, DispositionIsHazardous) = False Then
            error_message = "There was an error determining if this Disposal is to be classified as Hazardous."
            retList.Add(New Msg_Action With {
                    .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                    .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                    .Message = error_message,
                    .Instruction = ""
                    })
        End If

        ' The archive action is chosen as follows. Tracked-item disposals clear the active units'
        ' disposal values, because only the items leave. Percentage disposals remove the master
        ' rows for all unit types. Otherwise, units are removed only for non-permanent types when
        ' the zone destroys units, and are moved to history only when it does not.
        Dim ArchiveAction As cEnums.eArchiveAction_Units
        '' ==============================================================
        '' Move the Units and the Tracked Item(s) to Storage Unit History
        '' ==============================================================

        If sDisposeByMethod = eDisposalMethod.ByTrackedItem Then
            ArchiveAction = cEnums.eArchiveAction_Units.MoveToHistoryAndClearActiveUnitsDisposalValues
        ElseIf IsDispositionByPercentage = True Then
            ArchiveAction = cEnums.eArchiveAction_Units.MoveToHistoryAndRemoveMaster_AllUnitTypes
        Else
            ArchiveAction = If(zone.HZ_DestroyUnit_YN = "Y", _
                               cEnums.eArchiveAction_Units.MoveToHistoryAndRemoveMaster_OnlyNonPermanentUnitTypes, _
                               cEnums.eArchiveAction_Units.MoveToHistoryOnly)
        End If

        ' Everything stamped with the new ID is archived by disposition ID. This is the last step
        ' whose failure ends the run.
        retval = Await cUnit.MoveUnitsAndContentsToHistoryAsync( _
            cEnums.eArchiveMethod.ByDispositionID, _
            NewDispositionID, _
            ArchiveAction, _
            cEnums.eArchiveAction_TrackedItems.MoveToHistoryAndRemoveMaster, _
            True, False, False)

        If retval.IsValid = False Then
            retList.Add(New Msg_Action With {
                    .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                    .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                    .Message = retval.Message,
                    .Instruction = ""
                    })
            Return retList
        End If

        ' Creates the on-site disposition record, or otherwise only flags the existing one as hazardous.
        If PerformDisposition = True Then

            ' The destroy setting is passed as CStr of a Boolean, giving "True" or "False", while
            ' the hazard flag is passed as "Y" or "N". The cost computed above and the destination
            ' zone are also written to the record.
            Dim newON As Boolean = Await Insert.Create_Onsite_Disposition_Record(NewDispositionID, disposalUnitsObject.DispositionComment,
                                                                         True, False, True, False,
                                                                         user.HZ_User, "", user.HZ_User, "", user.HZ_FullName, "",
                                                                         user.HZ_FullName, "", CType(TotalDispositionCost, Decimal?), "N",
                                                                         "", "", CStr(zone.HZ_DestroyUnit_YN = "Y"), "",
                                                                         If(DispositionIsHazardous = True, "Y", "N"), user.HZ_Site, zone.HZ_Zone)
            If newON = False Then
                error_message = "There was an error creating the On-Site Dispostion record."
                retList.Add(New Msg_Action With {
                    .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                    .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                    .Message = error_message,
                    .Instruction = ""
                    })
            End If
        Else
            If DispositionIsHazardous = True Then
                Dim createdHazardous As Boolean = Await Insert.OnSite_Disposition_SetHazardous(NewDispositionID)
                If createdHazardous = False Then
                    error_message = "There was an error setting the On-Site Dispostion as Hazardous."
                    retList.Add(New Msg_Action With {
                        .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                        .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                        .Message = error_message,
                        .Instruction = ""
                        })
                End If
            End If
        End If

        ' The summary is chosen in order. Percentage mode comes first, then the destination zone's
        ' destroy flag, then which unit kinds were counted. For example, with destroy 'Y' and both
        ' kinds counted, permanent units are reported as kept and non-permanent ones as destroyed.
        ' When neither kind was counted, the permanent wording is used.
        If IsDispositionByPercentage = True Then
            error_message = String.Format("The % Estimate of the Unit has been disposed.{0}{0}The Unit itself has NOT been destroyed.", vbCrLf)
        ElseIf zone.HZ_DestroyUnit_YN = "Y" Then
            If ThereAreAnyNonPermanentUnitsAvailableForDisposal = True AndAlso ThereAreAnyPermanentUnitsAvailableForDisposal = True Then
                error_message = String.Format("The waste(s) in the Units have been disposed.{0}{0}The permanent Unit(s) have NOT been destroyed.{0}{0}The non-permanent Unit(s) HAVE been destroyed.", vbCrLf)
            ElseIf ThereAreAnyNonPermanentUnitsAvailableForDisposal = True Then
                error_message = String.Format("The waste(s) in the Unit(s) have been disposed.{0}{0}These non-permanent Unit(s) HAVE been destroyed.", vbCrLf)
            Else
                error_message = String.Format("The waste(s) in the Unit(s) have been disposed.{0}{0}These permanent Unit(s) have NOT been destroyed.", vbCrLf)
            End If
        Else
            If ThereAreAnyNonPermanentUnitsAvailableForDisposal = True AndAlso ThereAreAnyPermanentUnitsAvailableForDisposal = True Then
                error_message = String.Format("The waste(s) in the Unit(s) have been disposed.{0}{0}Neither the permanent or non-permanent Unit(s) have been destroyed.", vbCrLf)
            ElseIf ThereAreAnyNonPermanentUnitsAvailableForDisposal = True Then
                error_message = String.Format("The waste(s) in the Unit(s) have been disposed.{0}{0}These non-permanent Unit(s) have NOT been destroyed.", vbCrLf)
            Else
                error_message = String.Format("The waste(s) in the Unit(s) have been disposed.{0}{0}These permanent Unit(s) have NOT been destroyed.", vbCrLf)
            End If
        End If

        ' The summary is always the final entry, even when earlier entries report errors.
        retList.Add(New Msg_Action With {
                .Style = CType(MsgStyle.Error, System.Nullable(Of Integer)),
                .Type = CType(MsgType.None, System.Nullable(Of Integer)),
                .Message = error_message,
                .Instruction = ""
                })
        Return retList


    End Function

    ''' <summary>
    ''' Tracked items are stamped first and then the units, both scoped to the current user's site,
    ''' and only the unit update receives the disposal zone. If the unit step fails, the tracked
    ''' items stay stamped.
    ''' </summary>
    Private Async Function SetDispositionIDforZone(ZoneOfStorageUnits As String, ByVal DispositionID As String, _
                                                   ByVal DisposalZone As String, ByVal DRCode As String) As Task(Of cRetval)
        Dim sError As String = ""

        If Await Update.TrackedItem_SetDispositionID_ByZone(Globals.user.HZ_Site, ZoneOfStorageUnits,
                                                    DispositionID, DRCode) = False Then
            sError = "Error updating the Disposition ID for the Zone"
            Return New cRetval(eRetval.[Error], sError)
        End If

        If Await Update.StorageUnit_SetDispositionID_ByZone(Globals.user.HZ_Site, ZoneOfStorageUnits,
                                                            DispositionID, DRCode, DisposalZone) = False Then
            sError = "Error assigning the Storage Unit(s) in the Zone to the Disposition."
            Return New cRetval(eRetval.[Error], sError)
        End If

        Return New cRetval(eRetval.Valid)
    End Function
    ''' <summary>
    ''' Follows the same order as the zone variant: the lot's tracked items are stamped, then its
    ''' units are stamped and given the disposal zone.
    ''' </summary>
    Private Async Function SetDispositionIDforBatch(ByVal BatchNo As String, ByVal DispositionID As String, _
                                                    ByVal DisposalZone As String, ByVal DRCode As String) As Task(Of cRetval)
        Dim sError As String = ""
        If Await Update.TrackedItem_SetDispositionID_ByBatchNo(Globals.user.HZ_Site, BatchNo,
                                    DispositionID, DRCode) = False Then
            sError = "Error updating the Disposition ID for the Batch"
            Return New cRetval(eRetval.[Error], sError)
        End If

        If Await Update.StorageUnit_SetDispositionID_ByBatchNo(Globals.user.HZ_Site, BatchNo, DispositionID,
                              DRCode, DisposalZone) = False Then
            sError = "Error assigning the Storage Unit(s) associated with the Batch No. to the Disposition."
            Return New cRetval(eRetval.[Error], sError)
        End If

        Return New cRetval(eRetval.Valid)
    End Function
    ''' <summary>
    ''' Tracked items in the unit are stamped before the unit itself. DisposeUnits calls this once
    ''' per selected container, and once for the percentage path.
    ''' </summary>
    Private Async Function SetDispositionIDforStorageUnit(ByVal StorageUnit As String, ByVal DispositionID As String, _
                                                          ByVal DisposalZone As String, _
                                                          ByVal DRCode As String) As Task(Of cRetval)
        Dim sError As String = ""

        If Await Update.TrackedItem_SetDispositionID_ByStorageUnit(Globals.user.HZ_Site, StorageUnit, DispositionID,
                                                DRCode) = False Then
            sError = "Error updating the Disposition ID for the tracked items in the storage unit"
            Return New cRetval(eRetval.[Error], sError)
        End If

        If Await Update.StorageUnit_SetDispositionID_ByStorageUnit(Globals.user.HZ_Site, StorageUnit, DispositionID, DRCode, DisposalZone) = False Then
            sError = "Error assigning the Storage Unit to the Disposition."
            Return New cRetval(eRetval.[Error], sError)
        End If

        Return New cRetval(eRetval.Valid)
    End Function
    ''' <summary>
    ''' The tracked-item update is keyed by tracking ID alone, while the unit update is scoped to
    ''' the current user's site.
    ''' </summary>
    Private Async Function SetDispositionIDforTrackedItem(ByVal TrackedItemID As String, _
                                                          ByVal UnitOfTrackedItem As String, _
                                                          ByVal DispositionID As String, _
                                                          ByVal DRCode As String) As Task(Of cRetval)
        Dim sError As String = ""
        ' Only the one tracked item gets the Disposition ID. Its Unit is then assigned too, with no
        ' disposal Zone, so it stays in its own Zone.
        If Await Update.TrackedItem_SetDispositionID_ByTrackingID(TrackedItemID, DispositionID, _
                                                            DRCode) = False Then
            sError = String.Format("Error assigning the Tracked Item ({0}) to the Disposition.", TrackedItemID)
            Return New cRetval(eRetval.[Error], sError)
        End If

        ' => Update the Unit (and thus the Tracked Item(s) associated with it 
        If Await Update.StorageUnit_SetDispositionID_ByStorageUnit(Globals.user.HZ_Site, UnitOfTrackedItem, DispositionID, _
                                  DRCode, "") = False Then
            sError = String.Format("Error assigning the Tracked Item's ({0}) Unit ({1}) to the Disposition.", TrackedItemID, UnitOfTrackedItem)
            Return New cRetval(eRetval.[Error], sError)
        End If

        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' Resolves the store manager from the Xamarin.Forms DependencyService global instance, loads
    ''' the units stamped with the disposition ID, and inserts one history row per unit. Each row
    ''' takes its site from the unit row and uses the disposal zone as its target. An exception
    ''' midway leaves the rows already inserted and returns Error.
    ''' </summary>
    Public Async Function SystemActivity_RecordDisposalOfUnitAsync(DispositionID As String, _
                                                              DisposalZone As String) As Task(Of cRetval)
        Try
            ' This is the same activity code the tracked-item recorder writes, so both disposal
            ' kinds share one history activity.
            Dim ActivityCodeOther As String = CStr(27)
            Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)(DependencyFetchTarget.GlobalInstance)

            Dim tasks = Await storeManager.StorageUnitStore.GetStorageUnitsByDisposition(False, DispositionID)

            Dim comments = ""
            ' Each unit gets its own comment, for example "(Mobile App) Container (U100)
            ' disposed.", and the rows are inserted one at a time in the order the store returns
            ' them.
            For Each item In tasks
                comments = String.Format("(Mobile App) Container ({0}) disposed.", item.HZ_Unit)
                Dim appActivity = New HZP_System_History() With
                {
                .HZ_ActivityCode = ActivityCodeOther,
                .HZ_TargetObject = DisposalZone,
                .HZ_InUnit = item.HZ_Unit,
                .HZ_Site = item.HZ_Site,
                .HZ_Comment = comments
                }
                Await storeManager.SystemHistoryStore.InsertAsync(appActivity)
            Next

            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            Return New cRetval(eRetval.Error, "Exception within 'frmDispose_A.SystemActivity_RecordDisposalOfUnit()'. Ex = " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Mirrors the unit recorder but loads tracked items by disposition. Each row names both the
    ''' item and its unit, and the site comes from the current user rather than from the item row.
    ''' </summary>
    Public Async Function SystemActivity_RecordDisposalOfTrackedItem(DispositionID As String, _
                                                              DisposalZone As String) As Task(Of cRetval)
        Try
            Dim ActivityCodeOther As String = CStr(27)
            Dim storeManager As IStoreManager = DependencyService.Get(Of IStoreManager)(DependencyFetchTarget.GlobalInstance)

            Dim tasks = Await storeManager.TrackingidStore.GetTrackingIDByDisposition(False, DispositionID)

            Dim comments = ""
            For Each item In tasks
                comments = String.Format("(Mobile App) Waste Item ({0}) in Container ({1}) disposed.", item.HZ_Trackingid, item.HZ_Unit)
                Dim appActivity = New HZP_System_History() With
                {
                .HZ_ActivityCode = ActivityCodeOther,
                .HZ_TargetObject = DisposalZone,
                .HZ_InUnit = item.HZ_Unit,
                .HZ_Site = Globals.user.HZ_Site,
                .HZ_Comment = comments
                }
                ' Rows are inserted sequentially, so an exception midway returns Error after some
                ' history rows have already been written.
                Await storeManager.SystemHistoryStore.InsertAsync(appActivity)
            Next

            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            Return New cRetval(eRetval.Error, "Exception within 'frmDispose_A.SystemActivity_RecordDisposalOfTrackedItem()'. Ex = " & ex.Message)
        End Try
    End Function
End Class
