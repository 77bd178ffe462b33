' Contract for supplying an SQLite connection; Read is True when omitted.
Imports SQLite
Public Interface ISQLite
    Function GetConnection(Optional ByVal Read As Boolean = True) As SQLiteConnection
End Interface
