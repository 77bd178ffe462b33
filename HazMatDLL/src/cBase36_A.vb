''' <summary>
''' A non-negative whole number written in base 36 (digits 0-9 then A-Z), as the client next-ID
''' ranges hold them; it compares, adds and writes itself back padded to a width.
''' </summary>
Public Class cBase36_A

    Private Const Digits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    Private ReadOnly Number As Long

    Public Sub New(Base36Value As String)
        If String.IsNullOrWhiteSpace(Base36Value) Then Throw New cExceptions.cInvalidBase36NumberException(Base36Value)
        For Each c As Char In Base36Value.Trim().ToUpperInvariant()
            Dim d As Integer = Digits.IndexOf(c)
            If d < 0 Then Throw New cExceptions.cInvalidBase36DigitException(c)
            Number = Number * 36 + d
        Next
    End Sub

    ''' <summary>
    ''' The number in base 36, without leading zeros.
    ''' </summary>
    Public ReadOnly Property Value As String
        Get
            Return ToString(0)
        End Get
    End Property

    Public Sub New(NumericValue As Long)
        If NumericValue < 0 Then Throw New cExceptions.cInvalidBase36ValueException(NumericValue)
        Number = NumericValue
    End Sub

    Public Overloads Function ToString(Width As Integer) As String
        Dim s As String = ""
        Dim v As Long = Number
        Do
            s = Digits(CInt(v Mod 36)) & s
            v \= 36
        Loop While v > 0
        Return s.PadLeft(Width, "0"c)
    End Function

    Public Overrides Function ToString() As String
        Return ToString(0)
    End Function

    Public Shared Operator +(a As cBase36_A, b As Long) As cBase36_A
        Return New cBase36_A(a.Number + b)
    End Operator

    Public Shared Operator >(a As cBase36_A, b As cBase36_A) As Boolean
        Return a.Number > b.Number
    End Operator

    Public Shared Operator <(a As cBase36_A, b As cBase36_A) As Boolean
        Return a.Number < b.Number
    End Operator

End Class
