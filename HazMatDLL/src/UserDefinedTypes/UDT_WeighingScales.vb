' Value-type record holding one weighing scale's configuration: minimum and maximum weight with
' unit, serial settings kept as strings, solicit and end-of-message strings, timeout,
' stability-check strings, strip start and end positions with decimal settings, a MAC address, a
' required count of identical reads, and the transmit type.
Namespace UserDefinedTypes
Public Structure UDT_WeighingScales
    Public sScales As String
    Public sDesc As String
    Public decMaxWeight As Decimal
    Public decMinWeight As Decimal
    ''' <summary>
    ''' Port, baud, data bits, parity and stop bits are all strings, so any numeric or enumerated
    ''' use needs a conversion first.
    ''' </summary>
    Public sCommPort As String
    Public sBaud As String
    Public sDataBits As String
    Public sParity As String
    Public sStopBits As String
    Public sClient As String
    Public sUOM As String
    Public sSolicit As String
    Public sTxEOM As String
    Public sRxEOM As String
    Public iTimeout As Integer
    Public sStabilityCheck As String
    Public sStabilityCheckRev As String
    Public iStripStart As Integer
    Public iStripEnd As Integer
    Public sStripDecimals As String
    Public sStripPoint As String
    Public sMacAddress As String
    Public iIdenticalReads As Integer
    Public TransmitType As cEnums.eTransmitType
End Structure
End Namespace
