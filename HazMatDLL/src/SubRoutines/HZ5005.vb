' Marks a storage unit clean and records a history event in three awaited steps, each result held
' in the shared mRetVal.r. The unit must first exist at the site as unshipped and empty; only then
' is its clean flag set, and only after that is the event recorded. The first step that returns an
' invalid result ends the call with Error and its message prefixed by "HZ5005: ".
Namespace SubRoutines
Public Class HZ5005

    Public Shared Async Function CleanStorageUnit(ByVal sIP_Site As String, ByVal sIP_StorageUnit As String, Optional ByVal iStatusCode As Short = 0, Optional ByVal sStatusMessage As String = "", Optional ByVal SystemHistoryComment As String = "") As Task(Of cRetval)
        Try

            ' Quantity status is Any, so the match is limited by ship and fill status.
            mRetVal.r = Await cUnit.ExistsAsync(sIP_StorageUnit, sIP_Site, Nothing, cEnums.eShipStatus.Unshipped, cEnums.eFillStatus.Empty, cEnums.eQuanStatus.Any, Nothing, False, Nothing, Nothing, False, False)
            If Not mRetVal.r.IsValid Then
                iStatusCode = 999 : sStatusMessage = "HZ5005: " & mRetVal.r.Message
                Return New cRetval(eRetval.Error, sStatusMessage)
            End If

            mRetVal.r = Await cUnit.Storage_Unit_SetClean(sIP_StorageUnit, True)
            If Not mRetVal.r.IsValid Then
                iStatusCode = 999 : sStatusMessage = "HZ5005: " & mRetVal.r.Message
                Return New cRetval(eRetval.Error, sStatusMessage)
            End If

            ' Record a History Event 
            mRetVal.r = Await cAuditing.cSystemHistory.RecordStorageUnitCleaned(sIP_Site, sIP_StorageUnit, SystemHistoryComment)
            ' The history result is checked, so a failed record returns Error.
            If Not mRetVal.r.IsValid Then
                iStatusCode = 999 : sStatusMessage = "HZ5005: " & mRetVal.r.Message
                Return New cRetval(eRetval.Error, sStatusMessage)
            End If

        Catch ex As System.Exception
            ' Exception messages are returned without the "HZ5005: " prefix.
            iStatusCode = 999 : sStatusMessage = ex.Message
            Return New cRetval(eRetval.Error, sStatusMessage)
        End Try

        iStatusCode = 0
        Return New cRetval(eRetval.Valid, "")

    End Function
End Class
End Namespace
