''' <summary>
''' Result levels: Valid is 0, Warning 1, Invalid 3, Error 4; no member takes 2.
''' </summary>
Public Enum eRetval As Integer
Valid
Warning
Invalid = 3
[Error] = 4
End Enum
