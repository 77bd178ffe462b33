' Declares HZ5012 in SubRoutines as a class with no members.
Namespace SubRoutines

    Public Class HZ5012

#Region "Methods"

#End Region

    End Class

End Namespace
