' Checks a waste-creation request, creates the waste, then does follow-up work on the units it
' created. PostGenerate_Create_Waste first copies fields from the request object into locals. Each
' optional field is read inside its own Try, so a missing nested object leaves a default value.
' Before anything is created it runs two gates: the creation zone must allow the waste, and
' CheckLabSmallCode must pass. It then chooses a target-unit mode and awaits HZ5010.CreateWaste.
' After creation it can move each created unit to another zone, with ageing and history updates,
' and can write a sample number from GenerateSampleNumber onto the tracking ID. Every outcome
' becomes Msg_Action entries in the returned list, plus a log line.
Imports System.Threading.Tasks
Imports HazMat.DataObjects
Imports HazMat.DataObjects.HelperObjects
Imports System.Globalization
Imports HazMat.Utils
Imports HazMatDLL.SubRoutines
Imports HazMatDLL.SQLs
Imports HazMatDLL.SubRoutines.HZ5024
Imports HazMatDLL.cAuditing
Imports HazMatDLL.cZone
Imports HazMatDLL.SubRoutines.HZ5010

''' <summary>
''' Has no fields of its own; the results of zone checks and sample-number generation are stored in
''' mRetVal, which is declared outside this class.
''' </summary>
Public Class Generate_Create_Waste

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal; for example
    ''' O'Brien becomes O''Brien. Nothing becomes an empty string, so a missing value does not throw
    ''' here.
    ''' </summary>
    Private Shared Function SqlText(ByVal sValue As String) As String
        If sValue Is Nothing Then Return ""
        Return sValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' The return value and bSuccess mean different things. False means a lookup failed and a
    ''' critical box is set. True with bSuccess False means a business rule rejected the request,
    ''' and sMsg explains why. True with bSuccess True means the request may go ahead. eType is only
    ''' ever set to Valid here.
    ''' </summary>
    Private Function CheckLabSmallCode(ByRef bSuccess As Boolean, _
                                       ByRef sMsg As String, _
                                       ByRef eAction_Box As cEnums.eAction_Box, _
                                       ByRef eType As eRetval, _
                                       gbParamIsLabSmall As Boolean, _
                                       gsUOM As String, _
                                       gsWasteCode As String, _
                                       wasteObject As HZP_Waste_Master, _
                                       gdecWasteQuantity As Decimal, _
                                       gsStorageUnitType As String, _
                                       storageUnitTypeObject As HZP_Storage_Unit_Types, _
                                       gsStorageUnit As String, _
                                       storageUnitObject As HZP_Storage_Units, _
                                       gsSite As String
                                       ) As Boolean

        ' The outputs are reset first, so a message or box left in the caller's variables is never
        ' returned by mistake.
        eType = eRetval.Valid
        sMsg = ""
        eAction_Box = cEnums.eAction_Box.NotSet


        Dim bLSmall As Boolean
        Dim sLSmallUOM As String = ""
        Dim decLSmall As Decimal

        ' The Lab Small threshold is zero when the waste profile has no quantity, or when reading
        ' it throws. With a zero threshold, any positive waste quantity fails the comparisons
        ' below.
        With wasteObject
            bSuccess = True
            Try
                If .HZ_LabSmallQty.HasValue Then
                    decLSmall = .HZ_LabSmallQty.Value
                Else
                    decLSmall = New Decimal
                End If
            Catch ex As Exception
                decLSmall = New Decimal
            End Try
        End With

        ' Only the quantity checks depend on the Lab Small option. The storage-unit-type code
        ' check further down runs whether or not the option is set.
        If gbParamIsLabSmall Then

            ' VB string equality treats Nothing as equal to an empty string, so a missing code is
            ' rejected here too.
            If wasteObject.HZ_LabSmallCode = "" Then

                sMsg = "This Record Waste option requires a Lab Small Code to be specified." & vbCrLf & vbCrLf & "There is no Lab Small Code associated with the Waste being recorded here."
                eAction_Box = cEnums.eAction_Box.ExclamationOKOnly
                bSuccess = False
                Return True

            Else

                Dim bUOM_KgsExists As Boolean

                ' The threshold is taken to be in the kilogram symbol from the system parameters.
                ' This call fills sLSmallUOM and reports whether that symbol is configured.
                If SystemParams_Retrieve_UOMSymbol_For_Kilograms(sLSmallUOM, bUOM_KgsExists) = False Then

                    sMsg = "Error accessing the System Parameters to determine the symbol used to represent kilograms."
                    eAction_Box = cEnums.eAction_Box.CriticalOKOnly
                    Return False

                Else

                    If bUOM_KgsExists Then

                        ' The units are compared trimmed and case-insensitively. When they match,
                        ' the quantities are compared directly further down, with no conversion.
                        If sLSmallUOM.Trim.ToUpper <> gsUOM.Trim.ToUpper Then

                            Dim bCanConvertLSmallUOMtoGrossWtUOM As Boolean
                            Dim dWasteQty_in_LSmallUOM As Decimal

                            ' First tries converting from the Lab Small unit to the waste unit.
                            ' The factor it returns is used as a divisor for the threshold. A
                            ' factor of zero would throw DivideByZeroException when dividing the
                            ' Decimal.
                            If modCommonFuncs.UOM_Can1stUOMbeConvertedTo2ndUOM(sLSmallUOM, gsUOM, dWasteQty_in_LSmallUOM, bCanConvertLSmallUOMtoGrossWtUOM) = False Then
                                sMsg = "Error determing if the Lab Small quantity can be converted into the Waste Qty UOM."
                                eAction_Box = cEnums.eAction_Box.CriticalOKOnly
                                Return False
                            Else
                                If bCanConvertLSmallUOMtoGrossWtUOM Then

                                    ' Rescales the threshold into the waste unit; for example, a
                                    ' threshold of 5 with a factor of 0.001 becomes 5000. The
                                    ' message below then shows both values in gsUOM.
                                    decLSmall = decLSmall / dWasteQty_in_LSmallUOM

                                    ' The empty Then branch means a quantity within the limit
                                    ' falls through to the storage-unit checks. Equality passes,
                                    ' so 5000 against a threshold of 5000 is allowed.
                                    If gdecWasteQuantity <= decLSmall Then
                                    Else
                                        sMsg = "The Waste Qty does not fall within the Lab Small quantity threshold." & vbCrLf & vbCrLf & "Waste Qty: " & gdecWasteQuantity.ToString & " " & gsUOM & vbCrLf & _
                                               "Threshold: " & decLSmall & " " & gsUOM
                                        eAction_Box = cEnums.eAction_Box.ExclamationOKOnly
                                        bSuccess = False
                                        Return True
                                    End If

                                Else

                                    ' Runs only when the first direction cannot be converted. It
                                    ' tries the reverse direction and compares in the Lab Small
                                    ' unit instead, so the messages report in sLSmallUOM.
                                    Dim bCanConvertGrossWtUOMtoLSmallUOM As Boolean
                                    Dim dLSmall_in_WasteQtyUOM As Decimal

                                    If modCommonFuncs.UOM_Can1stUOMbeConvertedTo2ndUOM(gsUOM, sLSmallUOM, dLSmall_in_WasteQtyUOM, bCanConvertGrossWtUOMtoLSmallUOM) = False Then
                                        sMsg = "Error determing if the Waste Qty can be converted into the Tare Weight UOM."
                                        eAction_Box = cEnums.eAction_Box.CriticalOKOnly
                                        Return False
                                    Else
                                        If bCanConvertGrossWtUOMtoLSmallUOM Then

                                            ' For example, a waste quantity of 2500 with a factor
                                            ' of 1000 becomes 2.5 and is compared with the
                                            ' unconverted threshold.
                                            Dim decWasteQty_converted As Decimal = gdecWasteQuantity / dLSmall_in_WasteQtyUOM

                                            If decWasteQty_converted <= decLSmall Then
                                            Else
                                                sMsg = "The Waste Qty does not fall within the Lab Small quantity threshold." & vbCrLf & vbCrLf & "Waste Qty: " & decWasteQty_converted.ToString & " " & sLSmallUOM & vbCrLf & _
                                                       "Threshold: " & decLSmall & " " & sLSmallUOM
                                                eAction_Box = cEnums.eAction_Box.ExclamationOKOnly
                                                bSuccess = False
                                                Return True
                                            End If

                                        Else
                                            ' When neither direction converts, this counts as a
                                            ' business rejection (bSuccess False, return True),
                                            ' not a critical error.
                                            sMsg = "Cannot determine if the Waste Quantity falls within the Lab Small quantity threshold." & vbCrLf & vbCrLf & "The system is not configured to perform calculations between the two Unit Of Measures." & vbCrLf & vbCrLf & "Waste Qty UOM: " & gsUOM & vbCrLf & "Lab Small UOM: " & sLSmallUOM
                                            eAction_Box = cEnums.eAction_Box.ExclamationOKOnly
                                            bSuccess = False
                                            Return True
                                        End If
                                    End If

                                End If
                            End If

                        Else

                            ' The units already match, so the raw quantity is compared with the
                            ' raw threshold.
                            If gdecWasteQuantity <= decLSmall Then
                            Else
                                sMsg = "The Waste Qty does not fall within the Lab Small quantity threshold." & vbCrLf & vbCrLf & "Waste Qty: " & gdecWasteQuantity.ToString & " " & gsUOM & vbCrLf & _
                                       "Threshold: " & decLSmall & " " & gsUOM
                                eAction_Box = cEnums.eAction_Box.ExclamationOKOnly
                                bSuccess = False

                                Return True
                            End If

                        End If

                    Else

                        ' A missing kilogram symbol is also a business rejection rather than a
                        ' critical error, so the caller shows an exclamation box.
                        sMsg = "Cannot determine if the Waste quantity is within the the Lab Small quantity threshold." & vbCrLf & vbCrLf & "The symbol to represent kilograms has not been set in the System Parameters."
                        eAction_Box = cEnums.eAction_Box.ExclamationOKOnly
                        bSuccess = False

                        Return True
                    End If

                End If

            End If

        End If

        ' ---------------------------------------------------------------

        With storageUnitObject
            ' The unit type's Lab Small code must equal the waste's code. VB string equality makes
            ' Nothing and empty equal. Because this sits outside the Lab Small option check, a
            ' code mismatch blocks creation even when the option is off.
            With storageUnitTypeObject

                If .HZ_LabSmallCode <> wasteObject.HZ_LabSmallCode Then
                    ' The Storage Unit's Allowed Lab Small Code is different to the Lab Small Code specified for this Waste.

                    sMsg = "The Lab Small Code for Storage Unit Type " & .HZ_UnitType & " (" & .HZ_LabSmallCode & ") is not the same as the Lab Small Code for Profile ID " & wasteObject.HZ_Waste & " (" & wasteObject.HZ_LabSmallCode & ")."
                    eAction_Box = cEnums.eAction_Box.ExclamationOKOnly
                    bSuccess = False

                    Return True
                End If

            End With

            ' ---------------------------------------------------------------


            If storageUnitObject IsNot Nothing Then

                ' The helper sets this flag by looking at the waste already in the unit; a True
                ' value leads to the rejection below.
                Dim bIsCorrectLabSmallCode As Boolean

                ' A False return means the lookup itself failed. That is reported as a critical
                ' error with the method returning False, not as a business rejection.
                If modCommonFuncs.StorageUnit_CheckIfAnyWasteAlreadyInUnitWithDifferentLabSmallCode(.HZ_Unit, wasteObject.HZ_LabSmallCode, bIsCorrectLabSmallCode) = False Then
                    sMsg = "Error determing if any Waste that may currently be in the Storage Unit has a different Lab Small Code."
                    eAction_Box = cEnums.eAction_Box.CriticalOKOnly
                    Return False
                Else

                    If bIsCorrectLabSmallCode = True Then
                        sMsg = "There is Waste already in the specified Storage Unit with a different Lab Small Code." & vbCrLf & vbCrLf & "You cannot record this Waste into this Storage Unit."
                        eAction_Box = cEnums.eAction_Box.ExclamationOKOnly
                        bSuccess = False
                        Return True
                    End If

                End If

            End If

        End With

        ' ---------------------------------------------------------------

        Return True
    End Function

    ''' <summary>
    ''' Finds a sample-number format rule in three steps: site, zone and department; then site and
    ''' department with no zone; then site only. The first row of the first step that finds anything
    ''' is used. If no step finds a row, SampleNo stays empty and the result is still Valid.
    ''' </summary>
    Private Function GenerateSampleNumber(ByRef SampleNo As String, ByRef gsSite As String, ByRef gsWasteZone As String) As cRetval
        SampleNo = ""

        Dim sDept As String = ""
        ' The department comes from the zone's record. Without a zone, sDept stays empty and the
        ' zone-specific query is skipped.
        If String.IsNullOrEmpty(gsWasteZone) = False Then
            mRetVal.r = cZone.GetStringField(gsSite, gsWasteZone, cZone.eHZT_Zone.HZ_Dept, sDept)
            If mRetVal.r.IsValid() = False Then
                Return mRetVal.r.PrefixWith("Failed to resolve the Department for the Site and Zone.")
            End If

        End If

        ' ---------------------------------------------------------------

        Dim bAllowSampleNosBasedOnZone As Boolean = False

        Dim sPrefix As String = ""
        Dim bDaily As Boolean = False
        Dim bWeekly As Boolean = False
        Dim bMonthly As Boolean = False

        Dim dataFilterList As List(Of HZP_SampleNo_Format) = Nothing
        Dim dataFilter As HZP_SampleNo_Format = Nothing

        If String.IsNullOrEmpty(sDept) = False Then

            ' ExecuteQuery fills dataFilterList. A False return aborts with an Error, and the
            ' numbers (1) to (3) in the messages show which step failed.
            If ExecuteQuery(Of HZP_SampleNo_Format)("SELECT HZ_Prefix, HZ_Daily, HZ_Weekly, HZ_Monthly " &
                                                        "FROM HZP_SampleNo_Format " &
                                                        "WHERE HZ_Site = '" & SqlText(gsSite) & "' " &
                                                        "AND HZ_Zone = '" & SqlText(gsWasteZone) & "' " &
                                                        "AND HZ_Dept = '" & SqlText(sDept) & "'", dataFilterList, "U") = False Then
                Return New cRetval(eRetval.Error, "Error resolving Sample No. formatting rule (1).")
            End If

            ' Any step that finds a row sets this flag. A set flag stops the lower-priority
            ' queries from running.
            If dataFilterList.Count > 0 Then
                bAllowSampleNosBasedOnZone = True

                dataFilter = dataFilterList(0)
            End If

        End If

        ' The second step runs when the zone step found nothing or was skipped. It matches rows
        ' that have no zone but carry the department.
        If bAllowSampleNosBasedOnZone = False Then

            ' the Zone did not have it's own Sample Numbering rules, or
            ' no Zone was specified (passed in) & the Site has sample no. rules defined based on Department
            If ExecuteQuery(Of HZP_SampleNo_Format)("SELECT HZ_Prefix, HZ_Daily, HZ_Weekly, HZ_Monthly " &
                                                        "FROM HZP_SampleNo_Format " &
                                                        "WHERE HZ_Site = '" & SqlText(gsSite) & "' " &
                                                        "AND HZ_Zone IS NULL " &
                                                        "AND HZ_Dept = '" & SqlText(sDept) & "'", dataFilterList, "U") = False Then
                Return New cRetval(eRetval.Error, "Error resolving Sample No. formatting rule (2).")
            End If

            If dataFilterList.Count > 0 Then
                bAllowSampleNosBasedOnZone = True

                dataFilter = dataFilterList(0)
            End If

        End If

        ' The last step falls back to site-wide rows that have neither a zone nor a department.
        If bAllowSampleNosBasedOnZone = False Then

            ' the Site has sample no. rules defined
            If ExecuteQuery(Of HZP_SampleNo_Format)("SELECT HZ_Prefix, HZ_Daily, HZ_Weekly, HZ_Monthly " &
                                                        "FROM HZP_SampleNo_Format " &
                                                        "WHERE HZ_Site = '" & SqlText(gsSite) & "' " &
                                                        "AND HZ_Zone IS NULL " &
                                                        "AND HZ_Dept IS NULL", dataFilterList, "U") = False Then
                Return New cRetval(eRetval.Error, "Error resolving Sample No. formatting rule (3).")
            End If

            If dataFilterList.Count > 0 Then
                bAllowSampleNosBasedOnZone = True

                dataFilter = dataFilterList(0)
            End If

        End If

        If bAllowSampleNosBasedOnZone Then

            ' i.e. we are working with Sample Nos.

            ' Get the Year
            Dim dateToday As DateTime = DateTime.Now
            ' The year is the last two digits, so 2025 gives "25". The month is not zero-padded,
            ' so March gives "3". The day is the DayOfWeek number, from Sunday = 0 to Saturday =
            ' 6.
            Dim sYear As String = dateToday.Year.ToString.Substring(2, 2)
            Dim sMonth As String = dateToday.Month.ToString
            Dim sDay As String = CInt(dateToday.DayOfWeek).ToString
            Dim sWeek As String = ""
            ' Week numbers use FirstFourDayWeek with weeks starting on Monday, and are not padded.
            sWeek = System.Globalization.CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(dateToday, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday).ToString


            ' A field counts as set only when it is not Nothing, not empty and not a lone null
            ' character. Otherwise sPrefix stays empty.
            If (dataFilter.HZ_Prefix Is Nothing) = False _
                AndAlso (dataFilter.HZ_Prefix = Nothing) = False _
                AndAlso (dataFilter.HZ_Prefix = vbNullChar) = False _
                AndAlso (dataFilter.HZ_Prefix = Nothing) = False Then
                sPrefix = dataFilter.HZ_Prefix.ToString
            End If

            If (dataFilter.HZ_Daily Is Nothing) = False _
                AndAlso (dataFilter.HZ_Daily = Nothing) = False _
                AndAlso (dataFilter.HZ_Daily = vbNullChar) = False _
                AndAlso (dataFilter.HZ_Daily = Nothing) = False Then
                ' The flag is on only for "Y" after trimming and uppercasing, so "y " also counts.
                bDaily = dataFilter.HZ_Daily.ToString.Trim.ToUpper = "Y"
            End If

            If (dataFilter.HZ_Weekly Is Nothing) = False _
                AndAlso (dataFilter.HZ_Weekly = Nothing) = False _
                AndAlso (dataFilter.HZ_Weekly = vbNullChar) = False _
                AndAlso (dataFilter.HZ_Weekly = Nothing) = False Then
                bWeekly = dataFilter.HZ_Weekly.ToString.Trim.ToUpper = "Y"
            End If

            If (dataFilter.HZ_Monthly Is Nothing) = False _
                AndAlso (dataFilter.HZ_Monthly = Nothing) = False _
                AndAlso (dataFilter.HZ_Monthly = vbNullChar) = False _
                AndAlso (dataFilter.HZ_Monthly = Nothing) = False Then
                bMonthly = dataFilter.HZ_Monthly.ToString.Trim.ToUpper = "Y"
            End If

            ' Now set the Sample No.
            If bDaily Then
                SampleNo = sPrefix & "-" & sYear & sWeek & sDay
            ElseIf bWeekly Then
                SampleNo = sPrefix & "-" & sYear & sWeek
            ElseIf bMonthly Then
                SampleNo = sPrefix & "-" & sYear & sMonth
            Else
                ' A rule row with no Y flag makes the result Invalid and leaves SampleNo empty.
                Return New cRetval(eRetval.Invalid, "Sample No. formatting rule is not valid. Must be Daily, Weekly or Monthly.")
            End If

        End If

        Return New cRetval(eRetval.Valid)
    End Function

    ''' <summary>
    ''' An early exit returns one entry, with an Instruction naming the screen the client should
    ''' show. After creation the list may hold move warnings followed by the final Valid entry. The
    ''' number passed to WriteToLog is 1 for errors, 2 for rejections and warnings, and 3 for
    ''' success.
    ''' </summary>
    Public Async Function PostGenerate_Create_Waste(GenerateCreateWaste As CreateWasteObject, user As HZT_Users) As Task(Of List(Of Msg_Action))
        Dim Results As New List(Of Msg_Action)
        ' START Task Specific Variables, Properties and Objects.....
        With GenerateCreateWaste


            '====================================================


            Dim iExitCode As Integer = 0
            ' Sets the controller and method names before any log line below is written.
            FENDELIOModelClass.LogController = "Generate_Create_Waste"
            FENDELIOModelClass.ControllerMethod = "POST"


            ' These reads are outside any Try, so user, CreationZone, wasteCode and UOM must be
            ' non-null or the method throws here.
            Dim gsSite As String = FENDELIOHazCommonFunctions.MakeEmptyStringIfEmpty(user.HZ_Site)
            Dim gsCreationZone As String = FENDELIOHazCommonFunctions.MakeEmptyStringIfEmpty(.CreationZone.HZ_Zone)
            Dim gsWasteCode As String = FENDELIOHazCommonFunctions.MakeEmptyStringIfEmpty(.wasteCode.HZ_Waste)
            Dim gsUOM As String = FENDELIOHazCommonFunctions.MakeEmptyStringIfEmpty(.UOM.HZ_UOM)
            Dim gsStorageUnit As String = FENDELIOHazCommonFunctions.MakeEmptyStringIfEmpty(.storageUnit)
            Try
                FENDELIOHazCommonFunctions.MakeEmptyStringIfEmpty(.StorageUnitPrinter.HZ_Printer)
            Catch ex As Exception

            End Try
            Try
                FENDELIOHazCommonFunctions.MakeEmptyStringIfEmpty(.TrackingidPrinter.HZ_Printer)
            Catch ex As Exception

            End Try

            '--------------------------------
            Dim gbParamIsLabSmall As Boolean = False

            ' Each optional setting is read in its own Try. If the read fails, the initial default
            ' stays. Most defaults are False or empty, but the compatibility check and the
            ' dirty-unit prompt default to True.
            Try
                gbParamIsLabSmall = .gbParamIsLabSmall
            Catch ex As Exception
                gbParamIsLabSmall = False
            End Try
            Dim gbParamFLAGAutoCreateStorageUnit As Boolean = False
            Try
                gbParamFLAGAutoCreateStorageUnit = .gbParamFLAGAutoCreateStorageUnit
            Catch ex As Exception
                gbParamFLAGAutoCreateStorageUnit = False
            End Try
            Dim gbParamInspection As Boolean
            Try
                gbParamInspection = .gbParamInspection
            Catch ex As Exception

            End Try

            '--------------------------------
            Dim gdecWasteQuantity As Decimal = Nothing
            ' For a Decimal, Nothing is zero, so a failed read gives a zero quantity for the Lab
            ' Small checks.
            Try
                gdecWasteQuantity = .gdecWasteQuantity
            Catch ex As Exception
                gdecWasteQuantity = Nothing
            End Try
            Dim gbParamNumberOfPreAssignedTrackingidLabels As Short
            Try
                gbParamNumberOfPreAssignedTrackingidLabels = .NumberOfUnitLabels
            Catch ex As Exception

            End Try
            Dim gbParamNumberOfTrackingIDLabels As Short
            Try
                gbParamNumberOfTrackingIDLabels = .NumberOfTrackingIDLabels
            Catch ex As Exception

            End Try
            Dim gsParamFLAGInternalExternalLabel As String
            Try
                gsParamFLAGInternalExternalLabel = .gsParamFLAGInternalExternalLabel
            Catch ex As Exception

            End Try
            Dim gsParamLabelFormatName As String
            Try
                gsParamLabelFormatName = .gsParamLabelFormatName
            Catch ex As Exception

            End Try
            Dim gsLotNumb As String
            Try
                gsLotNumb = .LotNumb
            Catch ex As Exception

            End Try
            Dim giParamUpdateOrderID As Long
            Try
                giParamUpdateOrderID = .Order
            Catch ex As Exception

            End Try
            Dim gsPreNumberedTrackid As String
            Try
                gsPreNumberedTrackid = .gsParamPreAssignedTrackingid
            Catch ex As Exception

            End Try
            Dim gsProductCode As String
            Try
                gsProductCode = .gsProductCode
            Catch ex As Exception

            End Try
            Dim gsParamProjectID As String
            Try
                gsParamProjectID = .Project.HZ_Project
            Catch ex As Exception

            End Try
            Dim gsSampleRef As String
            Try
                gsSampleRef = .SampleRef
            Catch ex As Exception

            End Try
            Dim gsFacility As String
            Try
                gsFacility = .storageUnitObject.HZ_Location
            Catch ex As Exception

            End Try
            Dim gsStorageUnitType As String = ""
            Try
                gsStorageUnitType = .storageUnitType.HZ_UnitType
            Catch ex As Exception
                gsStorageUnitType = ""
            End Try

            Dim gPARAMAllowNewDatesInRecordWaste As Boolean
            Try
                gPARAMAllowNewDatesInRecordWaste = .gbSetWasteDateRecived
            Catch ex As Exception

            End Try

            Dim bIsCalledFromActivatePrePrintedLabelsApplet As Boolean = False
            Try
                bIsCalledFromActivatePrePrintedLabelsApplet = .gbCalledFrom_ActivatePrePrintedLabels_Applet
            Catch ex As Exception
                bIsCalledFromActivatePrePrintedLabelsApplet = False
            End Try



            ' A Nothing pre-assigned tracking ID throws on ToUpper and falls back to empty. This
            ' value goes to CreateWaste and is later replaced by the tracking ID that CreateWaste
            ' reports.
            Dim gsRecordWasteTrackingid_uppercase As String = ""
            Try
                gsRecordWasteTrackingid_uppercase = .gsParamPreAssignedTrackingid.ToUpper
            Catch ex As Exception
                gsRecordWasteTrackingid_uppercase = ""
            End Try

            Dim gsStorageUnit_UpperCase As String = ""
            Try
                gsStorageUnit_UpperCase = .storageUnit.ToUpper
            Catch ex As Exception
                gsStorageUnit_UpperCase = ""
            End Try

            Dim bOfferToReprint As Boolean = False
            Try
                bOfferToReprint = .gbParamOfferToReprint
            Catch ex As Exception
                bOfferToReprint = False
            End Try


            Dim bPerformWasteSpecificCompatibilityCheck As Boolean = True
            Try
                bPerformWasteSpecificCompatibilityCheck = .gbPARAMPerformWasteSpecificCompatibilityCheck
            Catch ex As Exception
                bPerformWasteSpecificCompatibilityCheck = True
            End Try

            Dim bPromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning As Boolean = True
            Try
                bPromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning = .gbPARAMPromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning
            Catch ex As Exception
                bPromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning = True
            End Try


            ' Keeps the requested unit ID unchanged. It is used after a failed creation to decide
            ' whether to send the user back to unit entry.
            Dim gsSINGLESTGE_StorageUnitID As String = ""
            Try
                gsSINGLESTGE_StorageUnitID = .storageUnit
            Catch ex As Exception
                gsSINGLESTGE_StorageUnitID = ""
            End Try

            Dim gPARAMAllowWasteDateToBeEntered As Boolean
            Try
                gPARAMAllowWasteDateToBeEntered = .gbParamPromptForWasteDate
            Catch ex As Exception

            End Try
            Dim gbWasteCreationZoneIsCompliance As Boolean
            Try
                gbWasteCreationZoneIsCompliance = .gbIsComplianceZone
            Catch ex As Exception

            End Try
            Dim gdteComplianceDateForNewWaste As DateTime
            Try
                gdteComplianceDateForNewWaste = .ComplianceDate
            Catch ex As Exception

            End Try

            Dim gsMoveToZone As String = ""
            Try
                gsMoveToZone = .MoveZone.HZ_Zone
            Catch ex As Exception
                gsMoveToZone = ""
            End Try
            Dim gsParamMOVE_TO_ZONE As String = ""
            Try
                gsParamMOVE_TO_ZONE = .gsParamMOVE_TO_ZONE
            Catch ex As Exception
                gsParamMOVE_TO_ZONE = ""
            End Try
            ' For a Boolean, Nothing is False, so no sample number is set unless the request asks
            ' for one.
            Dim gbSetSampleNoForTrackedItem As Boolean = Nothing
            Try
                gbSetSampleNoForTrackedItem = .gbParamSetSampleNoForTrackedItem
            Catch ex As Exception
                gbSetSampleNoForTrackedItem = Nothing
            End Try
            '
            ' END Task Specific Variables, Properties and Objects.....

            Dim sMsg As String = ""
            Dim eBadReq_AllowableAction_Action_Box As cEnums.eAction_Box = cEnums.eAction_Box.NotSet
            Dim iBadReq_AllowableAction_ActionType As Integer = 0
            Dim bSuccess As Boolean
            Dim bAllowableAction As Boolean
            ' First gate: the creation zone must allow this waste. On failure nothing has been
            ' created. The exit code is 1 for an error result and 2 otherwise.
            mRetVal.r = cZone.WasteAllowedInZone(gsSite, gsCreationZone, gsWasteCode)
            If mRetVal.r.IsValid() = False Then
                sMsg = mRetVal.r.Message
                Results.Add(New Msg_Action() With {
                        .Style = CInt(cEnums.eAction_Box.OKOnly),
                        .Type = CInt(mRetVal.r.Type),
                        .Message = sMsg,
                        .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"
                    })
                iExitCode = 2
                If mRetVal.r.IsError() Then
                    iExitCode = 1
                End If
                FENDELIOWebCommonFunctions.WriteToLog("BadRequest: Style = " & cEnums.eAction_Box.OKOnly.ToString & ", Type = " & mRetVal.r.Type.ToString & ", Message = " & sMsg & ", Instruction = " & "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)", iExitCode)
                Return Results
            End If

            ' The Integer variable receives eType back by reference as its numeric value. Lab
            ' Small codes are checked against the request's waste, unit type and unit objects.
            bAllowableAction = CheckLabSmallCode(bSuccess, sMsg, eBadReq_AllowableAction_Action_Box, iBadReq_AllowableAction_ActionType, gbParamIsLabSmall, gsUOM, gsWasteCode, .wasteCode, gdecWasteQuantity, gsStorageUnitType, .storageUnitType, gsStorageUnit, .storageUnitObject, gsSite)
            ' A False return means a lookup error inside the check. It is reported as an Invalid
            ' entry with an OKOnly box, and nothing is created.
            If bAllowableAction = False Then
                sMsg = sMsg
                Results.Add(New Msg_Action() With {
                        .Style = CInt(cEnums.eAction_Box.OKOnly),
                        .Type = CInt(eRetval.Invalid),
                        .Message = sMsg,
                        .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"
                    })
                iExitCode = 2
                FENDELIOWebCommonFunctions.WriteToLog("BadRequest: Style = " & cEnums.eAction_Box.OKOnly.ToString & ", Type = " & mRetVal.r.Type.ToString & ", Message = " & sMsg & ", Instruction = " & "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)", iExitCode)
                Return Results
            End If

            ' This is a business rejection. An action type of 0 becomes 3, and an unset box (the
            ' enum's zero value) becomes OKOnly. Only type 4 is logged with exit code 1.
            If bSuccess = False Then
                If iBadReq_AllowableAction_ActionType = 0 Then iBadReq_AllowableAction_ActionType = 3
                If eBadReq_AllowableAction_Action_Box = Nothing Then eBadReq_AllowableAction_Action_Box = cEnums.eAction_Box.OKOnly
                sMsg = sMsg
                Results.Add(New Msg_Action() With {
                        .Style = CInt(eBadReq_AllowableAction_Action_Box),
                        .Type = iBadReq_AllowableAction_ActionType,
                        .Message = sMsg,
                        .Instruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"
                    })
                iExitCode = 2
                If iBadReq_AllowableAction_ActionType = 4 Then
                    iExitCode = 1
                End If
                FENDELIOWebCommonFunctions.WriteToLog("BadRequest: Style = " & eBadReq_AllowableAction_Action_Box.ToString & ", Type = " & iBadReq_AllowableAction_ActionType.ToString & ", Message = " & sMsg & ", Instruction = " & "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)", iExitCode)
                Return Results
            End If

            ' ----------------------------------------------------------------------------------------------------------------------------

            Dim iBadReq_PARAM_ActionTYPE As Short = 0
            Dim sBadReq_PARAM_Message As String = ""
            ' Auto-create takes priority. Otherwise, new units with given IDs are used only when
            ' any unit ID is allowed and no existing unit object came in. In every other case the
            ' waste goes into an existing unit.
            Dim PARAM_type As HZ5010.eTypeOfTargetUnit = HZ5010.eTypeOfTargetUnit.CreateToExisting
            Dim colPARAM_ArrayOfUnitIDs As New List(Of ArrayUnitIDs)
            Dim iBadreq_PARAM_ArrayStorageUnitsCount As Integer = 0

            Dim colPARAM_AllUnitIDs_in_STORAGETYPE As List(Of String) = Nothing

            ' ---------------------------------------------------------------------------

            If gbParamFLAGAutoCreateStorageUnit Then
                ' Create To New Storage Units (Autogenerated)

                PARAM_type = HZ5010.eTypeOfTargetUnit.CreateToNewUnits_AutoGenUnitIDs

            Else

                ' VA and not Auto Gen
                If .gbPARAM_AllowAnyUnitID AndAlso .storageUnitObject Is Nothing Then

                    ' Create To New Storage Units (Sequential Unit IDs)
                    PARAM_type = HZ5010.eTypeOfTargetUnit.CreateToNewUnits_UnitIDsSpecified

                Else
                    ' Create To Existing Storage Unit
                    PARAM_type = HZ5010.eTypeOfTargetUnit.CreateToExisting

                End If


                ' In both modes that are not auto-create, the list holds the single requested unit
                ' ID. With auto-create it stays empty, leaving CreateWaste to supply the unit IDs.
                colPARAM_ArrayOfUnitIDs = New List(Of ArrayUnitIDs)              ' Define the Array of StorageUnitIDs

                colPARAM_ArrayOfUnitIDs.Add(New ArrayUnitIDs() With {.UnitID = gsStorageUnit})

            End If

            ' This caller gets back an empty list before CreateWaste runs, so nothing is created
            ' and no success message is added.
            If bIsCalledFromActivatePrePrintedLabelsApplet Then

                ' Just return Waste Parameter Values back to caller.

                FENDELIOWebCommonFunctions.WriteToLog("Called From Activate PrePrinted Labels Applet - Return Waste Parameter Values back to caller. ", 3)
                Return Results
            End If


            ' This is the only place waste is created. Everything after it depends on the
            ' response's status code, its unit ID list and TrackingIDUsed.
            Dim result As HZ5010.ResponseMessage = Await HZ5010.CreateWaste( _
                        GenerateCreateWaste, _
                        iBadReq_PARAM_ActionTYPE, _
                        sBadReq_PARAM_Message, _
                        PARAM_type, _
                        1, _
                        colPARAM_ArrayOfUnitIDs, _
                        iBadreq_PARAM_ArrayStorageUnitsCount, _
                        .ComplianceDate, _
                        gsRecordWasteTrackingid_uppercase, _
                        bOfferToReprint, _
                        bPerformWasteSpecificCompatibilityCheck, _
                        False, _
                        "", _
                        "", _
                        Nothing, _
                        Nothing, _
                        bPromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning, _
                        "", _
                        colPARAM_AllUnitIDs_in_STORAGETYPE, _
                        .PARAM_PromptToCleanIfUnitIsEmptyDirtyAndRequiresCleaning)

            Dim ResponseMessage = result
            ' Only the first reported unit is kept, and it is also written back onto the request
            ' object. If the list is empty or missing, the unit and tracking values fall back to
            ' empty strings.
            Try
                gsStorageUnit_UpperCase = ResponseMessage.PARAM_UnitIDs(0).UnitID.ToString
                .gsStorageUnit = ResponseMessage.PARAM_UnitIDs(0).UnitID.ToString
                gsRecordWasteTrackingid_uppercase = ResponseMessage.TrackingIDUsed
            Catch ex As Exception
                gsStorageUnit_UpperCase = ""
                .gsStorageUnit = ""
                gsRecordWasteTrackingid_uppercase = ""
            End Try
            ' Status 0 is success. Status 142 adds a warning with the PRINT instruction and
            ' carries on. Any other non-zero status returns a single "Waste Not Created" entry.
            If ResponseMessage.iStatusCode <> 0 Then
                ' Not Success

                If ResponseMessage.iStatusCode = 142 Then
                    ' Warning, but OK to Continue

                    Results.Add(New Msg_Action() With {
                            .Style = CInt(cEnums.eAction_Box.ExclamationOKOnly),
                            .Type = CInt(cEnums.eAction_Box.ExclamationOKOnly),
                            .Message = ResponseMessage.sStatusMessage,
                            .Instruction = "PRINT"
                        })

                Else

                    ' Actual Error

                    Dim sNextInstruction As String

                    sMsg = "Waste Not Created. " & vbCrLf & vbCrLf & ResponseMessage.sStatusMessage

                    sMsg = sMsg

                    sNextInstruction = ""

                    ' The listed statuses send the user back to the unit-entry screen only when
                    ' auto-create is off and the request named no storage unit. Every other
                    ' failure goes to the confirm-all-details screen.
                    If (ResponseMessage.iStatusCode = 1 _
                        Or ResponseMessage.iStatusCode = 13 Or ResponseMessage.iStatusCode = 2 _
                        Or ResponseMessage.iStatusCode = 14 Or ResponseMessage.iStatusCode = 22 _
                        Or ResponseMessage.iStatusCode = 9 _
                        Or ResponseMessage.iStatusCode = 301 _
                        Or ResponseMessage.iStatusCode = 303) _
                        And (gbParamFLAGAutoCreateStorageUnit = False _
                        And gsSINGLESTGE_StorageUnitID = "") _
                        Then
                        ' User entered the wrong Storage Unit ID. Ask Again.

                        sNextInstruction = "PrepareScreen(HAZMATSCREEN.UserEnterStorageUnit)"

                    Else

                        sNextInstruction = "PrepareScreen(HAZMATSCREEN.UserConfirmAllDetails)"

                    End If

                    Results.Add(New Msg_Action() With {
                            .Style = CInt(cEnums.eAction_Box.ExclamationOKOnly),
                            .Type = CInt(eRetval.Invalid),
                            .Message = sMsg,
                            .Instruction = sNextInstruction
                        })

                    FENDELIOWebCommonFunctions.WriteToLog("BadRequest: Style = " & cEnums.eAction_Box.ExclamationOKOnly.ToString & ", Type = " & eRetval.Invalid.ToString & ", Message = " & sMsg & ", Instruction = " & sNextInstruction, 2)

                    Return Results

                End If

            End If

            ' Clears the compliance flag on the request object once creation has succeeded or
            ' returned only a warning.
            .gbIsComplianceZone = False


            ' A move happens only when a move-to zone was given. Every created unit is handled in
            ' turn; the loop counts from 1, so each unit is read with index i - 1.
            If String.IsNullOrEmpty(gsMoveToZone) = False Then

                ' MoveToZone has been specified.

                Dim iCount_Waste_Created As Integer = ResponseMessage.PARAM_UnitIDs.Count

                For i As Integer = 1 To iCount_Waste_Created

                    Dim bMoveWasteToNewZone As Boolean = True

                    ' A unit already in the move-to zone is left where it is. When the move
                    ' setting is PROMPT, the target-zone permission check is skipped and the move
                    ' goes ahead.
                    If gsMoveToZone <> gsCreationZone Then
                        ' Target Waste Zone is different to Creation Zone

                        If gsParamMOVE_TO_ZONE <> "PROMPT" Then

                            ' Need to check if the Target Waste is allowed in this Zone.

                            mRetVal.r = IsAllowedAtTargetSiteZone(cEnums.eTypeOfTrackedItem.StorageUnit, _
                                                                        True, True, False, False, False, False, False, "", "", _
                                                                        ResponseMessage.PARAM_UnitIDs(i - 1).UnitID, _
                                                                        "", "", "", "", "", _
                                                                        gsSite, gsMoveToZone)

                            If mRetVal.r.IsValid() = False Then
                                bMoveWasteToNewZone = False

                                ' A unit refused by the target zone is only reported, and the loop
                                ' continues with the next unit. Errors use style 2 and type 4,
                                ' other failures style 3 and type 3.
                                If mRetVal.r.IsValid() = False Then
                                    sMsg = mRetVal.r.PrefixWith("Waste Created Successfully but the Move operation could not be performed." & vbCrLf & vbCrLf).Message
                                    Dim iMsgStyle As Integer = If(mRetVal.r.IsError(), 2, 3)
                                    Dim iMsgType As Integer = If(mRetVal.r.IsError(), 4, 3)
                                    iExitCode = If(mRetVal.r.IsError(), 1, 2)
                                    Results.Add(New Msg_Action() With {
                                            .Style = iMsgStyle,
                                            .Type = iMsgType,
                                            .Message = sMsg,
                                            .Instruction = ""
                                        })
                                    FENDELIOWebCommonFunctions.WriteToLog("Style = " & iMsgStyle.ToString & ", Type = " & iMsgType.ToString & ", Message = " & sMsg, iExitCode)
                                End If

                            End If

                        End If

                    Else
                        ' Waste is already in the Move To Zone
                        bMoveWasteToNewZone = False

                    End If

                    If bMoveWasteToNewZone Then
                        ' If the move fails, a warning is added and that unit's ageing and history
                        ' steps are skipped.
                        Dim bMoveSUsuccessful As Boolean = Await HazMatDLL.SQLs.Update.StorageUnit_Move(ResponseMessage.PARAM_UnitIDs(i - 1).UnitID, gsSite, gsMoveToZone, "", "")
                        If bMoveSUsuccessful = False Then
                            sMsg = "Waste Created Successfully but there was an error moving the Storage Unit."
                            Dim iMsgStyle As Integer = 3
                            Dim iMsgType As Integer = 3
                            iExitCode = 2
                            Results.Add(New Msg_Action() With {
                                    .Style = iMsgStyle,
                                    .Type = iMsgType,
                                    .Message = sMsg,
                                    .Instruction = ""
                                })
                            FENDELIOWebCommonFunctions.WriteToLog("Style = " & iMsgStyle.ToString & ", Type = " & iMsgType.ToString & ", Message = " & sMsg, iExitCode)
                        Else

                            ' Ageing is reset for the new zone only after a successful move. A
                            ' failure here adds a warning but does not stop the history record
                            ' that follows.
                            mRetVal.r = Await HZ5024.SetAgeForUnit(ResponseMessage.PARAM_UnitIDs(i - 1).UnitID, gsSite, gsMoveToZone, Nothing, Nothing, True, Nothing)
                            If mRetVal.r.IsValid() = False Then
                                sMsg = mRetVal.r.Message
                                Dim iMsgStyle As Integer = 5
                                Dim iMsgType As Integer = 3
                                iExitCode = 2
                                Results.Add(New Msg_Action() With {
                                        .Style = iMsgStyle,
                                        .Type = iMsgType,
                                        .Message = sMsg,
                                        .Instruction = ""
                                    })
                                FENDELIOWebCommonFunctions.WriteToLog("Style = " & iMsgStyle.ToString & ", Type = " & iMsgType.ToString & ", Message = " & sMsg, iExitCode)
                            End If


                            ' The history records the move from the creation zone to the move-to
                            ' zone, so it assumes the unit was created in gsCreationZone.
                            mRetVal.r = Await cSystemHistory.RecordStorageUnitMovedBetweenZones(ResponseMessage.PARAM_UnitIDs(i - 1).UnitID, gsSite, gsCreationZone, gsMoveToZone, "")
                            If mRetVal.r.IsValid() = False Then
                                sMsg = mRetVal.r.PrefixWith("Waste Created Successfully but..." & vbCrLf & vbCrLf).Message
                                Dim iMsgStyle As Integer = 3
                                Dim iMsgType As Integer = 3
                                iExitCode = 2
                                Results.Add(New Msg_Action() With {
                                        .Style = iMsgStyle,
                                        .Type = iMsgType,
                                        .Message = sMsg,
                                        .Instruction = ""
                                    })
                                FENDELIOWebCommonFunctions.WriteToLog("Style = " & iMsgStyle.ToString & ", Type = " & iMsgType.ToString & ", Message = " & sMsg, iExitCode)
                            End If

                        End If
                    End If

                Next


            End If


            ''=====================================
            '' Record Waste - Set Sample No. for Tracked Item
            If gbSetSampleNoForTrackedItem Then

                Dim SampleNo As String = ""
                ' The sample number is built from the creation zone, not the move-to zone. A
                ' failure leaves the waste created and turns the final entry into a warning
                ' through sMsg and the box.
                mRetVal.r = GenerateSampleNumber(SampleNo, gsSite, gsCreationZone)
                If mRetVal.r.IsValid() = False Then

                    sMsg = mRetVal.r.PrefixWith("Waste Created Successfully but an issue occurred:").Message
                    eBadReq_AllowableAction_Action_Box = cEnums.eAction_Box.OKOnly

                ElseIf ExecuteNonQuery("UPDATE HZT_TrackingID SET HZ_Sample = '" & SqlText(SampleNo) & "' WHERE HZ_TrackingID = '" & SqlText(gsRecordWasteTrackingid_uppercase) & "'", "U") = False Then
                    sMsg = "Waste Created Successfully but an issue occurred:" & vbCrLf & vbCrLf & _
                           "Failed to set the Sample No. for the Tracking ID."
                    eBadReq_AllowableAction_Action_Box = cEnums.eAction_Box.ExclamationOKOnly

                End If

            End If
            ''=====================================


            If eBadReq_AllowableAction_Action_Box = Nothing Then eBadReq_AllowableAction_Action_Box = cEnums.eAction_Box.OKOnly

            ' sMsg may still hold the last move or sample-number warning, and in that case the
            ' final entry repeats it. The default success text is used only when sMsg is blank.
            If sMsg Is Nothing OrElse sMsg.Trim = "" Then sMsg = "Waste Created Successfully"
            sMsg = sMsg
            ' The final entry is always Valid. It carries the first created unit ID, and the
            ' tracking ID is read straight from the response.
            Results.Add(New Msg_Action() With {
                    .Style = CInt(eBadReq_AllowableAction_Action_Box),
                    .Type = eRetval.Valid,
                    .Message = sMsg,
                    .Instruction = Nothing,
                    .UnitIDs = gsStorageUnit_UpperCase,
                    .TrackingIDs = ResponseMessage.TrackingIDUsed
                })
            ' Success is logged with exit code 3, even after earlier warnings in this call were
            ' logged with 2.
            iExitCode = 3
            FENDELIOWebCommonFunctions.WriteToLog("OK: Style = " & eBadReq_AllowableAction_Action_Box.ToString & ", Type = " & eRetval.Valid.ToString & ", Message = " & sMsg, iExitCode)
            Return Results
        End With
    End Function
End Class
