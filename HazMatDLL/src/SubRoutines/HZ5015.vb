' Converts a waste quantity from a given unit of measure into the shipping UOM recorded for a
' waste code, returning the result and status through ByRef parameters. ConvertUOMtoShippingUOM
' connects to the database, validates its inputs, then asks
' UOM_IsUOMTheShippingOrSecondaryUOMforWasteCode for the shipping UOM, the secondary UOM and the
' secondary factor. It asks UOM_CanUOMbeConvertedToShippingOrSecondaryUOM for a primary factor
' only when that lookup yields no usable secondary factor. The Finally block hands the connection
' flags to DisconnectFromHazMatDatabase on every exit. Option Compare Text makes the string
' comparisons in this file case-insensitive.
Option Compare Text

Namespace SubRoutines

    Public Class HZ5015

#Region "Enumerations"

        ''' <summary>
        ''' Values returned through iStatusCode; the validation codes are passed to
        ''' ReturnCodes.GetDescriptionForReturnCode to build the message text.
        ''' </summary>
        Public Enum eHZ5015Status
            SUCCESS = 0
            RuntimeError = 999
            UOM_CannotConvertToShippingOrSecondaryUOM = 123
            UOM_DoesNotExist = 122
            UOM_MustBeSpecified = 121
            WasteCode_DoesNotExist = 82
            WasteCode_MustBeSpecified = 81
            WasteQty_MustBeGreaterThanZero = 202
        End Enum

#End Region

#Region "Methods"

        ''' <summary>
        ''' Returns True only on the final success path, with decOP_QtyInShippingUOM and
        ''' sOP_ShippingUOM filled. Every False return sets both iStatusCode and sStatusMessage,
        ''' while success leaves sStatusMessage as the caller passed it.
        ''' </summary>
        Public Shared Function ConvertUOMtoShippingUOM(ByVal sIP_WasteCode As String,
                                                       ByVal sIP_UOM As String,
                                                       ByVal decIP_Qty As Decimal,
                                                       ByRef decOP_QtyInShippingUOM As Decimal,
                                                       ByRef sOP_ShippingUOM As String,
                                                       ByRef iStatusCode As eHZ5015Status,
                                                       ByRef sStatusMessage As String) As Boolean

            ' Filled by ConnectToHazMatDatabase and passed unchanged to
            ' DisconnectFromHazMatDatabase in the Finally block.
            Dim bolDBConnOpenedHere As Boolean
            Dim bolTransStartedHere As Boolean
            Dim sUOM_Secondary As String = ""
            ' When the lookup sets this True, the input quantity is returned unchanged with no
            ' factor applied.
            Dim bolIfInputAndSecondaryUOMsAreNotSameThenFactorShouldBeUsed As Boolean
            Dim bolUOM_SecondaryUOMRowExists As Boolean
            ' A secondary factor of 0 counts as unusable and sends control to the primary-factor
            ' lookup.
            Dim decSecondaryUOM_ConversionFactor As Decimal
            Dim decUOM_ConversionFactor As Decimal
            Dim bolIfInputAndToUOMsAreNotSameThenFactorShouldBeUsed As Boolean
            Dim bolRowExists As Boolean
            Dim bolConvertAvailable As Boolean

            Try

                ' Runs before the Trim checks below, which call Trim on both strings.
                cString.AssignEmptyStringToNothingString(sIP_WasteCode, True)
                cString.AssignEmptyStringToNothingString(sIP_UOM, True)

                ' Create DB Conn and Transaction if required
                If _
                    ConnectToHazMatDatabase(bolDBConnOpenedHere _
                                      ,
                                      bolTransStartedHere) = False Then
                    iStatusCode = eHZ5015Status.RuntimeError
                    sStatusMessage = "HZ5015: Error connecting to the database (U01)"
                    ' This Return, like every later one, still runs the Finally block.
                    Return False
                End If
                '--------

                ' note that wastecode is not an input for this UOM routine
                ' only LUOMs, because only shipping UOMs matter (sort of)

                ' validate input parameters
                If decIP_Qty <= 0 Then
                    ' Checked first, so a zero or negative quantity is reported even when the UOM
                    ' and waste code are also blank; for example, -1 gives
                    ' WasteQty_MustBeGreaterThanZero with "(U02)". The U tags identify which exit
                    ' produced a message.
                    iStatusCode = eHZ5015Status.WasteQty_MustBeGreaterThanZero
                    sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(iStatusCode) & " (U02)"
                    Return False
                End If

                If sIP_UOM.Trim = "" Then
                    iStatusCode = eHZ5015Status.UOM_MustBeSpecified
                    sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(iStatusCode) & " (U03)"
                    Return False
                End If

                ' Checked after the UOM, so when both are blank the caller sees
                ' UOM_MustBeSpecified.
                If sIP_WasteCode.Trim = "" Then
                    iStatusCode = eHZ5015Status.WasteCode_MustBeSpecified
                    sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(iStatusCode) & " (U06)"
                    Return False
                End If

                ' A False return means the lookup failed; a missing waste code row is reported
                ' separately through bolRowExists.
                If _
                    UOM_IsUOMTheShippingOrSecondaryUOMforWasteCode(sIP_UOM _
                                                             , sIP_WasteCode _
                                                             ,
                                                             bolIfInputAndSecondaryUOMsAreNotSameThenFactorShouldBeUsed _
                                                             , bolUOM_SecondaryUOMRowExists _
                                                             , sOP_ShippingUOM _
                                                             , sUOM_Secondary _
                                                             , decSecondaryUOM_ConversionFactor _
                                                             , bolRowExists) = _
                    False Then
                    iStatusCode = eHZ5015Status.RuntimeError
                    sStatusMessage = "HZ5015: Error in UOM_IsUOMTheShippingOrSecondaryUOMforWasteCode() (U07)"
                    Return False
                End If

                ' Does Row exist
                If bolRowExists = False Then
                    ' The message puts the description, the waste code and the "(U08)" tag on
                    ' separate lines.
                    iStatusCode = eHZ5015Status.WasteCode_DoesNotExist
                    sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(iStatusCode) & vbCrLf & _
                                     ResourcesOld.WasteCode & ": " &
                                     sIP_WasteCode & vbCrLf & "(U08)"
                    Return False
                End If

                ' The primary factor is needed only when the secondary flag is False and there is
                ' either no secondary row or a row whose factor is 0; every other case goes
                ' straight to the arithmetic.
                If (bolIfInputAndSecondaryUOMsAreNotSameThenFactorShouldBeUsed = False And bolUOM_SecondaryUOMRowExists = _
                    False) _
                    Or (bolIfInputAndSecondaryUOMsAreNotSameThenFactorShouldBeUsed = False And bolUOM_SecondaryUOMRowExists _
                        = True And decSecondaryUOM_ConversionFactor = 0) Then
                    ' No secondary conversion factor is needed here, only primary, just use primary

                    If _
                        UOM_CanUOMbeConvertedToShippingOrSecondaryUOM(sIP_UOM _
                                                                ,
                                                                sOP_ShippingUOM _
                                                                , sUOM_Secondary _
                                                                , decUOM_ConversionFactor _
                                                                ,
                                                                bolIfInputAndToUOMsAreNotSameThenFactorShouldBeUsed _
                                                                ,
                                                                bolConvertAvailable) = _
                        False Then
                        iStatusCode = eHZ5015Status.RuntimeError
                        sStatusMessage = "HZ5015: Error in UOM_CanUOMbeConvertedToShippingOrSecondaryUOM() (U09)"
                        Return False
                    End If

                    ' If we can't do a conversion to the Secondary UOM then error and leave the funtion
                    If bolIfInputAndToUOMsAreNotSameThenFactorShouldBeUsed = False _
                        And bolConvertAvailable = False Then
                        ' Fails only when the primary lookup neither marks a factor as needed nor
                        ' reports a conversion as available.
                        iStatusCode = eHZ5015Status.UOM_CannotConvertToShippingOrSecondaryUOM
                        sStatusMessage = ReturnCodes.GetDescriptionForReturnCode(iStatusCode) & vbCrLf & _
                                         ResourcesOld.WasteCode & ": " &
                                         sIP_WasteCode & vbCrLf & ResourcesOld.UOM & ": " & sIP_UOM _
                                         & vbCrLf & "(U10)"
                        Return False
                    End If
                End If

                If bolIfInputAndSecondaryUOMsAreNotSameThenFactorShouldBeUsed = False Then

                    If bolUOM_SecondaryUOMRowExists = True And decSecondaryUOM_ConversionFactor <> 0 Then
                        ' Example: 10 units with a secondary factor of 0.5 gives 5.
                        decOP_QtyInShippingUOM = decIP_Qty * decSecondaryUOM_ConversionFactor
                    Else
                        If bolIfInputAndToUOMsAreNotSameThenFactorShouldBeUsed = True Then
                            ' Reached with no usable secondary factor, so only the primary factor
                            ' applies; for example, 3 × 2 = 6.
                            decOP_QtyInShippingUOM = decIP_Qty * decUOM_ConversionFactor
                        Else
                            ' Chains both factors; for example, 4 × primary 2.5 × secondary 2 =
                            ' 20.
                            decOP_QtyInShippingUOM = decIP_Qty * decUOM_ConversionFactor
                            decOP_QtyInShippingUOM = decOP_QtyInShippingUOM * decSecondaryUOM_ConversionFactor
                        End If
                    End If
                Else
                    ' The secondary flag is True here, so no conversion is applied.
                    decOP_QtyInShippingUOM = decIP_Qty
                End If

                ' sStatusMessage is not written on this path.
                iStatusCode = eHZ5015Status.SUCCESS
                Return True

            Catch ex As Exception
                iStatusCode = eHZ5015Status.RuntimeError
                sStatusMessage = "Exception within 'HZ5015.ConvertUOMtoShippingUOM()'. Ex = " & ex.Message
                Return False
            Finally
                ' Runs on every exit, including validation failures and caught exceptions.
                DisconnectFromHazMatDatabase(bolDBConnOpenedHere, bolTransStartedHere)
            End Try

        End Function

#End Region

    End Class

End Namespace
