Imports HazMat.DataObjects
Imports SQLite

''' <summary>
''' Checks that moving storage unit DR1 from zone ACCUM1 to STORE1 updates the unit's stored zone.
''' It also checks that recording the move writes one history row with the move activity code,
''' naming ACCUM1 as the source and STORE1 as the target.
''' </summary>
Public Class MoveTests

    <Fact>
    Public Async Function UnitMovedToAnotherZoneGetsItsHistoryRow() As Task
        Await TestDatabase.Stores.StorageUnitStore.InsertAsync(New HZP_Storage_Units With {.HZ_Unit = "DR1", .HZ_Site = "SITE1", .HZ_Zone = "ACCUM1"})

        Assert.True(Await SQLs.Update.StorageUnit_Move("DR1", "SITE1", "STORE1", "", ""))
        Assert.True((Await cAuditing.cSystemHistory.RecordStorageUnitMovedBetweenZones("DR1", "SITE1", "ACCUM1", "STORE1")).IsValid())

        Using conn As SQLiteConnection = TestDatabase.GetConnection()
            Assert.Equal("STORE1", conn.ExecuteScalar(Of String)("SELECT HZ_Zone FROM HZP_Storage_Units WHERE HZ_Unit = ?", "DR1"))
            ' Single throws unless exactly one history row exists for DR1.
            Dim history = conn.Query(Of HZP_System_History)("SELECT * FROM HZP_System_History WHERE HZ_InUnit = ?", "DR1").Single()
            ' The activity code is stored as text, so the enum is compared through its integer's
            ' string.
            Assert.Equal(CInt(cEnums.eActivityCode.Storage_Unit_Moved_Between_Zones).ToString(), history.HZ_ActivityCode)
            Assert.Equal("ACCUM1", history.HZ_SourceObject)
            Assert.Equal("STORE1", history.HZ_TargetObject)
        End Using
    End Function

End Class
