''' <summary>
''' Converts digit strings from callers into the fill, ship and quantification status enums,
''' reporting the outcome as a cRetval. Each function writes Any into its ByRef output before
''' examining the text. A null or blank input, or the digit that stands for Any, therefore succeeds
''' with Any, and a rejected input returns Invalid with the output still Any. Surrounding spaces are
''' trimmed before matching.
''' </summary>
Public Class cEnumsCommon
    Public Shared Function SetQuanStatus(ByRef sQuanStatus As String, ByRef QuanStatus As cEnums.eQuanStatus) As cRetval
        ' Pre-set so that every exit, including the Invalid return, leaves a defined value; Trim
        ' returns a new string, so the caller's ByRef text is not changed. Example: " 1 " becomes
        ' Unquantified and Valid, while "5" or "Q" returns Invalid with Any.
        QuanStatus = cEnums.eQuanStatus.Any
        If sQuanStatus IsNot Nothing AndAlso sQuanStatus.Trim <> "" Then
            Select Case sQuanStatus.Trim
                Case "0"
                    QuanStatus = cEnums.eQuanStatus.Quantified
                Case "1"
                    QuanStatus = cEnums.eQuanStatus.Unquantified
                ' Empty because Any is already set; without this Case, "2" would fall to Case Else
                ' and be rejected.
                Case "2"
                Case Else
                    Return New cRetval(eRetval.Invalid, My.Resources.ResourcesNew.ERROR_Invalid_Quantified_Status_Unable_to_Proceed)
            End Select
        End If

        Return New cRetval(eRetval.Valid)

    End Function

    Public Shared Function SetShipStatus(ByRef sShipStatus As String, ByRef ShipStatus As cEnums.eShipStatus) As cRetval
        ShipStatus = cEnums.eShipStatus.Any
        If sShipStatus IsNot Nothing AndAlso sShipStatus.Trim <> "" Then
            Select Case sShipStatus.Trim
                Case "0"
                    ShipStatus = cEnums.eShipStatus.NotInShipment
                Case "1"
                    ShipStatus = cEnums.eShipStatus.Unshipped
                Case "2"
                    ShipStatus = cEnums.eShipStatus.Shipped
                ' "3" keeps the pre-set Any, so the accepted digits are 0 to 3.
                Case "3"
                Case Else
                    Return New cRetval(eRetval.Invalid, My.Resources.ResourcesNew.ERROR_Invalid_Ship_Status_Unable_to_Proceed)
            End Select
        End If

        Return New cRetval(eRetval.Valid)

    End Function

    Public Shared Function SetFillStatus(ByRef sFillStatus As String, ByRef FillStatus As cEnums.eFillStatus) As cRetval
        FillStatus = cEnums.eFillStatus.Any
        If sFillStatus IsNot Nothing AndAlso sFillStatus.Trim <> "" Then
            Select Case sFillStatus.Trim
                Case "0"
                    FillStatus = cEnums.eFillStatus.Empty
                Case "1"
                    FillStatus = cEnums.eFillStatus.NotEmpty
                Case "2"
                Case Else
                    Return New cRetval(eRetval.Invalid, My.Resources.ResourcesNew.ERROR_Invalid_Fill_Status_Unable_to_Proceed)
            End Select
        End If

        Return New cRetval(eRetval.Valid)

    End Function

End Class
