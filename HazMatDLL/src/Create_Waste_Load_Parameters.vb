' Builds the settings for a waste-load screen from the parameter rows stored for one menu and
' applet name. The method sets the shared controller fields, runs the common initialisation and
' rejects blank inputs. It then fetches the rows through
' modCommonFunctions.AppletParameters_Retrieve and matches each row's name against a fixed set of
' keys, filling local values. On success all of these values are packed into a single
' CreateWasteLoadParameters in MyList. Any failure after initialisation stages a client message on
' FENDELIOModelClass and returns it in sLogData as "type, text".
Imports HazMat.DataObjects

Public Class Create_Waste_Load_Parameters

    Public Function GetCreate_Waste_Load_Parameters(ByRef sLogData As String, _
                ByVal sMenuName As String, _
                ByVal sAppDisplayName As String, _
                ByRef MyList As List(Of CreateWasteLoadParameters) _
                ) As Boolean

        ' MyList is replaced on entry, so a False return always leaves the caller with an empty
        ' list and a True return leaves exactly one element.
        MyList = New List(Of CreateWasteLoadParameters)
        sLogData = ""
        Dim iLogType As Integer = 0

        'Set ModelClass.LogController
        FENDELIOModelClass.LogController = "Create_Waste_Load_Parameters"
        'Set ModelClass.ControllerMethod
        FENDELIOModelClass.ControllerMethod = "GET"
        'Call Standard Controller initialisation procedures
        mRetVal.r = cCommon.FENDELIOControllerInitialialisation(sLogData)
        ' The initialisation and blank-input failures work the same way as in the other
        ' controllers: they are logged, and no client message is staged.
        If Not mRetVal.r.IsValid() Then
            'Initialisation failure
            If mRetVal.r.IsError() Then iLogType = 1 Else iLogType = 2
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, iLogType)
            Return False
        ElseIf sMenuName Is Nothing OrElse sMenuName.Trim() = "" Then
            sLogData = "Require MenuName to proceed"
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, 2)
            Return False
        ElseIf sAppDisplayName Is Nothing OrElse sAppDisplayName.Trim() = "" Then
            sLogData = "Require AppDisplayName to proceed"
            FENDELIOWebCommonFunctions.WriteToLog(sLogData, 2)
            Return False
        Else

            Dim rAllParamDetails As New List(Of HZP_MobileMenusAppletDetails)

            ' Clears any client message that an earlier call left on the shared model class,
            ' before this call may set its own.
            FENDELIOModelClass.sClientMessageText = ""
            FENDELIOModelClass.iClientMessageType = 0

            ' Do validations
            If (Not modCommonFunctions.AppletParameters_Retrieve(sMenuName, _
                                                                 sAppDisplayName, _
                                                                 rAllParamDetails _
                                                            )) Then
                ' The message text and type are set first so they are already in place when
                ' Get_Message_Attributes fills the local type and text. Those two are then joined
                ' into sLogData, for example "2, <text>".
                FENDELIOModelClass.sClientMessageText = ResourcesOld.Parameter_ERROR_RetrievingParams & " " & ResourcesOld.Program_WillNowEnd
                FENDELIOModelClass.iClientMessageType = 2
                Dim sClientMessageText As String = ""
                Dim sClientMessageType As String = ""
                mRetVal.r = FENDELIOHazCommonFunctions.Get_Message_Attributes(sClientMessageType, sClientMessageText)
                sLogData = sClientMessageType.Trim() + ", " + sClientMessageText
                Return False
            ElseIf rAllParamDetails Is Nothing OrElse Not rAllParamDetails.Count > 0 Then
                FENDELIOModelClass.sClientMessageText = "No parameter details for the selected criteria"
                FENDELIOModelClass.iClientMessageType = 2
                Dim sClientMessageText As String = ""
                Dim sClientMessageType As String = ""
                mRetVal.r = FENDELIOHazCommonFunctions.Get_Message_Attributes(sClientMessageType, sClientMessageText)
                sLogData = sClientMessageType.Trim() + ", " + sClientMessageText
                Return False
            Else

                ' Assigning Nothing to a Boolean gives False. Each flag therefore stays False
                ' unless a matching row sets it.
                Dim bPromptSampleRef As Boolean = Nothing
                Dim bPromptProjectRef As Boolean = Nothing
                Dim bPromptWasteCode As Boolean = Nothing
                Dim bPromptManuOrder As Boolean = Nothing
                Dim bPromptLot As Boolean = Nothing
                Dim sProductCode As String = ""
                Dim sWasteCode As String = ""
                Dim sProjectRef As String = ""
                Dim sManuOrderNo As String = ""
                Dim sLotNo As String = ""
                Dim sStorageUnit As String = ""
                Dim sStorageLocation As String = ""
                Dim sSite As String = ""
                Dim sWasteZone As String = ""
                ' The quantity defaults to the text "0", so when no WASTEQTY row exists it later
                ' converts to the decimal 0 rather than to Nothing.
                Dim sWasteQty As String = "0"
                Dim decParamWasteQty As Decimal = Nothing
                Dim sParamWasteUOM As String = ""
                Dim bParamFLAGAutoCreateStorageUnit As Boolean = Nothing
                Dim sParamStorageUnitType As String = ""
                Dim bParamStorageUnitTypeConfirm As String = False
                Dim sParamDefaultPrinter As String = ""
                Dim sParamLabelType As String = ""
                ' The label count defaults to 1. It stays 1 when NUMOFLABELS is absent or cannot
                ' be converted.
                Dim iParamNoOfLabels As Integer = 1
                Dim sParamLabelFormat As String = ""
                Dim bParamIsLabSmall As Boolean = Nothing
                Dim sParamSampleRef As String = ""
                Dim sParamPreAssignedTrackingID As String = ""
                Dim bParamActivatingUnquantified As Boolean = Nothing
                Dim bParamUseScales As Boolean = Nothing
                Dim bParamInspection As Boolean = Nothing
                Dim bHideScalesButton As Boolean = Nothing
                Dim bParamPrinterMayNotBeChanged As Boolean = Nothing
                Dim bParamWasteQtyMayNotBeChanged As Boolean = Nothing
                Dim bParamWasteUOMMayNotBeChanged As Boolean = Nothing
                Dim bParamOfferToReprint As Boolean = Nothing
                Dim bParamPromptForWasteDate As Boolean = Nothing
                Dim bParamSetSampleNoForTrackedItem As Boolean = Nothing
                Dim sParamMOVE_TO_ZONE As String = ""
                Dim sParamTO_ZONE_TERM As String = ""
                ' These flags default to True or False as shown, which applies when their row is
                ' absent. Once a row is present, its value decides, so a present row that is not
                ' "YES" turns a True default into False.
                Dim bPARAMSetTrackingIDDateReceived As Boolean = True
                Dim bPARAMPerformWasteSpecificCompatibilityCheck As Boolean = True
                Dim bPARAMAllPrintersForSite As Boolean = False
                Dim bPARAMSetUnitsTopHazardAndLastWaste As Boolean = False
                Dim bPARAMShowWasteCodeB4Desc As Boolean = True
                Dim bPARAMLimitToInHouseWaste As Boolean = False
                ' Each NARTemp string is set in the same step as its matching value. It is
                ' exported separately under the gs names without the Param prefix.
                Dim sNARTempProductCode As String = ""
                Dim sNARTempWasteCode As String = ""
                Dim sNARTempProjectRef As String = ""
                Dim sNARTempManuOrderNo As String = ""
                Dim sNARTempLotNo As String = ""
                Dim sNARTempSampleRef As String = ""
                Dim sNARTempStorageUnit As String = ""
                Dim sNARTempStorageLocation As String = ""
                Dim sNARTempSite As String = ""
                Dim sNARTempWasteZone As String = ""
                Dim sNARTempDefaultPrinter As String = ""
                Dim sNARTempStorageUnitType As String = ""
                Dim sExtraParamsUnrecognised As String = ""
                ' The message type stays Nothing when every parameter name is recognised. It
                ' becomes 2 when at least one name is not.
                Dim iClientMessageType As Integer?
                Dim sClientMessageText As String

                Dim sSearchForParamValue As String = ""
                Dim sParamName As String = ""
                Dim outi As Integer

                sSearchForParamValue = rAllParamDetails(0).HZ_ParamValue.ToString.Trim.ToUpper

                ' Rows are processed in list order. For string values and for flags assigned with
                ' "=", the last row with a given name wins. For flags that are only ever set to
                ' True, any one "YES" row keeps them True.
                For outi = 0 To rAllParamDetails.Count - 1
                    sParamName = rAllParamDetails(outi).HZ_ParamName.ToString().Trim.ToUpper

                    ' Names are trimmed and upper-cased before matching, so " promptLot " matches
                    ' PROMPTLOT.
                    Select Case sParamName

                        'PROMPTs
                        Case "PROMPTSAMPLEREF"
                            ' The PROMPT flags also upper-case the value, so "yes" and "Yes" both
                            ' count.
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim.ToUpper = "YES" Then
                                bPromptSampleRef = True
                            End If
                        Case "PROMPTPROJECTREF"
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim.ToUpper = "YES" Then
                                bPromptProjectRef = True
                            End If
                        Case "PROMPTWASTECODE"
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim.ToUpper = "YES" Then
                                bPromptWasteCode = True
                            End If
                        Case "PROMPTMANUORDER"
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim.ToUpper = "YES" Then
                                bPromptManuOrder = True
                            End If
                        Case "PROMPTLOT"
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim.ToUpper = "YES" Then
                                bPromptLot = True
                            End If

                            'Set VALUES

                        Case "PRODUCTCODE"
                            ' Values for these keys keep their case and are only trimmed.
                            sProductCode = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                            sNARTempProductCode = sProductCode
                        Case "WASTECODE"
                            sWasteCode = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                            sNARTempWasteCode = sWasteCode
                        Case "PROJECTREF"
                            sProjectRef = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                            sNARTempProjectRef = sProjectRef
                        Case "MANUORDER"
                            sManuOrderNo = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                            sNARTempManuOrderNo = sManuOrderNo
                        Case "LOTNUM"
                            sLotNo = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                            sNARTempLotNo = sLotNo
                        Case "SAMPLEREF"
                            sParamSampleRef = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                            sNARTempSampleRef = sParamSampleRef
                        Case "STORAGEUNIT"
                            sStorageUnit = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                            sNARTempStorageUnit = sStorageUnit
                        Case "STORAGELOCATION"
                            sStorageLocation = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                            sNARTempStorageLocation = sStorageLocation
                        Case "SITE"
                            sSite = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                            sNARTempSite = sSite
                        Case "WASTEZONE"
                            sWasteZone = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                            sNARTempWasteZone = sWasteZone
                        Case "WASTEQTY"
                            ' The quantity is kept as text here and converted to a decimal after
                            ' the loop.
                            sWasteQty = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                        Case "WASTEUOM"
                            sParamWasteUOM = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                        Case "AUTOSTORAGEUNIT"
                            ' AUTOSTORAGEUNIT upper-cases its value like the PROMPT keys do.
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim.ToUpper = "YES" Then
                                bParamFLAGAutoCreateStorageUnit = True
                            End If
                        Case "STORAGEUNITTYPE"
                            sParamStorageUnitType = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                            sNARTempStorageUnitType = sParamStorageUnitType
                        Case "PRINTER"
                            sParamDefaultPrinter = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                            sNARTempDefaultPrinter = sParamDefaultPrinter
                        Case "LABELTYPE"
                            sParamLabelType = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim
                        Case "NUMOFLABELS"
                            Try
                                ' Any exception thrown while converting falls back to 1. Examples
                                ' are a non-numeric value, an empty value, or a number outside the
                                ' Int16 range such as 40000; a value of "3" gives 3.
                                iParamNoOfLabels = Convert.ToInt16(cString.CStrEx(rAllParamDetails(outi).HZ_ParamValue.ToString.Trim, ""))
                            Catch ex As Exception
                                iParamNoOfLabels = 1
                            End Try
                        Case "LABELFORMAT"
                            sParamLabelFormat = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim

                        Case "LABSMALL"
                            ' Unlike the PROMPT keys, these comparisons do not upper-case the
                            ' value. Only "YES" in capitals, after trimming, sets the flag, and
                            ' "yes" leaves it False.
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES" Then
                                bParamIsLabSmall = True
                            End If
                        Case "USESCALES"
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES" Then
                                bParamUseScales = True
                            End If
                        Case "INSPECTION"
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES" Then
                                bParamInspection = True
                            End If
                        Case "HIDESCALESBUTTON"
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES" Then
                                bHideScalesButton = True
                            End If
                        Case "PRINTERMAYNOTCHANGE"
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES" Then
                                bParamPrinterMayNotBeChanged = True
                            End If
                        Case "WASTEUOMMAYNOTCHANGE"
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES" Then
                                bParamWasteUOMMayNotBeChanged = True
                            End If
                        Case "WASTEQTYMAYNOTCHANGE"
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES" Then
                                bParamWasteQtyMayNotBeChanged = True
                            End If
                        Case "CONFIRMUNITTYPE"
                            ' These keys assign the comparison result directly instead of only
                            ' setting True. A later row can therefore turn the flag back to False.
                            bParamStorageUnitTypeConfirm = (rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES")
                        Case "OFFERTOREPRINT"
                            bParamOfferToReprint = (rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES")
                        Case "PROMPTFORWASTEDATE"
                            bParamPromptForWasteDate = (rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES")
                        Case "SETSAMPLENO"
                            If rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES" Then
                                bParamSetSampleNoForTrackedItem = True
                            End If

                        Case "MOVE_TO_ZONE"
                            ' The zone values are upper-cased as well as trimmed.
                            sParamMOVE_TO_ZONE = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim.ToUpper
                        Case "TO_ZONE_TERM"
                            sParamTO_ZONE_TERM = rAllParamDetails(outi).HZ_ParamValue.ToString.Trim.ToUpper

                        ' A Case can be an expression, so this key is compared in upper case as
                        ' "SETWASTEDATERECEIVED", the same form as the upper-cased row names.
                        Case "SetWasteDateReceived".ToUpper
                            bPARAMSetTrackingIDDateReceived = (rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES")
                        Case "WasteCompatibility".ToUpper
                            bPARAMPerformWasteSpecificCompatibilityCheck = (rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES")
                        Case "AllPrintersForSite".ToUpper
                            bPARAMAllPrintersForSite = (rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES")

                        Case "SetTopHazLastWaste".ToUpper
                            bPARAMSetUnitsTopHazardAndLastWaste = (rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES")
                        Case "ShowWasteCodeB4Desc".ToUpper
                            bPARAMShowWasteCodeB4Desc = (rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES")
                        Case "LimitToInHouseWaste".ToUpper
                            bPARAMLimitToInHouseWaste = (rAllParamDetails(outi).HZ_ParamValue.ToString().Trim = "YES")

                        Case Else
                            ' Unmatched names are collected in their original case, separated by
                            ' commas. For example, rows named "Foo" and "Bar" give "Foo, Bar".
                            If sExtraParamsUnrecognised.Length > 0 Then
                                sExtraParamsUnrecognised += ", " + rAllParamDetails(outi).HZ_ParamName.ToString().Trim
                            Else
                                sExtraParamsUnrecognised = rAllParamDetails(outi).HZ_ParamName.ToString().Trim
                            End If
                    End Select
                Next

                ' Unrecognised names do not fail the call. They only produce a type 2 message
                ' carried inside the returned object.
                If sExtraParamsUnrecognised Is Nothing OrElse sExtraParamsUnrecognised.Trim() = "" Then
                    iClientMessageType = Nothing
                    sClientMessageText = ""
                Else
                    iClientMessageType = 2
                    sClientMessageText = ResourcesOld.Parameter_ERROR_UnexpectedParams + ":" + sExtraParamsUnrecognised
                End If

                ' Convert to numeric
                Dim decTempParamWasteQty As Nullable(Of Decimal)
                'Need to double check that decTempWasteQty is valid
                Try
                    ' Convert.ToDecimal uses the current culture. With a "." decimal separator,
                    ' "2.5" becomes 2.5, while text that cannot be parsed gives Nothing instead of
                    ' an exception. The string form is still passed on unchanged.
                    decTempParamWasteQty = Convert.ToDecimal(sWasteQty)
                Catch ex As Exception
                    decTempParamWasteQty = Nothing
                End Try
                Dim iNoOfLabels As Nullable(Of Integer)
                'Need to double check that iNoOfLabels is valid
                Try
                    ' Converting an Integer to Int32 cannot throw, so iNoOfLabels always ends up
                    ' equal to iParamNoOfLabels.
                    iNoOfLabels = Convert.ToInt32(iParamNoOfLabels)
                Catch ex As Exception
                    iNoOfLabels = Nothing
                End Try

                ' One object carries every parsed setting together with the unrecognised-parameter
                ' message back to the caller.
                MyList.Add(New CreateWasteLoadParameters() _
                    With {.gbParamPromptForSampleRef = bPromptSampleRef _
                    , .gbParamPromptForProjectRef = bPromptProjectRef _
                    , .gbParamPromptForWasteCode = bPromptWasteCode _
                    , .gbParamPromptForManuOrder = bPromptManuOrder _
                    , .gbParamPromptForLot = bPromptLot _
                    , .gsParamProdCode = sProductCode _
                    , .gsParamWasteCode = sWasteCode _
                    , .gsParamProjectRef = sProjectRef _
                    , .gsParamManuOrderNo = sManuOrderNo _
                    , .gsParamLot = sLotNo _
                    , .gsParamStorageUnit = sStorageUnit _
                    , .gsParamStorageLocation = sStorageLocation _
                    , .gsParamSite = sSite _
                    , .gsParamWasteZone = sWasteZone _
                    , .gsParamWasteQty = sWasteQty _
                    , .gdecParamWasteQty = decTempParamWasteQty _
                    , .gsParamUOM = sParamWasteUOM _
                    , .gbParamFLAGAutoCreateStorageUnit = bParamFLAGAutoCreateStorageUnit _
                    , .gsParamStorageUnitType = sParamStorageUnitType _
                    , .gbParamStorageUnitTypeConfirm = bParamStorageUnitTypeConfirm _
                    , .gsParamPrinterName = sParamDefaultPrinter _
                    , .gsParamFLAGInternalExternalLabel = sParamLabelType _
                    , .giParamNoOfLabels = iNoOfLabels _
                    , .gsParamLabelFormatName = sParamLabelFormat _
                    , .gbParamIsLabSmall = bParamIsLabSmall _
                    , .gsParamSampleRef = sParamSampleRef _
                    , .gsParamPreAssignedTrackingID = sParamPreAssignedTrackingID _
                    , .gbParamActivatingUnquantified = bParamActivatingUnquantified _
                    , .gbParamUseScales = bParamUseScales _
                    , .gbParamInspection = bParamInspection _
                    , .gbHideScalesButton = bHideScalesButton _
                    , .gbParamPrinterMayNotBeChanged = bParamPrinterMayNotBeChanged _
                    , .gbParamWasteQtyMayNotBeChanged = bParamWasteQtyMayNotBeChanged _
                    , .gbParamWasteUOMMayNotBeChanged = bParamWasteUOMMayNotBeChanged _
                    , .gbParamOfferToReprint = bParamOfferToReprint _
                    , .gbParamPromptForWasteDate = bParamPromptForWasteDate _
                    , .gbParamSetSampleNoForTrackedItem = bParamSetSampleNoForTrackedItem _
                    , .gsParamMOVE_TO_ZONE = sParamMOVE_TO_ZONE _
                    , .gsParamTO_ZONE_TERM = sParamTO_ZONE_TERM _
                    , .gbParamSetTrackingIDDateReceived = bPARAMSetTrackingIDDateReceived _
                    , .gbPARAMPerformWasteSpecificCompatibilityCheck = bPARAMPerformWasteSpecificCompatibilityCheck _
                    , .gbPARAMAllPrintersForSite = bPARAMAllPrintersForSite _
                    , .gbPARAMSetUnitsTopHazardAndLastWaste = bPARAMSetUnitsTopHazardAndLastWaste _
                    , .gbPARAMShowWasteCodeB4Desc = bPARAMShowWasteCodeB4Desc _
                    , .gbPARAMLimitToInHouseWaste = bPARAMLimitToInHouseWaste _
                    , .gsProductCode = sNARTempProductCode _
                    , .gsWasteCode = sNARTempWasteCode _
                    , .gsProjectRef = sNARTempProjectRef _
                    , .gsManuOrderNo = sNARTempManuOrderNo _
                    , .gsLotNo = sNARTempLotNo _
                    , .gsSampleRef = sNARTempSampleRef _
                    , .gsStorageUnit = sNARTempStorageUnit _
                    , .gsStorageLocation = sNARTempStorageLocation _
                    , .gsSite = sNARTempSite _
                    , .gsWasteZone = sNARTempWasteZone _
                    , .gsDefaultPrinter = sNARTempDefaultPrinter _
                    , .gsStorageUnitType = sNARTempStorageUnitType _
                    , .sClientMessageText = sClientMessageText _
                    , .iClientMessageType = iClientMessageType _
                        })
                Return True

            End If

        End If

    End Function

End Class
