Imports HazMat.DataObjects
Imports SQLite

''' <summary>
''' Checks that recording a move without a from-zone takes the source zone from the unit's stored
''' row. When the unit has no row, the source is left null.
''' </summary>
Public Class NewUnitTests

    ''' <summary>A reused unit is moved into the zone chosen for it (Create_Or_Reuse_Unit through cUnit.Move).</summary>
    <Fact>
    Public Async Function ReusedUnitsMoveHistoryNamesTheZoneItLeftAndTheZoneItEntered() As Task
        Await TestDatabase.Stores.StorageUnitStore.InsertAsync(New HZP_Storage_Units With {.HZ_Unit = "DR2", .HZ_Site = "SITE1", .HZ_Zone = "STORE1"})

        ' This overload gets no from-zone, so the STORE1 expected below can only come from the row
        ' inserted for DR2.
        Assert.True((Await cAuditing.cSystemHistory.RecordStorageUnitMovedBetweenZones("DR2", "ACCUM1", "as Part of New Container")).IsValid())
        ' A unit with no active row has no zone to leave.
        Assert.True((Await cAuditing.cSystemHistory.RecordStorageUnitMovedBetweenZones("DR3", "ACCUM1", "as Part of New Container")).IsValid())

        Using conn As SQLiteConnection = TestDatabase.GetConnection()
            ' Single requires exactly one history row per unit, so each recording call writes one
            ' row.
            Dim history = conn.Query(Of HZP_System_History)("SELECT * FROM HZP_System_History WHERE HZ_InUnit = ?", "DR2").Single()
            Assert.Equal("STORE1", history.HZ_SourceObject)
            Assert.Equal("ACCUM1", history.HZ_TargetObject)
            history = conn.Query(Of HZP_System_History)("SELECT * FROM HZP_System_History WHERE HZ_InUnit = ?", "DR3").Single()
            ' DR3 has no stored row, so no source zone is recorded.
            Assert.Null(history.HZ_SourceObject)
            Assert.Equal("ACCUM1", history.HZ_TargetObject)
        End Using
    End Function

End Class
