Imports HazMat.Utils

Module modHZ1005
#Region "Parameter Validation Functions"

#Region "Sample Reference"

    ''' <summary>
    ''' Returns False only when the check itself cannot be carried out. A rejected value still
    ''' returns True with bIsValid set to False, so callers must test both results.
    ''' </summary>
    Public Function ValidateSampleRef(ByVal sSampleRef As String, ByRef bIsValid As Boolean) As Boolean

        'Parameter Name: SampleRef
        'Parameter Description: Sample Reference
        'Parameter Data Type: STRING
        'Validation Requirements:
        '   Blank Allowed: N
        '   Minimum Value: ""
        '   Maximum Value: ""
        '   Minimum Length: 1
        '   Maximum Length: 50
        '   Unique: ""
        '   Existing: Y
        'NOTE - if new Sample Reference does not exist then do not error -
        '   insert new record into Samples table

        'Initialise

        'Set the initial Client Message.
        FENDELIOModelClass.sClientMessageText = ""
        ' The message fields are shared, so each call clears them first. Otherwise text from an
        ' earlier validation would still be shown after a value that passes.
        FENDELIOModelClass.iClientMessageType = 0

        'Assume that the parameter is valid
        bIsValid = True

        'Check if the parameter is valid, setting bIsValid.
        If Not ValidateSampleRef_Part1(sSampleRef, bIsValid) Then
            ' A failed check gets a generic message and message type 2, and bIsValid is not looked
            ' at on this path.
            FENDELIOModelClass.sClientMessageText = "Error validating the Sample Reference."
            FENDELIOModelClass.iClientMessageType = 2
            'End of the Function
            Return False
        Else
            ' Reached only when the check ran. An invalid value sets message type 2 but the
            ' function still returns True.
            If bIsValid = False Then
                'The parameter is not valid.
                'Set an error message to display to the User.
                FENDELIOModelClass.sClientMessageText = _
                            "The Sample Reference entered is not valid." & vbCrLf & vbCrLf & "Enter the Sample Reference again."
                FENDELIOModelClass.iClientMessageType = 2
            End If
            'End of the Function
            Return True
        End If

    End Function

    Public Function ValidateSampleRef_Part1(ByVal sSampleRef As String, ByRef bIsValid As Boolean) As Boolean

        'Parameter Name: SampleRef
        'Parameter Description: Sample Reference
        'Parameter Data Type: STRING
        'Validation Requirements:
        '   Blank Allowed: N
        '   Minimum Value: ""
        '   Maximum Value: ""
        '   Minimum Length: 1
        '   Maximum Length: 50
        '   Unique: ""
        '   Existing: Y
        'NOTE - if new Sample Reference does not exist then do not error -
        '   insert new record into Samples table

        'All validation is okay.
        Return True
    End Function

#End Region

#Region "Project Reference"

    ''' <summary>
    ''' bWasInputFromScreen only changes the wording. Screen entry asks the user to enter the value
    ''' again, while a supplied value is reported as a parameter setup problem.
    ''' </summary>
    Public Function ValidateProjectRef(ByVal bWasInputFromScreen As Boolean, ByVal sProjectRef As String, ByRef bIsValid As Boolean) _
                                       As Boolean

        'Parameter Name: ProjectRef
        'Parameter Description: Project Reference
        'Parameter Data Type: STRING
        'Validation Requirements:
        '   Blank Allowed: N
        '   Minimum Value: ""
        '   Maximum Value: ""
        '   Minimum Length: 0
        '   Maximum Length: 50
        '   Unique: ""
        '   Existing: Y
        'NOTE - if new ProjectRef does not exist then do not error - insert new record

        'Initialise

        'Set the initial Client Message.
        FENDELIOModelClass.sClientMessageText = ""
        FENDELIOModelClass.iClientMessageType = 0

        'Assume that the parameter is valid
        bIsValid = True

        'Check if the parameter is valid, setting bIsValid.
        If Not ValidateProjectRef_Part1(sProjectRef, bIsValid) Then
            If bWasInputFromScreen Then
                FENDELIOModelClass.sClientMessageText = "Error validating the Project Reference."
            Else
                ' Supplied values come from setup rather than from the user, so the text names
                ' that source instead of asking for re-entry.
                FENDELIOModelClass.sClientMessageText = "Parameter Validation Error." & vbCrLf & vbCrLf & "Error validating the Project Reference parameter."
            End If
            FENDELIOModelClass.iClientMessageType = 2
            'End of the Function
            Return False
        Else
            If bIsValid = False Then
                'The parameter is not valid.
                'Set an error message to display to the User.
                If bWasInputFromScreen Then
                    FENDELIOModelClass.sClientMessageText = _
                                    "The Project Reference entered is not valid." & vbCrLf & vbCrLf & "Enter the Project Reference again."
                Else
                    ' The supplied value is appended after "Ref: " so the faulty setup entry can
                    ' be found. With an empty reference the message ends after the label.
                    FENDELIOModelClass.sClientMessageText = "Invalid Parameter Setup." & vbCrLf & vbCrLf & "The Project Reference value is not valid." & vbCrLf & vbCrLf & "Ref: " _
                                                        & sProjectRef
                End If
                FENDELIOModelClass.iClientMessageType = 2
            End If
            'End of the Function
            Return True
        End If

    End Function

    ''' <summary>
    ''' bIsValid is passed straight on to the existence check, and this function adds no other
    ''' check.
    ''' </summary>
    Public Function ValidateProjectRef_Part1(ByVal sProjectRef As String, ByRef bIsValid As Boolean) As Boolean

        'Parameter Name: ProjectRef
        'Parameter Description: Project Reference
        'Parameter Data Type: STRING
        'Validation Requirements:
        '   Blank Allowed: N
        '   Minimum Value: ""
        '   Maximum Value: ""
        '   Minimum Length: 0
        '   Maximum Length: 50
        '   Unique: ""
        '   Existing: Y
        'NOTE - if new ProjectRef does not exist then do not error - insert new record

        'Validate the Project Ref exists.
        If Not ProjectRef_CheckExists(sProjectRef, bIsValid) Then
            ' False here means the existence check could not be done, not that the reference is
            ' missing. ValidateProjectRef turns this into the generic error message.
            Return False
        End If

        'All validation is okay.
        Return True
    End Function

#End Region

#Region "Manufacturing Order Number"

    ''' <summary>
    ''' Follows the same contract as the reference checks, but an invalid value gets message type 3.
    ''' The message wording is the same whatever the source of the value.
    ''' </summary>
    Public Function ValidateManufacturingOrderNumber(ByVal sManuOrderNo As String, ByRef bIsValid As Boolean) As Boolean

        'Parameter Name: ManuOrderNo
        'Parameter Description: Manufacturing Order Number
        'Parameter Data Type: STRING
        'Validation Requirements:
        '   Blank Allowed: N
        '   Minimum Value: ""
        '   Maximum Value: ""
        '   Minimum Length: 0
        '   Maximum Length: 50
        '   Unique: ""
        '   Existing: Y
        'NOTE - if new ManuOrderNo does not exist then do not error - insert new record

        'Initialise

        'Set the initial Client Message.
        FENDELIOModelClass.sClientMessageText = ""
        FENDELIOModelClass.iClientMessageType = 0

        'Assume that the parameter is valid
        bIsValid = True

        If bIsValid = False Then
            'The parameter is not valid.
            'Set an error message to display to the User.
            FENDELIOModelClass.sClientMessageText = "The Manufacturing Order Number specified is not valid."
            FENDELIOModelClass.iClientMessageType = 3
        End If
        'End of the Function
        Return True

    End Function

#End Region

#Region "Lot Number"

    Public Function ValidateLotNumber(ByVal sLotNo As String, ByRef bIsValid As Boolean) As Boolean

        'Parameter Name: LotNo
        'Parameter Description: Lot Number
        'Parameter Data Type: STRING
        'Validation Requirements:
        '   Blank Allowed: N
        '   Minimum Value: ""
        '   Maximum Value: ""
        '   Minimum Length: 0
        '   Maximum Length: 50
        '   Unique: ""
        '   Existing: Y
        'NOTE - if new Lot No does not exist then do not error - insert new record

        'Initialise

        'Set the initial Client Message.
        FENDELIOModelClass.sClientMessageText = ""
        FENDELIOModelClass.iClientMessageType = 0

        'Assume that the parameter is valid
        bIsValid = True

        If bIsValid = False Then
            'The parameter is not valid.
            'Set an error message to display to the User.
            FENDELIOModelClass.sClientMessageText = "The Lot Number specified is not valid."
            FENDELIOModelClass.iClientMessageType = 3
        End If
        'End of the Function
        Return True

    End Function

#End Region

#Region "Waste Quantity"
    ''' <summary>
    ''' This Function validates the supplied Quantity.
    ''' 
    ''' Note: This routine performs the level I validation only.
    ''' </summary>
    ''' <param name="bWasInputFromScreen">Indicates whether this parameter was entered by the User from the Screen or was supplied.</param>
    ''' <param name="sQuantity">The quantity to be validated.</param>
    ''' <param name="decQuantity">The Quantity in a decimal form, returned to the calling routine for convenience.</param>
    ''' <param name="bIsValid">Boolean variable, sets to True if no validation errors found, sets to False if validation errors found.</param>
    ''' <returns>Boolean variable, sets to True if no major (system) errors encountered, sets to False if a major error is encountered.</returns>

    Public Function ValidateWasteQuantity(ByVal bWasInputFromScreen As Boolean, ByVal sQuantity As String, _
                                          ByRef decQuantity As Decimal, ByRef bIsValid As Boolean) As Boolean

        'Parameter Name: Quantity
        'Parameter Description: Waste Quantity
        'Parameter Data Type: STRING
        'Validation Requirements:
        '   Blank Allowed: N
        '   Minimum Value: 0
        '   Maximum Value: ""
        '   Minimum Length: 0
        '   Maximum Length: 50
        '   Unique: ""
        '   Existing: ""

        'Initialise
        'Set the initial Client Message.
        FENDELIOModelClass.sClientMessageText = ""
        FENDELIOModelClass.iClientMessageType = 0

        'Assume that the parameter is valid
        bIsValid = True

        'Convert and validate the parameter.
        Try
            ' CDec parses using the current culture, so the decimal separator follows the device
            ' settings. If it throws, decQuantity keeps the value the caller passed in, and the
            ' zero check below tests that value.
            decQuantity = CDec(sQuantity)
        Catch ex As Exception
            'Unable to convert the Quantity to a Decimal.  The Quantity value is not valid.
            bIsValid = False
        End Try

        'Validate the Quantity
        If bWasInputFromScreen And (decQuantity <= 0) Then
            'The Quanity must be specified (greater than 0) if entered from the screen.
            bIsValid = False
        End If

        ' Only screen input must be above zero. For example, "0" or "-5" entered on the screen is
        ' invalid, but the same values supplied as parameters pass. An unparseable string is
        ' invalid from either source.
        If bIsValid = False Then
            'The parameter is not valid.
            'Set an error message to display to the User.
            If Not bWasInputFromScreen Then
                FENDELIOModelClass.sClientMessageText = "Invalid Parameter Setup." & vbCrLf & vbCrLf & "The Waste Quantity specified is not valid."
            Else
                FENDELIOModelClass.sClientMessageText = "The Waste Quantity specified is not valid."
            End If
            ' Quantity errors use message type 3, unlike the type 2 used for sample and project
            ' references.
            FENDELIOModelClass.iClientMessageType = 3
        End If

        'End of the Function
        Return True

    End Function

#End Region

#End Region

End Module
