Option Compare Text

Imports HazMat.DataObjects
Imports Xamarin.Forms

Partial Public Class cUnit


#Region " ADJUST Methods "
    '****************************************************************************
    ' Adjust Methods
    '****************************************************************************


  Public Shared Async Function AdjustUnitsWeightVolume_Unquantified_Overwrite_Proportionally(UnitID As String, NewTotalPercentageValue As Decimal) As Threading.Tasks.Task(Of cRetval)

        '*******************************************************************************************************************************************
        ' Adjust the Weight of the Waste in the Unit, that is unquantified ("on-board"), to the new Weight, 
        ' by overwriting it, BUT maintaining the Proportion of the Weight/Volum in each Tracked Item.
        '
        ' i.e. the new Weight/Volume is adjusted by the same proportion that the original Weight/Volume
        '      is to the Total Weight/Volume.
        '
        '*******************************************************************************************************************************************
        Dim r As String = ""

        Try

            '-------------------------------------------------------------------------------------------
            ' Sum the current Total Unquantified weight of the Unit. 
            '-------------------------------------------------------------------------------------------
            Dim TotalQuantified As Integer = 0
            Dim TotalUnQuantified As Decimal = 0
            Dim d As Decimal = 0
            ' TotalQuantified receives the count from CountTrackedItemsInUnit, not a weight. It is
            ' used to reject an empty Unit and as the divisor for the even split.
            mRetVal.r = cUnit.CountTrackedItemsInUnit(UnitID, TotalQuantified)
            If Not (mRetVal.r.IsValid) Then
                Return mRetVal.r
            ElseIf TotalQuantified <= 0 Then
                r = $"Cannot adjust the weight/volume in the Unit ({UnitID}) becuase there are no Tracked Items in the Unit.{Environment.NewLine}{Environment.NewLine} [AdjustUnitsWeightVolume_Unquantified_Overwrite_Proportionally()]"
                Return New cRetval(eRetval.Invalid, r)
            Else
                mRetVal.r = cUnit.SumUnquantified(UnitID, TotalUnQuantified)
                If Not (mRetVal.r.IsValid) Then
                    Return mRetVal.r
                ElseIf TotalUnQuantified = 0 Then
                    ' d is only set here for the even split. In the proportional branch it is
                    ' recalculated for each item. For example, a new total of 50 over 4 items
                    ' gives 12.5 each.
                    d = Math.Round(NewTotalPercentageValue / CDec(TotalQuantified), 6)
                Else
                    '*Do Nothing*
                End If
                Dim TrackingidsList As List(Of HZP_TrackingID) = New List(Of HZP_TrackingID)
                TrackingidsList = Await cUnit.storeManager.TrackingidStore.GetTrackingidsForStorageUnit(UnitID, False)

                ' Each item is saved as soon as it is adjusted. If a later item fails, the method
                ' returns an error, but the items already saved keep their new values.
                For a As Integer = 0 To TrackingidsList.Count - 1
                    ' Every item is switched to the percent UOM, including items set to 0, so all
                    ' saved Qty values in this method are percentages.
                    TrackingidsList(a).HZ_UOM = cUOM.PercentUOM()

                    If (TotalUnQuantified = 0) Then
                        '------------------------------------------------------------------------------------
                        ' If there is no Unquantified Volume/Weight in the Tracked Item then, 
                        '  Spread the new total value evenly over the Tracked Item(s) in the Unit.
                        '  ** Doesn't matter if they are in, or out of range.
                        '------------------------------------------------------------------------------------
                        Try
                            TrackingidsList(a).HZ_Qty = d
                        Catch ex As Exception
                            r = $"Exception within [AdjustUnitsWeightVolume_Unquantified_Overwrite_Proportionally(1)]. Ex = {ex.Message}"
                            Return New cRetval(eRetval.Error, r)
                        End Try
                    Else
                        '------------------------------------------------------------------------------------
                        ' There is an Unquantified Volume/Weight value in the Tracked Items of this Unit.
                        '  Calculate how much of the total unquantified volume/weight is in each Tracked Item,
                        '  Proportionally adjust that amount by the new total volume/weight,
                        '  Finally Update the Tracked Item.
                        '------------------------------------------------------------------------------------
                        Try
                            If (TrackingidsList(a).HZ_Qty IsNot Nothing) _
            AndAlso (TrackingidsList(a).HZ_Qty.Value > 0) Then
                                ' This works out to NewTotalPercentageValue × Qty /
                                ' TotalUnQuantified, so each item keeps its share of the old
                                ' total. For example, items holding 10 and 30 (total 40) with a
                                ' new total of 60 become 15 and 45. An item whose Qty is Nothing
                                ' or not positive gets 0 and takes no share.
                                d = (NewTotalPercentageValue / 100) * ((TrackingidsList(a).HZ_Qty.Value / TotalUnQuantified) * 100)
                            Else
                                d = 0
                            End If
                            ' Math.Round uses banker's rounding by default, so a value exactly
                            ' half way at the seventh decimal place rounds to the even digit.
                            TrackingidsList(a).HZ_Qty = Math.Round(d, 6)
                        Catch ex As Exception
                            r = $"Exception within [AdjustUnitsWeightVolume_Unquantified_Overwrite_Proportionally(2)]. Ex = {ex.Message}"
                            Return New cRetval(eRetval.Error, r)
                        End Try
                    End If

                    '** Update the new Weight of the Tracked Item in the Database **
                    Await storeManager.TrackingidStore.UpdateAsync(TrackingidsList(a))

                Next
            End If

            Return New cRetval(eRetval.Valid)

        Catch ex As Exception
            r = $"Exception within [AdjustUnitsWeightVolume_Unquantified_Overwrite_Proportionally(3)]. Ex = {ex.Message}"
            Return New cRetval(eRetval.Error, r)
        End Try

    End Function

    Public Shared Async Function AdjustUnitsWeightVolume_Quantified_Overwrite_Proportionally(UnitID As String, NewTotalWeightVolumeValue As Decimal, NewWeightVolumeUOM As String, ApportionWeightEqually As Boolean) As Threading.Tasks.Task(Of cRetval)

        '*******************************************************************************************************************************************
        ' Adjust the Weight of the Waste in the Unit, that is quantified ("loaded"), to the new Weight, 
        ' by overwriting it, BUT maintaining the Proportion of the Weight/Volum in each Tracked Item.
        '
        ' i.e. the new Weight/Volume is adjusted by the same proportion that the original Weight/Volume
        '      is to the Total Weight/Volume.
        '
        '*******************************************************************************************************************************************
        Dim r As String = ""
        Dim bTrackedItems As List(Of HZP_TrackingID) = New List(Of HZP_TrackingID)

        Try

            '-------------------------------------------------------------------------------------------
            ' Sum the current Total Quantified weight of the Unit. 
            '-------------------------------------------------------------------------------------------
            Dim aTotalUQuantified As Decimal = 0.0
            Dim aTotalQuantified As Decimal = 0.0
            ' The list is read once. The zero-total path and both apportion modes all work from
            ' this same list.
            bTrackedItems = Await cUnit.storeManager.TrackingidStore.GetTrackingidsForStorageUnit(UnitID, False)

            '---------------------------------------------------------------------------------------------
            ' Make sure that the new Total Value is a positive number.
            '---------------------------------------------------------------------------------------------
            If (NewTotalWeightVolumeValue > 0) Then
                '**Do Nothing**
            Else
                '-----------------------------------------------------------------------------------------
                ' Make sure that all of the Unquantified values for the Waste in the Tracked Item in the
                ' the Unit have been converted ("Moved") into Quantified values.
                '-----------------------------------------------------------------------------------------
                ' by Zero'ing the Unquantified value of each Tracked Item.
                For i As Integer = 0 To bTrackedItems.Count - 1
                    bTrackedItems(i).HZ_UOM = NewWeightVolumeUOM
                    ' This comparison ignores case and surrounding spaces, and Option Compare Text
                    ' already makes = case-insensitive. A Nothing HZ_OriginalUOM throws here, and
                    ' the outer Catch returns an Error after earlier items have been saved.
                    If (bTrackedItems(i).HZ_OriginalUOM.ToUpper.Trim = cUOM.PercentUOM().ToUpper.Trim) Then
                        bTrackedItems(i).HZ_OriginalUOM = NewWeightVolumeUOM
                    End If
                    bTrackedItems(i).HZ_Qty = 0
                    Await storeManager.TrackingidStore.UpdateAsync(bTrackedItems(i))
                Next
                ' A zero or negative total sets every item to 0 and returns here. This path skips
                ' the item-count check, so an empty Unit returns Valid here, while the other paths
                ' return Invalid.
                Return New cRetval(eRetval.Valid)
            End If

            ' Proportional mode first checks that all waste in the Unit can be converted into
            ' NewWeightVolumeUOM. It then sums the Unit in that UOM, and that sum is the divisor
            ' for every item's share.
            If (ApportionWeightEqually = False) Then

                '-----------------------------------------------------------------------------------------
                ' Make sure that all of the Unquantified values for the WasteTYpe in each BagID/Tracking ID
                ' of the Unit have been converted to the Specifed UOM.
                ' (This is rare, but it can happen if the Tracked Item in the Unit was 
                'initilaised/Created using a different UOM than the one that was passed into this method.)
                '-----------------------------------------------------------------------------------------
                mRetVal.r = AllWasteInUnitCanBeConvertedIntoSpecifiedUOM(UnitID, NewWeightVolumeUOM)
                If Not mRetVal.r.IsValid Then
                    Return mRetVal.r
                Else
                    ' Sum the Quantified weight/volume of the Unit in the specifed UOM. 
                    mRetVal.r = SumTheWasteInUnitInSpecifiedUOM(UnitID, NewWeightVolumeUOM, aTotalQuantified)
                    If Not (mRetVal.r.IsValid) Then
                        Return mRetVal.r
                    End If
                End If
            Else
              '* Do Nothing *
            End If

            '-------------------------------------------------------------------------------------------
            ' Calculate the Weight per Tracked item.
            '   - only if the ApportionWeightEqually = True, or the Total-Quantified-Weight = Zero
            '-------------------------------------------------------------------------------------------
            Dim EquallyTotalQuantifiedWeight As Decimal = Nothing
            ' The equal split is also used when the proportional sum comes back as zero, so the
            ' share calculation never divides by a zero aTotalQuantified. When
            ' ApportionWeightEqually is True, aTotalQuantified is never summed and stays 0.
            If (ApportionWeightEqually = True) OrElse (aTotalQuantified = 0) Then
                Dim NumberOfTrackedItems As Integer = 0
                mRetVal.r = CountTrackedItemsInUnit(UnitID, NumberOfTrackedItems)
                If Not (mRetVal.r.IsValid()) Then
                    Return mRetVal.r
                ElseIf NumberOfTrackedItems <= 0 Then
                    r = $"Cannot adjust the weight/volume in the Unit ({UnitID}) becuase there are no Tracked Items in the Unit.{Environment.NewLine}{Environment.NewLine} [AdjustUnitsWeightVolume_Quantified_Overwrite_Proportionally()]"
                    Return New cRetval(eRetval.Invalid, r)
                Else
                    ' For example, 100 over 3 items gives 33.333333 each. Rounding to 6 places
                    ' means the saved shares can add up to slightly less or more than the new
                    ' total.
                    EquallyTotalQuantifiedWeight = Math.Round((NewTotalWeightVolumeValue / CDec(NumberOfTrackedItems)), 6)
                End If
            End If

            '-------------------------------------------------------------------------------------------
            ' Adjust the Weight of the Tracked Items.
            '-------------------------------------------------------------------------------------------
            For a As Integer = 0 To bTrackedItems.Count - 1

                bTrackedItems(a).HZ_UOM = NewWeightVolumeUOM

                ' This is the same rule as in the zero-total path. An original UOM of percent is
                ' replaced by the new UOM, so the item no longer carries the percent UOM.
                If (bTrackedItems(a).HZ_OriginalUOM.ToUpper.Trim = cUOM.PercentUOM().ToUpper.Trim) Then
                    bTrackedItems(a).HZ_OriginalUOM = NewWeightVolumeUOM
                End If

                If (ApportionWeightEqually = True) OrElse (aTotalQuantified = 0) Then
                    '------------------------------------------------------------------------------------------------------
                    ' Assign the Total Weight/Volume equally across all of the Tracked Items, do not consider the
                    '  original weight in the Tracked Item/s.
                    '
                    '** WARNING: Assigning ALL of the Total Weight/Volume to 1-Tracked Item (bagid), may put that
                    '            bagid over the Violation Alert Limit etc...
                    '------------------------------------------------------------------------------------------------------
                    Try
                        bTrackedItems(a).HZ_Qty = EquallyTotalQuantifiedWeight
                    Catch ex As Exception
                        r = $"Exception within [AdjustUnitsWeightVolume_Quantified_Overwrite_Proportionally(1)]. Ex = {ex.Message}"
                        Return New cRetval(eRetval.Error, r)
                    End Try
                Else
                    '------------------------------------------------------------------------------------------------------
                    ' Spread the Total Weight/volume across the Tracked Items, proportionally, ie use the original 
                    ' Waste Quantified Weight to determine how much of the Total Weight/volume will be assigned.
                    '------------------------------------------------------------------------------------------------------
                    Dim TheTrackedItemsOriginalWeightVolume As Decimal = 0 ' the Weight/Volume of this Tracked Item BEFORE 
                    Dim TheTrackedItemsWStheNewWeightVolume As Decimal = 0 ' the Weight/Volume of this Tracked Item 
                    ' Each share is NewTotalWeightVolumeValue × (the item's weight in
                    ' NewWeightVolumeUOM / aTotalQuantified). For example, items of 20 and 60 kg
                    ' with a new total of 100 kg become 25 and 75 kg. The item's weight must be in
                    ' the same UOM as the summed total, so it is converted first when the UOMs
                    ' differ.
                    Try
                        '* Get the Waste's Quantified Value in the Tracked Item *
                        If (bTrackedItems(a).HZ_Qty IsNot Nothing) _
                    AndAlso (bTrackedItems(a).HZ_Qty.Value > 0) Then
                            ' Get the Tracked Item Quantified Volume/Weight 
                            Dim TrackedItemsWasteMasterUOM As String = ""
                            ' The waste master UOM decides whether any conversion is needed. A
                            ' failed lookup returns at once, and items before this one are already
                            ' saved.
                            mRetVal.r = cWasteMaster.GetStringField(bTrackedItems(a).HZ_Waste, cWasteMaster.eWasteMasterField.HZ_UOM, TrackedItemsWasteMasterUOM)
                            If Not mRetVal.r.IsValid Then
                                Return mRetVal.r
                            Else
                                ' Convert the Waste to the new Weight/Volume UOM
                                If (TrackedItemsWasteMasterUOM.ToUpper.Trim = NewWeightVolumeUOM.ToUpper.Trim) Then
                                    'An Extra Unnecessary-Conversion is not required.
                                    TheTrackedItemsOriginalWeightVolume = bTrackedItems(a).HZ_Qty.Value
                                Else
                                    mRetVal.r = cTrackedItem.GetTheTrackedItemsWeightInSpecifiedUOM(bTrackedItems(a).HZ_Trackingid, NewWeightVolumeUOM, TheTrackedItemsOriginalWeightVolume)
                                    If Not mRetVal.r.IsValid Then
                                        Return mRetVal.r
                                    End If
                                End If
                            End If
                            'Calculate how much of the total waste of the Tracked Item makes up the Total Waste of the Unit.
                            TheTrackedItemsWStheNewWeightVolume = NewTotalWeightVolumeValue * (TheTrackedItemsOriginalWeightVolume / aTotalQuantified)
                            ' Convert the New Weight / Volume back into the Tracked Items WasteMaster UOM.
                            If (TrackedItemsWasteMasterUOM.ToUpper.Trim = NewWeightVolumeUOM.ToUpper.Trim) Then
                                'An Extra Unnecessary-Conversion is not required.
                                '** Do Nothing **
                            Else
                                Dim Ouput As Decimal = 0
                                ' The share is worked out in NewWeightVolumeUOM. When the waste
                                ' master UOM differs, the share is converted back into the waste
                                ' master UOM before it is rounded and stored in HZ_Qty.
                                mRetVal.r = cTrackedItem.ConvertWeightBackIntoTrackedItemsWasteMasterUOM(bTrackedItems(a).HZ_Trackingid, NewWeightVolumeUOM, TheTrackedItemsWStheNewWeightVolume, Ouput)
                                If Not (mRetVal.r.IsValid) Then
                                    Return mRetVal.r
                                Else
                                    TheTrackedItemsWStheNewWeightVolume = Ouput ' Assign, the respective amount of Weight/Volume to this Tracked-Item.
                                End If
                            End If
                        Else
                            ' An item with no quantity or a non-positive quantity takes no share
                            ' and is saved as 0, but it still gets the new UOM.
                            TheTrackedItemsWStheNewWeightVolume = 0
                        End If

                        '** Set the new Weight of the Tracked Item **
                        bTrackedItems(a).HZ_Qty = Math.Round(TheTrackedItemsWStheNewWeightVolume, 6)

                    Catch ex As Exception
                        r = $"Exception within [AdjustUnitsWeightVolume_Quantified_Overwrite_Proportionally(2)]. Ex = {ex.Message}"
                        Return New cRetval(eRetval.Error, r)
                    End Try
                End If

                '** Update the new Weight of the Tracked Item in the Database **
                Await storeManager.TrackingidStore.UpdateAsync(bTrackedItems(a))

            Next

            Return New cRetval(eRetval.Valid)

        Catch ex As Exception
            r = $"Exception within [AdjustUnitsWeightVolume_Quantified_Overwrite_Proportionally(3)]. Ex = {ex.Message}"
            Return New cRetval(eRetval.Error, r)
        End Try

    End Function

#End Region

#Region " CREATING Methods "
    '****************************************************************************
    ' Creating Methods
    '****************************************************************************

    Public Shared Async Function CreateUnit(UnitID As String, Site As String, WasteZone As String, Location As String, UnitType As String, Clean As String, TopHazard As String, Reference As String,
                                     Optional BusinessUnit As String = "", Optional WIMS_CurrentJobTicketNo As String = "", Optional DisposalRouteID As String = "",
                                     Optional ReceiptComment As String = "", Optional Unit_MaterialType_ID As String = "", Optional Unit_GPS As String = "") As Threading.Tasks.Task(Of cRetval)
        ' ********************************************************************************
        ' Create a new Storage Unit.
        ' ********************************************************************************

        ' Get the Unit Type Info.
        Dim bUnitTypeFields As New cUnitTypes.cFieldList
        ' Only these unit-type fields are requested. They supply the tare, tare UOM, cleaning
        ' flag, default status and load limit passed to the overload below.
        bUnitTypeFields.Add(cUnitTypes.eHZT_Storage_Unit_Types.HZ_Tare)
        bUnitTypeFields.Add(cUnitTypes.eHZT_Storage_Unit_Types.HZ_TareUOM)
        bUnitTypeFields.Add(cUnitTypes.eHZT_Storage_Unit_Types.HZ_CleaningNeeded)
        bUnitTypeFields.Add(cUnitTypes.eHZT_Storage_Unit_Types.HZ_DefaultStatus)
        bUnitTypeFields.Add(cUnitTypes.eHZT_Storage_Unit_Types.HZ_PercentLoadLimit)
        Dim bUnitType As HZP_Storage_Unit_Types = Nothing
        mRetVal.r = cUnitTypes.GetRow(UnitType, bUnitType, bUnitTypeFields)
        If Not (mRetVal.r.IsValid()) Then
            ' When the unit-type lookup fails, no Unit is created, and the lookup's message is
            ' returned with this prefix.
            Return mRetVal.r.PrefixWith("Could not create a Storage Unit.")
        Else
            ' A unit type with no PercentLoadLimit creates the Unit with a limit of 0.
            Dim PercentLoadLimit As Short = 0
            If (bUnitType.HZ_PercentLoadLimit IsNot Nothing) Then
                PercentLoadLimit = bUnitType.HZ_PercentLoadLimit.Value
            End If

            ' The remaining optional arguments are passed through unchanged. ConfigureAwait(False)
            ' is fine here because the code after the await only returns the result.
            Return Await CreateUnit(UnitID, Site, WasteZone, Location, UnitType, Clean, TopHazard, Reference,
                      bUnitType.HZ_Tare, bUnitType.HZ_TareUOM, PercentLoadLimit, bUnitType.HZ_CleaningNeeded, bUnitType.HZ_DefaultStatus,
                      BusinessUnit, WIMS_CurrentJobTicketNo, DisposalRouteID, ReceiptComment, Unit_MaterialType_ID, Unit_GPS).ConfigureAwait(False)
        End If

    End Function

#End Region

End Class
