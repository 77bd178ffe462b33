Imports System.IO
Imports HazMat.DataObjects
Imports HazMat.DataStore.Abstractions
Imports HazMat.DataStore.Azure
Imports HazMat.Utils.Helpers
Imports Microsoft.WindowsAzure.MobileServices.SQLiteStore
Imports SQLite
Imports Xamarin.Forms

''' <summary>
''' The library's world in a temporary folder: the sync store's SQLite file, set up by the
''' StoreManager and reached through ISQLite as the host reaches it, with a signed-in user.
''' </summary>
Public Class TestDatabase

    Shared Sub New()
        Environment.SetEnvironmentVariable("HAZMAT_DATA", Path.Combine(Path.GetTempPath(), "hazmatdll-tests-" & Guid.NewGuid().ToString("N")))
        Stubs.Platform.ConsolePlatform.Init()
        Globals.App = New Application()
        Globals.user = New HZT_Users With {.HZ_User = "TESTER", .HZ_InstallationCode = "TEST", .HZ_Site = "SITE1", .HZ_Zone = "ACCUM1", .HZ_SyncAddress = "http://127.0.0.1:9/"}
        DependencyService.Register(Of ISQLite, TestSQLite)()
        DependencyService.Register(Of IStoreManager, StoreManager)()
        DependencyService.Register(Of IStorageUnitStore, StorageUnitStore)()
        DependencyService.Register(Of ISystemHistoryStore, SystemHistoryStore)()
        Dim manager As IStoreManager = Stores
        Task.Run(Function() manager.InitializeAsync()).Wait()
    End Sub

    Public Shared ReadOnly Property Stores As IStoreManager
        Get
            Return DependencyService.Get(Of IStoreManager)()
        End Get
    End Property

    Public Shared Function GetConnection() As SQLiteConnection
        Return DependencyService.Get(Of ISQLite)().GetConnection()
    End Function

    ''' <summary>Stores the rows in the tables of their types.</summary>
    Public Shared Sub Add(ParamArray rows() As Object)
        Using conn As SQLiteConnection = GetConnection()
            For Each row In rows
                conn.InsertOrReplace(row)
            Next
        End Using
    End Sub

End Class

Public Class TestSQLite
    Implements ISQLite

    Public Function GetConnection(Optional Read As Boolean = True) As SQLiteConnection Implements ISQLite.GetConnection
        Return New SQLiteConnection(MobileServiceSQLiteStore.ResolvePath("syncstore" & Globals.user.HZ_InstallationCode & ".db"))
    End Function

End Class
