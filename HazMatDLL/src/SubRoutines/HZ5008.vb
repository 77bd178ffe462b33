' Declares an empty class that has no members or behavior.
Namespace SubRoutines
Public Class HZ5008

End Class
End Namespace
