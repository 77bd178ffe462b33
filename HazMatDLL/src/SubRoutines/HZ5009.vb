' Decides whether a waste code may be added to a storage unit and returns either Success or the
' first rule that failed, as an eHZ5009 code with a message. The one shared async function loads
' the waste master row and can await HZ5011's unit status check, mapping its codes onto this enum.
' It then enforces lab-small separation. If this waste is already in the unit, only the
' unit-of-measure rules apply; otherwise the hazardous-flag rules run, followed by a pairwise
' compatibility test against each other waste in the unit. Because of Option Compare Text, every
' string = comparison in this file ignores case.
Option Compare Text

Namespace SubRoutines
Public Class HZ5009

    ''' <summary>
    ''' The codes are not sequential. Rule failures take their text from
    ''' ReturnCodes.GetDescriptionForReturnCode, keyed by this value, and most failure paths add a
    ''' distinct (Pn) marker to the message.
    ''' </summary>
    Public Enum eHZ5009 As Short
        Success = 0
        RuntimeError = 999
        WasteCode_MustBeSpecified = 81
        WasteCode_DoesNotExist = 82
        StorageUnit_DoesNotExist = 2
        StorageUnit_EmptyButNotCleaned = 8
        StorageUnit_EmptyRequiresCleaningButNotCleaned = 14
        StorageUnit_IncompatibleWaste = 9
        WasteQty_QuantifiedAndUnquantifiedIncompatible = 203
        LabSmall_UnitAlreadyContainsWasteWithADifferentLabSmallCode = 302
        LabSmall_NonLabSmallWasteCannotBeMixedWithLabSmallWaste = 303
        WasteCode_ClassifiedAndUnclassifiedIncompatible = 84
        WasteCode_HazAndNonHazNotAllowed = 87
        LabSmall_LabSmallWasteCannotBeMixedWithNonLabSmallWaste = 301
        StorageUnit_IsShipped = 11
        StorageUnit_NotForInternalUse = 12
    End Enum
    ''' <summary>
    ''' Message is set only on failure paths; success returns leave it unset.
    ''' </summary>
    Public Structure ResultsOfRoutine
        Dim ReturnCode As HZ5009.eHZ5009
        Dim Message As String
    End Structure
    Sub New()

    End Sub

    ''' <summary>
    ''' The checks run in a fixed order and the first failure returns at once, so a unit with
    ''' several problems reports only the earliest. Helper failures and exceptions become
    ''' RuntimeError, while rejections caused by the data get their own codes.
    ''' </summary>
    Public Shared Async Function CheckWasteCompatability(sWasteCode As String,
                          sStorageUnit As String,
                          bIsLabSmall As Boolean,
                          sOriginalUOM As String,
                          sUserID As String,
                          sSite As String,
                          Optional PARAM_PerformWasteSpecificCompatibilityCheck As Boolean = True,
                          Optional PARAM_AllowMixHazAndNonHaz As Boolean = False,
                          Optional PARAM_PromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning As Boolean = False,
                          Optional Perform_HZ5011_CheckStorageUnitStatus As Boolean = True,
                          Optional PARAM_PromptToCleanIfUnitIsEmptyDirtyAndRequiresCleaning As Boolean = False) As Task(Of ResultsOfRoutine)


        ' ReturnCode starts at 0, which is Success, until a path sets it.
        Dim RetVal As New ResultsOfRoutine
        ' Each helper call below reuses this as its output flag, so it must be read straight after
        ' the call that set it.
        Dim bResultIsTrue As Boolean
        Dim bAreCompatible As Boolean
        Dim bOpenedDb As Boolean
        Dim bCloseConnection As Boolean

        Try

            ' Make sure we have what we need

            cString.AssignEmptyStringToNothingString(sWasteCode, True)
            cString.AssignEmptyStringToNothingString(sStorageUnit, True)

            Dim oWasteMaster As HazMat.DataObjects.HZP_Waste_Master
            oWasteMaster = Nothing
            ' The row loaded here supplies the lab-small code and the hazardous flag used later.
            ' If the lookup fails, the check ends as RuntimeError with marker P3.
            mRetVal.r = cWasteMaster.GetRow(sWasteCode, oWasteMaster, Nothing)
            If mRetVal.r.IsValid() = False Then
                RetVal.ReturnCode = eHZ5009.RuntimeError
                RetVal.Message = mRetVal.r.Message & " (P3)"
                Return RetVal
            End If

            ' Check the status of the Storage Unit
            If Perform_HZ5011_CheckStorageUnitStatus Then

                Dim bResultIsFailure As Boolean = False
                ' Both prompt options are passed to HZ5011 unchanged, together with the unit and
                ' the site.
                Dim rrHZ5011 = Await HZ5011.CheckStorageUnitStatus(sStorageUnit,
                                                                   PARAM_PromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning,
                                                                   PARAM_PromptToCleanIfUnitIsEmptyDirtyAndRequiresCleaning, sSite)

                Select Case rrHZ5011.ReturnCode

                    Case HZ5011.eHZ5011Codes.StorageUnit_DoesNotExist
                        RetVal.ReturnCode = eHZ5009.StorageUnit_DoesNotExist
                        bResultIsFailure = True

                    Case HZ5011.eHZ5011Codes.StorageUnit_EmptyRequiresCleaningButNotCleaned
                        RetVal.ReturnCode = eHZ5009.StorageUnit_EmptyRequiresCleaningButNotCleaned
                        bResultIsFailure = True

                        ' Only this failure writes an audit entry, which records the unit and the
                        ' site.
                        cAuditing.cSystemHistory.RecordAttemptedUseOfDirtyUnit(sStorageUnit, sSite, "")

                    Case HZ5011.eHZ5011Codes.RuntimeError
                        RetVal.ReturnCode = eHZ5009.RuntimeError
                        bResultIsFailure = True

                    Case HZ5011.eHZ5011Codes.StorageUnit_IsShipped
                        RetVal.ReturnCode = eHZ5009.StorageUnit_IsShipped
                        bResultIsFailure = True

                    Case HZ5011.eHZ5011Codes.StorageUnit_NotForInternalUse
                        RetVal.ReturnCode = eHZ5009.StorageUnit_NotForInternalUse
                        bResultIsFailure = True

                    ' StorageUnit_NotEmpty below also falls through, so a unit that already holds
                    ' waste goes on to the mixing checks.
                    Case HZ5011.eHZ5011Codes.Success
                        ' Continue to proceed

                    Case HZ5011.eHZ5011Codes.StorageUnit_NotEmpty

                    ' Any HZ5011 code not listed above is treated as a runtime error rather than
                    ' ignored.
                    Case Else
                        RetVal.ReturnCode = eHZ5009.RuntimeError
                        bResultIsFailure = True
                End Select

                If bResultIsFailure Then
                    ' The HZ5011 message is passed on unchanged, without a (Pn) marker.
                    RetVal.Message = rrHZ5011.Message
                    Return RetVal

                End If

            End If

            ' A lab-small addition must not meet non-lab-small waste and must match any lab-small
            ' code already present. An ordinary addition must not meet any lab-small waste.
            If bIsLabSmall Then
                ' If this is a Lab-Small Add Operation
                If Not modCommonFuncs.StorageUnit_CheckIfAnyNonLabSmallWasteAlreadyInUnit(sStorageUnit, bResultIsTrue) Then
                    RetVal.ReturnCode = eHZ5009.RuntimeError
                    RetVal.Message = "HZ5009: Error in StorageUnit_CheckIfAnyNonLabSmallWasteAlreadyInUnit() (P5)"
                    Return RetVal

                End If

                If bResultIsTrue = True Then
                    RetVal.ReturnCode = eHZ5009.LabSmall_LabSmallWasteCannotBeMixedWithNonLabSmallWaste
                    RetVal.Message = ReturnCodes.GetDescriptionForReturnCode(RetVal.ReturnCode) & " (P6)"
                    Return RetVal

                End If
                ' The comparison uses the lab-small code from the waste master row loaded at the
                ' start.
                If Not modCommonFuncs.StorageUnit_CheckIfAnyWasteAlreadyInUnitWithDifferentLabSmallCode(sStorageUnit, oWasteMaster.HZ_LabSmallCode, bResultIsTrue) Then
                    RetVal.ReturnCode = eHZ5009.RuntimeError
                    RetVal.Message = "HZ5009: Error in StorageUnit_CheckIfAnyWasteAlreadyInUnitWithDifferentLabSmallCode() (P7)"
                    Return RetVal

                End If
                If bResultIsTrue = True Then
                    RetVal.ReturnCode = eHZ5009.LabSmall_UnitAlreadyContainsWasteWithADifferentLabSmallCode
                    RetVal.Message = ReturnCodes.GetDescriptionForReturnCode(RetVal.ReturnCode) & " (P8)"
                    Return RetVal

                End If
            Else
                ' If we are not performing a Lab-Small Add Operation
                If Not modCommonFuncs.StorageUnit_CheckIfAnyLabSmallWasteAlreadyInUnit(sStorageUnit, bResultIsTrue) Then
                    RetVal.ReturnCode = eHZ5009.RuntimeError
                    RetVal.Message = "HZ5009: Error in StorageUnit_CheckIfAnyLabSmallWasteAlreadyInUnit() (P9)"
                    Return RetVal
                End If
                If bResultIsTrue = True Then
                    RetVal.ReturnCode = eHZ5009.LabSmall_NonLabSmallWasteCannotBeMixedWithLabSmallWaste
                    RetVal.Message = ReturnCodes.GetDescriptionForReturnCode(RetVal.ReturnCode) & " (P10)"
                    Return RetVal
                End If
            End If

            ' Retrieve the original_uom for any other/existing Waste Code Already in the Storage Unit
            ' (Handles the blank out situation for multible same waste code adds.)
            Dim sPercentageUOM As String = ""
            Dim sRetrieve_OriginalUOM As String = ""
            Dim bPercentageUOM_HasMultiplier As Boolean

            ' When this same waste is already in the unit, the result depends only on the units of
            ' measure. The function returns inside this branch, so the hazardous-flag and
            ' compatibility checks below are skipped.
            If Not StorageUnit_RetrieveTheOriginal_UOM_ForAnyOfThisWasteAlreadyInTheUnit(sStorageUnit, sWasteCode, sRetrieve_OriginalUOM, bResultIsTrue) Then
                RetVal.ReturnCode = eHZ5009.RuntimeError
                RetVal.Message = "HZ5009: Error in StorageUnit_RetrieveTheOriginal_UOM_ForAnyOfThisWasteAlreadyInTheUnit() (P11)"
                Return RetVal
            End If
            If bResultIsTrue = True Then
                ' The percentage UOM is read from system parameters only when an existing entry of
                ' this waste was found.
                If Not SystemParams_Retrieve_PercentageUOM(sPercentageUOM, bPercentageUOM_HasMultiplier) Then
                    RetVal.ReturnCode = eHZ5009.RuntimeError
                    RetVal.Message = "HZ5009: Error in SystemParams_Retrieve_PercentageUOM() (P12)"
                    Return RetVal
                End If
                ' A Waste Quantification UOM and an Unquantifed UOM or Percentage Cannot be mixed within a Storage Unit
                If Not sOriginalUOM.Trim.ToUpper = sRetrieve_OriginalUOM.Trim.ToUpper Then
                    If sOriginalUOM.ToUpper.Trim = sPercentageUOM.ToUpper.Trim Or _
                       sRetrieve_OriginalUOM.ToUpper.Trim = sPercentageUOM.ToUpper.Trim Then
                        ' Either Quantified to Unquantified Waste - Or Percent to Volume/Weight
                        RetVal.ReturnCode = eHZ5009.WasteQty_QuantifiedAndUnquantifiedIncompatible
                        RetVal.Message = ReturnCodes.GetDescriptionForReturnCode(RetVal.ReturnCode) & " (P13)"
                        Return RetVal
                    End If
                    ' This is usually a UOM Conversion
                    RetVal.ReturnCode = eHZ5009.Success
                    Return RetVal
                Else  ' Else the UOM's Are the same
                    RetVal.ReturnCode = eHZ5009.Success
                    Return RetVal
                End If
            End If

            ' Reaching this point means the earlier lookup found none of this waste in the unit.
            Dim OtherWasteCodes As List(Of dblOtherWasteCodesInStorageUnit)
            OtherWasteCodes = Nothing

            Dim sOtherWasteCode As String = ""

            ' Handle Non Mixed Haz and Non-Haz
            If Not PARAM_AllowMixHazAndNonHaz Then
                ' This runs before the unit's contents are read, so a waste flagged "M" is
                ' rejected even when the unit holds nothing else.
                If oWasteMaster.HZ_IsHazardous = "M" Then
                    RetVal.ReturnCode = eHZ5009.WasteCode_ClassifiedAndUnclassifiedIncompatible
                    RetVal.Message = ReturnCodes.GetDescriptionForReturnCode(RetVal.ReturnCode) & " (P14)"
                    Return RetVal
                End If
            End If

            ' This fills OtherWasteCodes, and the list is read only when the flag reports a
            ' result.
            If Not StorageUnit_RetrieveAllOtherWasteCodesInUnit(sStorageUnit, sWasteCode, OtherWasteCodes, bResultIsTrue) Then
                RetVal.ReturnCode = eHZ5009.RuntimeError
                RetVal.Message = "HZ5009: Error in StorageUnit_RetrieveAllOtherWasteCodesInUnit() (P15)"
                Return RetVal
            End If

            If bResultIsTrue = True Then
                ' The loop stops at the first other waste that breaks a rule, so the order of the
                ' list decides which code is reported.
                For iOther As Integer = 0 To OtherWasteCodes.Count - 1
                    sOtherWasteCode = OtherWasteCodes.Item(iOther).HZ_Waste.ToString.Trim

                    If Not PARAM_AllowMixHazAndNonHaz Then
                        If Not OtherWasteCodes.Item(iOther).HZ_IsHazardous Is Nothing Then
                            ' An existing waste flagged "M" fails with P16 before the equality
                            ' test below is reached.
                            If OtherWasteCodes.Item(iOther).HZ_IsHazardous.ToString = "M" Then
                                RetVal.ReturnCode = eHZ5009.WasteCode_ClassifiedAndUnclassifiedIncompatible
                                RetVal.Message = ReturnCodes.GetDescriptionForReturnCode(RetVal.ReturnCode) & " (P16)"
                                Return RetVal
                            End If
                        End If
                        ' A missing flag on an existing waste counts as a mismatch; otherwise the
                        ' two flags must be equal. For example, a new waste flagged A beside one
                        ' flagged B fails with P17.
                        If OtherWasteCodes.Item(iOther).HZ_IsHazardous Is Nothing OrElse
                           Not oWasteMaster.HZ_IsHazardous = OtherWasteCodes.Item(iOther).HZ_IsHazardous Then
                            RetVal.ReturnCode = eHZ5009.WasteCode_HazAndNonHazNotAllowed
                            RetVal.Message = ReturnCodes.GetDescriptionForReturnCode(RetVal.ReturnCode) & " (P17)"
                            Return RetVal
                        End If
                    End If

                    ' Check the detailed waste code compatibility rules
                    If PARAM_PerformWasteSpecificCompatibilityCheck Then
                        ' This also runs when mixing is allowed, unless the caller turns it off.
                        ' Each pair is judged by the helper, using the new waste code and the
                        ' trimmed other code.
                        If Not modCommonFuncs.WasteCode_AreTwoWasteCodesCompatible(sWasteCode, sOtherWasteCode, bAreCompatible) Then
                            RetVal.ReturnCode = eHZ5009.RuntimeError
                            RetVal.Message = "HZ5009: Error in WasteCode_AreTwoWasteCodesCompatible() (P18)"
                            Return RetVal
                        End If
                        If bAreCompatible = False Then
                            RetVal.ReturnCode = eHZ5009.StorageUnit_IncompatibleWaste
                            RetVal.Message = ReturnCodes.GetDescriptionForReturnCode(RetVal.ReturnCode) & " (P19)"
                            Return RetVal
                        End If
                    End If
                Next
            End If

            ' Reached for a unit with no other waste, or one whose other wastes all passed.
            RetVal.ReturnCode = eHZ5009.Success
            Return RetVal

        Catch ex As Exception

            ' Any exception becomes RuntimeError carrying the exception's message, and the Finally
            ' block still runs.
            RetVal.ReturnCode = eHZ5009.RuntimeError
            RetVal.Message = "Exception within 'HZ5009.CheckWasteCompatability()'. Ex = " & ex.Message
            Return RetVal

        Finally

            ' Runs on every return path, including the early returns and the exception handler.
            DisconnectFromHazMatDatabase(bOpenedDb, bCloseConnection)

        End Try

    End Function
End Class
End Namespace
