''' <summary>
''' Declares eHZT_Sys_NextIDs, eleven named members numbered from zero in declaration order, on a
''' class that otherwise adds nothing to cClientNextIDs.
''' </summary>
Public Class cNextID
    Inherits cClientNextIDs

    Public Enum eHZT_Sys_NextIDs
        HZ_NextTrackingID
        HZ_NextShipDispID
        HZ_NextPrintJobID
        HZ_NextMessageID
        HZ_NextResultSetID
        HZ_NextPreWasteID
        HZ_NextUnitID
        HZ_NextAuditingID
        HZ_NextAuditStepID
        HZ_NextImageID
        HZ_NextPrironexTransactionID
    End Enum

End Class
