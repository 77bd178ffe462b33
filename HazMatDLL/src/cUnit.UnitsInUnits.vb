Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.CompilerServices
Imports HazMat.DataObjects
Imports HazMat.DataStore.Abstractions
Imports HazMatDLL.cCommonControl
Imports HazMatDLL.cEnums

Partial Public Class cUnit

#Region "Storage Unit Properties & Methods"
    'get 1 column of data from storage unit table for storage unit given

    Public Shared Function GetUnitType(ByVal Unit As String, ByRef UnitType As String,
        Optional ByVal LabelType As cEnums.eIntExt = eIntExt.NotSet) As cRetval

        ' Reads HZ_UnitType for the given unit into UnitType. The return value reports whether the
        ' lookup succeeded.
        Return GetStringField(Unit, eHZT_Storage_Units.HZ_UnitType, UnitType, HazMatDLL.SQLs.eStorageUnits.HZP_Storage_Units)
    End Function

    ''' <summary>
    ''' Binds the field list to the HZP_Storage_Units table. The ParamArray overload restricts which
    ''' columns are read.
    ''' </summary>
    Public Class UnitFieldList
        Inherits cFieldList(Of eHZT_Storage_Units)

        Sub New()
            MyBase.New(SQLs.eStorageUnits.HZP_Storage_Units.ToString)
        End Sub

        Sub New(ByVal ParamArray Fields() As eHZT_Storage_Units)
            MyBase.New(SQLs.eStorageUnits.HZP_Storage_Units.ToString, Fields)
        End Sub
    End Class

    ''' <summary>
    ''' dTotalQty is updated in place and always stays in sQtyUOM units. It is only changed when the
    ''' result is Valid.
    ''' </summary>
    Public Shared Function AddTareWeightToWasteQty(ByRef dTotalQty As Decimal, ByVal sQtyUOM As String,
        ByVal sStorageUnit As String) As cRetval


        Dim dFactor As Decimal,
            bConversionOK As Boolean,
            oStorageUnit As HZP_Storage_Units = Nothing

        'dont add tare when: tare uom is invalid, waste uom or no tare weight.
        'dont do it when tare uom = waste uom, add tare weight when tare uom = or can be converted to waste uom.
        'convert waste uom to tare uom before and after adding to total

        mRetVal.RetVal = GetRow(sStorageUnit, oStorageUnit, Nothing)
        If Not mRetVal.RetVal.IsValid Then Return New cRetval(eRetval.Invalid, My.Resources.ResourcesNew.ERROR_Retrieving_Storage_Unit_Details)
        ' With no tare weight, the total is left unchanged and the call still counts as a success.
        If Not oStorageUnit.HZ_Tare.HasValue Then Return New cRetval(eRetval.Valid)
        If oStorageUnit.HZ_TareUOM.Trim.ToUpper <> sQtyUOM.Trim.ToUpper Then
            ' A False return means the conversion lookup itself failed. bConversionOK False only
            ' means there is no tare-to-waste conversion, so the reverse direction is tried next.
            If Not modCommonFuncs.UOM_Can1stUOMbeConvertedTo2ndUOM(oStorageUnit.HZ_TareUOM, sQtyUOM, dFactor, bConversionOK) Then
                Return New cRetval(eRetval.Invalid, My.Resources.ResourcesNew.ERROR_Determining_if_Tare_Weight_UOM_can_be_Converted_into_Waste_Quantity_UOM)
            End If
            If bConversionOK Then
                ' Only the local copy of the row is scaled. For example, a tare of 4 with factor
                ' 0.5 adds 2 to the total.
                oStorageUnit.HZ_Tare *= dFactor
                dTotalQty += oStorageUnit.HZ_Tare.Value
            Else
                If Not modCommonFuncs.UOM_Can1stUOMbeConvertedTo2ndUOM(sQtyUOM, oStorageUnit.HZ_TareUOM, dFactor, bConversionOK) Then
                    Return New cRetval(eRetval.Invalid, My.Resources.ResourcesNew.ERROR_Determining_if_Waste_UOM_can_be_Converted_into_Tare_UOM)
                End If
                If bConversionOK Then
                    ' Converts the total into the tare UOM, adds the tare, then converts back, so
                    ' dTotalQty stays in sQtyUOM. For example, with factor 1000, a total of 2 and
                    ' a tare of 500: 2 * 1000 = 2000, plus 500 = 2500, divided by 1000 = 2.5. The
                    ' factor must be nonzero.
                    dTotalQty *= dFactor
                    dTotalQty += oStorageUnit.HZ_Tare.Value
                    dTotalQty /= dFactor
                Else
                    Return New cRetval(eRetval.Invalid, My.Resources.ResourcesNew.ERROR_Tare_can_not_be_Converted_System_not_Configured)
                End If
            End If
        Else
            dTotalQty += oStorageUnit.HZ_Tare.Value
        End If
        Return New cRetval(eRetval.Valid)
    End Function

#End Region

#Region "Units In Units"

    Public Class UnitsInUnits

        ''' <summary>
        ''' This always returns Valid, because any unit may act as a parent.
        ''' </summary>
        Public Shared Function CanBeParent_AlwaysReturnTrue(ByVal Unit As String) As cRetval
            'all parents can be a child
            'all children can be parent to at least some child
            'returns true unless there is an error checking the database or some other error
            'added: all units can be a parent
            Return New cRetval(eRetval.Valid)
        End Function

        Public Shared Function GetParent(ByVal ChildUnit As String,
            Optional ByRef InUnit As String = "",
            Optional ByRef TopUnit As String = "") As cRetval

            'the intent of this function is to find the immediately outer unit
            'and the ultimately outer unit for the provided 
            'set to information to be returned
            'Method: get the unit record for child unit. 
            'if there is no record Then error
            'set to in unit from child record
            'set to top unit from the child record
            'return valid

            Dim oStorageUnit As HZP_Storage_Units = Nothing
            ' Only the InUnit and TopUnit columns are loaded for this lookup.
            Dim oFields As New UnitFieldList(eHZT_Storage_Units.HZ_InUnit, eHZT_Storage_Units.HZ_TopUnit)

            mRetVal.RetVal = GetRow(ChildUnit, oStorageUnit, oFields)
            ' An invalid result is returned unchanged, so InUnit and TopUnit keep the caller's
            ' values.
            If Not mRetVal.RetVal.IsValid Then Return mRetVal.RetVal 'just return since we already have the standard message
            InUnit = oStorageUnit.HZ_InUnit
            TopUnit = oStorageUnit.HZ_TopUnit
            Return New cRetval(eRetval.Valid)

        End Function

        Public Shared Async Function AddToParentAsync(ByVal Site As String, ByVal Zone As String,
            ByVal ChildUnit As String, ByVal ParentUnit As String) As Task(Of cRetval)

            'return: success, error or failure and a message
            'check both to and from units for existence
            'it must have both units existing and not the same unit
            'the child unit may not contain other units
            'the child unit may not already be in a parent
            'this does NOT validate that the user has the proper authority

            Dim oItem As Object = Nothing, sParentUnit As String = "", lstStorageUnits As List(Of HZP_Storage_Units),
                sNewTopUnit As String

            ' Both codes are normalized so that the self check and parent comparisons below ignore
            ' surrounding spaces and case.
            ChildUnit = ChildUnit.ToUpper.Trim
            ParentUnit = ParentUnit.ToUpper.Trim

            'parent and child exist?
            mRetVal.RetVal = Await ExistsAsync(ParentUnit, Nothing, Nothing, cEnums.eShipStatus.NotInShipment, cEnums.eFillStatus.Any, cEnums.eQuanStatus.Any, Nothing, False, Nothing, Nothing, False, False)
            If Not mRetVal.RetVal.IsValid Then Return mRetVal.RetVal
            mRetVal.RetVal = Await ExistsAsync(ChildUnit, Nothing, Nothing, cEnums.eShipStatus.NotInShipment, cEnums.eFillStatus.Any, cEnums.eQuanStatus.Any, Nothing, False, Nothing, Nothing, False, False)
            If Not mRetVal.RetVal.IsValid Then Return mRetVal.RetVal

            'do they overlap
            If ChildUnit = ParentUnit Then Return New cRetval(eRetval.Invalid, "You are attempting to put unit " & ChildUnit & " into itself.")

            'child in a parent already?
            sParentUnit = ""
            mRetVal.RetVal = UnitsInUnits.GetParent(ChildUnit, sParentUnit)
            If Not mRetVal.RetVal.IsValid Then Return mRetVal.RetVal
            ' This is checked before the general "in another unit" case so that the message names
            ' the more specific problem.
            If sParentUnit = ParentUnit Then Return New cRetval(eRetval.Invalid, "Unit " & ChildUnit & " is already in this unit.")
            If sParentUnit <> "" Then Return New cRetval(eRetval.Invalid, "Unit " & ChildUnit & " is in another unit, " & sParentUnit & ". It must be removed from that unit first.")

            'child has contents?
            If Not IMECdb.ExecuteScalar(Of String)(String.Format("SELECT Count(HZ_Unit) FROM HZP_Storage_Units WHERE HZ_InUnit  = '{0}'", ChildUnit.Replace("'", "''")), oItem, "U") Then
                Return New cRetval(eRetval.Error, "Error checking if Unit " & ChildUnit & " is overpacked.")
            ElseIf CInt(oItem) > 0 Then
                Return New cRetval(eRetval.Invalid, "You may not add a unit that contains other units.")
            End If

            'get parent/unit of the parent unit or the parent unit if not inside another parent/unit 
            sNewTopUnit = ""
            ' The child has no contents, so only its own TopUnit needs setting. It becomes the
            ' parent's top unit, or the parent itself when the parent is not nested.
            mRetVal.RetVal = UnitsInUnits.GetParent(ParentUnit, "", sNewTopUnit)
            If Not mRetVal.RetVal.IsValid Then Return mRetVal.RetVal
            If sNewTopUnit = "" Then sNewTopUnit = ParentUnit

            'add it so return valid and a success message
            lstStorageUnits = CType(Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, ChildUnit, False), List(Of HZP_Storage_Units))
            ' Every row stored under the child's unit code is relinked. An empty list updates
            ' nothing but still reports success.
            For i As Integer = 0 To lstStorageUnits.Count - 1
                lstStorageUnits(i).HZ_InUnit = ParentUnit
                lstStorageUnits(i).HZ_TopUnit = sNewTopUnit
                Await storeManager.StorageUnitStore.UpdateAsync(lstStorageUnits(i))
            Next
            Return New cRetval(eRetval.Valid, String.Format("Unit {0} is now within Unit {1}.", ChildUnit, ParentUnit))
        End Function


        Public Shared Async Function RemoveFromParent(ByVal Site As String, ByVal Zone As String,
            ByVal ChildUnit As String, ByVal ParentUnit As String) As Task(Of cRetval)


            'return:  as return, message
            'check outer unit exists and on site and in the zone
            'check inner unit exists and on site and in the zone
            'if there are valid i/o units, then remove the parent unit from the child unit by 
            'setting the child unit top unit and in unit to null in the unit table.


            Dim sRetVal As String = "", lstStorageUnits As List(Of HZP_Storage_Units), sChildParent As String,
                sInnerUnitZone As String


            ChildUnit = ChildUnit.ToUpper.Trim
            ParentUnit = ParentUnit.ToUpper.Trim

            'parent exists and in site and zone?
            mRetVal.RetVal = Await ExistsAsync(ParentUnit, Site, Zone, cEnums.eShipStatus.NotInShipment, cEnums.eFillStatus.Any, cEnums.eQuanStatus.Any, Nothing, False, Nothing, Nothing, False, False)
            ' Errors are passed through as they are. Invalid results are prefixed so the user can
            ' tell whether the outer or inner unit failed.
            If mRetVal.RetVal.IsError Then Return mRetVal.RetVal
            If mRetVal.RetVal.IsInvalid Then Return mRetVal.RetVal.PrefixWith("Invalid Overpack Outer Unit.")

            mRetVal.RetVal = Await ExistsAsync(ChildUnit, Site, Zone, cEnums.eShipStatus.NotInShipment, cEnums.eFillStatus.Any, cEnums.eQuanStatus.Any, Nothing, False, Nothing, Nothing, False, False)
            If mRetVal.RetVal.IsError Then Return mRetVal.RetVal
            If mRetVal.RetVal.IsInvalid Then Return mRetVal.RetVal.PrefixWith("Invalid Overpack Inner Unit.")

            'do they overlap
            If ChildUnit = ParentUnit Then Return New cRetval(eRetval.Invalid, "You are attempting to remove unit " & ChildUnit & " from itself.")

            'already outside the parent, no effect
            sChildParent = ""
            mRetVal.RetVal = UnitsInUnits.GetParent(ChildUnit, sChildParent)
            ' An empty InUnit means the child is not nested, so there is nothing to remove.
            If sChildParent = "" Then Return New cRetval(eRetval.Invalid, "Unit " & ChildUnit & " is not in another unit.")

            'is it in this unit?
            If sChildParent <> ParentUnit Then
                'it is in another unit. If also in this zone then say that otherwise acknowlege that also it is in
                'another zone also
                sInnerUnitZone = ""
                ' The current parent's zone is used only to word the message.
                mRetVal.RetVal = GetStringField(sChildParent, eHZT_Storage_Units.HZ_Zone, sInnerUnitZone, HazMatDLL.SQLs.eStorageUnits.HZP_Storage_Units)
                sRetVal = String.Format("Unit {0} is not in unit {1}, it is in {2}", ChildUnit, ParentUnit, sChildParent)
                If sInnerUnitZone = Zone Then
                    sRetVal &= " in the same zone, " & sInnerUnitZone & "."
                Else
                    sRetVal &= " in zone " & sInnerUnitZone & "."
                End If
                Return New cRetval(eRetval.Invalid, sRetVal)
            End If

            'remove outer unit from inner unit now
            mRetVal.RetVal = Await ExistsOrCanResolveZoneAsync(ChildUnit, Site, Zone, cEnums.eShipStatus.Unshipped, cEnums.eFillStatus.Any, cEnums.eQuanStatus.Any, Nothing, False, eDefaultSelection.UpdateZone, False)

            lstStorageUnits = CType(Await storeManager.StorageUnitStore.GetStorageUnitsByUnit(False, ChildUnit, False), List(Of HZP_Storage_Units))
            For i As Integer = 0 To lstStorageUnits.Count - 1
                ' Clearing both links makes the child a standalone unit again.
                lstStorageUnits(i).HZ_InUnit = Nothing
                lstStorageUnits(i).HZ_TopUnit = Nothing
                Await storeManager.StorageUnitStore.UpdateAsync(lstStorageUnits(i))
            Next
            Return New cRetval(eRetval.Valid, String.Format("Unit {0} is no longer within Unit {1}.", ChildUnit, ParentUnit))
        End Function

    End Class

#End Region

End Class
