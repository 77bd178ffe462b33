''' <summary>
''' The bill of waste: the component wastes that a quantified (phantom) waste is made of.
''' </summary>
Public Class cBillOfWaste

    ''' <summary>
    ''' Fills Components with the bill of waste rows of the waste, or only the component given when
    ''' ComponentWaste is set.
    ''' </summary>
    Public Shared Function GetComponentWasteCodes(ByRef Components As List(Of HZP_Bill_of_Waste), Waste As String, ComponentWaste As String) As cRetval
        Components = New List(Of HZP_Bill_of_Waste)
        If Not IMECdb.ExecuteQuery(Query.WasteCode_SelectComponents(Waste.Replace("'", "''")), Components, "U") Then Return mRetVal.r
        If Not String.IsNullOrEmpty(ComponentWaste) Then
            Components = Components.Where(Function(b) String.Equals(b.HZ_ComponentWaste?.Trim(), ComponentWaste.Trim(), StringComparison.OrdinalIgnoreCase)).ToList()
        End If
        Return New cRetval(eRetval.Valid)
    End Function

End Class
