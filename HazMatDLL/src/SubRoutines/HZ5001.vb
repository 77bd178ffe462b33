' Declares the public class HZ5001, which has no members.
Namespace SubRoutines
Public Class HZ5001

End Class
End Namespace
