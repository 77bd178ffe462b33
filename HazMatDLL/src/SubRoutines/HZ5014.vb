Option Compare Text

Imports HazMat.DataObjects

Namespace SubRoutines
    ''' <summary>
    ''' Option Compare Text makes string comparisons in this file case-insensitive.
    ''' </summary>
    Public Class HZ5014

        Public Enum eLevelToProcess As Short
            ProcessUnitLevel
        End Enum

#Region "Methods"

        ''' <summary>
        ''' The most hazardous UN number and waste code are found and saved on the unit. The last
        ''' waste is also updated unless the unit is a lab pack. The string and status parameters
        ''' are ByVal, so assigning to them never reaches the caller. Results go back only through
        ''' the returned ResponseMessage.
        ''' </summary>
        Public Shared Async Function AnalyseStorageUnitHazard(ByVal PARAM_TypeOfClassification As cEnums.eTypeOfClassification,
                                                              ByVal sStorageUnit As String,
                                                              ByVal iStatusCode As Short,
                                                              ByVal sStatusMessage As String,
                                                              ByVal sMostHazardousUNNumber As String,
                                                              ByVal sMostHazardousWasteCode As String,
                                                              Optional ByVal PARAM_UnitIsSourceOrTarget As cEnums.eIsSourceOrTarget = cEnums.eIsSourceOrTarget.NotSpecified,
                                                              Optional ByVal WhatIfWaste As String = Nothing,
                                                              Optional ByVal DebugInfo As String = "") As Task(Of HZ5010.ResponseMessage)

            Dim objResponseToCaller As New HZ5010.ResponseMessage

            ' clear values, just to be sure
            sMostHazardousUNNumber = ""
            ' Both are cleared, so values passed in by the caller are always ignored.
            sMostHazardousWasteCode = ""

            ' Clean up strings
            cString.AssignEmptyStringToNothingString(sStorageUnit, True)

            Try

                ' If sStorageUnit were still Nothing, Trim would throw, and the Catch would report
                ' RuntimeError.
                If sStorageUnit.Trim = "" Then
                    objResponseToCaller.iStatusCode = ReturnCodes.CODES.StorageUnit_MustBeSpecified
                    objResponseToCaller.sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(objResponseToCaller.iStatusCode)
                    Return objResponseToCaller
                End If

                ' Check if this is ReClassify or DontReClassify
                Select Case PARAM_TypeOfClassification
                    ' Nothing happens in this branch. The actual choice is made by the check on
                    ' ManuallyClassifyMixedWasteUnits further down.
                    Case cEnums.eTypeOfClassification.ReClassify
                        ' Check if we have a Mixed Waste Classification set up or if we should be basing our classification
                        ' on something else. One site has chosen to use its own "Mixed Waste Classification" in the code.
                        ' Another site has chosen to not use a Mixed Waste Classification and instead decide the Top Hazard based purely
                        ' on which Waste is the most hazardous. We use the [System Parameters] table to determine which route to go down but
                        ' this could also be done programatically.

                        If cSysParams.ManuallyClassifyMixedWasteUnits() = True Then
                            ' This site HAS chosen to classify Mixed and Partial waste manually
                            ' do nothing here anymore, just use the passed parameters
                        Else
                            ' This site HAS elected to NOT manually classify mixed wastes, so we simply use the most hazardous waste here

                        End If

                    ' The stored values are read, not recomputed. They only feed the lab-pack step
                    ' below.
                    Case cEnums.eTypeOfClassification.DontReClassify
                        ' Retrieve current top hazard and last waste from db
                        Dim objUnitGet As New cUnit.UnitFieldList(cUnit.eHZT_Storage_Units.HZ_LastWaste,
                                                                  cUnit.eHZT_Storage_Units.HZ_TopHazard) ' UnitFieldList
                        Dim objUnitGetValues As HZP_Storage_Units = Nothing
                        mRetVal.r = cUnit.GetRow(sStorageUnit, objUnitGetValues, objUnitGet)

                        If mRetVal.r.IsValid = False Then
                            ' Not correct - error
                            objResponseToCaller.iStatusCode = ReturnCodes.CODES.RuntimeError
                            objResponseToCaller.sStatusMessage = "[HZ5014.AnalyseStorageUnitHazard(2.0)] - " & mRetVal.r.Message
                            Return objResponseToCaller
                        Else
                            ' Retrieve the top hazard and last waste from the row retrieved
                            sMostHazardousWasteCode = objUnitGetValues.HZ_LastWaste
                            sMostHazardousUNNumber = objUnitGetValues.HZ_TopHazard
                        End If

                End Select

                ' Recalculation runs when the classification is 0, or for ReClassify when the site
                ' does not classify mixed waste manually. DontReClassify always skips it.
                If PARAM_TypeOfClassification = 0 _
                        OrElse (PARAM_TypeOfClassification = cEnums.eTypeOfClassification.ReClassify AndAlso cSysParams.ManuallyClassifyMixedWasteUnits() = False) Then
                    Dim objRsMostHazardousWasteHazardClass As System.Collections.Generic.List(Of HZP_Waste_Master_UNNumber) = Nothing
                    ' Only the first row is used, so the query's order decides which waste counts
                    ' as most hazardous. WhatIfWaste is passed to the query as well.
                    If IMECdb.ExecuteQuery(Of HZP_Waste_Master_UNNumber)(SQLs.Query.StorageUnit_RetrieveTopHazWasteCodesinStorageUnit(sStorageUnit, WhatIfWaste), objRsMostHazardousWasteHazardClass, "U") = False Then
                        objResponseToCaller.iStatusCode = ReturnCodes.CODES.RuntimeError
                        objResponseToCaller.sStatusMessage = "[HZ5014.AnalyseStorageUnitHazard(8.0)] - " & My.Resources.ResourcesNew.ERROR_Retrieving_Hazard_Class_data_for_Unit
                        Return objResponseToCaller
                    Else
                        If Not objRsMostHazardousWasteHazardClass Is Nothing AndAlso objRsMostHazardousWasteHazardClass.Count > 0 Then
                            ' We successfully retrieved a row
                            sMostHazardousWasteCode = objRsMostHazardousWasteHazardClass(0).HZ_Waste.ToString
                            sMostHazardousUNNumber = objRsMostHazardousWasteHazardClass(0).HZ_UNNumber
                            ' With no WhatIfWaste this is a real run and the top hazard is
                            ' written. In a what-if run nothing is saved, and the response's
                            ' sMostHazardousUNNumber stays unset.
                            If String.IsNullOrEmpty(WhatIfWaste) Then
                                '
                                ' update top hazard because of issue in manages
                                ' we won't update if in what-if scenario - it's just a check, not an update
                                Dim bUpdated As Boolean = Await SQLs.Update.StorageUnit_SetTopHazard(sStorageUnit,
                                                                                               sMostHazardousUNNumber)
                                If bUpdated = False Then
                                    ' something's wrong, we couldn't update it for some reason
                                    objResponseToCaller.iStatusCode = ReturnCodes.CODES.RuntimeError
                                    objResponseToCaller.sStatusMessage = "[HZ5014.AnalyseStorageUnitHazard(9.0)] - SQL Error setting Top Hazard"
                                    Return objResponseToCaller
                                Else
                                    ' else successfully updated top hazard
                                    objResponseToCaller.sMostHazardousUNNumber = sMostHazardousUNNumber

                                End If
                            End If
                        Else
                            ' No rows means there is no hazardous waste to report, so the stored
                            ' top hazard is set to null, except in a what-if run.
                            sMostHazardousWasteCode = Nothing
                            sMostHazardousUNNumber = Nothing
                            Dim bUpdated As Boolean = Not String.IsNullOrEmpty(WhatIfWaste) OrElse Await SQLs.Update.StorageUnit_SetTopHazardNull(sStorageUnit)
                            If bUpdated = False Then
                                ' something's wrong, we couldn't update it for some reason
                                objResponseToCaller.iStatusCode = ReturnCodes.CODES.RuntimeError
                                objResponseToCaller.sStatusMessage = "[HZ5014.AnalyseStorageUnitHazard(9.0)] - SQL Error setting Top Hazard Null"
                                Return objResponseToCaller
                            Else
                                ' else successfully updated top hazard
                                objResponseToCaller.sMostHazardousUNNumber = Nothing

                            End If
                        End If
                    End If
                End If

                ' Check to see if we need to change the waste hazard class assigned to the entire container(unit)
                mRetVal.r = cUnit.IsLabPack(sStorageUnit)
                If mRetVal.r.IsError = True Then
                    ' Error occurred
                    objResponseToCaller.iStatusCode = ReturnCodes.CODES.RuntimeError
                    objResponseToCaller.sStatusMessage = "[HZ5014.AnalyseStorageUnitHazard(10.0)] - " & My.Resources.ResourcesNew.ERROR_Determining_if_Unit_is_Lab_Pack
                    Return objResponseToCaller
                ElseIf mRetVal.r.IsValid = False AndAlso mRetVal.r.IsInvalid = True Then
                    ' This Unit is NOT a Lab Pack, so we update the container's Waste Group ID with that of the Last Waste inserted

                    Dim sWasteCode As String = ""

                    ' The most hazardous waste code is preferred. Otherwise the waste code is
                    ' taken from the unit's tracked item.
                    If Not String.IsNullOrEmpty(sMostHazardousWasteCode) Then
                        sWasteCode = sMostHazardousWasteCode
                    Else
                        mRetVal.r = cTrackedItem.GetWasteCodeOfTrackedItemByUnit(sStorageUnit, sWasteCode)
                        If mRetVal.r.IsError = True Then
                            objResponseToCaller.iStatusCode = ReturnCodes.CODES.RuntimeError
                            objResponseToCaller.sStatusMessage = "[HZ5014.AnalyseStorageUnitHazard(11.0)] - " & My.Resources.ResourcesNew.ERROR_Getting_Waste_in_Unit
                            Return objResponseToCaller
                        End If
                    End If

                    ' If no waste code is found, the last waste is left as it is and the
                    ' response's sMostHazardousWasteCode stays unset.
                    If sWasteCode = "" Then
                        'nop
                    Else
                        Dim bUpdated As Boolean = Not String.IsNullOrEmpty(WhatIfWaste) OrElse Await SQLs.Update.StorageUnit_SetLastWaste(sStorageUnit, sWasteCode)
                        If bUpdated = False Then
                            ' something's wrong, we couldn't update it for some reason
                            objResponseToCaller.iStatusCode = ReturnCodes.CODES.RuntimeError
                            objResponseToCaller.sStatusMessage = "[HZ5014.AnalyseStorageUnitHazard(12.0)] - SQL Error setting setting Last Waste of Unit"
                            Return objResponseToCaller
                        Else
                            objResponseToCaller.sMostHazardousWasteCode = sWasteCode
                            ' else successfully updated last waste
                        End If
                    End If
                End If

                ' On success sStatusMessage is left unset.
                objResponseToCaller.iStatusCode = ReturnCodes.CODES.SUCCESS
                Return objResponseToCaller

            Catch ex As Exception
                ' add error handling to this function - otherwise crashes nastily
                objResponseToCaller.iStatusCode = ReturnCodes.CODES.RuntimeError
                objResponseToCaller.sStatusMessage = "Exception within [HZ5014.AnalyseStorageUnitHazard(13.0). Ex = " & ex.Message
                Return objResponseToCaller

            End Try

        End Function

#End Region

    End Class
End Namespace
