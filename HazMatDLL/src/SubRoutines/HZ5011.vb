' Runs a sequence of pre-use checks on a storage unit and reports the first one that fails as an
' eHZ5011Codes value with a message. CheckStorageUnitStatus tests these in order: that the unit is
' empty, whether it needs cleaning and is clean, that it has not been shipped, and that internal
' use is allowed. It reuses the shared mRetVal.r holder for every helper result. Helper errors are
' rethrown and caught at the end, where they become RuntimeError with the exception text. Cleaning
' through HZ5005.CleanStorageUnit, when the user asked for it, runs only after every other check
' has passed.
Imports HazMat.DataObjects
Imports HazMat.Utils.Helpers
Imports Xamarin.Forms
Imports HazMat.DataStore.SQLite

Namespace SubRoutines

    Public Class HZ5011

#Region "Enumerations"

        ''' <summary>
        ''' Values are not sequential. StorageUnit_EmptyRequiresCleaningButNotCleaned is returned
        ''' for a dirty unit whether prompting was disabled or the user chose Abort.
        ''' </summary>
        Public Enum eHZ5011Codes
            Success = 0
            StorageUnit_NotEmpty = 7
            StorageUnit_DoesNotExist = 2
            StorageUnit_EmptyButNotCleaned = 8
            StorageUnit_EmptyRequiresCleaningButNotCleaned = 14
            StorageUnit_IsShipped = 11
            StorageUnit_NotForInternalUse = 12
            RuntimeError = 999
        End Enum

#End Region

#Region "Structures"

        ''' <summary>
        ''' Returned by value, so ReturnCode defaults to Success (0) and Message to Nothing until a
        ''' path sets them.
        ''' </summary>
        Public Structure ResultsOfRoutine
            Dim ReturnCode As eHZ5011Codes
            Dim Message As String
        End Structure

#End Region

#Region "Methods"

        ''' <summary>
        ''' The proceed prompt appears only when
        ''' PARAM_PromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning is True, and the clean prompt
        ''' only after the user chose Proceed. SiteID is used only by the cleaning call.
        ''' </summary>
        Public Shared Async Function CheckStorageUnitStatus(ByVal sStorageUnit As String,
                                                            Optional ByVal PARAM_PromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning As Boolean = False,
                                                            Optional ByVal PARAM_PromptToCleanIfUnitIsEmptyDirtyAndRequiresCleaning As Boolean = False,
                                                            Optional ByVal SiteID As String = "") As Task(Of ResultsOfRoutine)

            ' Assigning Nothing to a structure gives its default field values, so each exit below
            ' sets both fields explicitly.
            Dim objResultsOfCheck As ResultsOfRoutine = Nothing
            Dim bolDoWeProceed As Boolean = False

            Try

                'Check to see if Container is empty
                mRetVal.r = cUnit.IsEmpty(sStorageUnit)
                ' IsError means the helper itself failed and is turned into an exception;
                ' IsInvalid here means the unit is not empty.
                If mRetVal.r.IsError = True Then
                    Throw New Exception(mRetVal.r.Message)
                ElseIf mRetVal.r.IsInvalid = True Then

                    objResultsOfCheck.Message = mRetVal.r.Message & " (HZ5011)"
                    objResultsOfCheck.ReturnCode = eHZ5011Codes.StorageUnit_NotEmpty

                    Return objResultsOfCheck

                End If

                ' Only a Valid result, meaning cleaning is required, leads to the clean-state
                ' check; any other non-error result skips it.
                mRetVal.r = cUnit.IsCleaningNeeded(sStorageUnit)
                If mRetVal.r.IsError = True Then
                    Throw New Exception(mRetVal.r.Message)
                End If

                ' If Yes - auto prompt for cleaning
                If mRetVal.r.IsValid = True Then

                    mRetVal.r = cUnit.IsClean(sStorageUnit)
                    If mRetVal.r.IsError = True Then
                        Throw New Exception(mRetVal.r.Message)
                    ElseIf mRetVal.r.IsInvalid = True Then

                        ' Built from the shared ReturnCodes description with the unit name as the
                        ' format argument, and also used as the prompt text below.
                        objResultsOfCheck.Message _
                            = String.Format(ReturnCodes.GetDescriptionForReturnCode(ReturnCodes.CODES.StorageUnit_EmptyRequiresCleaningButNotCleaned),
                                            sStorageUnit)

                        If PARAM_PromptToProceedIfUnitIsEmptyDirtyAndRequiresCleaning = False Then
                            ' We have been told not to prompt to proceed. We will simply handle this as an error.

                            objResultsOfCheck.ReturnCode = eHZ5011Codes.StorageUnit_EmptyRequiresCleaningButNotCleaned

                            Return objResultsOfCheck

                        Else
                            ' We can prompt the user to proceed or abort here.

                            If Await Globals.App.MainPage.DisplayAlert("",
                                                                       objResultsOfCheck.Message,
                                                                       My.Resources.ResourcesNew.Proceed,
                                                                       My.Resources.ResourcesNew.Abort) = True Then

                                ' Cleared once the user chose Proceed so the prompt text is not
                                ' carried in the result; later exits set their own message.
                                objResultsOfCheck.Message = ""

                                ' Do we want to clean unit here...?
                                If PARAM_PromptToCleanIfUnitIsEmptyDirtyAndRequiresCleaning = True Then
                                    ' A Yes answer only records the choice. The cleaning waits
                                    ' until the shipped and internal-use checks pass, so a shipped
                                    ' or blocked unit returns before it is cleaned.
                                    bolDoWeProceed = Await Globals.App.MainPage.DisplayAlert("",
                                                                                             My.Resources.ResourcesNew.QUESTION_CleanContainer1,
                                                                                             My.Resources.ResourcesNew.Yes,
                                                                                             My.Resources.ResourcesNew.No)
                                End If

                            Else
                                ' Choosing Abort reports the same code as the no-prompt path
                                ' above.
                                objResultsOfCheck.ReturnCode = eHZ5011Codes.StorageUnit_EmptyRequiresCleaningButNotCleaned

                                Return objResultsOfCheck
                            End If
                        End If
                    End If
                End If

                ' Check to make sure Unit hasn't already been shipped
                Dim dtShipDate As Date = Nothing
                ' A Valid result means the unit is shipped. dtShipDate is passed in, but its value
                ' is not read afterwards.
                mRetVal.r = cUnit.IsShipped(sStorageUnit, dtShipDate)
                If mRetVal.r.IsError = True Then
                    Throw New Exception(mRetVal.r.Message)
                ElseIf mRetVal.r.IsValid = True Then

                    objResultsOfCheck.Message = mRetVal.r.Message & " (HZ5011)"
                    objResultsOfCheck.ReturnCode = eHZ5011Codes.StorageUnit_IsShipped

                    Return objResultsOfCheck

                End If

                ' Check to make sure Unit is allowed to be used (not blocked)
                mRetVal.r = cUnitStatus.IsInternalUseAllowedForUnit(sStorageUnit)
                If mRetVal.r.IsError = True Then
                    Throw New Exception(mRetVal.r.Message)
                ElseIf mRetVal.r.IsInvalid = True Then

                    objResultsOfCheck.Message = mRetVal.r.Message & "(HZ5011)"
                    objResultsOfCheck.ReturnCode = eHZ5011Codes.StorageUnit_NotForInternalUse

                    Return objResultsOfCheck

                End If

                ' clean the unit
                If bolDoWeProceed = True Then
                    ' Example: the unit is empty, dirty and unclean, both prompt flags are True,
                    ' and the user picks Proceed and then Yes. If the unit is not shipped and
                    ' internal use is allowed, this call runs with 0, an empty string and the
                    ' formatted INFO_ContainerCleaned1 text.
                    mRetVal.r = Await HZ5005.CleanStorageUnit(SiteID, sStorageUnit, 0, "",
                                                              String.Format(My.Resources.ResourcesNew.INFO_ContainerCleaned1,
                                                                            sStorageUnit))
                    ' Any result that is not Valid, whether error or invalid, becomes
                    ' RuntimeError; the message is joined to "HZ5011" with no separator.
                    If mRetVal.r.IsValid = False Then

                        objResultsOfCheck.Message _
                            = mRetVal.r.Message _
                              & "HZ5011"
                        objResultsOfCheck.ReturnCode = eHZ5011Codes.RuntimeError

                        Return objResultsOfCheck

                    End If
                End If

            Catch ex As Exception

                ' Reached both from the rethrown helper errors above and from unexpected
                ' exceptions.
                objResultsOfCheck.Message = "HZ5011 (Check Unit Status) did not complete because of an error:" & ex.Message
                objResultsOfCheck.ReturnCode = eHZ5011Codes.RuntimeError

                Return objResultsOfCheck

            End Try

            ' Reached when every check passes, including when the user proceeded with a dirty unit
            ' and declined cleaning or was not offered it.
            objResultsOfCheck.Message = ""
            objResultsOfCheck.ReturnCode = eHZ5011Codes.Success

            Return objResultsOfCheck

        End Function

#End Region

    End Class

End Namespace
