Imports HazMat.DataObjects
Imports HazMat.Utils.Helpers
Imports HazMatDLL.SQLs

''' <summary>
''' Issues IDs from per-device ranges stored in HZP_Client_NextIDs. Each row holds a next value, a
''' last value and a sequence number, so IDs can be produced on the device without a server call.
''' </summary>
Public Class cClientNextIDs
    Const WARN_AT_LEVEL As Integer = 20

#Region " GETTING THE NEXT ID "

    ''' <summary>
    ''' Gets the next ShipDispID.
    ''' </summary>
    ''' <param name="sIDToUse">The ID of the type intended for this task</param>
    ''' <param name="Site">Site the client the ID will be generated for sits under.</param>
    Public Shared Function NextShipDispID(ByRef sIDToUse As String _
            , Site As String _
            ) As Task(Of NextIdsResult)
        Return NextID(sIDToUse, eIDType.ShipDispID, Site, Nothing, WARN_AT_LEVEL)
    End Function

    ''' <summary>
    ''' Validates the ID type and returns a temporary ID for it.
    ''' </summary>
    ''' <param name="IDToUse">The ID of the type intended for this task</param>
    ''' <param name="IDType">The type of ID to get. If it is not one of the enumerated list to be accepted for this table/class it will return an error</param>
    ''' <param name="Site">Site the client the ID will be generated for sits under.</param>
    ''' <param name="StorageUnitType">Not used by this function.</param>
    ''' <returns>IDToUse with the next ID or a message from the system as to why the ID wasn't generated.</returns>
    Private Shared Function NextID_Online(ByRef IDToUse As String _
            , IDType As eIDType _
            , Site As String _
            , StorageUnitType As String _
            ) As cRetval
        Try
            IDToUse = Nothing
            Select Case IDType
                Case eIDType.TrackingID : cSys_NextIDs.eHZT_Sys_NextIDs.HZ_NextTrackingID.ToString()
                Case eIDType.ShipDispID : cSys_NextIDs.eHZT_Sys_NextIDs.HZ_NextShipDispID.ToString()
                Case eIDType.PrintJobID : cSys_NextIDs.eHZT_Sys_NextIDs.HZ_NextPrintJobID.ToString()
                Case eIDType.MessageID : cSys_NextIDs.eHZT_Sys_NextIDs.HZ_NextMessageID.ToString()
                Case eIDType.ResultSetID : cSys_NextIDs.eHZT_Sys_NextIDs.HZ_NextResultSetID.ToString()
                Case eIDType.PreWasteID : cSys_NextIDs.eHZT_Sys_NextIDs.HZ_NextPreWasteID.ToString()
                Case eIDType.UnitID : cSys_NextIDs.eHZT_Sys_NextIDs.HZ_NextUnitID.ToString()
                Case eIDType.RecordKeyID : cSys_NextIDs.eHZT_Sys_NextIDs.HZ_NextRecordKeyID.ToString()
                Case Else : Throw New Exception("Unsupported ID Type " & IDType.ToString())
            End Select
            ' Simulate getting the next ID from the web.
            IDToUse = "TEMP0001"
            Return New cRetval(eRetval.Valid)
        Catch ex As Exception
            Return New cRetval(eRetval.Error, "Error in cClientNextIDs.NextID_Online():" & ex.Message, "cClientNextIDs.NextID_Online")
        End Try
    End Function

    ''' <summary>
    ''' Sets ID to the type's prefix followed by the zero-padded value and returns Valid. It returns
    ''' Error for unknown types or when the result exceeds the type's maximum field size, and
    ''' Invalid for a bad unit type setup. ID is left unchanged on failure.
    ''' </summary>
    Private Shared Function FormatNextID(IDType As eIDType _
            , ByRef ID As String _
            , Site As String _
            , StorageUnitType As String _
            , ID36Length As Integer) As cRetval

        Dim FinalIDLength = 0
        Dim ActualIDLength As Int32? = Nothing
        Dim Prefix = ""
        Dim UnitIDLength = ""

        Select Case IDType
            Case eIDType.PrintJobID : FinalIDLength = 7 : Prefix = "" : ActualIDLength = Nothing
            ' Site is trimmed here, so it must not be Nothing when a PreWasteID is requested; the
            ' other types ignore Site.
            Case eIDType.PreWasteID : FinalIDLength = 10 : Prefix = Site.Trim() & cSysParams.GetStringField(cSysParams.eField.HZ_PreWastePrefix) : ActualIDLength = Nothing
            Case eIDType.ShipDispID : FinalIDLength = 15 : Prefix = Globals.IDPrefix : ActualIDLength = Nothing
            Case eIDType.UnitID
                FinalIDLength = 15
                mRetVal.r = cUnitTypes.GetStringField(StorageUnitType, cUnitTypes.eHZT_Storage_Unit_Types.HZ_NamePrefix, Prefix)
                If Not mRetVal.r.IsValid() Then Return mRetVal.r.PrefixWith("Could not generate the next Unit ID.")
                ' Globals.IDPrefix goes before the unit type's own name prefix, and both count
                ' toward the configured unit ID length. For example, with a length of 8 and a
                ' combined prefix of 3 characters, "A1" is padded to "000A1", giving an
                ' 8-character ID.
                Prefix = Globals.IDPrefix & Prefix
                mRetVal.r = cUnitTypes.GetStringField(StorageUnitType, cUnitTypes.eHZT_Storage_Unit_Types.HZ_NextUnitLength, UnitIDLength)
                If Not mRetVal.r.IsValid() Then Return mRetVal.r.PrefixWith("Could not generate the next Unit ID.")

                ' A non-numeric configured length makes Convert.ToInt16 throw. FormatNextID has no
                ' Try, so the exception reaches the Catch in NextID.
                ActualIDLength = Convert.ToInt16(UnitIDLength)
                ' Keeps the pad width at the zero-fill and PadLeft steps from going negative; both
                ' would throw on a negative count.
                If ActualIDLength.Value - Prefix.Length < 0 Then
                    Return New cRetval(eRetval.Invalid, $"The length of Storage Unit IDs for Storage Unit Type {StorageUnitType} is set to be {ActualIDLength.Value} but the prefix alone ({Prefix}) is {Prefix.Length} long.Please correct in Maintain Storage Unit Types.")
                End If
            Case eIDType.TrackingID : FinalIDLength = 10 : Prefix = Globals.IDPrefix : ActualIDLength = Nothing
            Case eIDType.MessageID : FinalIDLength = 10 : ActualIDLength = Nothing : Prefix = ""
            Case eIDType.AuditingID : FinalIDLength = 10 : Prefix = "" : ActualIDLength = Nothing
            Case eIDType.AuditStepID : FinalIDLength = 10 : Prefix = "" : ActualIDLength = Nothing
            Case eIDType.ImageID : FinalIDLength = 10 : Prefix = "" : ActualIDLength = Nothing
            Case eIDType.RecordKeyID : FinalIDLength = 10 : Prefix = "" : ActualIDLength = Nothing

            Case Else : Return New cRetval(eRetval.Error, "cClientNextIDs.FormatNextID - Unexpected ID Type requested " & IDType.ToString())
        End Select

        ' An empty value becomes all zeros. The count is the unit type's remaining length for Unit
        ' IDs and 5 for every other type.
        If ID Is Nothing OrElse String.IsNullOrEmpty(ID) Then
            If ActualIDLength.HasValue Then
                ID = New String("0"c, ActualIDLength.Value - Prefix.Length)
            Else
                ID = New String("0"c, 5)
            End If
        Else
            If ActualIDLength.HasValue Then
                ID = ID.PadLeft(ActualIDLength.Value - Prefix.Length, "0"c)
            Else
                ID = ID.PadLeft(ID36Length, "0"c)
            End If
        End If

        ' PadLeft never truncates, so an over-long value or prefix is caught here instead. For
        ' example, a TrackingID padded to 6 with a 2-character prefix gives 8, which is within the
        ' limit of 10; a 5-character prefix would give 11 and return Error.
        If (Prefix & ID).Length > FinalIDLength Then
            Return New cRetval(eRetval.Error, $"cClientNextIDs.FormatNextID: The next generated {IDType.ToString()} ID, {Prefix & ID}, would be {(Prefix & ID).Length} characters long but the maximum field size is {FinalIDLength}.")
        End If

        ID = Prefix & ID
        Return New cRetval(eRetval.Valid)
    End Function


    ''' <summary>
    ''' Validates all the parameters sent to ensure they comply with the system and sets the next id in the system if it can be generated.
    ''' </summary>
    ''' <remarks>
    ''' This is all done from the client since running in off line mode we need to be able to generate an ID.
    ''' </remarks>
    ''' <param name="IDToUse">The ID of the type intended for this task</param>
    ''' <param name="IDType">The type of ID to get. If it is not one of the enumerated list to be accepted for this table/class it will return an error</param>
    ''' <param name="Site">Site the client the ID will be generated for sits under. Used in Pre Waste ID generation</param>
    ''' <param name="StorageUnitType">Storage Unit Type used in Unit ID generation.</param>
    ''' <returns>The next ID or a message from the system as to why the ID wasn't generated.</returns>
    Private Shared Async Function NextID(IDToUse As String _
            , IDType As eIDType _
            , Site As String _
            , StorageUnitType As String _
            , Optional WarnAtLevel As Integer = WARN_AT_LEVEL _
            ) As Task(Of NextIdsResult)

        Dim NextIdsResult As New NextIdsResult
        ' Any value passed in is discarded; the ID always comes from the stored ranges.
        IDToUse = Nothing
        Dim sDevice = Globals.user.HZ_DeviceID
        Dim L = New HZT_Client_NextIDsFieldList(eHZT_Client_NextIDs.HZ_NextID, eHZT_Client_NextIDs.HZ_LastID, eHZT_Client_NextIDs.HZ_Seq)

        Try
            ' ResultSetID is not served here; FormatNextID has no case for it either.
            Select Case IDType
                Case eIDType.TrackingID,
                     eIDType.ShipDispID,
                     eIDType.PrintJobID,
                     eIDType.MessageID,
                     eIDType.PreWasteID,
                     eIDType.UnitID,
                     eIDType.AuditStepID,
                     eIDType.ImageID,
                     eIDType.AuditingID,
                     eIDType.RecordKeyID
                    ' Will try to process
                Case Else
                    NextIdsResult.retval = New cRetval(eRetval.Error,
                                "cClientNextIDs.NextID - " & My.Resources.ResourcesNew.ERROR_Unexpected_ID_Type_Requested & " " & IDType.ToString())
                    Return NextIdsResult
            End Select
            ' Get the available Next ID Numbers we can use from the database.
            ' If there is not a record for this client in the base then there is real issue with the tablet.
            ' We use Unique so we can try and derive out an ID if one is stuck for some reason.
            Dim oNextIDs As New List(Of HZP_Client_NextIDs)
            If Not IMECdb.ExecuteQuery(Query.Client_NextIDs_Select(L.List(True), sDevice, IDType), oNextIDs, "U") Then
                NextIdsResult.retval = New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Selecting_Available_Field_IDs, IDType.ToString()))
                Return NextIdsResult
            End If
            ' A device with no row for this type cannot issue IDs of that type at all.
            If oNextIDs Is Nothing OrElse oNextIDs.Count = 0 Then
                NextIdsResult.retval = New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_System_ID_Issue_ID_Type_and_Client_not_set_up, IDType.ToString(), sDevice, ""))
                Return NextIdsResult
            End If
            Dim New_Next_ID_Seq As Integer
            Dim nextIdValue As cBase36_A
            Dim lastID As cBase36_A
            Dim ID36Length As Integer

            For Each oNextID In oNextIDs
                If String.IsNullOrEmpty(oNextID.HZ_NextID) Then
                    NextIdsResult.retval = New cRetval(eRetval.Invalid,
                            String.Format(My.Resources.ResourcesNew.ERROR_Column_Blank_for_Type_for_Client,
                                              eHZT_Client_NextIDs.HZ_NextID.ToString(), IDType.ToString(), sDevice))
                    Return NextIdsResult
                End If
                If String.IsNullOrEmpty(oNextID.HZ_LastID) Then
                    NextIdsResult.retval = New cRetval(eRetval.Invalid,
                            String.Format(My.Resources.ResourcesNew.ERROR_Column_Blank_for_Type_for_Client,
                                              eHZT_Client_NextIDs.HZ_LastID.ToString(), IDType.ToString(), sDevice))
                    Return NextIdsResult
                End If
                If String.IsNullOrEmpty(oNextID.HZ_Seq.ToString()) Then
                    NextIdsResult.retval = New cRetval(eRetval.Invalid,
                            String.Format(My.Resources.ResourcesNew.ERROR_Column_Blank_for_Type_for_Client,
                                              eHZT_Client_NextIDs.HZ_Seq.ToString(), IDType.ToString(), sDevice))
                    Return NextIdsResult
                End If

                New_Next_ID_Seq = oNextID.HZ_Seq
                ' Values are compared as cBase36_A objects rather than as raw strings.
                nextIdValue = New cBase36_A(oNextID.HZ_NextID)
                lastID = New cBase36_A(oNextID.HZ_LastID)
                ' The width of the stored value sets both the width written back and the padding
                ' in FormatNextID. For example, a stored "00A1Z" gives width 5, so the next value
                ' is stored as "00A20".
                ID36Length = oNextID.HZ_NextID.Trim().Length
                ' We have a range, to start point where we are less than the end point.
                If nextIdValue > lastID Then ' Handles if we have just one off the highest we can reach at the start of our loop then we proceed to the next if()
                    ' Delete this one from the system and move on to the next range.
                    If Not Await Delete.Client_NextIDs_Delete(sDevice, IDType, New_Next_ID_Seq) Then
                        NextIdsResult.retval = New cRetval(eRetval.Error, "(a)" & String.Format(My.Resources.ResourcesNew.ERROR_Deleting_Client_Next_ID, IDType.ToString(), sDevice, New_Next_ID_Seq))
                        Return NextIdsResult
                    End If
                    Continue For
                End If
                Dim TestNextId = nextIdValue + 1 ' So we can see if the next ID is one above the highest possible.
                ' When one step past the current value exceeds LastID, the current value is the
                ' last one in the range: the row is deleted, but the current value is still issued
                ' below.
                If TestNextId > lastID Then
                    ' Delete this one from the system, this is the last ID of the range.
                    If Not Await Delete.Client_NextIDs_Delete(sDevice, IDType, New_Next_ID_Seq) Then
                        NextIdsResult.retval = New cRetval(eRetval.Error, "(b)" & String.Format(My.Resources.ResourcesNew.ERROR_Deleting_Client_Next_ID, IDType.ToString(), sDevice, New_Next_ID_Seq))
                        Return NextIdsResult
                    End If
                Else
                    ' We have a next ID available
                    If Not Await Update.Client_NextIDs_UpdateNextID(sDevice, IDType, New_Next_ID_Seq, TestNextId.ToString(ID36Length)) Then
                        NextIdsResult.retval = New cRetval(eRetval.Error, String.Format(My.Resources.ResourcesNew.ERROR_Setting_Next_ID, IDType.ToString(), sDevice, New_Next_ID_Seq, TestNextId.ToString(ID36Length)))
                        Return NextIdsResult
                    End If
                End If

                ' At this point good to return the next ID we picked up and have updated the database as an ID in the works.
                IDToUse = nextIdValue.Value.Trim()
                ' The row has already been advanced or deleted by this point, so a formatting
                ' failure leaves this value skipped rather than issued twice.
                mRetVal.r = FormatNextID(IDType, IDToUse, Site, StorageUnitType, ID36Length)
                If Not mRetVal.r.IsValid() Then
                    NextIdsResult.retval = mRetVal.r
                    Return NextIdsResult
                End If
                NextIdsResult.NextID = IDToUse
                NextIdsResult.retval = New cRetval(eRetval.Valid)
                Return NextIdsResult
            Next
            ' Every stored range for this type was used up and removed.
            NextIdsResult.retval = New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_System_ID_Issue_ID_Type_and_Client_not_set_up, IDType.ToString(), sDevice, ""))
            Return NextIdsResult

        Catch ex As Exception
            NextIdsResult.retval = New cRetval(eRetval.Error, My.Resources.ResourcesNew.INFO_Exception_Within & " 'cClientNextIDs.NextID()'. Ex = " & ex.Message)
            Return NextIdsResult
        End Try

    End Function
#End Region

#Region " NEXT ID PARAM FUNCTIONS "
    Public Enum eHZT_Client_NextIDs
        HZ_Client
        HZ_Seq
        HZ_NextIDType
        HZ_NextID
        HZ_LastID
    End Enum

    Public Enum eIDType
        TrackingID
        ShipDispID
        PrintJobID
        MessageID
        ResultSetID
        PreWasteID
        UnitID
        AuditStepID
        ImageID
        AuditingID
        RecordKeyID
    End Enum

    Public Class HZT_Client_NextIDsFieldList
        Inherits cFieldList(Of eHZT_Client_NextIDs)
        Sub New()
            MyBase.New("HZP_Client_NextIDs")
        End Sub
        Sub New(ParamArray Fields As eHZT_Client_NextIDs())
            MyBase.New("HZP_Client_NextIDs", Fields)
        End Sub
    End Class

    ''' <summary>
    ''' NextID is set only when retval is Valid; on any other result, it is left as Nothing.
    ''' </summary>
    Public Class NextIdsResult
        Public Property retval As cRetval
        Public Property NextID As String
    End Class
#End Region

#Region " WRAPPED FUNCTIONS "

    Public Shared Async Function NextTrackingID(sIDToUse As String) As Task(Of NextIdsResult)
        Return Await NextID(sIDToUse, eIDType.TrackingID, Nothing, Nothing, WARN_AT_LEVEL)
    End Function

    Public Shared Async Function NextPrintJobID() As Task(Of NextIdsResult)
        Return Await NextID("", eIDType.PrintJobID, Nothing, Nothing, WARN_AT_LEVEL)
    End Function

    ''' <param name="StorageUnitType">The Storage Unit Type. Its name prefix and ID length
    ''' from Maintain Storage Unit Types are used to build the ID.</param>
    Public Shared Async Function NextStorageUnitID(sIDToUse As String, StorageUnitType As String) As Task(Of NextIdsResult)
        ' Site is passed as Nothing because only PreWasteID reads it. The unit ID prefix and
        ' length come from StorageUnitType instead.
        Return Await NextID(sIDToUse, eIDType.UnitID, Nothing, StorageUnitType, WARN_AT_LEVEL)
    End Function

    Public Shared Async Function NextRecordKeyID(sIDToUse As String) As Task(Of NextIdsResult)
        Return Await NextID(sIDToUse, eIDType.RecordKeyID, Nothing, Nothing, WARN_AT_LEVEL)
    End Function

#End Region

End Class
