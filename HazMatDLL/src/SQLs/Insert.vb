' Creates and stores records for storage units, storage unit types, tracking IDs and their
' extensions, system history entries, on-site dispositions and received-unit runs. It also
' supplies the archive steps that copy active storage units, tracked items and chem analysis rows
' into history tables and then delete them. Most functions get IStoreManager from Xamarin.Forms
' DependencyService and await one of its stores; the two chem analysis functions instead return
' SQL text for the caller to run. The archive functions share the eArchiveMethod selector and its
' where value, and each copy must run before its matching delete, because both select the same
' active rows. Text fields are mostly changed from empty to Nothing and upper-cased before they
' are inserted.
Imports System.Reflection
Imports HazMat.DataObjects
Imports System.Runtime.InteropServices
Imports HazMat.Utils
Imports Xamarin.Forms
Imports HazMat.DataStore.Abstractions

Namespace SQLs

    ''' <summary>
    ''' Callers use these functions without creating an instance, because a Module's members are
    ''' shared; none of them keeps state between calls.
    ''' </summary>
    Public Module Insert

#Region "Storage Zone Start/End Date 6/8/16"

        ''' <summary>
        ''' Delete the relevant portion of HZP_Storage_Unit_Chem_Analysis table
        ''' </summary>
        ''' <returns></returns>
        Function StorageUnits_ChemAnalysis_DeleteActiveUnits(ArchiveMethod As cEnums.eArchiveMethod, ArchiveMethod_WhereValue As String) As String

            'Determine where clause for archive
            Dim ArchiveWhere As String = ""
            ' Each single quote is doubled so the value can sit inside the quoted SQL literal
            ' built below, for example AB'1 becomes AB''1. A Nothing value stays Nothing and
            ' String.Format turns it into an empty string inside the quotes.
            Dim WhereValue As String = If(ArchiveMethod_WhereValue Is Nothing, Nothing, ArchiveMethod_WhereValue.Replace("'", "''"))

            ' Disposition and shipping IDs are held on HZP_Storage_Units, not on the chem analysis
            ' table, so those two cases pick the matching units through a subquery. A unit ID is
            ' matched directly against HZ_Unit.
            Select Case ArchiveMethod
                Case cEnums.eArchiveMethod.ByDispositionID
                    ArchiveWhere = String.Format("[HZ_Unit] IN (SELECT [HZ_Unit] FROM [HZP_Storage_Units] WHERE [HZ_DispositionID] = '{0}') ", WhereValue)
                Case cEnums.eArchiveMethod.ByShippingID
                    ArchiveWhere = String.Format("[HZ_Unit] IN (SELECT [HZ_Unit] FROM [HZP_Storage_Units] WHERE [HZ_ShippingID] = '{0}') ", WhereValue)
                Case cEnums.eArchiveMethod.ByUnitID
                    ' For example, ByUnitID with AB'1 gives DELETE FROM
                    ' [HZP_Storage_Unit_Chem_Analysis] WHERE [HZ_Unit] = 'AB''1' with a trailing
                    ' space.
                    ArchiveWhere = String.Format("[HZ_Unit] = '{0}' ", WhereValue)
                Case Else
                    ' Any other archive method, such as ByTrackingID, returns an empty string
                    ' instead of a statement, so the caller has to check for it before executing
                    ' the result.
                    Return ""

            End Select

            ' The statement is only built here; running it, and running it after the matching
            ' history copy, is up to the caller.
            Return String.Format("DELETE FROM [HZP_Storage_Unit_Chem_Analysis] WHERE {0}", ArchiveWhere)

        End Function


        ''' <summary>
        ''' Copy to history table the relevant portion of HZP_Storage_Unit_Chem_Analysis table
        ''' </summary>
        ''' <returns></returns>
        Function StorageUnits_ChemAnalysis_CopyUnitsToHistory(ArchiveMethod As cEnums.eArchiveMethod, ArchiveMethod_WhereValue As String, TransGroupID As String) As String

            'Determine where clause for archive
            Dim ArchiveWhere As String = ""
            ' This uses the same quote doubling and the same three where clauses as the delete
            ' builder above, so the copy and the delete select the same rows for the same inputs.
            Dim WhereValue As String = If(ArchiveMethod_WhereValue Is Nothing, Nothing, ArchiveMethod_WhereValue.Replace("'", "''"))
            ' TransGroupID is escaped as well, because it is placed into the SQL as a quoted
            ' literal.
            Dim SafeTransGroupID As String = If(TransGroupID Is Nothing, Nothing, TransGroupID.Replace("'", "''"))

            Select Case ArchiveMethod
                Case cEnums.eArchiveMethod.ByDispositionID
                    ArchiveWhere = String.Format("[HZ_Unit] IN (SELECT [HZ_Unit] FROM [HZP_Storage_Units] WHERE [HZ_DispositionID] = '{0}') ", WhereValue)
                Case cEnums.eArchiveMethod.ByShippingID
                    ArchiveWhere = String.Format("[HZ_Unit] IN (SELECT [HZ_Unit] FROM [HZP_Storage_Units] WHERE [HZ_ShippingID] = '{0}') ", WhereValue)
                Case cEnums.eArchiveMethod.ByUnitID
                    ArchiveWhere = String.Format("[HZ_Unit] = '{0}' ", WhereValue)
                Case Else
                    ' As in the delete builder, an unsupported archive method returns an empty
                    ' string rather than SQL.
                    Return ""

            End Select

            ' The INSERT column list and the SELECT list are paired by position. The first SELECT
            ' item is the literal '{1}', so every copied row gets the same TransGroupID, and the
            ' remaining columns are copied by name in the same order. To add a column, add it at
            ' the same position in both lists, or values will land in the wrong history columns.
            Return String.Format("INSERT INTO HZP_Storage_Unit_Chem_Analysis_History ( [HZ_TransGroupID],[HZ_Unit] ,[HZ_ALK],[HZ_Analysis_No],[HZ_Aniline],[HZ_AS],[HZ_Ash] ,[HZ_Benzene],[HZ_Biphenyl],[HZ_BR],[HZ_Carbon_Tetrachloride],[HZ_Carc] ,[HZ_CD],[HZ_Chlorobenzene],[HZ_CL],[HZ_CO],[HZ_Components] ,[HZ_Contaminants],[HZ_CR],[HZ_Cresols],[HZ_CU],[HZ_CV] ,[HZ_CV_Band_Blending],[HZ_CV_Band_PH],[HZ_Cyanide],[HZ_Cyclohexane],[HZ_DCPD] ,[HZ_Dibutyl_Phthalate],[HZ_Dimethylanilines],[HZ_Epichlorohydrin],[HZ_F],[HZ_FAP] ,[HZ_Four_Picoline],[HZ_Heptane_Octane],[HZ_Hexanes],[HZ_HG],[HZ_HMI] ,[HZ_I],[HZ_Limonene],[HZ_Methanol],[HZ_Methyl_Methacrylate],[HZ_Methylcyclohexane] ,[HZ_MN],[HZ_Named],[HZ_Naphthalene],[HZ_NI],[HZ_Other_Std_R51_53] ,[HZ_PB],[HZ_Permethrin],[HZ_Phenol],[HZ_Processing_Comments],[HZ_R50_53] ,[HZ_R50_53_Band_1],[HZ_R50_53_Band_2],[HZ_R50_53_Band_3],[HZ_R50_53_Band_4],[HZ_R50_53_Band_5] ,[HZ_R50_Band_1],[HZ_R50_Band_2],[HZ_R50_Band_3],[HZ_R50_Band_4],[HZ_R50_Band_5] ,[HZ_R51_53],[HZ_S],[HZ_SB],[HZ_Silmet],[HZ_Siloxanes] ,[HZ_SN],[HZ_Spare],[HZ_Spare_Organic_10],[HZ_Spare_Organic_5],[HZ_Spare_Organic_6] ,[HZ_Spare_Organic_7],[HZ_Spare_Organic_8],[HZ_Spare_Organic_9],[HZ_Std_T_Acute],[HZ_Std_TPlus_Acute] ,[HZ_T_Long],[HZ_T_Long_With_R50_53_Band_1],[HZ_T_Short],[HZ_TEL],[HZ_Tetrachloroethylene] ,[HZ_TL],[HZ_TPlus_Long],[HZ_TPlus_Short],[HZ_Tricresyl_Phosphate],[HZ_Trimethyl_Benzene_R51_53] ,[HZ_V],[HZ_Vinyl_Acetate],[HZ_Water] ) SELECT '{1}',[HZ_Unit] ,[HZ_ALK],[HZ_Analysis_No],[HZ_Aniline],[HZ_AS],[HZ_Ash] ,[HZ_Benzene],[HZ_Biphenyl],[HZ_BR],[HZ_Carbon_Tetrachloride],[HZ_Carc] ,[HZ_CD],[HZ_Chlorobenzene],[HZ_CL],[HZ_CO],[HZ_Components] ,[HZ_Contaminants],[HZ_CR],[HZ_Cresols],[HZ_CU],[HZ_CV] ,[HZ_CV_Band_Blending],[HZ_CV_Band_PH],[HZ_Cyanide],[HZ_Cyclohexane],[HZ_DCPD] ,[HZ_Dibutyl_Phthalate],[HZ_Dimethylanilines],[HZ_Epichlorohydrin],[HZ_F],[HZ_FAP] ,[HZ_Four_Picoline],[HZ_Heptane_Octane],[HZ_Hexanes],[HZ_HG],[HZ_HMI] ,[HZ_I],[HZ_Limonene],[HZ_Methanol],[HZ_Methyl_Methacrylate],[HZ_Methylcyclohexane] ,[HZ_MN],[HZ_Named],[HZ_Naphthalene],[HZ_NI],[HZ_Other_Std_R51_53] ,[HZ_PB],[HZ_Permethrin],[HZ_Phenol],[HZ_Processing_Comments],[HZ_R50_53] ,[HZ_R50_53_Band_1],[HZ_R50_53_Band_2],[HZ_R50_53_Band_3],[HZ_R50_53_Band_4],[HZ_R50_53_Band_5] ,[HZ_R50_Band_1],[HZ_R50_Band_2],[HZ_R50_Band_3],[HZ_R50_Band_4],[HZ_R50_Band_5] ,[HZ_R51_53],[HZ_S],[HZ_SB],[HZ_Silmet],[HZ_Siloxanes] ,[HZ_SN],[HZ_Spare],[HZ_Spare_Organic_10],[HZ_Spare_Organic_5],[HZ_Spare_Organic_6] ,[HZ_Spare_Organic_7],[HZ_Spare_Organic_8],[HZ_Spare_Organic_9],[HZ_Std_T_Acute],[HZ_Std_TPlus_Acute] ,[HZ_T_Long],[HZ_T_Long_With_R50_53_Band_1],[HZ_T_Short],[HZ_TEL],[HZ_Tetrachloroethylene] ,[HZ_TL],[HZ_TPlus_Long],[HZ_TPlus_Short],[HZ_Tricresyl_Phosphate],[HZ_Trimethyl_Benzene_R51_53] ,[HZ_V],[HZ_Vinyl_Acetate],[HZ_Water] FROM [HZP_Storage_Unit_Chem_Analysis] WHERE {0}", ArchiveWhere, SafeTransGroupID)

        End Function

        ''' <summary>
        '''  Create entry for activity in the system history table
        ''' </summary>
        Public Async Function SystemActivity_CreateEntryInSystemHistoryTable(sActivityCode As String, sTrackingID As String, sSourceObject As String, sTargetObject As String _
                                                                             , ByVal sInUnit As String, ByVal sSite As String _
                                                                             , Optional Comment As String = "") As Task(Of Boolean)
            ' Comment must not be Nothing here, because ToUpper is called on it. The check ignores
            ' case: "moved" becomes "(Mobile App) moved", "Mobile scan" is left unchanged, and the
            ' default "" becomes "(Mobile App) " with its trailing space.
            If Not Comment.ToUpper.Contains("MOBILE") Then Comment = "(Mobile App) " & Comment

            Dim newSysHistoryRecord As HZP_System_History

            ' Each identifying string is upper-cased when present and stays Nothing when absent.
            ' The comment is stored exactly as prefixed above.
            newSysHistoryRecord = New HZP_System_History With {.HZ_ActivityCode = If(sActivityCode Is Nothing, Nothing, sActivityCode.ToUpper),
                                                                           .HZ_TrackingID = If(sTrackingID Is Nothing, Nothing, sTrackingID.ToUpper),
                                                                           .HZ_SourceObject = If(sSourceObject Is Nothing, Nothing, sSourceObject.ToUpper),
                                                                           .HZ_TargetObject = If(sTargetObject Is Nothing, Nothing, sTargetObject.ToUpper),
                                                                           .HZ_InUnit = If(sInUnit Is Nothing, Nothing, sInUnit.ToUpper),
                                                                           .HZ_Site = If(sSite Is Nothing, Nothing, sSite.ToUpper),
                                                                           .HZ_Comment = Comment}


            ' The Boolean from the history store's InsertAsync is returned unchanged, so any
            ' success reporting comes from that store.
            Return Await DependencyService.Get(Of IStoreManager).SystemHistoryStore.InsertAsync(newSysHistoryRecord)

        End Function


        ''' <summary>
        ''' This overload also records source and target quantities. The text handling is the same
        ''' as in the first overload.
        ''' </summary>
        Public Async Function SystemActivity_CreateEntryInSystemHistoryTable(sActivityCode As String, sTrackingID As String, sSourceObject As String, sTargetObject As String,
                                                                             ByVal decSourceQty As Decimal?, ByVal decTargetQty As Decimal?,
                                                                             ByVal sInUnit As String, ByVal sSite As String,
                                                                             Optional sComment As String = "") As Task(Of Boolean)

            ' As in the first overload, sComment must not be Nothing, and comments without
            ' "MOBILE" in any case get the "(Mobile App) " prefix.
            If Not sComment.ToUpper.Contains("MOBILE") Then sComment = "(Mobile App) " & sComment

            Dim newSysHistoryRecord As HZP_System_History

            ' The two quantity fields take the nullable decimals as given, so a Nothing quantity
            ' is stored as Nothing. Only the string fields are upper-cased.
            newSysHistoryRecord = New HZP_System_History With {.HZ_ActivityCode = If(sActivityCode Is Nothing, Nothing, sActivityCode.ToUpper),
                                           .HZ_TrackingID = If(sTrackingID Is Nothing, Nothing, sTrackingID.ToUpper),
                                           .HZ_SourceObject = If(sSourceObject Is Nothing, Nothing, sSourceObject.ToUpper),
                                           .HZ_TargetObject = If(sTargetObject Is Nothing, Nothing, sTargetObject.ToUpper),
                                           .HZ_SourceQty = If(decSourceQty Is Nothing, Nothing, decSourceQty),
                                           .HZ_TargetQty = If(decTargetQty Is Nothing, Nothing, decTargetQty),
                                           .HZ_InUnit = If(sInUnit Is Nothing, Nothing, sInUnit.ToUpper),
                                           .HZ_Site = If(sSite Is Nothing, Nothing, sSite.ToUpper),
                                           .HZ_Comment = sComment}

            ' The caller receives whatever the history store's InsertAsync returns for this
            ' record.
            Return Await DependencyService.Get(Of IStoreManager).SystemHistoryStore.InsertAsync(newSysHistoryRecord)


        End Function

        ''' <summary>
        '''  Record move of unit in Zone. Called from WIMS Transfer, Move Between Zones, Move into Zone, Move within zone, or as part of storage zone end date
        ''' </summary>
        Public Async Function SystemActivity_RecordMoveOfUnit(sUnit As String, sToZone As String, Optional Comment As String = "") As Task(Of Boolean)


            ' The same "(Mobile App) " prefix rule applies here, and Comment must not be Nothing
            ' when ToUpper is called.
            If Not Comment.ToUpper.Contains("MOBILE") Then Comment = "(Mobile App) " & Comment

            ' The unit's first active row supplies both the zone and the site recorded in the
            ' history entry; with no active row both are recorded as Nothing.
            Dim CurrentZone = Await DependencyService.Get(Of IStoreManager).StorageUnitStore.GetStorageUnitsByUnit(False, sUnit, False)
            ' The lookup result is held as a list so that its first element can be read by index
            ' below.
            Dim UnitsActive As List(Of HZP_Storage_Units) = CurrentZone
            Dim FromZone As String


            Try
                ' An empty list makes the index throw, and the catch turns that into a Nothing
                ' source zone instead of stopping the move record.
                FromZone = UnitsActive(0).HZ_Zone
            Catch ex As Exception
                FromZone = Nothing
            End Try

            Dim site As String

            ' This uses the same fallback as the zone lookup, written on one line: if the first
            ' row is missing, site becomes Nothing.
            Try : site = UnitsActive(0).HZ_Site : Catch : site = Nothing : End Try

            ' The activity code is stored as the string "3". The source zone uses ?.ToUpper, so a
            ' missing current zone stays Nothing without an exception.
            Dim zoneMove As New HZP_System_History With {.HZ_ActivityCode = CStr(3),
                                                                            .HZ_SourceObject = FromZone?.ToUpper,
                                                                            .HZ_TargetObject = If(sToZone Is Nothing, Nothing, sToZone.ToUpper),
                                                                            .HZ_InUnit = If(sUnit Is Nothing, Nothing, sUnit.ToUpper),
                                                                            .HZ_Site = If(site Is Nothing, Nothing, site.ToUpper),
                                                                            .HZ_Comment = If(Comment IsNot Nothing, Comment.Trim, Comment)}


            ' The history insert's result is returned directly. No storage unit row is changed
            ' here; only the move is recorded.
            Return Await DependencyService.Get(Of IStoreManager).SystemHistoryStore.InsertAsync(zoneMove)


        End Function

        ''' <summary>
        ''' Inserts a record into the sage storage unit table, this is the base function for adding units
        ''' 3/14/23 added Material_Type
        ''' </summary>
        ''' <param name="sUnitID"></param>
        ''' <param name="sSite"></param>
        ''' <param name="sZone"></param>
        ''' <param name="sUnitType"></param>
        ''' <param name="dTare"></param>
        ''' <param name="sTareUOM"></param>
        ''' <param name="dPercentLoadLimit"></param>
        ''' <param name="sCleaningNeeded"></param>
        ''' <param name="sClean"></param>
        ''' <param name="sLocation"></param>
        ''' <param name="sTopHazard"></param>
        ''' <param name="bSetDateTimeCreated"></param>
        ''' <param name="bSetDateTimeCleaned"></param>
        ''' <param name="bSetDateTimeShipped"></param>
        ''' <param name="bSetDateTimeLastSeen"></param>
        ''' <param name="sReference"></param>
        ''' <param name="sStatus"></param>
        ''' <param name="BusinessUnit"></param>
        ''' <param name="WIMS_CurrentJobTicketNo"></param>
        ''' <param name="DisposalRouteID"></param>
        ''' <param name="ReceiptComment"></param>
        ''' <param name="Unit_MaterialType_ID"></param>
        ''' <returns></returns>
        Public Async Function StorageUnit_CreateEntryInStorageUnitTable(ByVal sUnitID As String, ByVal sSite As String, ByVal sZone As String, ByVal sUnitType As String, ByVal dTare As Decimal, ByVal sTareUOM As String, ByVal dPercentLoadLimit As Nullable(Of Int16), ByVal sCleaningNeeded As String, ByVal sClean As String, ByVal sLocation As String, ByVal sTopHazard As String, ByVal bSetDateTimeCreated As Boolean, ByVal bSetDateTimeCleaned As Boolean, ByVal bSetDateTimeShipped As Boolean, ByVal bSetDateTimeLastSeen As Boolean, ByVal sReference As String, ByVal sStatus As String, Optional ByVal BusinessUnit As String = "", Optional ByVal WIMS_CurrentJobTicketNo As String = "", Optional ByVal DisposalRouteID As String = "", Optional ByVal ReceiptComment As String = "", Optional ByVal Unit_MaterialType_ID As String = "", Optional ByVal Unit_GPS As String = "") As Task(Of Boolean)

            ' Every text field is changed from empty to Nothing. Unit, site, zone, unit type and
            ' tare UOM are also upper-cased, while the remaining text fields keep the caller's
            ' casing.
            Dim sNewStorageUnitRecord As HZP_Storage_Units
            ' Because String.IsNullOrEmpty already covers Nothing, the inner Is Nothing test is
            ' never reached. For example, "" is stored as Nothing and "drum01" as "DRUM01". The
            ' tare is always wrapped as a value, so a tare of 0 is stored as 0, not as Nothing.
            ' Percent load limit is passed through as a nullable value.
            sNewStorageUnitRecord = New HZP_Storage_Units With {
                                                    .HZ_Unit = If(String.IsNullOrEmpty(sUnitID), Nothing, If(sUnitID Is Nothing, Nothing, sUnitID.ToUpper)),
                                                    .HZ_Site = If(String.IsNullOrEmpty(sSite), Nothing, If(sSite Is Nothing, Nothing, sSite.ToUpper)),
                                                    .HZ_Zone = If(String.IsNullOrEmpty(sZone), Nothing, If(sZone Is Nothing, Nothing, sZone.ToUpper)),
                                                    .HZ_UnitType = If(String.IsNullOrEmpty(sUnitType), Nothing, If(sUnitType Is Nothing, Nothing, sUnitType.ToUpper)),
                                                    .HZ_Tare = New Decimal?(dTare),
                                                    .HZ_TareUOM = If(String.IsNullOrEmpty(sTareUOM), Nothing, If(sTareUOM Is Nothing, Nothing, sTareUOM.ToUpper)),
                                                    .HZ_PercentLoadLimit = dPercentLoadLimit,
                                                    .HZ_CleaningNeeded = If(String.IsNullOrEmpty(sCleaningNeeded), Nothing, sCleaningNeeded),
                                                    .HZ_Clean = If(String.IsNullOrEmpty(sClean), Nothing, sClean),
                                                    .HZ_Location = If(String.IsNullOrEmpty(sLocation), Nothing, sLocation),
                                                    .HZ_TopHazard = If(String.IsNullOrEmpty(sTopHazard), Nothing, sTopHazard), .HZ_BusinessUnit = If(String.IsNullOrEmpty(BusinessUnit), Nothing, BusinessUnit), .HZ_WIMS_CurrentJobTicketNo = If(String.IsNullOrEmpty(WIMS_CurrentJobTicketNo), Nothing, WIMS_CurrentJobTicketNo), .HZ_DisposalRouteid = If(String.IsNullOrEmpty(DisposalRouteID), Nothing, DisposalRouteID), .HZ_ReceiptComment = If(String.IsNullOrEmpty(ReceiptComment), Nothing, ReceiptComment), .HZ_Material_Type = If(String.IsNullOrEmpty(Unit_MaterialType_ID), Nothing, Unit_MaterialType_ID), .HZ_Reference = If(String.IsNullOrEmpty(sReference), Nothing, sReference),
                                                    .HZ_UnitStatus = If(String.IsNullOrEmpty(sStatus), Nothing, sStatus),
                                                    .HZ_GPS = If(String.IsNullOrEmpty(Unit_GPS), Nothing, Unit_GPS)
                                                }

            ' Each requested timestamp takes its own UTC reading, so the four dates can differ by
            ' a few ticks. Flags left False leave those dates unset on the new record.
            If bSetDateTimeCreated = True Then sNewStorageUnitRecord.HZ_DateTimeCreated = Date.UtcNow
            If bSetDateTimeCleaned = True Then sNewStorageUnitRecord.HZ_DateTimeCleaned = Date.UtcNow
            If bSetDateTimeLastSeen = True Then sNewStorageUnitRecord.HZ_DateTimeLastSeen = Date.UtcNow
            If bSetDateTimeShipped = True Then sNewStorageUnitRecord.HZ_DateTimeShipped = Date.UtcNow


            ' ConfigureAwait(False) lets the rest of the method continue without returning to the
            ' captured context. This is the only awaited call in the module that does so.
            Return Await DependencyService.Get(Of IStoreManager).StorageUnitStore.InsertAsync(sNewStorageUnitRecord).ConfigureAwait(False)

        End Function


        ''' <summary>
        ''' Copy the relevant portion of tracking ID table to history table
        ''' </summary>
        ''' <returns></returns>
        Public Async Function TrackedItems_CopyTrackedItemsToHistory(ArchiveMethod As cEnums.eArchiveMethod, ArchiveMethod_WhereValue As String, TransGroupID As String) As Task(Of Boolean)

            ' The list starts empty, so a method whose case loads nothing leaves nothing to copy.
            Dim StoreManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
            Dim Trackedidstomove As New List(Of HZP_TrackingID)

            Select Case ArchiveMethod

                ' Each supported method fetches the matching active tracking rows through its own
                ' store query, with the where value passed as given and not escaped.
                Case cEnums.eArchiveMethod.ByTrackingID

                    Dim TrackingIdSearchResults = Await StoreManager.TrackingidStore.GetTrackingID(ArchiveMethod_WhereValue)
                    Trackedidstomove = TrackingIdSearchResults

                Case cEnums.eArchiveMethod.ByUnitID

                    Dim TrackingIdSearchResults = Await StoreManager.TrackingidStore.GetTrackingidsForStorageUnit(ArchiveMethod_WhereValue, True)
                    Trackedidstomove = TrackingIdSearchResults

                Case cEnums.eArchiveMethod.ByDispositionID

                    Dim TrackingIdSearchResults = Await StoreManager.TrackingidStore.GetTrackingIDByDisposition(False, ArchiveMethod_WhereValue)
                    Trackedidstomove = TrackingIdSearchResults

                ' ByShippingID has no query, so the list stays empty, no history rows are written
                ' and the function still returns True, unlike Case Else, which returns False.
                Case cEnums.eArchiveMethod.ByShippingID

                Case Else

                    Return False

            End Select

            ' Inserts are awaited one at a time and their results are ignored. If one insert
            ' throws, the rows already inserted stay in the history table and the exception
            ' reaches the caller.
            For Each TrackedItem As HZP_TrackingID In Trackedidstomove

                ' Every field is copied from the active row, except that HZ_TransGroupID comes
                ' from the parameter, so all history rows from one call share it.
                ' HZ_OriginalPhantom is the only copied field whose empty string is changed to
                ' Nothing. A new column on the tracking table must be added here by hand, or it
                ' will be lost when the item is archived.
                Dim Trackingidhistory As New HZP_TrackingID_History With {
                    .HZ_Waste = TrackedItem.HZ_Waste, .HZ_WIMS_CurrentJobTicketNo = TrackedItem.HZ_WIMS_CurrentJobTicketNo, .HZ_BusinessUnit = TrackedItem.HZ_BusinessUnit, .HZ_ContainerCode = TrackedItem.HZ_ContainerCode, .HZ_CurrentDateReceived = TrackedItem.HZ_CurrentDateReceived, .HZ_DateTimeCompliance = TrackedItem.HZ_DateTimeCompliance, .HZ_Determination = TrackedItem.HZ_Determination, .HZ_DisposalCost = TrackedItem.HZ_DisposalCost, .HZ_DisposalRouteid = TrackedItem.HZ_DisposalRouteid, .HZ_Dispositionid = TrackedItem.HZ_Dispositionid, .HZ_DRCode = TrackedItem.HZ_DRCode, .HZ_Generator = TrackedItem.HZ_Generator, .HZ_HowCompleted = TrackedItem.HZ_HowCompleted, .HZ_InstallationCode = TrackedItem.HZ_InstallationCode, .HZ_InternalCost = TrackedItem.HZ_InternalCost, .HZ_InterSiteTransitCost = TrackedItem.HZ_InterSiteTransitCost, .HZ_LaborCost = TrackedItem.HZ_LaborCost, .HZ_LabSmallYorN = TrackedItem.HZ_LabSmallYorN, .HZ_LastUnit = TrackedItem.HZ_LastUnit, .HZ_LotNumber = TrackedItem.HZ_LotNumber, .HZ_Order = TrackedItem.HZ_Order, .HZ_OriginalDate = TrackedItem.HZ_OriginalDate, .HZ_OriginalDateReceived = TrackedItem.HZ_OriginalDateReceived, .HZ_OriginalPhantom = If(String.IsNullOrEmpty(TrackedItem.HZ_OriginalPhantom), Nothing, TrackedItem.HZ_OriginalPhantom), .HZ_OriginalQty = TrackedItem.HZ_OriginalQty, .HZ_OriginalUOM = TrackedItem.HZ_OriginalUOM, .HZ_OverheadCost = TrackedItem.HZ_OverheadCost, .HZ_PreviousSite = TrackedItem.HZ_PreviousSite, .HZ_Product = TrackedItem.HZ_Product, .HZ_Project = TrackedItem.HZ_Project, .HZ_Qty = TrackedItem.HZ_Qty, .HZ_ReceiptComment = TrackedItem.HZ_ReceiptComment, .HZ_RevenuePerUOM = TrackedItem.HZ_RevenuePerUOM, .HZ_Sample = TrackedItem.HZ_Sample, .HZ_ShipDispDate = TrackedItem.HZ_ShipDispDate, .HZ_Shippingid = TrackedItem.HZ_Shippingid, .HZ_ShippedQty = TrackedItem.HZ_ShippedQty, .HZ_ShippingSeq = TrackedItem.HZ_ShippingSeq, .HZ_SiteCreated = TrackedItem.HZ_SiteCreated, .HZ_SplitFrom = TrackedItem.HZ_SplitFrom, .HZ_StateCode = TrackedItem.HZ_StateCode, .HZ_Trackingid = TrackedItem.HZ_Trackingid, .HZ_TransGroupID = TransGroupID, .HZ_Unit = TrackedItem.HZ_Unit, .HZ_WIMS_OriginalJobTicketNo = TrackedItem.HZ_WIMS_OriginalJobTicketNo, .HZ_WIMS_PreviousJobTicketNo = TrackedItem.HZ_WIMS_PreviousJobTicketNo, .HZ_Year = TrackedItem.HZ_Year, .HZ_ZoneCreated = TrackedItem.HZ_ZoneCreated, .HZ_Revenue = TrackedItem.HZ_Revenue,
                     .HZ_DateAccepted = TrackedItem.HZ_DateAccepted, .HZ_AcceptedBy = TrackedItem.HZ_AcceptedBy, .HZ_AcceptedComment = TrackedItem.HZ_AcceptedComment, .HZ_SalesOrderNo = TrackedItem.HZ_SalesOrderNo, .HZ_SalesOrderLineNo = TrackedItem.HZ_SalesOrderLineNo, .HZ_DrumNo = TrackedItem.HZ_DrumNo, .HZ_ConsignmentNoteNo = TrackedItem.HZ_ConsignmentNoteNo,
                     .HZ_ShippedUOM = TrackedItem.HZ_ShippedUOM,
                     .HZ_UOM = TrackedItem.HZ_UOM
                    }

                ' The history row is written before any delete is possible, which is why
                ' TrackedItems_CopyTrackedItemsToHistory has to be called before
                ' TrackedItems_DeleteActiveTrackedItems for the same selector.
                Await StoreManager.TrackingIDHistoryStore.InsertAsync(Trackingidhistory)

            Next

            Return True

        End Function

        ''' <summary>
        ''' Delete the relevant portion of tracking ID table
        ''' </summary>
        ''' <returns></returns>
        Public Async Function TrackedItems_DeleteActiveTrackedItems(ArchiveMethod As cEnums.eArchiveMethod, ArchiveMethod_WhereValue As String) As Task(Of Boolean)

            ' The same three queries as the copy function choose the rows, so with the same
            ' arguments both functions act on the same tracked items, as long as nothing changes
            ' the rows between the two calls.
            Dim Trackedidstomove As New List(Of HZP_TrackingID)
            Dim StoreManager As IStoreManager = DependencyService.Get(Of IStoreManager)()

            ' There is no Case Else here, so ByShippingID or any other method leaves the list
            ' empty and the function returns True without removing anything.
            Select Case ArchiveMethod

                Case cEnums.eArchiveMethod.ByTrackingID

                    Dim TrackingIdSearchResults = Await StoreManager.TrackingidStore.GetTrackingID(ArchiveMethod_WhereValue)
                    Trackedidstomove = TrackingIdSearchResults

                Case cEnums.eArchiveMethod.ByUnitID

                    Dim TrackingIdSearchResults = Await StoreManager.TrackingidStore.GetTrackingidsForStorageUnit(ArchiveMethod_WhereValue, True)
                    Trackedidstomove = TrackingIdSearchResults

                Case cEnums.eArchiveMethod.ByDispositionID

                    Dim TrackingIdSearchResults = Await StoreManager.TrackingidStore.GetTrackingIDByDisposition(False, ArchiveMethod_WhereValue)
                    Trackedidstomove = TrackingIdSearchResults

            End Select

            For Each TrackedItem As HZP_TrackingID In Trackedidstomove

                ' Rows are removed one at a time. If one removal throws, the items removed before
                ' it stay removed.
                Await StoreManager.TrackingidStore.RemoveAsync(TrackedItem)

            Next

            ' True is returned without checking the store's removal results.
            Return True

        End Function
#End Region


        ''' <summary>
        ''' Unit selection matches StorageUnits_CopyUnitsToHistory; CheckAllSites is passed only to
        ''' the by-unit lookup. Unsupported archive methods return False before anything is removed.
        ''' </summary>
        Public Async Function StorageUnits_DeleteActiveUnits(ArchiveMethod As cEnums.eArchiveMethod, ArchiveMethod_WhereValue As String, ArchivePermanentUnitsAsWell As Boolean, Optional CheckAllSites As Boolean = False) As Task(Of Boolean)

            Dim StoreManager As IStoreManager = DependencyService.Get(Of IStoreManager)()

            'Determine which units need to be moved
            Dim Units As New List(Of HZP_Storage_Units)

            Select Case ArchiveMethod
                Case cEnums.eArchiveMethod.ByDispositionID
                    Units = Await StoreManager.StorageUnitStore.GetStorageUnitsByDisposition(False, ArchiveMethod_WhereValue)
                Case cEnums.eArchiveMethod.ByShippingID
                    Units = Await StoreManager.StorageUnitStore.GetStorageUnitsByShipment(False, ArchiveMethod_WhereValue, False)
                Case cEnums.eArchiveMethod.ByUnitID
                    Units = Await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(False, ArchiveMethod_WhereValue, CheckAllSites)
                Case Else
                    Return False

            End Select

            'remove permanent units if required (eg. disposition processing by lab sample)
            If ArchivePermanentUnitsAsWell = False Then

                ' The non-permanent unit types are loaded only when permanent units have to be
                ' kept.
                Dim nonPermanentStorageUnitTypes = Await StoreManager.StorageUnitTypeStore.GetNonPermanentStorageUnitTypes

                Try
                    ' This cross join keeps a unit only when its type appears among the
                    ' non-permanent types. For example, with non-permanent types DRUM and TOTE, a
                    ' DRUM unit is kept for removal and a TANK unit is dropped, so it stays
                    ' active. A unit appears once for each matching type row. If the query throws,
                    ' the catch leaves Units as it was before the filter.
                    Units = (From unit In Units, type In nonPermanentStorageUnitTypes
                             Where unit.HZ_UnitType = type.HZ_UnitType
                             Select unit).ToList
                Catch ex As Exception
                End Try

            End If

            'Archive Each unit
            For Each Unit As HZP_Storage_Units In Units

                ' Each remaining unit is removed with its own awaited call, in list order.
                Await StoreManager.StorageUnitStore.RemoveAsync(Unit)

            Next

            ' The result is True whenever the archive method is supported, however many units were
            ' removed.
            Return True


        End Function


        ''' <summary>
        ''' Copy to history table the relevant portion of storage units table 
        ''' </summary>
        ''' <param name="ArchiveMethod"></param>
        ''' <param name="ArchiveMethod_WhereValue"></param>
        ''' <returns></returns>
        Public Async Function StorageUnits_CopyUnitsToHistory(ArchiveMethod As cEnums.eArchiveMethod, ArchiveMethod_WhereValue As String, TransGroupID As String, Optional CheckAllSites As Boolean = False) As Task(Of Boolean)

            ' Unlike StorageUnits_DeleteActiveUnits, this function does not leave out permanent
            ' units. For the same selector, it copies every matching unit, even ones the delete
            ' would keep.
            Dim StoreManager As IStoreManager = DependencyService.Get(Of IStoreManager)()

            'Determine which units need to be moved
            Dim Units As New List(Of HZP_Storage_Units)

            ' These are the same three lookups, with the same fixed arguments, as in the delete
            ' function, so the history copy sees the units the delete will consider.
            Select Case ArchiveMethod

                Case cEnums.eArchiveMethod.ByDispositionID

                    Units = Await StoreManager.StorageUnitStore.GetStorageUnitsByDisposition(False, ArchiveMethod_WhereValue)
                Case cEnums.eArchiveMethod.ByShippingID

                    Units = Await StoreManager.StorageUnitStore.GetStorageUnitsByShipment(False, ArchiveMethod_WhereValue, False)

                Case cEnums.eArchiveMethod.ByUnitID

                    Units = Await StoreManager.StorageUnitStore.GetStorageUnitsByUnit(False, ArchiveMethod_WhereValue, CheckAllSites)

                Case Else

                    Return False

            End Select

            ' One history row is inserted for each unit, one after another. Insert results are not
            ' checked, and an exception leaves earlier history rows in place.
            For Each Unit As HZP_Storage_Units In Units

                'Create unit history
                Dim UnitHist As New HZP_Storage_Unit_History With {.HZ_TransGroupID = TransGroupID, .HZ_BusinessUnit = Unit.HZ_BusinessUnit, .HZ_Campaign = Unit.HZ_Campaign, .HZ_CertificationReference = Unit.HZ_CertificationReference, .HZ_Clean = Unit.HZ_Clean, .HZ_CleaningNeeded = Unit.HZ_CleaningNeeded, .HZ_Color = Unit.HZ_Color, .HZ_Comments = Unit.HZ_Comments, .HZ_ComplianceDays = Unit.HZ_ComplianceDays, .HZ_ComplianceTank = Unit.HZ_ComplianceTank, .HZ_CubicSpace = Unit.HZ_CubicSpace, .HZ_DateLastCertification = Unit.HZ_DateLastCertification, .HZ_DateManufactured = Unit.HZ_DateManufactured, .HZ_DateNextCertification = Unit.HZ_DateNextCertification, .HZ_DateTimeActive = Unit.HZ_DateTimeActive, .HZ_DateTimeCleaned = Unit.HZ_DateTimeCleaned, .HZ_DateTimeCompliance = Unit.HZ_DateTimeCompliance, .HZ_DateTimeCreated = Unit.HZ_DateTimeCreated, .HZ_DateTimeDisposed = Unit.HZ_DateTimeDisposed, .HZ_DateTimeLastSeen = Unit.HZ_DateTimeLastSeen, .HZ_DateTimeMax = Unit.HZ_DateTimeMax, .HZ_DateTimeOldest = Unit.HZ_DateTimeOldest, .HZ_DateTimeShipped = Unit.HZ_DateTimeShipped, .HZ_DefaultDays = Unit.HZ_DefaultDays, .HZ_DisposalRouteid = Unit.HZ_DisposalRouteid,
                .HZ_Dispositionid = Unit.HZ_Dispositionid, .HZ_DomesticWaste = Unit.HZ_DomesticWaste, .HZ_DRCode = Unit.HZ_DRCode, .HZ_GPS = Unit.HZ_GPS, .HZ_InstallationCode = Unit.HZ_InstallationCode, .HZ_InUnit = Unit.HZ_InUnit, .HZ_IsDestroyed_YN = Unit.HZ_IsDestroyed_YN, .HZ_LastWaste = Unit.HZ_LastWaste, .HZ_Location = Unit.HZ_Location, .HZ_LotNumber = Unit.HZ_LotNumber, .HZ_Manufacturer = Unit.HZ_Manufacturer, .HZ_Material_Type = Unit.HZ_Material_Type, .HZ_MaxQty = Unit.HZ_MaxQty, .HZ_MaxTrackedItems = Unit.HZ_MaxTrackedItems, .HZ_MoveSignoffObtained = Unit.HZ_MoveSignoffObtained, .HZ_MoveSignoffUser = Unit.HZ_MoveSignoffUser, .HZ_PercentLoadLimit = Unit.HZ_PercentLoadLimit, .HZ_PlannedShippingid = Unit.HZ_PlannedShippingid, .HZ_ReceiptComment = Unit.HZ_ReceiptComment, .HZ_Reference = Unit.HZ_Reference, .HZ_Seq = Unit.HZ_Seq, .HZ_Serial = Unit.HZ_Serial, .HZ_Shippingid = Unit.HZ_Shippingid, .HZ_Site = Unit.HZ_Site,
                    .HZ_Tare = Unit.HZ_Tare, .HZ_TareUOM = Unit.HZ_TareUOM, .HZ_TopHazard = Unit.HZ_TopHazard, .HZ_TopUnit = Unit.HZ_TopUnit, .HZ_Unit = Unit.HZ_Unit, .HZ_UnitStatus = Unit.HZ_UnitStatus, .HZ_UnitType = Unit.HZ_UnitType, .HZ_WIMS_CurrentJobTicketNo = Unit.HZ_WIMS_CurrentJobTicketNo, .HZ_Zone = Unit.HZ_Zone, .HZ_DateAccepted = Unit.HZ_DateAccepted, .HZ_AcceptedBy = Unit.HZ_AcceptedBy, .HZ_AcceptedComment = Unit.HZ_AcceptedComment, .HZ_SalesOrderNo = Unit.HZ_SalesOrderNo, .HZ_SalesOrderLineNo = Unit.HZ_SalesOrderLineNo, .HZ_DrumNo = Unit.HZ_DrumNo, .HZ_ConsignmentNoteNo = Unit.HZ_ConsignmentNoteNo, .HZ_BottomlessUnit_YN = Unit.HZ_BottomlessUnit_YN,
                    .HZ_DateLabelLastPrinted = Unit.HZ_DateLabelLastPrinted, .HZ_EmptyUnit_YN = Unit.HZ_EmptyUnit_YN, .HZ_Flammable_YN = Unit.HZ_Flammable_YN, .HZ_LabelLastPrintedBy = Unit.HZ_LabelLastPrintedBy, .HZ_LoadVerified_By = Unit.HZ_LoadVerified_By, .HZ_LoadVerified_Date = Unit.HZ_LoadVerified_Date, .HZ_LoadVerified_ShippingID = Unit.HZ_LoadVerified_ShippingID, .HZ_Percentage_Acrylo = Unit.HZ_Percentage_Acrylo, .HZ_Percentage_Methanol = Unit.HZ_Percentage_Methanol, .HZ_Percentage_Toxic = Unit.HZ_Percentage_Toxic, .HZ_Percentage_VToxic = Unit.HZ_Percentage_VToxic, .HZ_Uploaded_YN = Unit.HZ_Uploaded_YN, .HZ_WIMS_OriginalJobTicketNo = Unit.HZ_WIMS_OriginalJobTicketNo, .HZ_WIMS_OriginalWasteProfileID = Unit.HZ_WIMS_OriginalWasteProfileID}

                ' Apart from HZ_TransGroupID, which comes from the parameter, every field in the
                ' history row is copied from the active unit. New unit columns must be added to
                ' this initializer, or they will not reach the history table.
                Await StoreManager.StorageUnitHistoryStore.InsertAsync(UnitHist)

            Next

            Return True

        End Function


        ''' <summary>
        ''' All values come in as strings, including the tare, days and percentages, and are stored
        ''' without conversion.
        ''' </summary>
        Public Async Function StorageUnitType_Insert(ByVal HZ_UnitType As String, _
                                   ByVal HZ_Description As String, _
                                   ByVal HZ_Tare As String, _
                                   ByVal HZ_TareUOM As String, _
                                   ByVal HZ_NamePrefix As String, _
                                   ByVal HZ_NextUnitLength As String, _
                                   ByVal HZ_CleaningNeeded As String, _
                                   ByVal HZ_SplitByCreate As String, _
                                   ByVal HZ_ShippingDescription As String, _
                                   ByVal HZ_LabSmallCode As String, _
                                   ByVal HZ_ManifestUnitTypeCode As String, _
                                   ByVal HZ_InternalFormatName As String, _
                                   ByVal HZ_ExternalFormatName As String, _
                                   ByVal HZ_QuantityofLabels As String, _
                                   ByVal HZ_DefaultDays As String, _
                                   ByVal HZ_DomesticWaste As String, _
                                   ByVal HZ_PercentLoadLimit As String, _
                                   ByVal HZ_ControlledUnit As String, _
                                   ByVal HZ_PermanentUnit As String, _
                                   ByVal HZ_DefaultStatus As String) As Task(Of Boolean)


            Dim newStorageUnitTypeRecord As HZP_Storage_Unit_Types

            ' Only the unit type and name prefix are upper-cased, with Nothing kept as Nothing.
            ' Every other field keeps the caller's text, and empty strings are not changed to
            ' Nothing.
            newStorageUnitTypeRecord = New HZP_Storage_Unit_Types With {.HZ_UnitType = If(HZ_UnitType Is Nothing, Nothing, HZ_UnitType.ToUpper),
                                                                        .HZ_Description = HZ_Description,
                                                                        .HZ_Tare = HZ_Tare,
                                                                        .HZ_TareUOM = HZ_TareUOM,
                                                                        .HZ_NamePrefix = If(HZ_NamePrefix Is Nothing, Nothing, HZ_NamePrefix.ToUpper),
                                                                        .HZ_NextUnitLength = HZ_NextUnitLength,
                                                                        .HZ_CleaningNeeded = HZ_CleaningNeeded,
                                                                        .HZ_SplitByCreate = HZ_SplitByCreate,
                                                                        .HZ_ShippingDescription = HZ_ShippingDescription,
                                                                        .HZ_LabSmallCode = HZ_LabSmallCode,
                                                                        .HZ_ManifestUnitTypeCode = HZ_ManifestUnitTypeCode,
                                                                        .HZ_InternalFormatName = HZ_InternalFormatName,
                                                                        .HZ_ExternalFormatName = HZ_ExternalFormatName,
                                                                        .HZ_QuantityofLabels = HZ_QuantityofLabels,
                                                                        .HZ_DefaultDays = HZ_DefaultDays,
                                                                        .HZ_DomesticWaste = HZ_DomesticWaste,
                                                                        .HZ_PercentLoadLimit = HZ_PercentLoadLimit,
                                                                        .HZ_ControlledUnit = HZ_ControlledUnit,
                                                                        .HZ_PermanentUnit = HZ_PermanentUnit,
                                                                        .HZ_DefaultStatus = HZ_DefaultStatus}

            ' The store's insert result is returned as the function's result.
            Return Await DependencyService.Get(Of IStoreManager).StorageUnitTypeStore.InsertAsync(newStorageUnitTypeRecord)

        End Function


        Public Async Function TrackingID_CopyRecord(WhereTrackingID As String, NewTrackingID As String, NewUnit As String, NewQty As Decimal, LastUnit As String, SplitFromTrackingID As String) As Task(Of Boolean)

            Dim StoreManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
            ' The lookup's where value is passed as given, so a case or spacing difference changes
            ' which rows come back, depending on that store.
            Dim CopyFrom = Await StoreManager.TrackingidStore.GetTrackingID(WhereTrackingID)
            Dim trackingItem As HZP_TrackingID

            ' With no matching source row, nothing is inserted and False is returned.
            If CopyFrom.Count = 0 Then Return False

            ' Only the first matching row is used as the template when the lookup returns several.
            Dim CopyFromRow = CopyFrom.FirstOrDefault

            trackingItem = CopyFromRow
            ' A new upper-cased GUID string becomes the Id, so the insert creates a separate
            ' record instead of reusing the source's Id.
            trackingItem.Id = Guid.NewGuid.ToString.ToUpper
            ' Tracking ID, unit, last unit and split-from are replaced and upper-cased. Every
            ' other field, including costs and dates, is carried over from the source row.
            trackingItem.HZ_Trackingid = If(NewTrackingID Is Nothing, Nothing, NewTrackingID.ToUpper)
            trackingItem.HZ_Unit = If(NewUnit Is Nothing, Nothing, NewUnit.ToUpper)
            ' The quantity always gets a value from NewQty, so a 0 is stored as 0.
            trackingItem.HZ_Qty = New Decimal?(NewQty)
            trackingItem.HZ_LastUnit = If(LastUnit Is Nothing, Nothing, LastUnit.ToUpper)
            trackingItem.HZ_SplitFrom = If(SplitFromTrackingID Is Nothing, Nothing, SplitFromTrackingID.ToUpper)

            ' Success depends on the tracking store's insert. The source row is not changed in the
            ' store by this function.
            Return Await StoreManager.TrackingidStore.InsertAsync(trackingItem)

        End Function


        ''' <summary>
        ''' Create entry in tracking ID summary table
        ''' Called from Receive, Transfer, Move, Profile Link, Unprofile Link
        ''' 7/20/22 added OriginalQty
        ''' </summary>
        ''' <returns></returns>
        Public Async Function TrackingID_CreateEntryInTrackingIDTable(ByVal sTrackingID As String, _
                                                                  ByVal decQtyInWasteCodeUOM As Decimal, _
                                                                  ByVal decOriginalQty As Decimal, _
                                                                  ByVal decShippedQty As Decimal, _
                                                                  ByVal sOriginalUOM As String, _
                                                                  ByVal sOrder As String, _
                                                                  ByVal sProject As String, _
                                                                  ByVal sSample As String, _
                                                                  ByVal sProduct As String, _
                                                                  ByVal sDispositionID As String, _
                                                                  ByVal sShipmentID As String, _
                                                                  ByVal iShippingSeq As Integer, _
                                                                  ByVal sZoneCreated As String, _
                                                                  ByVal sSiteCreated As String, _
                                                                  ByVal sWaste As String, _
                                                                  ByVal sUnit As String, _
                                                                  ByVal sSplitFrom As String, _
                                                                  ByVal decDisposalCost As Decimal, _
                                                                  ByVal decLaborCost As Decimal, _
                                                                  ByVal decOverheadCost As Decimal, _
                                                                  ByVal decInterSiteTransitCost As Decimal, _
                                                                  ByVal decInternalCost As Decimal, _
                                                                  ByVal sYear As String, _
                                                                  ByVal sHowCompleted As String, _
                                                                  ByVal sLotNumber As String, _
                                                                  ByVal sLabSmallYorN As String, _
                                                                  ByVal sOriginalPhantom As String, _
                                                                  ByVal DRCode As String, _
                                                                  Optional ByVal RevenuePerUOM As Decimal = 0, _
                                                                  Optional ByVal BusinessUnit As String = "", _
                                                                  Optional ByVal WIMS_OriginalJobTicketNo As String = "", _
                                                                  Optional ByVal WIMS_CurrentJobTicketNo As String = "", _
                                                                  Optional ByVal WIMS_PreviousJobTicketNo As String = "", _
                                                                  Optional ByVal DisposalRouteID As String = "", _
                                                                  Optional ByVal ReceiptComment As String = "", _
                                                                  Optional ByVal PreviousSite As String = "", _
                                                                  Optional ByVal SetDateReceived As Boolean = True, _
                                                                  Optional ByVal ContainerCodeOfTrackedItem As String = "", _
                                                                  Optional ByVal StateCode As String = "") As Task(Of Boolean)

            ' Text inputs are changed from empty to Nothing and upper-cased, except year, business
            ' unit, the three job ticket numbers and the receipt comment, which keep their casing.
            ' Every decimal input is wrapped as a value, so zeros are stored as 0.
            Dim newTrackedItemRecord As HazMat.DataObjects.HZP_TrackingID
            ' HZ_OriginalDate is always set to the current UTC time, whatever SetDateReceived
            ' says. The shipping sequence is converted with CType to Int16, so iShippingSeq must
            ' be within -32768 to 32767.
            newTrackedItemRecord = New HZP_TrackingID With {
                                                                      .HZ_Trackingid = If(String.IsNullOrEmpty(sTrackingID), Nothing, sTrackingID.ToUpper),
                                                                      .HZ_Qty = New Decimal?(decQtyInWasteCodeUOM),
                                                                      .HZ_OriginalQty = New Decimal?(decOriginalQty),
                                                                      .HZ_ShippedQty = New Decimal?(decShippedQty),
                                                                      .HZ_OriginalUOM = If(String.IsNullOrEmpty(sOriginalUOM), Nothing, If(sOriginalUOM Is Nothing, Nothing, sOriginalUOM.ToUpper)),
                                                                       .HZ_OriginalDate = Date.UtcNow,
                                                                      .HZ_Order = If(String.IsNullOrEmpty(sOrder), Nothing, sOrder.ToUpper),
                                                                      .HZ_Project = If(String.IsNullOrEmpty(sProject), Nothing, sProject.ToUpper),
                                                                      .HZ_Sample = If(String.IsNullOrEmpty(sSample), Nothing, sSample.ToUpper),
                                                                      .HZ_Product = If(String.IsNullOrEmpty(sProduct), Nothing, sProduct.ToUpper),
                                                                      .HZ_Dispositionid = If(String.IsNullOrEmpty(sDispositionID), Nothing, sDispositionID.ToUpper),
                                                                      .HZ_Shippingid = If(String.IsNullOrEmpty(sShipmentID), Nothing, sShipmentID.ToUpper),
                                                                      .HZ_ShippingSeq = New Int16?(CType(iShippingSeq, Int16)),
                                                                      .HZ_ZoneCreated = If(String.IsNullOrEmpty(sZoneCreated), Nothing, sZoneCreated.ToUpper),
                                                                      .HZ_SiteCreated = If(String.IsNullOrEmpty(sSiteCreated), Nothing, sSiteCreated.ToUpper),
                                                                      .HZ_Waste = If(String.IsNullOrEmpty(sWaste), Nothing, sWaste.ToUpper),
                                                                      .HZ_Unit = If(String.IsNullOrEmpty(sUnit), Nothing, sUnit.ToUpper),
                                                                      .HZ_SplitFrom = If(String.IsNullOrEmpty(sSplitFrom), Nothing, sSplitFrom.ToUpper),
                                                                      .HZ_DisposalCost = New Decimal?(decDisposalCost),
                                                                      .HZ_LaborCost = New Decimal?(decLaborCost),
                                                                      .HZ_OverheadCost = New Decimal?(decOverheadCost),
                                                                      .HZ_InterSiteTransitCost = New Decimal?(decInterSiteTransitCost),
                                                                      .HZ_InternalCost = New Decimal?(decInternalCost),
                                                                      .HZ_Year = If(String.IsNullOrEmpty(sYear), Nothing, sYear),
                                                                      .HZ_HowCompleted = Nothing,
                                                                      .HZ_LotNumber = If(String.IsNullOrEmpty(sLotNumber), Nothing, sLotNumber.ToUpper),
                                                                      .HZ_LabSmallYorN = If(String.IsNullOrEmpty(sLabSmallYorN), Nothing, sLabSmallYorN.ToUpper),
                                                                      .HZ_OriginalPhantom = If(String.IsNullOrEmpty(sOriginalPhantom), Nothing, sOriginalPhantom.ToUpper),
                                                                      .HZ_DRCode = If(DRCode = Nothing, Nothing, DRCode.ToUpper),
                                                                      .HZ_RevenuePerUOM = New Decimal?(If(RevenuePerUOM = 0, 0, RevenuePerUOM)),
                                                                      .HZ_BusinessUnit = If(String.IsNullOrEmpty(BusinessUnit), Nothing, BusinessUnit),
                                                                      .HZ_WIMS_OriginalJobTicketNo = If(String.IsNullOrEmpty(WIMS_OriginalJobTicketNo), Nothing, WIMS_OriginalJobTicketNo),
                                                                      .HZ_WIMS_CurrentJobTicketNo = If(String.IsNullOrEmpty(WIMS_CurrentJobTicketNo), Nothing, WIMS_CurrentJobTicketNo),
                                                                      .HZ_WIMS_PreviousJobTicketNo = If(String.IsNullOrEmpty(WIMS_PreviousJobTicketNo), Nothing, WIMS_PreviousJobTicketNo),
                                                                      .HZ_DisposalRouteid = If(String.IsNullOrEmpty(DisposalRouteID), Nothing, DisposalRouteID.ToUpper),
                                                                      .HZ_ReceiptComment = If(String.IsNullOrEmpty(ReceiptComment), Nothing, ReceiptComment),
                                                                      .HZ_PreviousSite = If(String.IsNullOrEmpty(PreviousSite), Nothing, PreviousSite.ToUpper),
                                                                      .HZ_ContainerCode = If(String.IsNullOrEmpty(ContainerCodeOfTrackedItem), Nothing, ContainerCodeOfTrackedItem.ToUpper),
                                                                      .HZ_StateCode = If(String.IsNullOrEmpty(StateCode), Nothing, StateCode.ToUpper)
                                                                  }

            ' In a single-line If, every statement after Then belongs to the If, so both received
            ' dates are set only when SetDateReceived is True. They take two separate UTC
            ' readings.
            If SetDateReceived = True Then newTrackedItemRecord.HZ_OriginalDateReceived = Date.UtcNow : newTrackedItemRecord.HZ_CurrentDateReceived = Date.UtcNow

            ' The result of the tracking store's insert is returned as the function's result.
            Return Await DependencyService.Get(Of IStoreManager).TrackingidStore.InsertAsync(newTrackedItemRecord)

        End Function

        ''' <summary>
        ''' No value is trimmed, upper-cased or changed from empty to Nothing here. ManufactureDate
        ''' is not nullable, so a date is always stored.
        ''' </summary>
        Public Async Function TrackingID_Extension_Insert(ByVal TrackingID As String, ByVal Type As String, ByVal Manufacturer As String, ByVal ManufactureDate As Date, ByVal Serial As String, ByVal Model As String, ByVal License As String, ByVal HZ_ManufacturerQty As Decimal, ByVal HZ_Description As String, ByVal HZ_Nuclide As String) As Task(Of Boolean)


            Dim newTrackedItemExtensionRecord As HZP_TrackingID_Extension
            ' The manufacturer quantity is converted to Decimal?, so it always carries a value,
            ' and 0 is stored as 0.
            newTrackedItemExtensionRecord = New HZP_TrackingID_Extension With {.HZ_Trackingid = TrackingID, .HZ_Type = Type, .HZ_Manufacturer = Manufacturer,
                                                                .HZ_DateManufactured = ManufactureDate,
                                                                .HZ_SerialNo = Serial, .HZ_ModelNo = Model,
                                                                .HZ_LicenceNo = License,
                                                                .HZ_ManufacturerQty = CType(HZ_ManufacturerQty, Decimal?),
                                                                .HZ_Description = HZ_Description,
                                                                .HZ_Nuclide = HZ_Nuclide}


            ' The result of the extension store's insert is returned directly.
            Return Await DependencyService.Get(Of IStoreManager).TrackingID_ExtensionStore.InsertAsync(newTrackedItemExtensionRecord)

        End Function


        Public Async Function OnSite_Disposition_SetHazardous(DispositionID As String) As Task(Of Boolean)

            'Update onsite_Disposition Table
            Dim StoreManager As IStoreManager = DependencyService.Get(Of IStoreManager)()

            ' The disposition ID is passed to the store as given. Every row the store returns is
            ' updated below.
            Dim dispo = Await StoreManager.OnSite_DispositionStore.getDispositionByIDAsync(DispositionID)

            For Each Disposition As HZP_OnSite_Disposition In dispo

                ' Both statements joined by the colon run for each disposition: the flag is set to
                ' "Y" and the row is saved right away.
                Disposition.HZ_Hazardous = "Y" : Await StoreManager.OnSite_DispositionStore.UpdateAsync(Disposition)

            Next


            ' True is returned even if no disposition matched or the store reported that an update
            ' failed.
            Return True

        End Function

        ''' <summary>
        ''' Strings are stored as passed, with no upper-casing and no change from empty to Nothing.
        ''' sHZ_DRCode is written to HZ_ForceDRCode. Optional sHZ_DisposalZone defaults to an empty
        ''' string, not Nothing.
        ''' </summary>
        Public Async Function Create_Onsite_Disposition_Record(ByVal sHZ_DispositionID As String, ByVal sHZ_DispositionDescription As String, ByVal bSetHZ_DateTimeCreated As Boolean, ByVal bSetHZ_DateTimePrinted As Boolean, ByVal bSetHZ_DateTimeDisposed As Boolean, ByVal bSetHZ_DateTimeCosted As Boolean, ByVal sHZ_UserCreated As String, ByVal sHZ_UserPrinted As String, ByVal sHZ_UserDisposed As String, ByVal sHZ_UserCosted As String, ByVal sHZ_FullUserCreated As String, ByVal sHZ_FullUserPrinted As String, ByVal sHZ_FullUserDisposed As String, ByVal sHZ_FullUserCosted As String, ByVal dHZ_AllocatedCost As Nullable(Of Decimal), ByVal sHZ_DocumentationInvalid As String, ByVal sHZ_Annex As String, ByVal sHZ_Technology As String, ByVal sHZ_DRCode As String, ByVal sHZ_DocList As String, ByVal sHZ_Hazardous As String, ByVal sHZ_DisposalSite As String, Optional ByVal sHZ_DisposalZone As String = "") As Task(Of Boolean)

            'Create new Onsite_Disposition record 
            Dim newOnSite_DispositionRecord As HZP_OnSite_Disposition

            newOnSite_DispositionRecord = New HZP_OnSite_Disposition With {
                                                          .HZ_DispositionID = sHZ_DispositionID,
                                                          .HZ_DispositionDescription = sHZ_DispositionDescription,
                                                          .HZ_UserCreated = sHZ_UserCreated,
                                                          .HZ_UserPrinted = sHZ_UserPrinted,
                                                          .HZ_UserDisposed = sHZ_UserDisposed,
                                                          .HZ_UserCosted = sHZ_UserCosted,
                                                          .HZ_FullUserCreated = sHZ_FullUserCreated,
                                                          .HZ_FullUserPrinted = sHZ_FullUserPrinted,
                                                          .HZ_FullUserDisposed = sHZ_FullUserDisposed,
                                                          .HZ_FullUserCosted = sHZ_FullUserCosted,
                                                          .HZ_AllocatedCost = dHZ_AllocatedCost,
                                                          .HZ_DocumentationInvalid = sHZ_DocumentationInvalid,
                                                          .HZ_Annex = sHZ_Annex,
                                                          .HZ_Technology = sHZ_Technology,
                                                          .HZ_ForceDRCode = sHZ_DRCode,
                                                          .HZ_DocList = sHZ_DocList,
                                                          .HZ_Hazardous = sHZ_Hazardous,
                                                          .HZ_DisposalSite = sHZ_DisposalSite,
                                                          .HZ_DisposalZone = sHZ_DisposalZone}

            ' Each requested timestamp is a separate UTC reading, and dates not requested are left
            ' unset.
            If bSetHZ_DateTimeCreated = True Then newOnSite_DispositionRecord.HZ_DateTimeCreated = Date.UtcNow
            If bSetHZ_DateTimePrinted = True Then newOnSite_DispositionRecord.HZ_DateTimePrinted = Date.UtcNow
            If bSetHZ_DateTimeDisposed = True Then newOnSite_DispositionRecord.HZ_DateTimeDisposed = Date.UtcNow
            If bSetHZ_DateTimeCosted = True Then newOnSite_DispositionRecord.HZ_DateTimeCosted = Date.UtcNow

            ' The store's insert result is awaited but not used, so the function returns True
            ' whatever that result is.
            Await DependencyService.Get(Of IStoreManager).OnSite_DispositionStore.InsertAsync(newOnSite_DispositionRecord)

            Return True

        End Function


        ''' <summary>
        ''' The numeric run and sequence fields are fixed at -1, and the run is recorded through
        ''' currentReceiveRun. UnitQty goes through CShort, so it must fit in Int16. Only an empty
        ''' ReasonCode, or Nothing, which VB treats as equal to "", is stored as Nothing.
        ''' </summary>
        Public Async Function ReceivedUnits_Insert(ByVal currentReceiveRun As String, ByVal UnitType As String, ByVal Unit As String, ByVal UnitQty As Integer, ByVal ReasonCode As String, ByVal Reference As String) As Task(Of Boolean)

            Dim StoreManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
            Dim recUnit As New HazMat.DataObjects.HZP_Received_Units With {.HZ_ReceiveRunString = currentReceiveRun, .HZ_ReceiveRun = -1, .HZ_ReceiveSeq = -1, .HZ_UnitType = UnitType, .HZ_Unit = Unit, .HZ_UnitQty = CShort(UnitQty), .HZ_ReasonCode = If(ReasonCode = "", Nothing, ReasonCode), .HZ_Reference = Reference}
            Await StoreManager.Received_UnitsStore.InsertAsync(recUnit)


            Return True

        End Function

        ''' <summary>
        ''' HZ_RunDate uses local time (Date.Now), unlike the UTC stamps elsewhere in the module.
        ''' Both totals go through CShort and must fit in Int16. As in ReceivedUnits_Insert, the
        ''' numeric run field is fixed at -1.
        ''' </summary>
        Public Async Function ReceivedUnitMaster_Insert(ByVal BusinessCard As String, ByVal TotalUnitsReceived As Integer, ByVal HZ_TotalUnitsRejected As Integer, ByVal currentReceiveRun As String) As Task(Of Boolean)

            Dim StoreManager As IStoreManager = DependencyService.Get(Of IStoreManager)()
            Dim recUnit As New HazMat.DataObjects.HZP_Received_Unit_Master With {.HZ_ReceiveRunString = currentReceiveRun, .HZ_ReceiveRun = -1, .HZ_BusinessCard = BusinessCard, .HZ_RunDate = Date.Now, .HZ_TotalUnitsReceived = CShort(TotalUnitsReceived), .HZ_TotalUnitsRejected = CShort(HZ_TotalUnitsRejected)}
            Await StoreManager.Received_Unit_MasterStore.InsertAsync(recUnit)

            ' True is returned without checking the master store's insert result.
            Return True

        End Function


    End Module

End Namespace
