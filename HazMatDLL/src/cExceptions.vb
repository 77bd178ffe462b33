''' <summary>
''' Nests exception types whose constructors build their messages from resource format strings,
''' filling in the offending value with String.Format.
''' </summary>
Public Class cExceptions


    Public Class cInvalidBase36NumberException
        Inherits Exception

        Public Sub New(ByVal Base36Value As String)
            ' A Nothing value formats as an empty string, so the message is still built.
            MyBase.New(String.Format(My.Resources.ResourcesNew.ERROR_Not_Valid_Base_36_Number, Base36Value))
        End Sub

    End Class

    Public Class cInvalidBase36DigitException

        Inherits Exception

        Public Sub New(ByVal Base36Digit As Char)
            MyBase.New(String.Format(My.Resources.ResourcesNew.ERROR_Not_Valid_Base_36_Digit, Base36Digit))
        End Sub

    End Class

    Public Class cInvalidBase36DigitValueException
        Inherits Exception

        Public Sub New(ByVal NumericValue As Byte)
            MyBase.New(String.Format(My.Resources.ResourcesNew.ERROR_Not_Valid_Base_36_Digit_Value, NumericValue.ToString))
        End Sub
    End Class

    Public Class cInvalidBase36ValueException
        Inherits Exception

        Public Sub New(ByVal NumericValue As Long)
            ' Formats the Long's text into the same resource message that the digit-value
            ' exception uses.
            MyBase.New(String.Format(My.Resources.ResourcesNew.ERROR_Not_Valid_Base_36_Digit_Value, NumericValue.ToString))
        End Sub
    End Class


    Public Class cInvalidRetvalException
        Inherits Exception

        ''' <summary>
        ''' Passes the message through unchanged, so the caller supplies the full text.
        ''' </summary>
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class
End Class
