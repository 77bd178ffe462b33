Imports System.IO
Imports SQLite

''' <summary>
''' A temporary SQLite file that the library reaches through ISQLite, as the host's does, with a
''' table per data object type as the sync store lays them out.
''' </summary>
Public Class TestDatabase
    Implements ISQLite

    Public Shared ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "hazmatdll-tests-" & Guid.NewGuid().ToString("N") & ".db")

    Shared Sub New()
        Stubs.Platform.ConsolePlatform.Init()
        HazMat.Utils.Helpers.Globals.App = New Xamarin.Forms.Application()
        Xamarin.Forms.DependencyService.Register(Of ISQLite, TestDatabase)()
    End Sub

    Public Function GetConnection(Optional Read As Boolean = True) As SQLiteConnection Implements ISQLite.GetConnection
        Return New SQLiteConnection(Path)
    End Function

    ''' <summary>Creates the table of each row's type when missing and stores the rows.</summary>
    Public Shared Sub Add(ParamArray rows() As Object)
        Using conn As SQLiteConnection = (New TestDatabase).GetConnection()
            For Each row In rows
                conn.CreateTable(row.GetType(), CreateFlags.ImplicitPK)
                conn.InsertOrReplace(row)
            Next
        End Using
    End Sub

End Class
