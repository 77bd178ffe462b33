' Contract for asynchronously printing a number of copies of a label on a printer identified by a
' MAC address, returning a Msg_Action.
Imports HazMat.DataObjects.HelperObjects
Public Interface IPrint

    Function Print(ByVal printerMac As String, ByVal label As String,numLabels As Integer) As Task(Of Msg_Action)

End Interface
