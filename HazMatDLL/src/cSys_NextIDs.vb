Public Class cSys_NextIDs

    ''' <summary>
    ''' Named like the other HZ_ enums here, whose ToString() text is used as a column name.
    ''' </summary>
    Public Enum eHZT_Sys_NextIDs
        HZ_SystemName
        HZ_SystemNameLetter
        HZ_NextTrackingID
        HZ_NextShipDispID
        HZ_NextPrintJobID
        HZ_NextMessageID
        HZ_NextResultSetID
        HZ_NextPreWasteID
        HZ_NextUnitID
        HZ_NextAuditStepID
        HZ_NextImageID
        HZ_NextAuditingID
        HZ_NextRecordKeyID
    End Enum

End Class
