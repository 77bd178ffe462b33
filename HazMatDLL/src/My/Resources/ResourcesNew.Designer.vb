Imports System.Reflection

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class ResourcesNew

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("HazMatDLL.ResourcesNew", GetType(ResourcesNew).GetTypeInfo().Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property Abort() As String
            Get
                Return ResourceManager.GetString("Abort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Bluetooth_Label_Printing() As String
            Get
                Return ResourceManager.GetString("Bluetooth_Label_Printing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Cancel() As String
            Get
                Return ResourceManager.GetString("Cancel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Device_Name_Not_Available() As String
            Get
                Return ResourceManager.GetString("Device_Name_Not_Available", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Accessing_System_Parameters_to_Determine_Symbol_Being_Used_to_Represent_Kilograms() As String
            Get
                Return ResourceManager.GetString("ERROR_Accessing_System_Parameters_to_Determine_Symbol_Being_Used_to_Represent_Kilo" & _
                        "grams", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Batch_Label_Format_X_does_not_have_Label_Format_Text_set() As String
            Get
                Return ResourceManager.GetString("ERROR_Batch_Label_Format_X_does_not_have_Label_Format_Text_set", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Batch_Number_is_Associated_with_Storage_Unit_that_Contain_Waste_that_has_not_been_Classified() As String
            Get
                Return ResourceManager.GetString("ERROR_Batch_Number_is_Associated_with_Storage_Unit_that_Contain_Waste_that_has_not" & _
                        "_been_Classified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Batch_Number_is_Associated_with_Storage_Units_that_are_not_Clean() As String
            Get
                Return ResourceManager.GetString("ERROR_Batch_Number_is_Associated_with_Storage_Units_that_are_not_Clean", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Batch_Number_is_Associated_with_Storage_Units_that_are_not_Empty() As String
            Get
                Return ResourceManager.GetString("ERROR_Batch_Number_is_Associated_with_Storage_Units_that_are_not_Empty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Batch_Number_is_Associated_with_Storage_Units_that_Contain_Waste_that_has_not_been_Quantified() As String
            Get
                Return ResourceManager.GetString("ERROR_Batch_Number_is_Associated_with_Storage_Units_that_Contain_Waste_that_has_not" & _
                        "_been_Quantified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Bulk_Unit_for_Shipment_is_not_Valid() As String
            Get
                Return ResourceManager.GetString("ERROR_Bulk_Unit_for_Shipment_is_not_Valid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Business_Card_Does_not_Exist() As String
            Get
                Return ResourceManager.GetString("ERROR_Business_Card_Does_not_Exist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Business_Card_not_set_for_Site() As String
            Get
                Return ResourceManager.GetString("ERROR_Business_Card_not_set_for_Site", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Combine_Unquantified_Waste() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Combine_Unquantified_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Combine_Waste_in_FROM_Unit_Contains_both_Quantified_Unquantified_Waste() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Combine_Waste_in_FROM_Unit_Contains_both_Quantified_Unquantified_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Combine_Waste_in_TO_Unit_Contains_both_Quantified_Unquantified_Waste() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Combine_Waste_in_TO_Unit_Contains_both_Quantified_Unquantified_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Determine_if_Percentage_Full_Exceeds_Percentage_Load_Limit_Neither_Storage_Unit_ID_or_Storage_Unit_Type_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Determine_if_Percentage_Full_Exceeds_Percentage_Load_Limit_Neither_Stor" & _
                        "age_Unit_ID_or_Storage_Unit_Type_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Determine_if_Percentage_Full_Exceeds_Percentage_Load_Limit_No_Record_Found_No_Unit_Type_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Determine_if_Percentage_Full_Exceeds_Percentage_Load_Limit_No_Record_Fou" & _
                        "nd_No_Unit_Type_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Determine_if_Weight_Quantity_Exceeds_Max_Weight_Quantity_Allowed_System_not_Configured_to_Perform_Calculations_Between_Transaction_UOM_and_Tare_Weight_UOM_1() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Determine_if_Weight_Quantity_Exceeds_Max_Weight_Quantity_Allowed_System" & _
                        "_not_Configured_to_Perform_Calculations_Between_Transaction_UOM_and_Tare_Weight_" & _
                        "UOM_1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Determine_if_Weight_Quantity_Exceeds_Max_Weight_Quantity_Allowed_System_not_Configured_to_Perform_Calculations_Between_Transaction_UOM_and_Tare_Weight_UOM_2() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Determine_if_Weight_Quantity_Exceeds_Max_Weight_Quantity_Allowed_System" & _
                        "_not_Configured_to_Perform_Calculations_Between_Transaction_UOM_and_Tare_Weight_" & _
                        "UOM_2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Determine_if_Weight_Quantity_Exceeds_Max_Weight_Quantity_Limit_Storage_Unit_ID_or_Type_not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Determine_if_Weight_Quantity_Exceeds_Max_Weight_Quantity_Limit_Storage_Un" & _
                        "it_ID_or_Type_not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Determine_UOM_in_Order_to_Perform_Load_Limit_Check() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Determine_UOM_in_Order_to_Perform_Load_Limit_Check", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Reweigh_Unit_as_Percentage_Estimate_of_Units_Max_Qty_because_Max_Qty_not_set_or_Zero() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Reweigh_Unit_as_Percentage_Estimate_of_Units_Max_Qty_because_Max_Qty_no" & _
                        "t_set_or_Zero", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Reweigh_Unit_as_Percentage_Estimate_of_Units_Max_Qty_because_Unit_Contains_Unquantified_Items() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Reweigh_Unit_as_Percentage_Estimate_of_Units_Max_Qty_because_Unit_Conta" & _
                        "ins_Unquantified_Items", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Storage_Unit_is_Clean_Storage_Unit_not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Storage_Unit_is_Clean_Storage_Unit_not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Storage_Unit_is_Empty_Storage_Unit_to_Validate_not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Storage_Unit_is_Empty_Storage_Unit_to_Validate_not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Storage_Units_are_Clean_Batch_Number_not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Storage_Units_are_Clean_Batch_Number_not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Storage_Units_are_Clean_to_Validate_by_Batch_Number_Site_of_Storage_Units_must_be_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Storage_Units_are_Clean_to_Validate_by_Batch_Number_Site_of_Sto" & _
                        "rage_Units_must_be_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Storage_Units_are_Clean_to_Validate_by_Zone_the_Site_of_Storage_Unit_must_be_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Storage_Units_are_Clean_to_Validate_by_Zone_the_Site_of_Storage" & _
                        "_Unit_must_be_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Storage_Units_are_Clean_Zone_Containing_Storage_Units_to_Validate_not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Storage_Units_are_Clean_Zone_Containing_Storage_Units_to_Validate" & _
                        "_not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Storage_Units_are_Empty_Batch_Number_not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Storage_Units_are_Empty_Batch_Number_not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Storage_Units_are_Empty_to_Validate_by_Batch_Number_Site_of_Storage_Unit_must_be_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Storage_Units_are_Empty_to_Validate_by_Batch_Number_Site_of_Sto" & _
                        "rage_Unit_must_be_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Storage_Units_are_Empty_to_Validate_by_Zone_Site_of_Storage_Unit_must_be_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Storage_Units_are_Empty_to_Validate_by_Zone_Site_of_Storage_Uni" & _
                        "t_must_be_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Storage_Units_are_Empty_Zone_Containing_Storage_Unit_to_Validate_has_not_been_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Storage_Units_are_Empty_Zone_Containing_Storage_Unit_to_Validate" & _
                        "_has_not_been_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Classified_Batch_Number_Not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Classified_Batch_Number_Not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Classified_Batch_Number_Site_of_Storage_Unit_Not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Classified_Batch_Number_Site_of_Storage_Unit_Not" & _
                        "_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Classified_Profile_ID_Not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Classified_Profile_ID_Not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Classified_Storage_Unit_to_Validate_Not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Classified_Storage_Unit_to_Validate_Not_Specifie" & _
                        "d", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Classified_Tracked_Item_Not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Classified_Tracked_Item_Not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Classified_Validate_by_Zone_Site_of_Storage_Unit_Not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Classified_Validate_by_Zone_Site_of_Storage_Unit" & _
                        "_Not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Classified_Zone_Containing_Storage_Unit_Not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Classified_Zone_Containing_Storage_Unit_Not_Spec" & _
                        "ified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Quantified_Batch_Number_to_Validate_Not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Quantified_Batch_Number_to_Validate_Not_Specified" & _
                        "", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Quantified_Storage_Unit_Not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Quantified_Storage_Unit_Not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Quantified_To_Validate_by_Batch_Number_Site_of_Storage_Units_to_Validate_Not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Quantified_To_Validate_by_Batch_Number_Site_of_S" & _
                        "torage_Units_to_Validate_Not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Quantified_to_Validate_by_Zone_the_Site_of_Storage_Unit_to_Validate_not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Quantified_to_Validate_by_Zone_the_Site_of_Stora" & _
                        "ge_Unit_to_Validate_not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Quantified_Tracked_Item_Not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Quantified_Tracked_Item_Not_Specified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Quantified_Unquantified_UOM_is_Blank() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Quantified_Unquantified_UOM_is_Blank", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Cannot_Validate_Waste_has_been_Quantified_Zone_Containing_Storage_Units_Not_Specified() As String
            Get
                Return ResourceManager.GetString("ERROR_Cannot_Validate_Waste_has_been_Quantified_Zone_Containing_Storage_Units_Not_Spe" & _
                        "cified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Checking_for_Tracked_Items_in_Unit_that_are_Assigned_to_Shipment() As String
            Get
                Return ResourceManager.GetString("ERROR_Checking_for_Tracked_Items_in_Unit_that_are_Assigned_to_Shipment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Checking_Hazard_Status_of_Contents() As String
            Get
                Return ResourceManager.GetString("ERROR_Checking_Hazard_Status_of_Contents", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Checking_if_Comah_Codes_for_Unit_are_set() As String
            Get
                Return ResourceManager.GetString("ERROR_Checking_if_Comah_Codes_for_Unit_are_set", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Checking_if_Unit_can_be_an_Overpack() As String
            Get
                Return ResourceManager.GetString("ERROR_Checking_if_Unit_can_be_an_Overpack", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Checking_Tracking_ID_Exists() As String
            Get
                Return ResourceManager.GetString("ERROR_Checking_Tracking_ID_Exists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Column_Blank_for_Type_for_Client() As String
            Get
                Return ResourceManager.GetString("ERROR_Column_Blank_for_Type_for_Client", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Combining_Tracked_Item_and_Storage_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Combining_Tracked_Item_and_Storage_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_Not_Calculate_Sum_of_All_Quantities() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_Not_Calculate_Sum_of_All_Quantities", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Convert_Existing_Quantified_Waste_to_Total_UOM() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Convert_Existing_Quantified_Waste_to_Total_UOM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_Not_Convert_to_UOM_Percentage_UOM_Cannot_be_Converted() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_Not_Convert_to_UOM_Percentage_UOM_Cannot_be_Converted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_Not_Convert_UOM_Conversion_Factor_Not_Defined() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_Not_Convert_UOM_Conversion_Factor_Not_Defined", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_Not_Convert_UOM_Conversion_Factor_Zero() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_Not_Convert_UOM_Conversion_Factor_Zero", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Count_Unclassified_Items_in_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Count_Unclassified_Items_in_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Determine_if_Unit_has_Compliance_Date_Set_Query_Failed() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Determine_if_Unit_has_Compliance_Date_Set_Query_Failed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Determine_if_Unit_is_Active() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Determine_if_Unit_is_Active", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Determine_if_Unit_is_Shipped() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Determine_if_Unit_is_Shipped", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_Not_Determine_if_Weight_Quantity_Exceeds_Max_Weight_Quantity_Limit() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_Not_Determine_if_Weight_Quantity_Exceeds_Max_Weight_Quantity_Limit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_Not_Determine_Max_Weight_Quantity_for_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_Not_Determine_Max_Weight_Quantity_for_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Determine_Percentage_Load_Limit_for_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Determine_Percentage_Load_Limit_for_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Determine_Whether_Cleaning_of_Unit_is_Needed() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Determine_Whether_Cleaning_of_Unit_is_Needed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_Not_Parse_Zone_into_Zone_and_Location_Empty_or_Nothing() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_Not_Parse_Zone_into_Zone_and_Location_Empty_or_Nothing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Quantify_Unit_it_Does_not_Contain_Unquantified_Waste() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Quantify_Unit_it_Does_not_Contain_Unquantified_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Quantify_Unit_Quantity_Being_Assigned_is_Less_than_Zero() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Quantify_Unit_Quantity_Being_Assigned_is_Less_than_Zero", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Resolve_Label_Format() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Resolve_Label_Format", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Retrieve_First_Item_in_Unit_is_Active() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Retrieve_First_Item_in_Unit_is_Active", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_Not_Retrieve_Max_Weight_Quantity_Limit_for_Unit_Type() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_Not_Retrieve_Max_Weight_Quantity_Limit_for_Unit_Type", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Retrieve_Percentage_Load_Limit_for_Unit_Type() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Retrieve_Percentage_Load_Limit_for_Unit_Type", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Reweigh_Unit_it_Does_not_Contain_any_Tracked_Items() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Reweigh_Unit_it_Does_not_Contain_any_Tracked_Items", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_Not_Sum_Table_Datatable_Parameter_Missing() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_Not_Sum_Table_Datatable_Parameter_Missing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_Not_Sum_Table_No_Records_Have_UOM() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_Not_Sum_Table_No_Records_Have_UOM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_sum_Unquantified_Items_in_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_sum_Unquantified_Items_in_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Could_not_Validate_Location() As String
            Get
                Return ResourceManager.GetString("ERROR_Could_not_Validate_Location", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Creating_Placeholder_Record() As String
            Get
                Return ResourceManager.GetString("ERROR_Creating_Placeholder_Record", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Creating_Tracking_Number() As String
            Get
                Return ResourceManager.GetString("ERROR_Creating_Tracking_Number", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Default_Label_Format_not_set_in_System_Parameters() As String
            Get
                Return ResourceManager.GetString("ERROR_Default_Label_Format_not_set_in_System_Parameters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Default_Label_not_set_in_System_Parameters() As String
            Get
                Return ResourceManager.GetString("ERROR_Default_Label_not_set_in_System_Parameters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Deleting_Client_Next_ID() As String
            Get
                Return ResourceManager.GetString("ERROR_Deleting_Client_Next_ID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Deleting_Comah_Code_for_Tracked_Items_in_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Deleting_Comah_Code_for_Tracked_Items_in_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_Haz_Non_Haz_Classification_of_Profile_ID() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_Haz_Non_Haz_Classification_of_Profile_ID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_Haz_Non_Haz_Classification_of_Waste_Stream_Associated_with_Tracked_Item() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_Haz_Non_Haz_Classification_of_Waste_Stream_Associated_with_Tracked" & _
                        "_Item", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_Haz_Non_Haz_Classification_of_Waste_Streams_Associated_with_Tracked_Item_in_Storage_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_Haz_Non_Haz_Classification_of_Waste_Streams_Associated_with_Tracked" & _
                        "_Item_in_Storage_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_Haz_Non_Haz_Classification_of_Waste_Within_the_Storage_Units_Within_the_Site_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_Haz_Non_Haz_Classification_of_Waste_Within_the_Storage_Units_Within" & _
                        "_the_Site_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_Haz_Non_Haz_Classification_of_Waste_Within_the_Storage_Units_Within_the_Storage_Units_Associated_with_Batch_Number() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_Haz_Non_Haz_Classification_of_Waste_Within_the_Storage_Units_Within" & _
                        "_the_Storage_Units_Associated_with_Batch_Number", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_all_Storage_Units_Associated_with_Batch_Number_are_Clean() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_all_Storage_Units_Associated_with_Batch_Number_are_Clean", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_all_the_Storage_Units_Within_Site_Zone_are_Clean() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_all_the_Storage_Units_Within_Site_Zone_are_Clean", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_all_the_Waste_Streams_Associated_with_Tracked_Items_in_Storage_Unit_have_been_Quantified() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_all_the_Waste_Streams_Associated_with_Tracked_Items_in_Storage_U" & _
                        "nit_have_been_Quantified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_all_Waste_Within_Storage_Unit_Associated_with_Batch_Number_has_Been_Quantified() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_all_Waste_Within_Storage_Unit_Associated_with_Batch_Number_has_Be" & _
                        "en_Quantified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_all_Waste_Within_Storage_Unit_Within_Site_Zone_has_been_Quantified() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_all_Waste_Within_Storage_Unit_Within_Site_Zone_has_been_Quantifie" & _
                        "d", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_any_Waste_that_may_Currently_be_in_the_Storage_Unit_has_a_Different_Lab_Small_Code() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_any_Waste_that_may_Currently_be_in_the_Storage_Unit_has_a_Differe" & _
                        "nt_Lab_Small_Code", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Batch_Number_Associated_with_any_Storage_Units_that_Contain_Waste_that_has_a_Hazard_Class_that_is_Restricted_at_Site_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Batch_Number_Associated_with_any_Storage_Units_that_Contain_Wast" & _
                        "e_that_has_a_Hazard_Class_that_is_Restricted_at_Site_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Hazard_Class_is_Restricted_at_Site_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Hazard_Class_is_Restricted_at_Site_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Lab_Small_Quantity_can_be_Converted_into_Waste_Quantity_UOM() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Lab_Small_Quantity_can_be_Converted_into_Waste_Quantity_UOM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Profile_ID_has_been_Classified() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Profile_ID_has_been_Classified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Profile_ID_has_Hazard_Class_that_is_Restricted_at_Site_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Profile_ID_has_Hazard_Class_that_is_Restricted_at_Site_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Site_Zone_Allows_Hazardous_or_Non_Hazardous_Waste_or_Both() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Site_Zone_Allows_Hazardous_or_Non_Hazardous_Waste_or_Both", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Site_Zone_Contains_Storage_Units_that_Contain_Waste_that_has_Hazard_Class_Restricted_at_Site_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Site_Zone_Contains_Storage_Units_that_Contain_Waste_that_has_Haza" & _
                        "rd_Class_Restricted_at_Site_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Storage_Unit_Contains_Waste_that_has_Hazard_Class_that_is_Restricted_at_Site_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Storage_Unit_Contains_Waste_that_has_Hazard_Class_that_is_Restric" & _
                        "ted_at_Site_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Storage_Unit_is_Clean() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Storage_Unit_is_Clean", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Storage_Units_Associated_with_Batch_Number_are_Empty() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Storage_Units_Associated_with_Batch_Number_are_Empty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Tare_Weight_UOM_can_be_Converted_into_Waste_Quantity_UOM() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Tare_Weight_UOM_can_be_Converted_into_Waste_Quantity_UOM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Transaction_Quantity_can_be_Converted_into_Max_Weight_Quantity_UOM() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Transaction_Quantity_can_be_Converted_into_Max_Weight_Quantity_UO" & _
                        "M", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Unit_is_Lab_Pack() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Unit_is_Lab_Pack", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Waste_of_Tracked_Item_has_Hazard_Class_that_is_Restricted_at_Site_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Waste_of_Tracked_Item_has_Hazard_Class_that_is_Restricted_at_Sit" & _
                        "e_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Waste_Quantity_can_be_Converted_into_Tare_Weight_UOM() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Waste_Quantity_can_be_Converted_into_Tare_Weight_UOM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Waste_Stream_Associated_with_Tracked_Item_has_been_Classified() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Waste_Stream_Associated_with_Tracked_Item_has_been_Classified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Waste_Stream_Associated_with_Tracked_Item_has_been_Quantified() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Waste_Stream_Associated_with_Tracked_Item_has_been_Quantified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Waste_Streams_Associated_with_the_Tracked_Items_in_Storage_Unit_have_been_Classified() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Waste_Streams_Associated_with_the_Tracked_Items_in_Storage_Unit_h" & _
                        "ave_been_Classified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Waste_UOM_can_be_Converted_into_Tare_UOM() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Waste_UOM_can_be_Converted_into_Tare_UOM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Waste_Within_Storage_Unit_Associated_with_Batch_Number_has_been_Classified() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Waste_Within_Storage_Unit_Associated_with_Batch_Number_has_been_C" & _
                        "lassified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_if_Waste_Within_Storage_Unit_Within_Site_Zone_has_been_Classified() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_if_Waste_Within_Storage_Unit_Within_Site_Zone_has_been_Classified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_Max_Weight_Quantity_can_be_Converted_into_Transaction_UOM() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_Max_Weight_Quantity_can_be_Converted_into_Transaction_UOM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_Storage_Unit_is_Empty() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_Storage_Unit_is_Empty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_Storage_Units_Within_Site_Zone_are_Empty() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_Storage_Units_Within_Site_Zone_are_Empty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_Type_of_Zone_the_Site_Zone_is() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_Type_of_Zone_the_Site_Zone_is", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_UOM_in_Order_to_Perform_the_Load_Limit_Check() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_UOM_in_Order_to_Perform_the_Load_Limit_Check", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Determining_UOM_of_First_Quantified_Item_for_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Determining_UOM_of_First_Quantified_Item_for_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Did_not_Reset_the_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Did_not_Reset_the_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Did_not_Reset_the_Unit_as_Unit_is_not_Empty() As String
            Get
                Return ResourceManager.GetString("ERROR_Did_not_Reset_the_Unit_as_Unit_is_not_Empty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Does_Not_Exist() As String
            Get
                Return ResourceManager.GetString("ERROR_Does_Not_Exist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_EPA_Registration_Number_for_Sites_Business_Card_not_set() As String
            Get
                Return ResourceManager.GetString("ERROR_EPA_Registration_Number_for_Sites_Business_Card_not_set", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Executing_Query_to_Retrieve_Inspected_Zones_This_Week() As String
            Get
                Return ResourceManager.GetString("ERROR_Executing_Query_to_Retrieve_Inspected_Zones_This_Week", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Check_for_Quantified_and_Unquantified_Waste() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Check_for_Quantified_and_Unquantified_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Check_if_Unit_Contains_Quantified_or_Unquantified_Waste() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Check_if_Unit_Contains_Quantified_or_Unquantified_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Check_Quantified_and_Unquantified_Waste() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Check_Quantified_and_Unquantified_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Convert_Date_to_UTC() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Convert_Date_to_UTC", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Create_System_History_Record() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Create_System_History_Record", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Create_System_History_Record_Movement_Bulk_Empties() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Create_System_History_Record_Movement_Bulk_Empties", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Create_System_History_Record_Unit_Moved() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Create_System_History_Record_Unit_Moved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_get_Bluetooth_Printer_MAC_Address_for_the_Tracked_Item_Printer() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_get_Bluetooth_Printer_MAC_Address_for_the_Tracked_Item_Printer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_get_Bluetooth_Printer_MAC_Address_for_the_Unit_Printer() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_get_Bluetooth_Printer_MAC_Address_for_the_Unit_Printer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_get_Compliance_Date() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_get_Compliance_Date", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_get_Compliance_Days_for_Zone_Type_of_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_get_Compliance_Days_for_Zone_Type_of_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Look_Up_Description_for_UOM_Type() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Look_Up_Description_for_UOM_Type", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Look_up_Zone_Type() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Look_up_Zone_Type", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Resolve_Department_for_Site_and_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Resolve_Department_for_Site_and_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Resolve_EPA_Reg_Number() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Resolve_EPA_Reg_Number", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Resolve_Profile_Description_for_Tracked_Item_Profile_ID() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Resolve_Profile_Description_for_Tracked_Item_Profile_ID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Retrieve_Default_Days_for_Location_in_Zone_in_Site_Generic() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Retrieve_Default_Days_for_Location_in_Zone_in_Site_Generic", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Retrieve_Default_Days_for_Unit_Generic() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Retrieve_Default_Days_for_Unit_Generic", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Sum_Quantity_of_Tracked_Items_in_Storage_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Sum_Quantity_of_Tracked_Items_in_Storage_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Update_Compliance_Date_for_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Update_Compliance_Date_for_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Failed_to_Update_Compliance_Days_for_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Failed_to_Update_Compliance_Days_for_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Flagging_Target_Unit_as_Dirty() As String
            Get
                Return ResourceManager.GetString("ERROR_Flagging_Target_Unit_as_Dirty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Format_Type_must_be_Specified_to_Retrieve_Format() As String
            Get
                Return ResourceManager.GetString("ERROR_Format_Type_must_be_Specified_to_Retrieve_Format", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_FROM_Unit_Empty_Cannot_Proceed_with_Combine_Operation() As String
            Get
                Return ResourceManager.GetString("ERROR_FROM_Unit_Empty_Cannot_Proceed_with_Combine_Operation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Getting_Active_Status_of_Zone_in_Site() As String
            Get
                Return ResourceManager.GetString("ERROR_Getting_Active_Status_of_Zone_in_Site", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Getting_Compliance_Status_of_Zone_in_Site() As String
            Get
                Return ResourceManager.GetString("ERROR_Getting_Compliance_Status_of_Zone_in_Site", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Getting_Location_Required_Flag_for_Zone_in_Site() As String
            Get
                Return ResourceManager.GetString("ERROR_Getting_Location_Required_Flag_for_Zone_in_Site", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Getting_Oldest_Date_in_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Getting_Oldest_Date_in_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Getting_Waste_in_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Getting_Waste_in_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Inserting_Storage_Unit_Type_Record() As String
            Get
                Return ResourceManager.GetString("ERROR_Inserting_Storage_Unit_Type_Record", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Installation_Code_Error_Cannot_be_Empty() As String
            Get
                Return ResourceManager.GetString("ERROR_Installation_Code_Error_Cannot_be_Empty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Installation_Code_Error_Failed_Initial_Validation_Checks() As String
            Get
                Return ResourceManager.GetString("ERROR_Installation_Code_Error_Failed_Initial_Validation_Checks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Installation_Code_Passed_Does_not_Match_User_Installation_Code() As String
            Get
                Return ResourceManager.GetString("ERROR_Installation_Code_Passed_Does_not_Match_User_Installation_Code", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Invalid_Fill_Status_Unable_to_Proceed() As String
            Get
                Return ResourceManager.GetString("ERROR_Invalid_Fill_Status_Unable_to_Proceed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Invalid_Location_Suffix() As String
            Get
                Return ResourceManager.GetString("ERROR_Invalid_Location_Suffix", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Invalid_Parameter_Setup_Project_Reference_Value_not_Valid() As String
            Get
                Return ResourceManager.GetString("ERROR_Invalid_Parameter_Setup_Project_Reference_Value_not_Valid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Invalid_Parameter_Setup_Waste_Quantity_Specified_not_Valid() As String
            Get
                Return ResourceManager.GetString("ERROR_Invalid_Parameter_Setup_Waste_Quantity_Specified_not_Valid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Invalid_Quantified_Status_Unable_to_Proceed() As String
            Get
                Return ResourceManager.GetString("ERROR_Invalid_Quantified_Status_Unable_to_Proceed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Invalid_Ship_Status_Unable_to_Proceed() As String
            Get
                Return ResourceManager.GetString("ERROR_Invalid_Ship_Status_Unable_to_Proceed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_item_is_Already_Tracked_Item() As String
            Get
                Return ResourceManager.GetString("ERROR_item_is_Already_Tracked_Item", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Item_is_not_Tracked_Item() As String
            Get
                Return ResourceManager.GetString("ERROR_Item_is_not_Tracked_Item", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Lab_Small_Code_for_Storage_Unit_is_not_the_Same_as_Lab_Small_Code_for_Profile_ID() As String
            Get
                Return ResourceManager.GetString("ERROR_Lab_Small_Code_for_Storage_Unit_is_not_the_Same_as_Lab_Small_Code_for_Profile_I" & _
                        "D", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Label_Format_Design_Does_not_Exist() As String
            Get
                Return ResourceManager.GetString("ERROR_Label_Format_Design_Does_not_Exist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Label_Format_not_Compatible_with_Printer_language() As String
            Get
                Return ResourceManager.GetString("ERROR_Label_Format_not_Compatible_with_Printer_language", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Label_Format_not_Compatible_with_Printer_Language_of_Printer() As String
            Get
                Return ResourceManager.GetString("ERROR_Label_Format_not_Compatible_with_Printer_Language_of_Printer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Location_Does_not_Exist_in_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_Location_Does_not_Exist_in_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Looking_up_Business_Card() As String
            Get
                Return ResourceManager.GetString("ERROR_Looking_up_Business_Card", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Looking_Up_Details_for_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_Looking_Up_Details_for_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Looking_up_DR_Code_for_Waste() As String
            Get
                Return ResourceManager.GetString("ERROR_Looking_up_DR_Code_for_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Looking_up_Storage_Unit_Type() As String
            Get
                Return ResourceManager.GetString("ERROR_Looking_up_Storage_Unit_Type", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Looking_up_UOM_for_Waste() As String
            Get
                Return ResourceManager.GetString("ERROR_Looking_up_UOM_for_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Looking_Up_User_Table_for_User() As String
            Get
                Return ResourceManager.GetString("ERROR_Looking_Up_User_Table_for_User", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Lookup_of_Tracked_Item_by_Storage_Unit_Failed() As String
            Get
                Return ResourceManager.GetString("ERROR_Lookup_of_Tracked_Item_by_Storage_Unit_Failed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Lot_Number_Specified_not_Valid() As String
            Get
                Return ResourceManager.GetString("ERROR_Lot_Number_Specified_not_Valid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_MAC_Address_not_set_for_Bluetooth_Printer() As String
            Get
                Return ResourceManager.GetString("ERROR_MAC_Address_not_set_for_Bluetooth_Printer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Manual_Setting_of_Comah_Codes_has_not_been_Implemented() As String
            Get
                Return ResourceManager.GetString("ERROR_Manual_Setting_of_Comah_Codes_has_not_been_Implemented", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Manufacturing_Order_Number_Specified_not_Valid() As String
            Get
                Return ResourceManager.GetString("ERROR_Manufacturing_Order_Number_Specified_not_Valid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Moving_Contents_of_Unit_1_to_Unit_2() As String
            Get
                Return ResourceManager.GetString("ERROR_Moving_Contents_of_Unit_1_to_Unit_2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_No_Applicable_ItemDescPlural_Found() As String
            Get
                Return ResourceManager.GetString("ERROR_No_Applicable_ItemDescPlural_Found", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_No_Applicable_Tracked_Items_Found() As String
            Get
                Return ResourceManager.GetString("ERROR_No_Applicable_Tracked_Items_Found", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_no_IDs_for_Type_set_up_for_This_Client() As String
            Get
                Return ResourceManager.GetString("ERROR_no_IDs_for_Type_set_up_for_This_Client", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_No_Locations_Defined_for_Site() As String
            Get
                Return ResourceManager.GetString("ERROR_No_Locations_Defined_for_Site", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_No_Locations_Defined_for_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_No_Locations_Defined_for_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_No_Tracked_Item_Found_for_Storage_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_No_Tracked_Item_Found_for_Storage_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_No_UN_Number_for_Waste_Code() As String
            Get
                Return ResourceManager.GetString("ERROR_No_UN_Number_for_Waste_Code", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_No_UN_Number_for_Waste_Code_Waste_Desc() As String
            Get
                Return ResourceManager.GetString("ERROR_No_UN_Number_for_Waste_Code_Waste_Desc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_No_Units_in_Location() As String
            Get
                Return ResourceManager.GetString("ERROR_No_Units_in_Location", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_not_a_System_Parameters_Field() As String
            Get
                Return ResourceManager.GetString("ERROR_not_a_System_Parameters_Field", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_not_a_Valid_Printer() As String
            Get
                Return ResourceManager.GetString("ERROR_not_a_Valid_Printer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Not_a_Valid_Site() As String
            Get
                Return ResourceManager.GetString("ERROR_Not_a_Valid_Site", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Not_Supported() As String
            Get
                Return ResourceManager.GetString("ERROR_Not_Supported", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Not_System_Parameters_Field() As String
            Get
                Return ResourceManager.GetString("ERROR_Not_System_Parameters_Field", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Not_Valid_Base_36_Digit() As String
            Get
                Return ResourceManager.GetString("ERROR_Not_Valid_Base_36_Digit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Not_Valid_Base_36_Digit_Value() As String
            Get
                Return ResourceManager.GetString("ERROR_Not_Valid_Base_36_Digit_Value", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Not_Valid_Base_36_Number() As String
            Get
                Return ResourceManager.GetString("ERROR_Not_Valid_Base_36_Number", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Not_Valid_Label_Format_Design() As String
            Get
                Return ResourceManager.GetString("ERROR_Not_Valid_Label_Format_Design", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Not_Valid_Storage_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Not_Valid_Storage_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Only_WasteType1_Waste_in_Zone_Waste_is_WasteType2() As String
            Get
                Return ResourceManager.GetString("ERROR_Only_WasteType1_Waste_in_Zone_Waste_is_WasteType2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Parameter_Validation_Error_Validating_Project_Reference_Parameter() As String
            Get
                Return ResourceManager.GetString("ERROR_Parameter_Validation_Error_Validating_Project_Reference_Parameter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Percentage_Full_Exceeds_Percentage_Load_Limit_for_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Percentage_Full_Exceeds_Percentage_Load_Limit_for_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Percentage_Full_Exceeds_Percentage_Load_Limit_for_Unit_Type() As String
            Get
                Return ResourceManager.GetString("ERROR_Percentage_Full_Exceeds_Percentage_Load_Limit_for_Unit_Type", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Percentage_Full_Plus_Current_Percentage_Full_Exceeds_Percentage_Load_Limit_for_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Percentage_Full_Plus_Current_Percentage_Full_Exceeds_Percentage_Load_Limit_for_U" & _
                        "nit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Phantom_Waste_Does_not_Exist() As String
            Get
                Return ResourceManager.GetString("ERROR_Phantom_Waste_Does_not_Exist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Preprint_Range_has_no_Rows() As String
            Get
                Return ResourceManager.GetString("ERROR_Preprint_Range_has_no_Rows", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Printer_Comms_Method_must_be_Bluetooth_or_IP_Address_Tracked_Item_Printer() As String
            Get
                Return ResourceManager.GetString("ERROR_Printer_Comms_Method_must_be_Bluetooth_or_IP_Address_Tracked_Item_Printer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Printer_Comms_Method_must_be_Bluetooth_or_IP_Address_Unit_Label_Printer() As String
            Get
                Return ResourceManager.GetString("ERROR_Printer_Comms_Method_must_be_Bluetooth_or_IP_Address_Unit_Label_Printer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Printer_Does_not_Exist() As String
            Get
                Return ResourceManager.GetString("ERROR_Printer_Does_not_Exist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Project_Referece_not_Valid() As String
            Get
                Return ResourceManager.GetString("ERROR_Project_Referece_not_Valid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Recording_InterSite_Receipt_to_System_History() As String
            Get
                Return ResourceManager.GetString("ERROR_Recording_InterSite_Receipt_to_System_History", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Requested_User_Field_Not_Supported() As String
            Get
                Return ResourceManager.GetString("ERROR_Requested_User_Field_Not_Supported", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Resolving_Hazard_Codes_for_Tracked_Item_Label() As String
            Get
                Return ResourceManager.GetString("ERROR_Resolving_Hazard_Codes_for_Tracked_Item_Label", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Resolving_Hazard_Codes_for_Unit_Label() As String
            Get
                Return ResourceManager.GetString("ERROR_Resolving_Hazard_Codes_for_Unit_Label", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Resolving_Order_Number_for_Tracked_Item_Label() As String
            Get
                Return ResourceManager.GetString("ERROR_Resolving_Order_Number_for_Tracked_Item_Label", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Resolving_Order_Number_for_Unit_Label() As String
            Get
                Return ResourceManager.GetString("ERROR_Resolving_Order_Number_for_Unit_Label", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Resolving_Sample_Number_Formatting_Rule() As String
            Get
                Return ResourceManager.GetString("ERROR_Resolving_Sample_Number_Formatting_Rule", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retreiving_Disposal_Route_for_Storage_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Retreiving_Disposal_Route_for_Storage_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Business_Card_Field() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Business_Card_Field", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Disposal_Routes_for_Storage_Units_for_Batch_Number() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Disposal_Routes_for_Storage_Units_for_Batch_Number", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Disposal_Routes_for_Storage_Units_within_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Disposal_Routes_for_Storage_Units_within_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Disposal_Routes_for_Tracked_Item() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Disposal_Routes_for_Tracked_Item", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Disposal_Routes_for_Tracked_Items_in_Storage_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Disposal_Routes_for_Tracked_Items_in_Storage_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Hazard_Class_data_for_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Hazard_Class_data_for_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Installation_Parameters_Field() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Installation_Parameters_Field", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Locations_in_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Locations_in_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Printer_Field() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Printer_Field", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Record() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Record", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Record_for_Printer() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Record_for_Printer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Site_Field() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Site_Field", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Site_Zone_of_Target_Storage_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Site_Zone_of_Target_Storage_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Sites() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Sites", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Storage_Unit_Details() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Storage_Unit_Details", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Storage_Unit_Fields() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Storage_Unit_Fields", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Storage_Unit_Type_Field() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Storage_Unit_Type_Field", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_System_Parameters_Field() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_System_Parameters_Field", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Tracked_Item_Field() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Tracked_Item_Field", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Tracked_Items_for_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Tracked_Items_for_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_UN_Number_for_Waste_Code() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_UN_Number_for_Waste_Code", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_UN_Number_for_Waste_Code_Waste_Desc() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_UN_Number_for_Waste_Code_Waste_Desc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Unit_Status_Field() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Unit_Status_Field", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Units_Current_Zone_to_Determine_if_Move_is_Required() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Units_Current_Zone_to_Determine_if_Move_is_Required", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Units_from_Location() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Units_from_Location", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Unquantified_Waste_for_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Unquantified_Waste_for_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Waste_Categories_for_the_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Waste_Categories_for_the_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Waste_Segregation_Code_for_the_Unit_X() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Waste_Segregation_Code_for_the_Unit_X", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Wastes_in_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Wastes_in_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Retrieving_Zone_Field() As String
            Get
                Return ResourceManager.GetString("ERROR_Retrieving_Zone_Field", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Sample_Number_Formatting_Rule_not_Valid() As String
            Get
                Return ResourceManager.GetString("ERROR_Sample_Number_Formatting_Rule_not_Valid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Sample_Reference_not_Valid() As String
            Get
                Return ResourceManager.GetString("ERROR_Sample_Reference_not_Valid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Selecting_Available_Field_IDs() As String
            Get
                Return ResourceManager.GetString("ERROR_Selecting_Available_Field_IDs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Selecting_Bill_of_Waste() As String
            Get
                Return ResourceManager.GetString("ERROR_Selecting_Bill_of_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Selecting_Printers() As String
            Get
                Return ResourceManager.GetString("ERROR_Selecting_Printers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Selecting_Tracked_Item() As String
            Get
                Return ResourceManager.GetString("ERROR_Selecting_Tracked_Item", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Selecting_Tracked_Items() As String
            Get
                Return ResourceManager.GetString("ERROR_Selecting_Tracked_Items", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Setting_1_for_Storage_Unit_2_to_3() As String
            Get
                Return ResourceManager.GetString("ERROR_Setting_1_for_Storage_Unit_2_to_3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Setting_Comah_Codes_for_Tracked_Items_in_Unit_from_Supplied_List_of_Comah_Codes() As String
            Get
                Return ResourceManager.GetString("ERROR_Setting_Comah_Codes_for_Tracked_Items_in_Unit_from_Supplied_List_of_Comah_Codes" & _
                        "", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Setting_Next_ID() As String
            Get
                Return ResourceManager.GetString("ERROR_Setting_Next_ID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Setting_Quantified_Waste_for_Tracked_Item() As String
            Get
                Return ResourceManager.GetString("ERROR_Setting_Quantified_Waste_for_Tracked_Item", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Setting_Quantified_Waste_for_Tracked_Item_1_to_2() As String
            Get
                Return ResourceManager.GetString("ERROR_Setting_Quantified_Waste_for_Tracked_Item_1_to_2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Setting_Top_Hazard() As String
            Get
                Return ResourceManager.GetString("ERROR_Setting_Top_Hazard", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Setting_Units_Compliance_Date_to_Oldest_Compliance_Date_Between_two_Units() As String
            Get
                Return ResourceManager.GetString("ERROR_Setting_Units_Compliance_Date_to_Oldest_Compliance_Date_Between_two_Units", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Shipment_Non_Hazardous_you_are_Attempting_to_add_Hazardous_Waste() As String
            Get
                Return ResourceManager.GetString("ERROR_Shipment_Non_Hazardous_you_are_Attempting_to_add_Hazardous_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Site_Does_not_Exist() As String
            Get
                Return ResourceManager.GetString("ERROR_Site_Does_not_Exist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Site_Printer_Not_Valid() As String
            Get
                Return ResourceManager.GetString("ERROR_Site_Printer_Not_Valid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Site_Zone_Contains_Storage_Units_that_are_not_Clean() As String
            Get
                Return ResourceManager.GetString("ERROR_Site_Zone_Contains_Storage_Units_that_are_not_Clean", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Site_Zone_Contains_Storage_Units_that_are_not_Empty() As String
            Get
                Return ResourceManager.GetString("ERROR_Site_Zone_Contains_Storage_Units_that_are_not_Empty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Site_Zone_Contains_Storage_Units_that_Contain_Waste_that_has_not_been_Classified() As String
            Get
                Return ResourceManager.GetString("ERROR_Site_Zone_Contains_Storage_Units_that_Contain_Waste_that_has_not_been_Classifie" & _
                        "d", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Site_Zone_Contains_Storage_Units_that_Contain_Waste_that_has_not_been_Quantified() As String
            Get
                Return ResourceManager.GetString("ERROR_Site_Zone_Contains_Storage_Units_that_Contain_Waste_that_has_not_been_Quantifie" & _
                        "d", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Status_Not_Set_for_Storage_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Status_Not_Set_for_Storage_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Storage_Unit_Contains_Waste_Streams_that_have_not_been_Classified() As String
            Get
                Return ResourceManager.GetString("ERROR_Storage_Unit_Contains_Waste_Streams_that_have_not_been_Classified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Storage_Unit_Contains_Waste_Streams_that_have_not_been_Quantified() As String
            Get
                Return ResourceManager.GetString("ERROR_Storage_Unit_Contains_Waste_Streams_that_have_not_been_Quantified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Storage_Unit_is_Empty() As String
            Get
                Return ResourceManager.GetString("ERROR_Storage_Unit_is_Empty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Storage_Unit_not_Empty() As String
            Get
                Return ResourceManager.GetString("ERROR_Storage_Unit_not_Empty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Storage_Unit_Type_Does_not_Exist() As String
            Get
                Return ResourceManager.GetString("ERROR_Storage_Unit_Type_Does_not_Exist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_System_ID_Issue_ID_Type_and_Client_not_set_up() As String
            Get
                Return ResourceManager.GetString("ERROR_System_ID_Issue_ID_Type_and_Client_not_set_up", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_System_Parameter_Label_Format() As String
            Get
                Return ResourceManager.GetString("ERROR_System_Parameter_Label_Format", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_System_Parameter_Label_Format_Error_Checking_Format_Exists() As String
            Get
                Return ResourceManager.GetString("ERROR_System_Parameter_Label_Format_Error_Checking_Format_Exists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_System_Parameters_Table_is_Empty() As String
            Get
                Return ResourceManager.GetString("ERROR_System_Parameters_Table_is_Empty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Tare_can_not_be_Converted_System_not_Configured() As String
            Get
                Return ResourceManager.GetString("ERROR_Tare_can_not_be_Converted_System_not_Configured", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Tracked_Item_Label_Format_does_not_have_Label_Format_Text_set() As String
            Get
                Return ResourceManager.GetString("ERROR_Tracked_Item_Label_Format_does_not_have_Label_Format_Text_set", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Tracked_Item_not_Found() As String
            Get
                Return ResourceManager.GetString("ERROR_Tracked_Item_not_Found", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Transaction_Cancelled_Shipment_Hazardous_but_you_are_Adding_non_Haz_Waste() As String
            Get
                Return ResourceManager.GetString("ERROR_Transaction_Cancelled_Shipment_Hazardous_but_you_are_Adding_non_Haz_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Transferring_Contents_of_Unit_to_Bulk_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Transferring_Contents_of_Unit_to_Bulk_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Unable_to_Determine_if_Lab_Smalls() As String
            Get
                Return ResourceManager.GetString("ERROR_Unable_to_Determine_if_Lab_Smalls", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Unable_to_Determine_Waste_Code() As String
            Get
                Return ResourceManager.GetString("ERROR_Unable_to_Determine_Waste_Code", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Unable_to_Retrieve_System_Parameters_Information() As String
            Get
                Return ResourceManager.GetString("ERROR_Unable_to_Retrieve_System_Parameters_Information", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Unable_to_Retrieve_Unit_of_Measure() As String
            Get
                Return ResourceManager.GetString("ERROR_Unable_to_Retrieve_Unit_of_Measure", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Unexpected_ID_Type_Requested() As String
            Get
                Return ResourceManager.GetString("ERROR_Unexpected_ID_Type_Requested", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Unit_Contains_Placeholder_Record_with_Component_Waste_Logic_not_Implemented() As String
            Get
                Return ResourceManager.GetString("ERROR_Unit_Contains_Placeholder_Record_with_Component_Waste_Logic_not_Implemented", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Unit_Does_not_Contain_Quantified_Waste() As String
            Get
                Return ResourceManager.GetString("ERROR_Unit_Does_not_Contain_Quantified_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Unit_Label_Format_does_not_have_Label_Format_Text_set() As String
            Get
                Return ResourceManager.GetString("ERROR_Unit_Label_Format_does_not_have_Label_Format_Text_set", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Unit_Required_Cleaning_Between_uses_but_is_Currently_Dirty() As String
            Get
                Return ResourceManager.GetString("ERROR_Unit_Required_Cleaning_Between_uses_but_is_Currently_Dirty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Unit_Status_Does_not_Allow_External_Use() As String
            Get
                Return ResourceManager.GetString("ERROR_Unit_Status_Does_not_Allow_External_Use", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Unit_Status_Does_not_Allow_Internal_Use() As String
            Get
                Return ResourceManager.GetString("ERROR_Unit_Status_Does_not_Allow_Internal_Use", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_UOM_Conversion_Lookup_Failed() As String
            Get
                Return ResourceManager.GetString("ERROR_UOM_Conversion_Lookup_Failed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Updating_GPS_for_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Updating_GPS_for_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_User_Does_Not_Exist() As String
            Get
                Return ResourceManager.GetString("ERROR_User_Does_Not_Exist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Validating_Disposal_Route() As String
            Get
                Return ResourceManager.GetString("ERROR_Validating_Disposal_Route", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Validating_Project_Reference() As String
            Get
                Return ResourceManager.GetString("ERROR_Validating_Project_Reference", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Validating_Sample_Reference() As String
            Get
                Return ResourceManager.GetString("ERROR_Validating_Sample_Reference", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Prironex_Transaction_ID_not_Supported() As String
            Get
                Return ResourceManager.GetString("ERROR_Prironex_Transaction_ID_not_Supported", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Verifying_Label_Format_Design_Exists() As String
            Get
                Return ResourceManager.GetString("ERROR_Verifying_Label_Format_Design_Exists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Verifying_Location_Exists_in_Zone() As String
            Get
                Return ResourceManager.GetString("ERROR_Verifying_Location_Exists_in_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Verifying_Storage_Unit_Exists() As String
            Get
                Return ResourceManager.GetString("ERROR_Verifying_Storage_Unit_Exists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Verifying_Zone_Exists() As String
            Get
                Return ResourceManager.GetString("ERROR_Verifying_Zone_Exists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Verifying_Zone_In_Site_Exists() As String
            Get
                Return ResourceManager.GetString("ERROR_Verifying_Zone_In_Site_Exists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Waste_Already_in_Specified_Storage_Unit_with_Different_Lab_Small_Code_Cannot_Record_this_Waste_into_this_Storage_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Waste_Already_in_Specified_Storage_Unit_with_Different_Lab_Small_Code_Cannot_Re" & _
                        "cord_this_Waste_into_this_Storage_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Waste_has_not_been_Classified() As String
            Get
                Return ResourceManager.GetString("ERROR_Waste_has_not_been_Classified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Waste_in_Storage_Unit_has_not_been_Classified() As String
            Get
                Return ResourceManager.GetString("ERROR_Waste_in_Storage_Unit_has_not_been_Classified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Waste_in_Storage_Unit_has_not_been_Quantified() As String
            Get
                Return ResourceManager.GetString("ERROR_Waste_in_Storage_Unit_has_not_been_Quantified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Waste_of_Tracked_Item_has_not_been_Classified() As String
            Get
                Return ResourceManager.GetString("ERROR_Waste_of_Tracked_Item_has_not_been_Classified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Waste_of_Tracked_Item_has_not_been_Quantified() As String
            Get
                Return ResourceManager.GetString("ERROR_Waste_of_Tracked_Item_has_not_been_Quantified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Waste_Quantity_Specified_not_Valid() As String
            Get
                Return ResourceManager.GetString("ERROR_Waste_Quantity_Specified_not_Valid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Waste_was_not_Quantified() As String
            Get
                Return ResourceManager.GetString("ERROR_Waste_was_not_Quantified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Waste_Zone_Specified_for_Unit_not_Valid() As String
            Get
                Return ResourceManager.GetString("ERROR_Waste_Zone_Specified_for_Unit_not_Valid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Word_Wrapping_Error() As String
            Get
                Return ResourceManager.GetString("ERROR_Word_Wrapping_Error", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Zone_Location_is_Invalid() As String
            Get
                Return ResourceManager.GetString("ERROR_Zone_Location_is_Invalid", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Zone_not_Specified_for_Tracked_Item() As String
            Get
                Return ResourceManager.GetString("ERROR_Zone_not_Specified_for_Tracked_Item", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ERROR_Zone_not_Specified_for_Unit() As String
            Get
                Return ResourceManager.GetString("ERROR_Zone_not_Specified_for_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Comah_Codes_for_at_Least_one_of_the_Tracked_Items_in_the_Source_Unit_have_not_been_set_if_proceed_Target_Unit_needs_to_be_Reassessed() As String
            Get
                Return ResourceManager.GetString("INFO_Comah_Codes_for_at_Least_one_of_the_Tracked_Items_in_the_Source_Unit_have_not_b" & _
                        "een_set_if_proceed_Target_Unit_needs_to_be_Reassessed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Comah_Codes_for_at_Least_one_of_the_Tracked_Items_in_the_Target_Unit_have_not_been_set_Target_Unit_must_be_Reassessed() As String
            Get
                Return ResourceManager.GetString("INFO_Comah_Codes_for_at_Least_one_of_the_Tracked_Items_in_the_Target_Unit_have_not_b" & _
                        "een_set_Target_Unit_must_be_Reassessed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Comah_Codes_for_Source_Unit_and_Target_Unit_Differ_Target_Unit_needs_to_be_Reassessed() As String
            Get
                Return ResourceManager.GetString("INFO_Comah_Codes_for_Source_Unit_and_Target_Unit_Differ_Target_Unit_needs_to_be_Reasse" & _
                        "ssed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Comah_Codes_for_Source_Unit_and_Target_Unit_do_not_need_to_be_Reassessed() As String
            Get
                Return ResourceManager.GetString("INFO_Comah_Codes_for_Source_Unit_and_Target_Unit_do_not_need_to_be_Reassessed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Comah_Codes_for_Source_Unit_have_not_been_set_Target_Unit_will_need_to_be_Reassessed() As String
            Get
                Return ResourceManager.GetString("INFO_Comah_Codes_for_Source_Unit_have_not_been_set_Target_Unit_will_need_to_be_Reasses" & _
                        "sed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Comah_Codes_for_Target_Unit_have_not_been_set_Target_Unit_needs_to_be_Reassessed() As String
            Get
                Return ResourceManager.GetString("INFO_Comah_Codes_for_Target_Unit_have_not_been_set_Target_Unit_needs_to_be_Reassessed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Comah_Codes_for_Tracked_Items_in_Source_Unit_and_Target_Unit_Differ() As String
            Get
                Return ResourceManager.GetString("INFO_Comah_Codes_for_Tracked_Items_in_Source_Unit_and_Target_Unit_Differ", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Combining_Units() As String
            Get
                Return ResourceManager.GetString("INFO_Combining_Units", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_ContainerCleaned1() As String
            Get
                Return ResourceManager.GetString("INFO_ContainerCleaned1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Exception_Within() As String
            Get
                Return ResourceManager.GetString("INFO_Exception_Within", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_For_Percentage_UOM_Quantity_must_not_Exceed_100() As String
            Get
                Return ResourceManager.GetString("INFO_For_Percentage_UOM_Quantity_must_not_Exceed_100", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Invalid_Storage_Unit() As String
            Get
                Return ResourceManager.GetString("INFO_Invalid_Storage_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_No_Parameter_Details_for_Selected_Criteria() As String
            Get
                Return ResourceManager.GetString("INFO_No_Parameter_Details_for_Selected_Criteria", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Printer_Already_Exists() As String
            Get
                Return ResourceManager.GetString("INFO_Printer_Already_Exists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Printer_Does_not_Exist_in_Site() As String
            Get
                Return ResourceManager.GetString("INFO_Printer_Does_not_Exist_in_Site", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Printer_is_a_Windows_Printer() As String
            Get
                Return ResourceManager.GetString("INFO_Printer_is_a_Windows_Printer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Printer_is_Disabled() As String
            Get
                Return ResourceManager.GetString("INFO_Printer_is_Disabled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Printer_is_not_Available_in_Zone_it_is_Already_Assigned() As String
            Get
                Return ResourceManager.GetString("INFO_Printer_is_not_Available_in_Zone_it_is_Already_Assigned", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Printer_must_be_an_IP_Printer() As String
            Get
                Return ResourceManager.GetString("INFO_Printer_must_be_an_IP_Printer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Printer_must_be_Bluetooth_Printer() As String
            Get
                Return ResourceManager.GetString("INFO_Printer_must_be_Bluetooth_Printer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Printer_must_be_Windows_Printer() As String
            Get
                Return ResourceManager.GetString("INFO_Printer_must_be_Windows_Printer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Printer_not_Available_in_Zone_Already_Assigned_to_Zone() As String
            Get
                Return ResourceManager.GetString("INFO_Printer_not_Available_in_Zone_Already_Assigned_to_Zone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Printer_not_Compatible_with_Label_Format() As String
            Get
                Return ResourceManager.GetString("INFO_Printer_not_Compatible_with_Label_Format", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Record_Waste_Operation_Required_Lab_Small_Code_to_be_Specified_There_is_no_Lab_Small_Code_Associated_with_Waste_Being_Recorded() As String
            Get
                Return ResourceManager.GetString("INFO_Record_Waste_Operation_Required_Lab_Small_Code_to_be_Specified_There_is_no_Lab_S" & _
                        "mall_Code_Associated_with_Waste_Being_Recorded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Site_has_no_Printers_Available() As String
            Get
                Return ResourceManager.GetString("INFO_Site_has_no_Printers_Available", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Some_Units_May_not_have_been_Added_to_Shipment() As String
            Get
                Return ResourceManager.GetString("INFO_Some_Units_May_not_have_been_Added_to_Shipment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Status_of_Unit_does_not_Allow_Internal_use() As String
            Get
                Return ResourceManager.GetString("INFO_Status_of_Unit_does_not_Allow_Internal_use", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Storage_Unit() As String
            Get
                Return ResourceManager.GetString("INFO_Storage_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Storage_Unit_is_not_in_Site_1_it_is_in_Site_2() As String
            Get
                Return ResourceManager.GetString("INFO_Storage_Unit_is_not_in_Site_1_it_is_in_Site_2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Storage_Unit_is_not_in_Zone_1_it_is_in_Zone_2() As String
            Get
                Return ResourceManager.GetString("INFO_Storage_Unit_is_not_in_Zone_1_it_is_in_Zone_2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Storage_Unit_not_Clean() As String
            Get
                Return ResourceManager.GetString("INFO_Storage_Unit_not_Clean", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Storage_Unit_Type_may_not_be_used_to_Contain_Other_Units() As String
            Get
                Return ResourceManager.GetString("INFO_Storage_Unit_Type_may_not_be_used_to_Contain_Other_Units", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_System_History_Entry_Failed_Transaction_Unaffected() As String
            Get
                Return ResourceManager.GetString("INFO_System_History_Entry_Failed_Transaction_Unaffected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Transfer_to_Shipment_Bulk_Unit() As String
            Get
                Return ResourceManager.GetString("INFO_Transfer_to_Shipment_Bulk_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Unit_Clean_Dirty() As String
            Get
                Return ResourceManager.GetString("INFO_Unit_Clean_Dirty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Unit_Contains_both_Quantified_and_Unquantified_Waste() As String
            Get
                Return ResourceManager.GetString("INFO_Unit_Contains_both_Quantified_and_Unquantified_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Unit_Contains_Quantified_Waste() As String
            Get
                Return ResourceManager.GetString("INFO_Unit_Contains_Quantified_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Unit_Created_Successfully() As String
            Get
                Return ResourceManager.GetString("INFO_Unit_Created_Successfully", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Unit_Created_with_Warnings() As String
            Get
                Return ResourceManager.GetString("INFO_Unit_Created_with_Warnings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Unit_Dirty_and_Required_Cleaning_after_use_but_User_Chose_to_Proceed() As String
            Get
                Return ResourceManager.GetString("INFO_Unit_Dirty_and_Required_Cleaning_after_use_but_User_Chose_to_Proceed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Unit_Dirty_but_does_not_Required_Cleaning_after_use() As String
            Get
                Return ResourceManager.GetString("INFO_Unit_Dirty_but_does_not_Required_Cleaning_after_use", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Unit_Does_not_Contain_Unquantified_Waste_it_is_Empty() As String
            Get
                Return ResourceManager.GetString("INFO_Unit_Does_not_Contain_Unquantified_Waste_it_is_Empty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Unit_is_not_Shipped() As String
            Get
                Return ResourceManager.GetString("INFO_Unit_is_not_Shipped", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Unit_is_Shipped() As String
            Get
                Return ResourceManager.GetString("INFO_Unit_is_Shipped", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Unit_Moved_from_Zone_1_to_Zone_2_as_part_of_Create_Waste_Process() As String
            Get
                Return ResourceManager.GetString("INFO_Unit_Moved_from_Zone_1_to_Zone_2_as_part_of_Create_Waste_Process", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Unit_Only_Contains_Unquantified_Waste() As String
            Get
                Return ResourceManager.GetString("INFO_Unit_Only_Contains_Unquantified_Waste", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Unit_Type_of_Storage_Unit_is_not_1_it_is_2() As String
            Get
                Return ResourceManager.GetString("INFO_Unit_Type_of_Storage_Unit_is_not_1_it_is_2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Units_Added_to_Shipment_Successfully() As String
            Get
                Return ResourceManager.GetString("INFO_Units_Added_to_Shipment_Successfully", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Update_of_Compliance_Date_Failed_Transaction_Unaffected() As String
            Get
                Return ResourceManager.GetString("INFO_Update_of_Compliance_Date_Failed_Transaction_Unaffected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Update_of_Last_Seen_Date_Failed_Transaction_Unaffected() As String
            Get
                Return ResourceManager.GetString("INFO_Update_of_Last_Seen_Date_Failed_Transaction_Unaffected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Waste_Combined_Successfully() As String
            Get
                Return ResourceManager.GetString("INFO_Waste_Combined_Successfully", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Waste_Combined_with_Warnings() As String
            Get
                Return ResourceManager.GetString("INFO_Waste_Combined_with_Warnings", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Waste_Created_Successfully_but_Error_Moving_Storage_Unit() As String
            Get
                Return ResourceManager.GetString("INFO_Waste_Created_Successfully_but_Error_Moving_Storage_Unit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Waste_Created_Successfully_but_Issue_Occured() As String
            Get
                Return ResourceManager.GetString("INFO_Waste_Created_Successfully_but_Issue_Occured", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Waste_Created_Successfully_but_Issue_Occured_Failed_to_Set_Sample_Number_for_Tracking_ID() As String
            Get
                Return ResourceManager.GetString("INFO_Waste_Created_Successfully_but_Issue_Occured_Failed_to_Set_Sample_Number_for_Tra" & _
                        "cking_ID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Waste_Created_Successfully_but_Move_Operation_Could_not_be_Performed() As String
            Get
                Return ResourceManager.GetString("INFO_Waste_Created_Successfully_but_Move_Operation_Could_not_be_Performed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Waste_Created_Successfully_Generic() As String
            Get
                Return ResourceManager.GetString("INFO_Waste_Created_Successfully_Generic", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property INFO_Zone_has_no_Printers_Available() As String
            Get
                Return ResourceManager.GetString("INFO_Zone_has_no_Printers_Available", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MSG_Container_X_is_empty_but_dirty_and_requires_cleaning() As String
            Get
                Return ResourceManager.GetString("MSG_Container_X_is_empty_but_dirty_and_requires_cleaning", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MSG_See_Pending_Tab_for_more_details() As String
            Get
                Return ResourceManager.GetString("MSG_See_Pending_Tab_for_more_details", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property No() As String
            Get
                Return ResourceManager.GetString("No", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OK() As String
            Get
                Return ResourceManager.GetString("OK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Percentage_Estimate_Must_Be_Greater_0_Less_Or_Equal_100() As String
            Get
                Return ResourceManager.GetString("Percentage_Estimate_Must_Be_Greater_0_Less_Or_Equal_100", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Proceed() As String
            Get
                Return ResourceManager.GetString("Proceed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Quantify() As String
            Get
                Return ResourceManager.GetString("Quantify", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property QUESTION_CleanContainer1() As String
            Get
                Return ResourceManager.GetString("QUESTION_CleanContainer1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Shipment_Processing() As String
            Get
                Return ResourceManager.GetString("Shipment_Processing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Transaction_Cancelled() As String
            Get
                Return ResourceManager.GetString("Transaction_Cancelled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Waste_Classification() As String
            Get
                Return ResourceManager.GetString("Waste_Classification", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Waste_Quantified() As String
            Get
                Return ResourceManager.GetString("Waste_Quantified", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Yes() As String
            Get
                Return ResourceManager.GetString("Yes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Zone_Mismatch() As String
            Get
                Return ResourceManager.GetString("Zone_Mismatch", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
