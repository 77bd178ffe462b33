''' <summary>
''' Defines the numeric codes the library uses to report validation and device errors, and turns a
''' code number into message text for the user. The enum gives the codes names and groups them in
''' numbered blocks: containers 1–14, container types 21–22, locations 41–46, zones 61–66, profiles
''' 81–87, and so on up to system parameters 501–505 and a runtime error at 999.
''' GetDescriptionForReturnCode matches literal numbers rather than enum members, so the two lists
''' are kept in step by hand. When a code is added or renumbered, its Case must be edited as well,
''' or callers get the generic "not defined" text. The message text uses other words than the member
''' names: StorageUnit becomes "Container", WasteCode becomes "Profile ID" and Scales becomes
''' "Weighing Scale".
''' </summary>
Public Module ReturnCodes
    ''' <summary>
    ''' Backed by Short to match the parameter of GetDescriptionForReturnCode. Callers holding a
    ''' CODES value pass it straight through, since every member fits in Short. Each block starts at
    ''' a round number with unused values after it, so a new code can join its group without
    ''' shifting existing numbers.
    ''' </summary>
    Public Enum CODES As Short
        ''' <summary>
        ''' SUCCESS has no Case in the description function, so asking for its text returns the
        ''' generic "has not been defined" message.
        ''' </summary>
        SUCCESS = 0

        ''' <summary>
        ''' Members in this group are described to users as a "Container", not a storage unit.
        ''' </summary>
        StorageUnit_MustBeSpecified = 1
        StorageUnit_DoesNotExist = 2
        StorageUnit_FromUnitMustBeSpecified = 3
        StorageUnit_FromUnitDoesNotExist = 4
        StorageUnit_ToUnitMustBeSpecified = 5
        StorageUnit_ToUnitDoesNotExist = 6
        StorageUnit_NotEmpty = 7
        StorageUnit_EmptyButNotCleaned = 8
        ''' <summary>
        ''' Code 9 is the general incompatibility between new waste and the container contents.
        ''' Codes 84, 87, 203 and 301–303 report narrower mix rules, each with its own message.
        ''' </summary>
        StorageUnit_IncompatibleWaste = 9
        StorageUnit_InvalidCreateFlag = 10
        StorageUnit_IsShipped = 11
        StorageUnit_NotForInternalUse = 12
        StorageUnit_NumberOfUnitIDsDoesNotMatchNoOfUnits = 13
        ''' <summary>
        ''' Code 14 differs from code 8: its message names the container through a {0} placeholder.
        ''' </summary>
        StorageUnit_EmptyRequiresCleaningButNotCleaned = 14

        StorageUnitType_MustBeSpecified = 21
        StorageUnitType_DoesNotExist = 22

        StorageLocation_MustBeSpecified = 41
        StorageLocation_DoesNotExist = 42
        StorageLocation_FromLocationMustBeSpecified = 43
        StorageLocation_FromLocationDoesNotExist = 44
        StorageLocation_ToLocationMustBeSpecified = 45
        StorageLocation_ToLocationDoesNotExist = 46

        Zone_MustBeSpecified = 61
        Zone_DoesNotExist = 62
        Zone_FromZoneMustBeSpecified = 63
        Zone_FromZoneDoesNotExist = 64
        Zone_ToZoneMustBeSpecified = 65
        Zone_ToZoneDoesNotExist = 66

        ''' <summary>
        ''' Members named WasteCode are shown to users as "Profile ID".
        ''' </summary>
        WasteCode_MustBeSpecified = 81
        WasteCode_DoesNotExist = 82
        WasteCode_CannotDetermineFromProductCode = 83
        WasteCode_ClassifiedAndUnclassifiedIncompatible = 84
        WasteCode_IsPhantomWithNoComponents = 85
        WasteCode_ReferenceDataNotAllowed = 86
        WasteCode_HazAndNonHazNotAllowed = 87

        ProductCode_MustBeSpecified = 101
        ProductCode_DoesNotExist = 102

        UOM_MustBeSpecified = 121
        UOM_DoesNotExist = 122
        ''' <summary>
        ''' Reported when a quantity's unit can be converted to neither the shipping UOM nor the
        ''' secondary UOM of the chosen profile.
        ''' </summary>
        UOM_CannotConvertToShippingOrSecondaryUOM = 123

        Printer_MustBeSpecified = 141
        Printer_DoesNotExist = 142

        Labels_FormatMustBeSpecified = 161
        Labels_FormatDoesNotExist = 162
        Labels_InvalidNumberOfLabels = 163
        Labels_InvalidInternalExternalFlag = 164
        Labels_DefaultFormatMustBeSpecified = 165
        Labels_DefaultFormatDoesNotExist = 166

        ''' <summary>
        ''' Codes 183–193 cover the serial link and reading to a scale: port open and settings,
        ''' send, timeout, overflow, framing and stability values, and weight checks. Code 194 is
        ''' returned for the Bluetooth path.
        ''' </summary>
        Scales_MustBeSpecified = 181
        Scales_DoesNotExist = 182
        Scales_CannotOpenCommPort = 183
        Scales_CommsTimeoutOccurred = 184
        Scales_TooMuchDataReceived = 185
        Scales_ErrorSettingCommPortSettings = 186
        Scales_PortNotOpen = 187
        Scales_ErrorSendingData = 188
        Scales_EndOfMessageValueNotValid = 189
        Scales_StabilityCheckValueNotValid = 190
        Scales_StabilityCheckRevValueNotValid = 191
        Scales_WeightIsNotValid = 192
        Scales_ReadIsNotStable = 193
        Scales_BluetoothRoutineNotEnabled = 194

        WasteQty_MustBeSpecified = 201
        WasteQty_MustBeGreaterThanZero = 202
        WasteQty_QuantifiedAndUnquantifiedIncompatible = 203
        ''' <summary>
        ''' Code 204 covers two cases that share one message: the load limit was exceeded, or the
        ''' check could not be made.
        ''' </summary>
        WasteQty_UnitLoadLimitCheckIssue = 204

        ProjectRef_MustBeSpecified = 221
        ProjectRef_DoesNotExist = 222

        ManuOrder_MustBeSpecified = 241
        ManuOrder_DoesNotExist = 242

        Lot_MustBeSpecified = 261
        Lot_DoesNotExist = 262

        UNNumber_MustBeSpecified = 281
        UNNumber_DoesNotExist = 282
        UNNumber_TopHazardNotInDangerousGoodsList = 283

        ''' <summary>
        ''' The 301 and 303 messages read from opposite sides. In 301, Lab Smalls are being added to
        ''' other waste. In 303, other waste is being added to a container that already holds Lab
        ''' Smalls.
        ''' </summary>
        LabSmall_LabSmallWasteCannotBeMixedWithNonLabSmallWaste = 301
        LabSmall_UnitAlreadyContainsWasteWithADifferentLabSmallCode = 302
        LabSmall_NonLabSmallWasteCannotBeMixedWithLabSmallWaste = 303
        ''' <summary>
        ''' Codes 304/305 are distinct from 504/505, although they describe similar default label
        ''' format problems. The two pairs have separate messages.
        ''' </summary>
        LabSmall_DefaultInternalLabelFormatNotValid = 304
        LabSmall_DefaultExternalLabelFormatNotValid = 305

        ''' <summary>
        ''' The system parameter codes start at 501, well above the other groups. Code 501 means no
        ''' parameter record exists at all, so codes 502–505 only apply once that record is present.
        ''' </summary>
        SysParams_RecordDoesNotExist = 501
        SysParams_NoDefaultInternalLabelFormat = 502
        SysParams_NoDefaultExternalLabelFormat = 503
        SysParams_DefaultInternalLabelFormatNotValid = 504
        SysParams_DefaultExternalLabelFormatNotValid = 505

        '*********************************************************************************************************************************
        RuntimeError = 999
    End Enum

    ''' <summary>
    ''' Returns display text for a code by matching its number in one Select Case. The input is
    ''' never validated: any Short value is accepted and unknown values fall to the last branch. The
    ''' function never returns Nothing.
    ''' </summary>
    Public Function GetDescriptionForReturnCode(ByVal HazMatReturnCode As Short) As String
        HazMatReturnCode = HazMatReturnCode
        ' Cases are written as numeric literals that copy the enum values. A renumbered enum
        ' member silently stops matching its text.
        Select Case HazMatReturnCode

            Case 1
                Return ("The Container must be specified")
            Case 2
                Return ("The specified Container does not exist")
            Case 3
                Return ("The 'From' Container must be specified")
            Case 4
                Return ("The specified 'From' Container does not exist")
            Case 5
                Return ("The 'To' Container must be specified")
            Case 6
                Return ("The specified 'To' Container does not exist")
            Case 7
                Return ("The specified Container is not empty")
            Case 8
                Return ("The specified Container is empty but not clean")
            Case 9
                Return ("The waste is not compatible with waste already in the Container")
            Case 10
                Return ("Invalid 'Create Container Flag'")
            Case 11
                Return ("The specified Container has been shipped")
            Case 12
                Return ("The specified Container is not for internal use")
            Case 13
                Return ("The number of Container IDs specified does not match the no of Containers to be created.")
            Case 14
                ' The {0} marker is returned unfilled. A caller that wants the container ID shown
                ' must substitute it, for example with String.Format.
                Return ("The Container ({0}) is empty but the Container requires cleaning and has not been cleaned.")

            Case 21
                Return ("The Container Type must be specified")
            Case 22
                Return ("The specified Container Type does not exist")

            Case 41
                Return ("The Storage Location must be specified")
            Case 42
                Return ("The specified Storage Location does not exist")
            Case 43
                Return ("The 'From' Storage Location must be specified")
            Case 44
                Return ("The specified 'From' Storage Location does not exist")
            Case 45
                Return ("The 'To' Storage Location must be specified")
            Case 46
                Return ("The specified 'To' Storage Location does not exist")


            Case 61
                Return ("The Zone must be specified")
            Case 62
                Return ("The specifed Zone does not exist")
            Case 63
                Return ("The 'From' Zone must be specified")
            Case 64
                Return ("The specified 'From' Zone does not exist")
            Case 65
                Return ("The 'To' Zone must be specified")
            Case 66
                Return ("The specified 'To' Zone does not exist")

            Case 81
                Return ("The Profile ID must be specified")
            Case 82
                Return ("The specified Profile ID does not exist")
            Case 83
                Return ("No Profile ID could be determined from the specified Product Code")
            Case 84
                Return ("Classified and Unclassified incompatible")
            Case 85
                Return ("The specified Profile ID is a phantom with no components")
            Case 86
                ' Like code 14, this text carries an unfilled {0} for the profile ID.
                Return ("Profile ID {0} is for Reference only (emission data etc).")
            Case 87
                Return ("The waste is not compatible. Some waste is hazardous and some waste is non-hazardous.")

            Case 101
                Return ("The Product Code must be specified")
            Case 102
                Return ("The specified Product Code does not exist")

            Case 121
                Return ("The Unit Of Measure must be specified")
            Case 122
                Return ("The specified Unit Of Measure does not exist")
            Case 123
                Return ("The specified Unit Of Measure cannot be converted into either the Shipping UOM or the Secondary UOM for the specified Profile ID")

            Case 141
                Return ("The Printer must be specified")
            Case 142
                Return ("The specified Printer does not exist")

            Case 161
                Return ("The Label Format must be specified")
            Case 162
                Return ("The specified Label Format does not exist")
            Case 163
                Return ("The Number Of Labels specified is not valid")
            Case 164
                Return ("Invalid 'Internal / External Label Flag'")
            Case 165
                Return ("The Default Label Format must be specified")
            Case 166
                Return ("The specified Default Label Format does not exist")

            Case 181
                Return ("The Weighing Scale must be specified")
            Case 182
                Return ("The specified Weighing Scale does not exist")
            Case 183
                Return ("Cannot open the communication port to the Weighing Scale")
            Case 184
                Return ("The communications to the Weighing Scale has timed out")
            Case 185
                Return ("Too much data has been received from the Weighing Scale")
            Case 186
                Return ("Error setting the COM Port Settings")
            Case 187
                Return ("The COM Port is not open")
            Case 188
                Return ("Error sending the data")
            Case 189
                Return ("The 'End Of Message' value is not valid")
            Case 190
                Return ("The 'Stability Check' value is not valid")
            Case 191
                Return ("The 'Stability Check Rev' value is not valid")
            Case 192
                Return ("The Weight from the Scale is not valid")
            Case 193
                Return ("The Read from the Scale is not stable")
            Case 194
                Return ("The Bluetooth routine is not enabled yet.")


            Case 201
                Return ("The Waste Quantity must be specified")
            Case 202
                Return ("The Waste Quantity must be greater than 0")
            Case 203
                Return ("Quantified and Unquantified incompatible")
            Case 204
                ' One message is written to fit both outcomes of the load limit check, because
                ' code 204 does not tell them apart.
                Return ("The Weight/Qty exceeds the Load Limit or it could not be determined if the Weight/Qty exceeds the Load Limit.")

            Case 221
                Return ("The Project Reference Number must be specified")
            Case 222
                Return ("The specified Project Reference Number does not exist")

            Case 241
                Return ("The Manufacturing Order Number must be specified")
            Case 242
                Return ("The specified Manufacturing Order Number does not exist")

            Case 261
                Return ("The Lot Number must be specified")
            Case 262
                Return ("The specified Lot Number does not exist")

            Case 281
                Return ("The UN Number must be specified")
            Case 282
                Return ("The specified UN Number does not exist")
            Case 283
                Return ("The Top Hazard UN Number does not exist in the Dangerous Goods List")

            Case 301
                Return ("Lab Smalls cannot be mixed with other Waste")
            Case 302
                Return ("Container contains incompatible Lab Smalls")
            Case 303
                Return ("Container already contains Lab Smalls")
            Case 304
                Return ("The default Internal Lab Small Label Format is not valid")
            Case 305
                Return ("The default Externall Lab Small Label Format is not valid")

            Case 501
                Return ("No System Parameter record has been created")
            Case 502
                Return ("No Default Internal Label Format has been set in the System Parameters")
            Case 503
                Return ("No Default External Label Format has been set in the System Parameters")
            Case 504
                Return ("The Default Internal Label Format in the System Parameters is not valid")
            Case 505
                Return ("The Default External Label Format in the System Parameters is not valid")

            ' Reached for 0 (SUCCESS), 999 (RuntimeError) and any number with no Case.
            Case Else
                ' The & operator turns the Short into text, so input 999 yields "A Description for
                ' HazMat Return Code 999 has not been defined."
                Return ("A Description for HazMat Return Code " & HazMatReturnCode & " has not been defined.")
        End Select

    End Function

End Module
