' Builds label text for a storage unit, its tracked item and an optional batch label, and either
' queues the job or sends it to a Bluetooth or IP printer. The first overload fills in anything
' the caller left out (top waste code and hazard, label format, label count). If the printer's
' comm port reads "WINDOWS", it writes a print-queue row and returns; otherwise it hands off to
' the second overload. The second overload checks the printers and format texts, replaces
' bracketed tokens with unit, waste-master and lookup data, resolves MAC addresses, and only then
' prints through the IPrint dependency service. Failures come back as cRetval values, mostly
' staged in the shared mRetVal.r, and are not thrown. Option Compare Text makes string "="
' comparisons case-insensitive, but String.Replace and Contains stay case-sensitive, so template
' tokens must match the exact case used here.
Option Compare Text

Imports HazMat.DataObjects
Imports HazMat.DataObjects.HelperObjects
Imports HazMat.DataStore.Abstractions
Imports Xamarin.Forms

Namespace SubRoutines
''' <summary>
''' Every member is Shared, so all state lives in parameters, locals and the shared mRetVal.r
''' holder.
''' </summary>
Public Class HZ5006

#Region "Native label Printing"
    ''' <summary>
    ''' Resolves missing classification, format and count data before printing, then routes the job
    ''' to the print queue or to the second overload. Parameters are ByVal, so changes to
    ''' PARAM_TypeOfClassification, LabelFormatName_UnitLabel and NoOfLabels_Unit are local to this
    ''' call. The unit object, however, is modified in place. The "Queued for Printing" result means
    ''' the label was not printed here.
    ''' </summary>
    Public Shared Async Function PrintLabelNative(ByVal PARAM_TypeOfClassification As cEnums.eTypeOfClassification,
                                           ByVal oStorageUnit As HZP_Storage_Units,
                                           ByVal oTrackedItem As HZP_TrackingID,
                                           ByVal oPrinter As HZP_Printers,
                                           ByVal sPrinterSite As String,
                                           ByVal Printer_UnitLabel As String,
                                           ByVal LabelType As cEnums.eIntExt,
                                           Optional ByVal LabelFormatName_UnitLabel As String = "",
                                           Optional ByVal NoOfLabels_Unit As Short = 0,
                                           Optional ByVal UserCancelled As Boolean = False,
                                           Optional ByVal OfferToReprint As Boolean = False,
                                           Optional ByVal PARAM_UnitIsSourceOrTarget As cEnums.eIsSourceOrTarget = cEnums.eIsSourceOrTarget.NotSpecified,
                                           Optional ByVal Printer_TrackedItemLabel As String = "",
                                           Optional ByVal NoOfLabels_TrackedItem As Short = 0,
                                           Optional ByVal PrintBatchLabel As Boolean = False,
                                           Optional ByVal LabelFormatName_BatchLabel As String = "",
                                           Optional ByVal BatchNo As String = ""
                                           ) As Task(Of cRetval)
        ' Scratch string passed to GetTopHazardWasteCode; nothing in this method reads it
        ' afterwards.
        Dim oRecord As String = ""

        If oStorageUnit IsNot Nothing Then
            ' Classification runs only when the unit has no last waste code. A unit that already
            ' carries HZ_LastWaste keeps it and its top hazard unchanged.
            If String.IsNullOrWhiteSpace(oStorageUnit.HZ_LastWaste) Then
                Dim response As HZ5010.ResponseMessage
                response = Await cUnit.GetTopHazardWasteCode(PARAM_TypeOfClassification, oStorageUnit.HZ_Unit, oRecord, PARAM_UnitIsSourceOrTarget, Nothing)
                ' Any non-zero status code aborts with Invalid, and the lookup's message is
                ' prefixed so the failure can be traced to this step.
                If response.iStatusCode <> 0 Then Return New cRetval(eRetval.Invalid, response.sStatusMessage).PrefixWith("Native Label Printing (5006)")
                ' Writing the result onto the caller's unit object lets GetFormat below and the
                ' second overload's waste-master lookup use the new waste code.
                oStorageUnit.HZ_LastWaste = response.sMostHazardousWasteCode
                oStorageUnit.HZ_TopHazard = response.sMostHazardousUNNumber

                ' Classification has just been done, so the format lookup is told not to classify
                ' again.
                PARAM_TypeOfClassification = cEnums.eTypeOfClassification.DontReClassify
            End If
        End If

        If oStorageUnit IsNot Nothing Then
            ' A format name supplied by the caller is used as given. Only a blank name triggers a
            ' lookup keyed on the unit, label type and last waste code.
            If String.IsNullOrWhiteSpace(LabelFormatName_UnitLabel) Then
                Dim response As HZ5010.ResponseMessage
                response = Await cUnit.GetFormat(PARAM_TypeOfClassification, oStorageUnit.HZ_Unit, LabelType, LabelFormatName_UnitLabel,
                                              PARAM_UnitIsSourceOrTarget, oStorageUnit.HZ_LastWaste)
                ' This failure is returned with the lookup's message unprefixed, unlike the
                ' classification failure above.
                If response.iStatusCode <> 0 Then Return New cRetval(eRetval.Invalid, response.sStatusMessage)
                LabelFormatName_UnitLabel = response.LabelFormat
            End If
        End If

        ' *************************************************************************************************
        ' 20 Apr 2017
        '
        'Set Default # of Labels to Print for Unit - If required
        ' *************************************************************************************************
        If NoOfLabels_Unit < 1 AndAlso NoOfLabels_TrackedItem < 1 Then
            ' Reached only when the caller asked for no unit labels and no tracked-item labels.
            ' With no unit, one label is assumed; otherwise the unit type's HZ_QuantityofLabels
            ' decides.
            If oStorageUnit Is Nothing Then
                NoOfLabels_Unit = 1
            Else
                Dim sField As String = ""
                mRetVal.r = cUnitTypes.GetStringFieldByUnit(oStorageUnit.HZ_Unit, cUnitTypes.eHZT_Storage_Unit_Types.HZ_QuantityofLabels, sField)
                If mRetVal.r.IsValid = False Then Return mRetVal.r
                ' A blank value or anything below 1 gives one label; "3" gives three. CShort
                ' throws InvalidCastException on text it cannot convert, so the field must be
                ' numeric or blank.
                If String.IsNullOrWhiteSpace(sField) OrElse CShort(sField) < 1 Then
                    NoOfLabels_Unit = 1
                Else
                    NoOfLabels_Unit = CShort(sField)
                End If
            End If
        End If

        '07 Aug 2020
        'Can now Handle Bluetooth Printing for Windows
        If PrintBatchLabel = False AndAlso
           String.IsNullOrWhiteSpace(oPrinter.HZ_ComPort) = False AndAlso
           oPrinter.HZ_ComPort.ToUpper.Trim = "WINDOWS" Then
            ' Batch-label requests never take this queued path. The comm-port test is trimmed and
            ' upper-cased, so " windows " also matches. A failed ID allocation is returned
            ' unchanged.
            Dim idResult As cClientNextIDs.NextIdsResult = Await cClientNextIDs.NextPrintJobID()
            If idResult.retval.IsValid = False Then Return idResult.retval

            ' The queued row carries only the unit code, format and unit label count; the
            ' tracked-item label is not queued. HZ_LabelData reads oStorageUnit.HZ_Unit, so this
            ' path needs a non-null unit. Status "99" and label type "1" are fixed values, and the
            ' submit time is recorded in UTC.
            Dim oQueue As New HZP_PrintQueue With {
                .HZ_JobNum = idResult.NextID,
                .HZ_LabelType = (1).ToString(),
                .HZ_LabelData = oStorageUnit.HZ_Unit,
                .HZ_Status = "99",
                                .HZ_Site = sPrinterSite,
                                .HZ_Printer = oPrinter.HZ_Printer,
                                .HZ_FormatName = LabelFormatName_UnitLabel,
                                .HZ_LabelQty = NoOfLabels_Unit,
                                .HZ_DateTimeSubmitted = Date.UtcNow
                                }
            ' Inserts through the IStoreManager print-queue store. ConfigureAwait(False) lets the
            ' rest of the method continue off the calling context, which is harmless here because
            ' it only returns a result.
            Dim bInserted As Boolean = Await DependencyService.Get(Of IStoreManager).PrintQueueStore.InsertAsync(oQueue).ConfigureAwait(False)
            If bInserted = False Then
                Return New cRetval(eRetval.Error, "There was an error inserting into HZP_PrintQueue (5006.2)")
            Else
                Return New cRetval(eRetval.Valid, "Queued for Printing")
            End If
        End If


        ' For units with quantified contents, the UOM lookup and summation run here, so a bad
        ' waste record or sum fails before any printer work. The second overload sums again to
        ' build the label text.
        If oStorageUnit IsNot Nothing Then
            ' ContainsQuantified has three outcomes: Error aborts, Valid means the unit holds
            ' quantified items, and Invalid means it holds none and this block is skipped.
            mRetVal.r = cUnit.ContainsQuantified(oStorageUnit.HZ_Unit)
            If mRetVal.r.IsError Then Return mRetVal.r
            If mRetVal.r.IsValid Then
                Dim sUOM As String = ""
                If String.IsNullOrWhiteSpace(oStorageUnit.HZ_LastWaste) = False Then
                    ' The UOM comes from the unit's waste master. Without a last waste code, the
                    ' installation setting picks "lb" for US and "kg" otherwise.
                    mRetVal.r = cWasteMaster.GetStringField(oStorageUnit.HZ_LastWaste, cWasteMaster.eWasteMasterField.HZ_UOM, sUOM)
                    If mRetVal.r.IsValid = False Then Return mRetVal.r.PrefixWith("Native Label Printing (5008).")
                Else
                    If cSysParams.HZ_USInstallation() = True Then sUOM = "lb" Else sUOM = "kg"
                End If
                Dim decWasteQty As Decimal = 0.0
                mRetVal.r = cUnit.SumQuantified(oStorageUnit.HZ_Unit, sUOM, decWasteQty)
                If mRetVal.r.IsValid = False Then Return mRetVal.r.PrefixWith("Native Label Printing (5009).")

            End If
        End If


        ' Printer object, classification type and source/target flag are used only by this
        ' overload and are not passed on. The second overload receives the resolved format name
        ' and count.
        Return Await PrintLabelNative(oStorageUnit,
                                    oTrackedItem,
                                    sPrinterSite,
                                    Printer_UnitLabel,
                                    LabelFormatName_UnitLabel,
                                    NoOfLabels_Unit,
                                    UserCancelled,
                                    OfferToReprint,
                                    Printer_TrackedItemLabel,
                                    NoOfLabels_TrackedItem,
                                    PrintBatchLabel,
                                    LabelFormatName_BatchLabel,
                                    BatchNo)


    End Function

    ''' <summary>
    ''' Validates printers and format texts, fills the label templates, resolves MAC addresses, then
    ''' prints. Every lookup that can fail does so before the first Print call, so a failed job
    ''' sends nothing to the printer. A unit label prints only when both the count and the format
    ''' text are set. A tracked label prints whenever its count is at least 1.
    ''' </summary>
    Public Shared Async Function PrintLabelNative(ByVal oStorageUnit As HZP_Storage_Units,
                                           ByVal oTrackedItem As HZP_TrackingID,
                                           ByVal sPrinterSite As String,
                                           ByVal Printer_UnitLabel As String,
                                           ByVal LabelFormatName_UnitLabel As String,
                                           ByVal NoOfLabels_Unit As Short,
                                           Optional ByVal UserCancelled As Boolean = False,
                                           Optional ByVal OfferToReprint As Boolean = False,
                                           Optional ByVal Printer_TrackedItemLabel As String = "",
                                           Optional ByVal NoOfLabels_TrackedItem As Short = 0,
                                           Optional ByVal PrintBatchLabel As Boolean = False,
                                           Optional ByVal LabelFormatName_BatchLabel As String = "",
                                           Optional ByVal BatchNo As String = "") As Task(Of cRetval)

        ' Texts stay empty unless the matching label is requested. The print loop skips unit and
        ' batch texts that are still blank.
        Dim sUnitLabelFormatText As String = ""
        Dim sTrackedLabelFormatText As String = ""
        Dim sBatchLabelFormatText As String = ""

        ' Placeholder values that cPrinters.Exists overwrites with each printer's actual comms
        ' type.
        Dim eCommsUnitLabel As cEnums.ePrinterComms = cEnums.ePrinterComms.NotWindowsDriver
        Dim eCommsTrackedItem As cEnums.ePrinterComms = cEnums.ePrinterComms.NotWindowsDriver
        Dim response As HZ5010.ResponseMessage = Nothing

        UserCancelled = False

        ' Forces at least one unit label unless tracked-item labels alone were requested. For
        ' example, counts (0,0) become (1,0), while (0,2) stays as is and prints only tracked-item
        ' labels.
        If NoOfLabels_Unit <= 1 AndAlso NoOfLabels_TrackedItem < 1 Then
            NoOfLabels_Unit = 1
        End If

        ' *************************************************************************************************
        ' 23 Jan 2018
        '
        'If printing Unit Label - Check Unit Label Printer exists - and if it does have it's Comms Type for later
        ' *************************************************************************************************
        If NoOfLabels_Unit > 0 Then
            ' Confirms the unit printer exists at the site and reads its comms type. Only
            ' Bluetooth or IP passes; anything else returns Invalid, with the printer name and
            ' comms type in the message.
            mRetVal.r = cPrinters.Exists(Printer_UnitLabel, sPrinterSite, eCommsUnitLabel, Nothing, False, Nothing, cEnums.ePrinterComms.Any)
            If mRetVal.r.IsValid = False Then Return mRetVal.r
            If eCommsUnitLabel <> cEnums.ePrinterComms.Bluetooth AndAlso eCommsUnitLabel <> cEnums.ePrinterComms.IP Then
                Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Printer_Comms_Method_must_be_Bluetooth_or_IP_Address_Unit_Label_Printer, Printer_UnitLabel, eCommsUnitLabel.ToString, vbCrLf))
            End If
        End If

        ' *************************************************************************************************
        ' 23 Jan 2018
        '
        'If printing Tracked Item Label  - Check Tracked Item Printer exists and if it does - have it's Comms Type for later
        ' *************************************************************************************************
        If NoOfLabels_TrackedItem > 0 Then
            ' Same check for the tracked-item printer, run only when tracked-item labels were
            ' requested.
            mRetVal.r = cPrinters.Exists(Printer_TrackedItemLabel, sPrinterSite, eCommsTrackedItem, Nothing, False, Nothing, cEnums.ePrinterComms.Any)
            If mRetVal.r.IsValid = False Then Return mRetVal.r
            If eCommsTrackedItem <> cEnums.ePrinterComms.Bluetooth AndAlso eCommsTrackedItem <> cEnums.ePrinterComms.IP Then
                Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Printer_Comms_Method_must_be_Bluetooth_or_IP_Address_Tracked_Item_Printer, Printer_TrackedItemLabel, eCommsTrackedItem.ToString, vbCrLf))
            End If
        End If

        ' *************************************************************************************************
        ' 21 Apr 2017
        '
        'Unit Label Format must Have Format Text Set
        ' *************************************************************************************************
        If NoOfLabels_Unit > 0 Then
            ' A blank unit format name leaves the unit text empty, so no unit label prints even
            ' with a positive count. A batch label can still print on the unit printer.
            If String.IsNullOrWhiteSpace(LabelFormatName_UnitLabel) = False Then
                mRetVal.r = mLabelFormatDesign.LabelFormatDesign.GetStringField(sUnitLabelFormatText, LabelFormatName_UnitLabel, Printer_UnitLabel, sPrinterSite, cLabelFormatDesign.eField.HZ_FormatDesignText)
                If mRetVal.r.IsValid = False Then Return mRetVal.r.PrefixWith(My.Resources.ResourcesNew.Bluetooth_Label_Printing)
                If String.IsNullOrWhiteSpace(sUnitLabelFormatText) Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Unit_Label_Format_does_not_have_Label_Format_Text_set, LabelFormatName_UnitLabel))
            End If
        End If

        If NoOfLabels_TrackedItem > 0 Then
            ' Tracked-item labels always use the format named "Tracked Item", looked up for the
            ' tracked-item printer and site.
            mRetVal.r = mLabelFormatDesign.LabelFormatDesign.GetStringField(sTrackedLabelFormatText, "Tracked Item", Printer_TrackedItemLabel, sPrinterSite, cLabelFormatDesign.eField.HZ_FormatDesignText)
            If mRetVal.r.IsValid = False Then Return mRetVal.r.PrefixWith(My.Resources.ResourcesNew.Bluetooth_Label_Printing)
            If String.IsNullOrWhiteSpace(sTrackedLabelFormatText) Then Return New cRetval(eRetval.Invalid, My.Resources.ResourcesNew.ERROR_Tracked_Item_Label_Format_does_not_have_Label_Format_Text_set)
        End If


        If PrintBatchLabel = True Then
            ' The batch format is looked up against the unit label printer, because batch labels
            ' are sent to that printer in the print loop.
            mRetVal.r = mLabelFormatDesign.LabelFormatDesign.GetStringField(sBatchLabelFormatText, LabelFormatName_BatchLabel, Printer_UnitLabel, sPrinterSite, cLabelFormatDesign.eField.HZ_FormatDesignText)
            If mRetVal.r.IsValid = False Then Return mRetVal.r.PrefixWith(My.Resources.ResourcesNew.Bluetooth_Label_Printing)
            If String.IsNullOrWhiteSpace(sBatchLabelFormatText) Then Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_Batch_Label_Format_X_does_not_have_Label_Format_Text_set, LabelFormatName_BatchLabel))
        End If
        Dim store As IStoreManager = DependencyService.Get(Of IStoreManager)()

        ' Two separate waste records are used. Unit-label tokens read the unit's last waste;
        ' tracked-label tokens read the tracked item's own waste.
        Dim oLastWaste As HZP_Waste_Master = Nothing
        Dim oTrackedItemWasteMaster As HZP_Waste_Master = Nothing
        ' *************************************************************************************************
        ' 26 Jul 2018
        '
        'Try to get Last Waste First
        ' *************************************************************************************************
        If oStorageUnit Is Nothing = False AndAlso String.IsNullOrWhiteSpace(oStorageUnit.HZ_LastWaste) = False Then
            ' Each later substitution tests oLastWaste for Nothing and writes blanks or defaults
            ' in that case.
            oLastWaste = Await store.WasteMasterStore.GetItemByWasteCode(oStorageUnit.HZ_LastWaste)
        End If

        ' *************************************************************************************************
        ' 26 Jul 2018
        '
        'Then Get Tracked Items Waste
        ' *************************************************************************************************
        If oTrackedItem Is Nothing = False AndAlso String.IsNullOrWhiteSpace(oTrackedItem.HZ_Waste) = False Then
            oTrackedItemWasteMaster = Await store.WasteMasterStore.GetItemByWasteCode(oTrackedItem.HZ_Waste)
        End If

        ' The label UOM is the last waste's HZ_UOM when set. Otherwise it is "lb" on a US
        ' installation and "kg" elsewhere. It is used below for the summed quantity and total.
        Dim sUOM As String = ""

        If oLastWaste Is Nothing = False AndAlso String.IsNullOrWhiteSpace(oLastWaste.HZ_UOM) = False Then
            sUOM = oLastWaste.HZ_UOM
        End If

        If String.IsNullOrWhiteSpace(sUOM) Then
            If cSysParams.HZ_USInstallation() = True Then sUOM = "lb" Else sUOM = "kg"
        End If

        ' Codes are printed upper-case; a missing unit or tracked item gives an empty string for
        ' its token.
        sUnitLabelFormatText = sUnitLabelFormatText.Replace("[UNIT]", If(oStorageUnit Is Nothing, "", oStorageUnit.HZ_Unit.ToUpper))
        sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[UNIT]", If(oStorageUnit Is Nothing, "", oStorageUnit.HZ_Unit.ToUpper))
        sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[TRACKINGID]", If(oTrackedItem Is Nothing, "", oTrackedItem.HZ_Trackingid.ToUpper))

        ' With no waste record, the token becomes "WS#: ". With a waste but no contractor
        ' reference, it becomes "WS#: " plus the waste code. With both, contractor ref "ab1" and
        ' waste "w2" give "WS#: AB1 / W2".
        If sUnitLabelFormatText.ToUpper.Contains("[CONTRACTORWASTEREF]") Then
            If oLastWaste Is Nothing Then
                sUnitLabelFormatText = sUnitLabelFormatText.Replace("[CONTRACTORWASTEREF]", "WS#: ")
            Else
                If String.IsNullOrWhiteSpace(oLastWaste.HZ_ContractorRef) Then
                    sUnitLabelFormatText = sUnitLabelFormatText.Replace("[CONTRACTORWASTEREF]", "WS#: " & oLastWaste.HZ_Waste.ToUpper)
                Else
                    sUnitLabelFormatText = sUnitLabelFormatText.Replace("[CONTRACTORWASTEREF]", "WS#: " & oLastWaste.HZ_ContractorRef.ToUpper & " / " & oLastWaste.HZ_Waste.ToUpper)
                End If
            End If
        End If


        ' Flags are added in a fixed order and separated by two spaces, so an ignitable, toxic
        ' waste gives "IGNITABLE  TOXIC". A flag counts only when it reads "Y" in either case. No
        ' flags, or no waste record, blank the token.
        If sUnitLabelFormatText.ToUpper.Contains("[WASTE_CHARACTERISTICS]") Then
            Dim sWasteChars As String = ""
            If Not oLastWaste Is Nothing Then
                Dim Sep As String = ""
                If String.IsNullOrWhiteSpace(oLastWaste.HZ_IsIgnitable_YN) = False AndAlso oLastWaste.HZ_IsIgnitable_YN.ToUpper = "Y" Then
                    sWasteChars &= Sep & "IGNITABLE"
                    Sep = "  "
                End If
                If String.IsNullOrWhiteSpace(oLastWaste.HZ_IsCorrosive_YN) = False AndAlso oLastWaste.HZ_IsCorrosive_YN.ToUpper = "Y" Then
                    sWasteChars &= Sep & "CORROSIVE"
                    Sep = "  "
                End If
                If String.IsNullOrWhiteSpace(oLastWaste.HZ_IsReactive_YN) = False AndAlso oLastWaste.HZ_IsReactive_YN.ToUpper = "Y" Then
                    sWasteChars &= Sep & "REACTIVE"
                    Sep = "  "
                End If
                If String.IsNullOrWhiteSpace(oLastWaste.HZ_IsToxic_YN) = False AndAlso oLastWaste.HZ_IsToxic_YN.ToUpper = "Y" Then
                    sWasteChars &= Sep & "TOXIC"
                    Sep = "  "
                End If
                If String.IsNullOrWhiteSpace(oLastWaste.HZ_IsAcuteHazardous_YN) = False AndAlso oLastWaste.HZ_IsAcuteHazardous_YN.ToUpper = "Y" Then
                    sWasteChars &= Sep & "ACUTE"
                    Sep = "  "
                End If
                If String.IsNullOrWhiteSpace(oLastWaste.HZ_IsToxicityCharacteristic_YN) = False AndAlso oLastWaste.HZ_IsToxicityCharacteristic_YN.ToUpper = "Y" Then
                    sWasteChars &= Sep & "TOXICITY CHARACTERISTIC"
                    Sep = "  "
                End If
            End If
            sUnitLabelFormatText = sUnitLabelFormatText.Replace("[WASTE_CHARACTERISTICS]", sWasteChars)
        End If

        If sUnitLabelFormatText.ToUpper.Contains("[EPA_WASTE_CODES]") Then
            Dim sCodes As String = ""
            If Not oLastWaste Is Nothing Then
                Dim RecordList As List(Of HZT_USEPA_Waste_Codes) = Nothing
                ' A failed lookup or an empty list leaves the token blank rather than aborting.
                ' Otherwise the codes are joined with ", ", for example "A, B, C", with no
                ' trailing separator.
                mRetVal.r = modCommonFunctions.EPAWasteCodes_GetForWasteProfile(oLastWaste.HZ_Waste, RecordList)
                If mRetVal.r.IsValid AndAlso RecordList IsNot Nothing AndAlso RecordList.Count > 0 Then
                    For i As Integer = 0 To RecordList.Count - 1
                        sCodes &= RecordList.Item(i).HZ_WasteCode.ToString
                        If i <> RecordList.Count - 1 Then sCodes &= ", "
                    Next
                End If
            End If
            sUnitLabelFormatText = sUnitLabelFormatText.Replace("[EPA_WASTE_CODES]", sCodes)
        End If

        ' The [WASTE] token is always removed without a value.
        sUnitLabelFormatText = sUnitLabelFormatText.Replace("[WASTE]", "")
        sUnitLabelFormatText = sUnitLabelFormatText.Replace("[WASTEDESC]", If(oLastWaste Is Nothing, "", oLastWaste.HZ_Description.ToUpper))
        sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[WASTEDESC]", If(oTrackedItemWasteMaster Is Nothing, "", oTrackedItemWasteMaster.HZ_Description.ToUpper))

        sUnitLabelFormatText = sUnitLabelFormatText.Replace("[WASTE_CODE]", If(oLastWaste Is Nothing, "", oLastWaste.HZ_Waste.ToUpper))
        sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[WASTE_CODE]", If(oTrackedItemWasteMaster Is Nothing, "", oTrackedItemWasteMaster.HZ_Waste.ToUpper))

        ' The tracked label takes its site and zone from the unit, not from the tracked item. With
        ' no unit, both labels show "Site/Zone: /".
        If oStorageUnit Is Nothing Then
            sUnitLabelFormatText = sUnitLabelFormatText.Replace("[SITEZONE]", "Site/Zone: /")
            sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[SITEZONE]", "Site/Zone: /")
        Else
            sUnitLabelFormatText = sUnitLabelFormatText.Replace("[SITEZONE]", "Site/Zone: " & oStorageUnit.HZ_Site.ToUpper & "/" & oStorageUnit.HZ_Zone.ToUpper)
            sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[SITEZONE]", "Site/Zone: " & oStorageUnit.HZ_Site.ToUpper & "/" & oStorageUnit.HZ_Zone.ToUpper)
        End If

        Dim eTypeOfZone As cEnums.eTypeOfZone = cEnums.eTypeOfZone.NotSpecified
        If Not oStorageUnit Is Nothing Then
            ' Zone type decides whether a compliance date is printed; a failed zone lookup aborts
            ' the job.
            response = Await cZone.GetTypeOfZone(oStorageUnit.HZ_Zone)
            If Not response.RetVal.IsValid Then Return response.RetVal
            eTypeOfZone = response.TypeOfZone
        End If

        ' With no unit or a zone type of 0, [DATE] becomes a single space. Otherwise the
        ' compliance date is printed, or an empty string if it has none. The "/" in the custom
        ' formats is replaced by the current culture's date separator.
        If oStorageUnit Is Nothing OrElse eTypeOfZone = 0 Then
            sUnitLabelFormatText = sUnitLabelFormatText.Replace("[DATE]", " ")
        Else
            Dim sdt As String = ""
            If oStorageUnit.HZ_DateTimeCompliance.HasValue Then
                If cSysParams.HZ_USInstallation() = True Then
                    sdt = oStorageUnit.HZ_DateTimeCompliance.Value.ToString("MM/dd/yyyy")
                Else
                    sdt = oStorageUnit.HZ_DateTimeCompliance.Value.ToString("dd/MM/yyyy")
                End If
            End If
            sUnitLabelFormatText = sUnitLabelFormatText.Replace("[DATE]", sdt)
        End If

        ' The tracked label's creation date is the device's local current date, in US or day-first
        ' order.
        If cSysParams.HZ_USInstallation() = True Then
            sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[DATECREATED]", DateTime.Now.ToString("MM/dd/yyyy"))
        Else
            sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[DATECREATED]", DateTime.Now.ToString("dd/MM/yyyy"))
        End If

        Dim sDOT As String = ""

        ' Only the last waste's DOT description is used; it is upper-cased here so the "(RQ) "
        ' prefix check below compares like with like.
        If oLastWaste Is Nothing = False AndAlso String.IsNullOrWhiteSpace(oLastWaste.HZ_USDOTDescription) = False Then sDOT = oLastWaste.HZ_USDOTDescription.ToUpper()

        Dim sQtyUOM As String = ""
        Dim sWasteTare As String = ""
        Dim sTotal As String = ""
        ' Quantity, tare and total are filled only for units holding quantified contents.
        ' Otherwise their tokens are removed below.
        If oStorageUnit IsNot Nothing Then
            mRetVal.r = cUnit.ContainsQuantified(oStorageUnit.HZ_Unit)
            If mRetVal.r.IsError Then Return mRetVal.r
            If mRetVal.r.IsInvalid = False Then
                Dim decQty As Decimal
                mRetVal.r = cUnit.SumQuantified(oStorageUnit.HZ_Unit, sUOM, decQty)
                If mRetVal.r.IsValid = False Then Return mRetVal.r.PrefixWith("Bluetooth Label Printing (5009).")

                Dim decTotal As Decimal = decQty
                ' decTotal starts as the net quantity, is passed to AddTareWeightToWasteQty in the
                ' label UOM, and is then printed as the total.
                mRetVal.r = cUnit.AddTareWeightToWasteQty(decTotal, sUOM, oStorageUnit.HZ_Unit)
                If mRetVal.r.IsValid = False Then Return mRetVal.r.PrefixWith("Bluetooth Label Printing (5010).")

                ' Math.Round uses round-half-to-even on decimals, so 12.345 becomes 12.34. The
                ' number is concatenated with the current culture's formatting, e.g. "12.34 kg".
                sQtyUOM = Math.Round(decQty, 2) & " " & sUOM
                sTotal = Math.Round(decTotal, 2) & " " & sUOM

                ' Tare is shown in the unit's own tare UOM, which may differ from the UOM used for
                ' quantity and total.
                If oStorageUnit.HZ_Tare.HasValue Then sWasteTare = Math.Round(oStorageUnit.HZ_Tare.Value, 2) & " " & oStorageUnit.HZ_TareUOM

                ' When a positive reportable quantity is set and the summed quantity exceeds it,
                ' "(RQ) " is prepended to the DOT text. For example, RQ 100 with quantity 120
                ' gives "(RQ) " plus the description. The StartsWith test stops the prefix being
                ' doubled.
                If oLastWaste IsNot Nothing AndAlso oLastWaste.HZ_USDOTRQ.HasValue AndAlso oLastWaste.HZ_USDOTRQ.Value > 0 AndAlso decQty > oLastWaste.HZ_USDOTRQ.Value Then
                    If sDOT.StartsWith("(RQ) ") = False Then sDOT = "(RQ) " & sDOT
                End If
            End If
        End If

        ' Non-blank values get their caption here, giving e.g. "Qty: 12.5 kg"; blank values simply
        ' remove the token.
        If String.IsNullOrWhiteSpace(sQtyUOM) Then sUnitLabelFormatText = sUnitLabelFormatText.Replace("[QTYUOM]", "") Else sUnitLabelFormatText = sUnitLabelFormatText.Replace("[QTYUOM]", "Qty: " & sQtyUOM)

        '16 Mar 2017 - Add in Tracking ID Quantity
        If oTrackedItem Is Nothing OrElse oTrackedItem.HZ_Qty Is Nothing Then
            ' A tracked item with no quantity drops the token; otherwise it shows the item's own
            ' quantity and UOM, not the unit's sum.
            sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[QTYUOM]", "")
        Else
            sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[QTYUOM]", "Qty: " & oTrackedItem.HZ_Qty.Value.ToString.Trim & " " & oTrackedItem.HZ_UOM)
        End If

        ' Each line of the description fills one DOT line token.
        Dim sDOT_Description() As String = sDOT.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
        ' vbCrLf is listed first, so a CR-LF pair counts as one break rather than leaving an empty
        ' line. Only the first three lines reach the label; an empty description yields one empty
        ' element.
        Dim sDOT_1 As String = ""       '15 Jun 2017
        Dim sDOT_2 As String = ""
        Dim sDOT_3 As String = ""

        If sDOT_Description.Length > 0 Then sDOT_1 = sDOT_Description(0)
        If sDOT_Description.Length > 1 Then sDOT_2 = sDOT_Description(1)
        If sDOT_Description.Length > 2 Then sDOT_3 = sDOT_Description(2)

        sUnitLabelFormatText = sUnitLabelFormatText.Replace("[DOTDESC1]", sDOT_1)     'Line 1 of DOT 3-line Approach.
        sUnitLabelFormatText = sUnitLabelFormatText.Replace("[DOTDESC2]", sDOT_2)     'Line 2
        sUnitLabelFormatText = sUnitLabelFormatText.Replace("[DOTDESC3]", sDOT_3)     'Line 3

        ' Tare and total follow the same rule as quantity: a caption when there is a value, the
        ' token removed otherwise.
        If String.IsNullOrWhiteSpace(sWasteTare) Then sUnitLabelFormatText = sUnitLabelFormatText.Replace("[TAREUOM]", "") Else sUnitLabelFormatText = sUnitLabelFormatText.Replace("[TAREUOM]", "Tare: " & sWasteTare)
        If String.IsNullOrWhiteSpace(sTotal) Then sUnitLabelFormatText = sUnitLabelFormatText.Replace("[TOTALUOM]", "") Else sUnitLabelFormatText = sUnitLabelFormatText.Replace("[TOTALUOM]", "Total: " & sTotal)


        ' The registration number is looked up only when the token is present (case-sensitive) and
        ' a unit exists. Without a unit, the token stays in the text.
        If sUnitLabelFormatText.Contains("[EPA_REG_NO]") _
        AndAlso Not oStorageUnit Is Nothing Then

            Dim msgHZ_BusCards As HZP_Business_Cards = Nothing
            Dim colHZT_Business_Cards As New cBusCards.HZT_Business_CardsFieldList

            Dim sEPARegNo As String = ""
            colHZT_Business_Cards.Add(cBusCards.eHZT_Business_Cards.HZ_RegistrationNumber)
            '20 Mar 2021
            mRetVal.r = cBusCards.GetRowForSite(oStorageUnit.HZ_Site, msgHZ_BusCards, colHZT_Business_Cards)
            ' Once the token is present, a failed business-card lookup or a blank registration
            ' number stops the job. Under VB string comparison, Nothing also equals "".
            If mRetVal.r.IsValid = False Then Return mRetVal.r.PrefixWith(My.Resources.ResourcesNew.ERROR_Failed_to_Resolve_EPA_Reg_Number)
            sEPARegNo = msgHZ_BusCards.HZ_RegistrationNumber
            If sEPARegNo = "" Then
                Return New cRetval(eRetval.Invalid, String.Format(My.Resources.ResourcesNew.ERROR_EPA_Registration_Number_for_Sites_Business_Card_not_set, oStorageUnit.HZ_Site))
            End If

            sUnitLabelFormatText = sUnitLabelFormatText.Replace("[EPA_REG_NO]", sEPARegNo)
        End If

        ' These three tokens are always replaced with empty strings.
        Dim sWIMS_JobTicket As String = ""      'Placeholders
        Dim sWIMS_Customer As String = ""       'Placeholders
        Dim sArrivalDate As String = ""         'Now optional

        sUnitLabelFormatText = sUnitLabelFormatText.Replace("[WIMS_JobTicket]", sWIMS_JobTicket)
        sUnitLabelFormatText = sUnitLabelFormatText.Replace("[WIMS_Customer]", sWIMS_Customer)
        sUnitLabelFormatText = sUnitLabelFormatText.Replace("[ARRIVAL_DATE]", sArrivalDate)

        ' The mixed-case [Batch] token on unit and tracked labels takes the unit's lot number. The
        ' batch label's upper-case [BATCH] is filled separately from BatchNo, because Replace is
        ' case-sensitive.
        sUnitLabelFormatText = sUnitLabelFormatText.Replace("[Batch]", If(oStorageUnit Is Nothing OrElse String.IsNullOrWhiteSpace(oStorageUnit.HZ_LotNumber), "", oStorageUnit.HZ_LotNumber.ToUpper))
        sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[Batch]", If(oStorageUnit Is Nothing OrElse String.IsNullOrWhiteSpace(oStorageUnit.HZ_LotNumber), "", oStorageUnit.HZ_LotNumber.ToUpper))

        '5160 Avery Label Format
        If sUnitLabelFormatText.Contains("[WASTE_CATEGORY]") OrElse
           sBatchLabelFormatText.Contains("[WASTE_CATEGORY]") Then
            ' One category string serves both the unit label and the batch label. A failed lookup
            ' does not stop printing; the tokens receive whatever sCategories holds.
            Dim colWasteCategories As List(Of HZP_Waste_Category) = Nothing
            Dim sCategories As String = ""

            If oStorageUnit IsNot Nothing Then
                mRetVal.r = cUnit.Unit_GetWasteCategories(oStorageUnit.HZ_Unit, colWasteCategories, sCategories)
                If mRetVal.r.IsValid = False Then
                End If
            End If
            sUnitLabelFormatText = sUnitLabelFormatText.Replace("[WASTE_CATEGORY]", sCategories)
            sBatchLabelFormatText = sBatchLabelFormatText.Replace("[WASTE_CATEGORY]", sCategories)
        End If

        Dim sOrder As String = ""
        If sUnitLabelFormatText.Contains("[ORDERNO]") Then
            If Not oStorageUnit Is Nothing Then
                ' Selects the unit's most recent non-null order by original date, taking one row.
                ' Single quotes in the unit code are doubled so the SQL literal stays intact.
                Dim sSQL As String =
                                    String.Format("SELECT HZ_Order" &
                                                  " FROM HZP_TrackingID" &
                                                  " WHERE HZ_Unit = '{0}'" &
                                                  " AND HZ_Order IS NOT NULL ORDER BY HZ_OriginalDate DESC LIMIT 1 " _
                                                 , oStorageUnit.HZ_Unit.Replace("'", "''"))
                Dim colHZP_TrackingID As New List(Of HZP_TrackingID)
                Dim bSuccess As Boolean = IMECdb.ExecuteQuery(Of HZP_TrackingID)(sSQL, colHZP_TrackingID, "U")
                ' A failed query leaves the order blank, and printing continues with an empty
                ' [ORDERNO].
                If bSuccess = False Then
                    Dim sMsg As String = My.Resources.ResourcesNew.ERROR_Resolving_Order_Number_for_Unit_Label
                Else
                    If Not colHZP_TrackingID Is Nothing AndAlso colHZP_TrackingID.Count > 0 AndAlso colHZP_TrackingID(0).HZ_Order IsNot Nothing Then
                        sOrder = colHZP_TrackingID(0).HZ_Order.ToString.Trim
                    End If
                End If
            End If
            sUnitLabelFormatText = sUnitLabelFormatText.Replace("[ORDERNO]", sOrder)
        End If

        ' The tracked label takes its order from the tracked item itself, upper-cased, not from
        ' the query above.
        If sTrackedLabelFormatText.Contains("[ORDERNO]") Then
            sOrder = ""
            If oTrackedItem IsNot Nothing AndAlso String.IsNullOrWhiteSpace(oTrackedItem.HZ_Order) = False Then
                sOrder = oTrackedItem.HZ_Order.ToUpper
            End If
            sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[ORDERNO]", sOrder)
        End If

        Dim sHazCodes As String
        Dim HCodesList As List(Of HZP_XRef_Waste_HCodes)
        ' Hazard codes are resolved only for the labels whose templates contain the token;
        ' sHazCodes is reset before each label.
        If sUnitLabelFormatText.Contains("[HAZARD_CODES]") OrElse sTrackedLabelFormatText.Contains("[HAZARD_CODES]") Then
            sHazCodes = ""
            HCodesList = New List(Of HZP_XRef_Waste_HCodes)
            If sUnitLabelFormatText.Contains("[HAZARD_CODES]") Then
                If oLastWaste IsNot Nothing Then
                    HCodesList.Clear()
                    ' Unit-label hazard codes come from the last waste's cross-reference rows,
                    ' trimmed and joined with ", ". A failed query or no rows leaves the token
                    ' blank.
                    If Not (IMECdb.ExecuteQuery(Of HZP_XRef_Waste_HCodes)(String.Format("SELECT HZ_HCode FROM HZP_XRef_Waste_HCodes WHERE HZ_Waste = '{0}'", oLastWaste.HZ_Waste.Replace("'", "''")), HCodesList, "U")) Then
                        Dim sMsg As String = My.Resources.ResourcesNew.ERROR_Resolving_Hazard_Codes_for_Unit_Label
                    ElseIf HCodesList IsNot Nothing AndAlso HCodesList.Count > 0 Then
                        For z As Integer = 1 To HCodesList.Count
                            sHazCodes &= HCodesList(z - 1).HZ_HCode.ToString.Trim
                            If z < HCodesList.Count Then sHazCodes &= ", "
                        Next
                    End If
                End If
                sUnitLabelFormatText = sUnitLabelFormatText.Replace("[HAZARD_CODES]", sHazCodes)
            End If


            If sTrackedLabelFormatText.Contains("[HAZARD_CODES]") Then
                sHazCodes = ""
                ' *************************************************************************************************
                ' 01 Aug 2018
                '
                'Try to resolve Hazard Codes from Tracking ID if there are any recorded and if not default to Last Waste on Unit
                ' *************************************************************************************************
                If oTrackedItem IsNot Nothing Then


                    '02 Aug 2018
                    Dim colHZP_XRef_TrackingID_HCodes As New List(Of HZP_XRef_TrackingID_HCodes)
                    If Not (IMECdb.ExecuteQuery(Of HZP_XRef_TrackingID_HCodes)(String.Format("Select HZ_HCode FROM HZP_XRef_TrackingID_HCodes " &
                                            "WHERE HZ_TrackingID = '{0}'", oTrackedItem.HZ_Trackingid.Replace("'", "''")), colHZP_XRef_TrackingID_HCodes, "U")) Then
                        Dim sMsg As String = "(1) " & My.Resources.ResourcesNew.ERROR_Resolving_Hazard_Codes_for_Tracked_Item_Label
                    Else
                        If colHZP_XRef_TrackingID_HCodes IsNot Nothing AndAlso colHZP_XRef_TrackingID_HCodes.Count > 0 Then
                            For z As Integer = 1 To colHZP_XRef_TrackingID_HCodes.Count
                                sHazCodes &= colHZP_XRef_TrackingID_HCodes(z - 1).HZ_HCode.ToString.Trim
                                If z < colHZP_XRef_TrackingID_HCodes.Count Then sHazCodes &= ", "
                            Next
                        End If
                    End If
                End If

                ' The fallback runs only if the tracking-ID lookup produced an empty string,
                ' whether because it found no rows or because the query failed.
                If String.IsNullOrEmpty(sHazCodes) AndAlso oTrackedItemWasteMaster IsNot Nothing Then
                    '02 Aug 2018
                    HCodesList.Clear()
                    If Not (IMECdb.ExecuteQuery(Of HZP_XRef_Waste_HCodes)(String.Format("SELECT HZ_HCode FROM HZP_XRef_Waste_HCodes WHERE HZ_Waste = '{0}'", oTrackedItemWasteMaster.HZ_Waste.Replace("'", "''")), HCodesList, "U")) Then
                        Dim sMsg As String = "(2) " & My.Resources.ResourcesNew.ERROR_Resolving_Hazard_Codes_for_Tracked_Item_Label
                    Else
                        If HCodesList IsNot Nothing AndAlso HCodesList.Count > 0 Then
                            For z As Integer = 1 To HCodesList.Count
                                sHazCodes &= HCodesList(z - 1).HZ_HCode.ToString.Trim
                                If z < HCodesList.Count Then sHazCodes &= ", "
                            Next
                        End If
                    End If
                End If

                ' If any code contains "*NA*" in any case, the whole token is blanked. For
                ' example, "X, *NA*" prints nothing rather than a partial list.
                If sHazCodes.ToUpper.IndexOf("*NA*") > -1 Then
                    sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[HAZARD_CODES]", "")
                Else
                    sTrackedLabelFormatText = sTrackedLabelFormatText.Replace("[HAZARD_CODES]", sHazCodes)
                End If
            End If
        End If


        ' Batch-label tokens are filled only when a batch label was requested; otherwise the batch
        ' text stays empty and is never printed.
        If PrintBatchLabel = True Then
            '15 Jun 2017
            sBatchLabelFormatText = sBatchLabelFormatText.Replace("[BATCH]", BatchNo)

            '26 Jun 2017
            Dim sDescription As String = ""
            ' An invalid result or a missing batch record leaves [DESCRIPTION] blank instead of
            ' stopping the job.
            Dim bi As Tuple(Of cRetval, HZP_Batch_Info) = Await cBatch.GetBatchInfoObject(BatchNo)
            If bi.Item1.IsValid AndAlso bi.Item2 IsNot Nothing Then sDescription = bi.Item2.HZ_Description

            sBatchLabelFormatText = sBatchLabelFormatText.Replace("[DESCRIPTION]", sDescription)
            ' The batch label's waste code comes from the unit's last waste, the same source as
            ' the unit label.
            sBatchLabelFormatText = sBatchLabelFormatText.Replace("[WASTE_CODE]", If(oLastWaste Is Nothing, "", oLastWaste.HZ_Waste.ToUpper))

            If sBatchLabelFormatText.Contains("[SEG]") Then
                Dim sSegCode As String = ""
                If oStorageUnit IsNot Nothing Then
                    ' A failed segregation lookup does not stop printing; [SEG] receives whatever
                    ' sSegCode holds.
                    mRetVal.r = cUnit.Unit_GetSegregationCode(oStorageUnit.HZ_Unit, sSegCode)
                    If mRetVal.r.IsValid = False Then
                    End If
                End If
                sBatchLabelFormatText = sBatchLabelFormatText.Replace("[SEG]", sSegCode)
            End If

            If sBatchLabelFormatText.Contains("[HSC]") Then
                Dim sHSC As String = ""
                If oStorageUnit IsNot Nothing Then
                    ' Only the first positive percentage, checked in this order, sets the code. A
                    ' unit with methanol 5 and toxic 10 gives "Me". No positive percentage gives
                    ' an empty string.
                    If oStorageUnit.HZ_Percentage_Acrylo IsNot Nothing AndAlso oStorageUnit.HZ_Percentage_Acrylo.Value > 0 Then
                        sHSC = "Ac"
                    ElseIf oStorageUnit.HZ_Percentage_Methanol IsNot Nothing AndAlso oStorageUnit.HZ_Percentage_Methanol.Value > 0 Then
                        sHSC = "Me"
                    ElseIf oStorageUnit.HZ_Percentage_Toxic IsNot Nothing AndAlso oStorageUnit.HZ_Percentage_Toxic.Value > 0 Then
                        sHSC = "T"
                    ElseIf oStorageUnit.HZ_Percentage_VToxic IsNot Nothing AndAlso oStorageUnit.HZ_Percentage_VToxic.Value > 0 Then
                        sHSC = "T+"
                    End If
                End If
                sBatchLabelFormatText = sBatchLabelFormatText.Replace("[HSC]", sHSC)
            End If

            If sBatchLabelFormatText.Contains("[FLA]") Then
                Dim sFla As String = ""
                ' A unit flagged "Y" (either case) gets "F" plus the last waste's state code in
                ' lower case, so state code "X" gives "Fx". Without the flag, the token is blank.
                If _
                oStorageUnit IsNot Nothing AndAlso
                String.IsNullOrWhiteSpace(oStorageUnit.HZ_Flammable_YN) = False AndAlso
                oStorageUnit.HZ_Flammable_YN = "Y" Then
                    sFla = "F"
                    If oLastWaste IsNot Nothing AndAlso String.IsNullOrWhiteSpace(oLastWaste.HZ_StateCode) = False Then
                        sFla &= oLastWaste.HZ_StateCode.ToLower.Trim
                    End If
                End If
                sBatchLabelFormatText = sBatchLabelFormatText.Replace("[FLA]", sFla)
            End If

            If sBatchLabelFormatText.Contains("[DISPOSAL_ROUTE]") Then
                Dim sDispRoute As String = ""
                If oStorageUnit IsNot Nothing AndAlso String.IsNullOrWhiteSpace(oStorageUnit.HZ_DisposalRouteid) = False Then
                    ' An invalid result or missing route header leaves the token blank; a unit
                    ' without a route ID skips the lookup.
                    Dim dr As Tuple(Of cRetval, HZP_Disposal_Route_Header) = Await cDisposalRoute.GetDisposalRouteHeaderObject(oStorageUnit.HZ_DisposalRouteid)
                    If dr.Item1.IsValid AndAlso dr.Item2 IsNot Nothing Then sDispRoute = dr.Item2.HZ_RouteDescription
                End If

                sBatchLabelFormatText = sBatchLabelFormatText.Replace("[DISPOSAL_ROUTE]", sDispRoute)
            End If
        End If

        Dim sUnitPrinterMAC As String = ""
        Dim sTrackedPrinterMAC As String = ""

        ' Printing is addressed by MAC address, so each printer in use must have one set. A failed
        ' read or a blank address stops the job before any label is sent.
        If NoOfLabels_Unit > 0 Then
            '14 Jun 2017
            mRetVal.r = cPrinters.GetStringField(sPrinterSite, Printer_UnitLabel, cPrinters.eHZT_Printers.HZ_MacAddress, sUnitPrinterMAC)
            If mRetVal.r.IsValid = False Then Return mRetVal.r.PrefixWith(My.Resources.ResourcesNew.ERROR_Failed_to_get_Bluetooth_Printer_MAC_Address_for_the_Unit_Printer)
            If sUnitPrinterMAC = "" Then Return New cRetval(eRetval.Invalid, My.Resources.ResourcesNew.ERROR_MAC_Address_not_set_for_Bluetooth_Printer & " " & Printer_UnitLabel & ".")
        End If

        If NoOfLabels_TrackedItem > 0 Then
            '14 Jun 2017
            mRetVal.r = cPrinters.GetStringField(sPrinterSite, Printer_TrackedItemLabel, cPrinters.eHZT_Printers.HZ_MacAddress, sTrackedPrinterMAC)
            If mRetVal.r.IsValid = False Then Return mRetVal.r.PrefixWith(My.Resources.ResourcesNew.ERROR_Failed_to_get_Bluetooth_Printer_MAC_Address_for_the_Tracked_Item_Printer)
            If sTrackedPrinterMAC = "" Then Return New cRetval(eRetval.Invalid, My.Resources.ResourcesNew.ERROR_MAC_Address_not_set_for_Bluetooth_Printer & " " & Printer_TrackedItemLabel & ".")
        End If

        Dim bReprint As Boolean = False

        ' Sends the unit label and then the batch label to the unit printer, both with the unit
        ' label count, then tracked-item labels to their own printer. The batch label prints only
        ' when the unit count is at least 1.
        Do
            If NoOfLabels_Unit >= 1 Then
                '12 Jun 2017
                If String.IsNullOrWhiteSpace(sUnitLabelFormatText) = False Then
                    Dim actionUnitLabel As Msg_Action = Await DependencyService.Get(Of IPrint).Print(sUnitPrinterMAC, sUnitLabelFormatText, NoOfLabels_Unit)
                    ' Msg_Action.Type 0 means success; any other value returns Error with its
                    ' message. Labels already sent in this pass are not recalled.
                    If Not (actionUnitLabel.Type = 0) Then Return New cRetval(eRetval.Error, actionUnitLabel.Message)
                End If
                If String.IsNullOrWhiteSpace(sBatchLabelFormatText) = False Then
                    Dim actionBatchLabel As Msg_Action = Await DependencyService.Get(Of IPrint).Print(sUnitPrinterMAC, sBatchLabelFormatText, NoOfLabels_Unit)
                    If Not (actionBatchLabel.Type = 0) Then Return New cRetval(eRetval.Error, actionBatchLabel.Message)
                End If
            End If

            If NoOfLabels_TrackedItem >= 1 Then
                '12 Jun 2017
                Dim action As Msg_Action = Await DependencyService.Get(Of IPrint).Print(sTrackedPrinterMAC, sTrackedLabelFormatText, NoOfLabels_TrackedItem)
                If Not (action.Type = 0) Then
                    Return New cRetval(eRetval.Error, action.Message)
                End If
            End If

            If OfferToReprint = True Then
                bReprint = False
            Else
                bReprint = False
            End If

            ' Continue Do would resend every label with the same texts and counts; when bReprint
            ' is False, Exit Do ends the loop after one pass.
            If bReprint = True Then Continue Do
            Exit Do
        Loop

        ' Success carries no message, unlike the queued path, which returns "Queued for Printing".
        Return New cRetval(eRetval.Valid)

    End Function

#End Region

End Class
End Namespace
