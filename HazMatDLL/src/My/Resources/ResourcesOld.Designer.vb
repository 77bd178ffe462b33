Imports System.Reflection

Namespace My.Resources

    '''<summary>
    '''  The earlier set of message texts, looked up by name like ResourcesNew.
    '''</summary>
    Friend Class ResourcesOld

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("HazMatDLL.ResourcesOld", GetType(ResourcesOld).GetTypeInfo().Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property DoYouWantToUseIt() As String
            Get
                Return ResourceManager.GetString("DoYouWantToUseIt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LABEL_StorageUnit() As String
            Get
                Return ResourceManager.GetString("LABEL_StorageUnit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LABEL_ZoneOfStorageUnit() As String
            Get
                Return ResourceManager.GetString("LABEL_ZoneOfStorageUnit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Parameter_ERROR_RetrievingParams() As String
            Get
                Return ResourceManager.GetString("Parameter_ERROR_RetrievingParams", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Parameter_ERROR_UnexpectedParams() As String
            Get
                Return ResourceManager.GetString("Parameter_ERROR_UnexpectedParams", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Parameter_ERROR_Validating() As String
            Get
                Return ResourceManager.GetString("Parameter_ERROR_Validating", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Parameter_ISSUE_Setup() As String
            Get
                Return ResourceManager.GetString("Parameter_ISSUE_Setup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Parameter_Setup() As String
            Get
                Return ResourceManager.GetString("Parameter_Setup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Program_WillNowEnd() As String
            Get
                Return ResourceManager.GetString("Program_WillNowEnd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StorageUnit_DoesNotExist() As String
            Get
                Return ResourceManager.GetString("StorageUnit_DoesNotExist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StorageUnit_DoesNotExistFROMUnit() As String
            Get
                Return ResourceManager.GetString("StorageUnit_DoesNotExistFROMUnit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StorageUnit_DoesNotExistTOUnit() As String
            Get
                Return ResourceManager.GetString("StorageUnit_DoesNotExistTOUnit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StorageUnit_ERROR_Validating() As String
            Get
                Return ResourceManager.GetString("StorageUnit_ERROR_Validating", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StorageUnit_NotInSameZoneAsNewWaste() As String
            Get
                Return ResourceManager.GetString("StorageUnit_NotInSameZoneAsNewWaste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StorageUnit_NotInThisZoneFROMUnit() As String
            Get
                Return ResourceManager.GetString("StorageUnit_NotInThisZoneFROMUnit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StorageUnit_NotInThisZoneTOUnit() As String
            Get
                Return ResourceManager.GetString("StorageUnit_NotInThisZoneTOUnit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tare_ERROR_ConvertingTareUOMToWasteUOM() As String
            Get
                Return ResourceManager.GetString("Tare_ERROR_ConvertingTareUOMToWasteUOM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tare_ERROR_ConvertingWasteUOMToTareUOM() As String
            Get
                Return ResourceManager.GetString("Tare_ERROR_ConvertingWasteUOMToTareUOM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tare_ISSUE_TareCannotBeDeductedSystemNotConfigured01() As String
            Get
                Return ResourceManager.GetString("Tare_ISSUE_TareCannotBeDeductedSystemNotConfigured01", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Tare_ISSUE_WasteQtyMinusTareLessThanZero0123() As String
            Get
                Return ResourceManager.GetString("Tare_ISSUE_WasteQtyMinusTareLessThanZero0123", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TrackingID_ERROR_GeneratingID() As String
            Get
                Return ResourceManager.GetString("TrackingID_ERROR_GeneratingID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UOM() As String
            Get
                Return ResourceManager.GetString("UOM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WasteCode() As String
            Get
                Return ResourceManager.GetString("WasteCode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Zone_WasteCreationZone() As String
            Get
                Return ResourceManager.GetString("Zone_WasteCreationZone", resourceCulture)
            End Get
        End Property

    End Class
End Namespace
