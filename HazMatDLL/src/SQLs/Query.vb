Imports HazMat.DataObjects

Namespace SQLs
''' <summary>
''' Builds SQL query text as strings for the hazardous-waste tables; nothing here opens a connection
''' or runs a query, so callers take each returned string to a database layer. The syntax (LIMIT,
''' DATETIME with 'unixepoch', COLLATE NOCASE, || concatenation) is SQLite's. Several builders take
''' an eTrackingID or eStorageUnits value and use its ToString name as the table name, so one
''' builder can target either the HZP_ or the HZT_ copy of a table. Argument values are placed
''' straight into quoted literals with String.Format or concatenation; only a few builders double
''' embedded single quotes first.
''' </summary>
Public Module Query

    ''' <summary>
    ''' Module-level string shared by every caller; Printer_RetrievePrinters_WithinSite_ZoneOptional
    ''' and TrackedItem_RetrieveForStorageUnit declare their own local sSQL, which hides this field,
    ''' so those two never write it.
    ''' </summary>
    Public sSQL As String = ""
    'To distinguish between the HZP_ and the HZT_TrackingID table. HZP_TrackingID is 0, as in
    'SQLs.eTrackingID, which callers pass here under the same name.
    Enum eTrackingID
        ''' <summary>
        ''' The member name itself is spliced into SQL as a table name through ToString, so renaming
        ''' a member changes the table queried.
        ''' </summary>
        HZT_TrackingID = 1
        HZP_TrackingID = 0

    End Enum
    'To distinguish between HZT_Storage_Unit_History and HZP_Storage_Units
    Enum eStorageUnits
        ''' <summary>
        ''' Implicit values give HZP_Storage_Units 0 and HZT_Storage_Unit_History 1; as with
        ''' eTrackingID, the member name is used verbatim as the table name.
        ''' </summary>
        HZP_Storage_Units
        HZT_Storage_Unit_History

    End Enum


#Region "   SELECTS and QUERIES"

    ''' <summary>
    ''' Generic SELECT builder whose optional clauses may be passed with or without their leading
    ''' keyword.
    ''' </summary>
    Public Function [Select](ByVal TableName As String,
                ByVal Fields As String,
                Optional ByVal WhereClause As String = Nothing,
                Optional ByVal OrderByClause As String = Nothing,
                Optional ByVal GroupByClause As String = Nothing) As String


        ' Nothing and "" both collapse to "", so an omitted clause adds only blank space to the
        ' formatted text.
        If WhereClause Is Nothing OrElse WhereClause = "" Then
            WhereClause = ""
        Else
            ' The prefix test runs on the trimmed text and is case-sensitive, so only an
            ' upper-case "WHERE" is recognised as already present; for example "HZ_Site = 'A'"
            ' becomes " WHERE HZ_Site = 'A'".
            If Not WhereClause.Trim.StartsWith("WHERE") Then _
                WhereClause = " WHERE " + WhereClause
        End If

        If OrderByClause Is Nothing OrElse OrderByClause = "" Then
            OrderByClause = ""
        Else
            ' The test includes the trailing space, so "ORDER BY HZ_Seq" is kept as given while
            ' "HZ_Seq" gets the keyword added.
            If Not OrderByClause.Trim.StartsWith("ORDER BY ") Then _
                OrderByClause = " ORDER BY " + OrderByClause
        End If

        If GroupByClause Is Nothing OrElse GroupByClause = "" Then
            GroupByClause = ""
        Else
            If Not GroupByClause.Trim.StartsWith("GROUP BY ") Then _
                GroupByClause = " GROUP BY " + GroupByClause
        End If

        ' Clauses are placed as WHERE, GROUP BY, ORDER BY, the order SQL needs, whatever the order
        ' of the parameters.
        Return String.Format("SELECT {0} FROM {1} {2} {3} {4}", Fields, TableName, WhereClause, GroupByClause, OrderByClause)
    End Function


#Region "  -- BusinessCard --"
    Public Function BusinessCard_SelectField(ByVal FieldName As String, ByVal ShippingID As String) As String
        ' FieldName may be one column, a comma list or *, because it is inserted unquoted after
        ' SELECT; the ShippingID argument is matched against HZ_BusinessCard.
        Return String.Format("SELECT {0} FROM HZP_Business_Cards WHERE HZ_BusinessCard = '{1}'", FieldName, ShippingID)
    End Function

#End Region

#Region "  -- BillOfWaste --"
    Public Function BillOfWaste_SelectField(ByVal FieldName As String, ByVal PhantomWaste As String) As String
        ' The PhantomWaste argument is compared with HZ_Waste, so the result holds the
        ' bill-of-waste rows of that waste code.
        Return String.Format("SELECT {0} " & _
                             "FROM  HZP_Bill_of_Waste " & _
                             "WHERE HZ_Waste = '{1}'", FieldName, PhantomWaste)
    End Function

#End Region

#Region "  -- Printers --"

    Public Function Printer_RetrievePrinters_WithinSite_ZoneOptional(ByVal Site As String, Optional ByVal Zone As String = "") As String
        Dim sSQL As String

        ' A null or empty zone gives every enabled printer in the site, ordered by name.
        If String.IsNullOrEmpty(Zone) Then
            sSQL = String.Format("SELECT " & _
                        " " + vbTab + "HZ_Printer" & _
                        " FROM " & _
                        " " + vbTab + "HZP_Printers" & _
                        " WHERE " & _
                        " " + vbTab + "HZ_Site = '{0}' AND HZ_Enabled = 'Y'" & _
                        " ORDER BY HZ_Printer", Site)
        Else
            ' With a zone, the result is the enabled printers of that zone plus every enabled
            ' printer in the site whose port is 'BT', whatever its zone; the OR of two bracketed
            ' groups keeps the site test on both sides.
            sSQL = String.Format("SELECT " & _
                        " " + vbTab + "HZ_Printer" & _
                        " FROM " & _
                        " " + vbTab + "HZP_Printers" & _
                        " WHERE " & _
                        " " + vbTab + "(HZ_Site = '{0}' AND HZ_Zone = '{1}' AND HZ_Enabled = 'Y') OR" & _
                        " " + vbTab + "(HZ_Site = '{0}' AND HZ_Enabled = 'Y' AND HZ_ComPort = 'BT')" & _
                        " ORDER BY HZ_Printer", Site, Zone)
        End If
        Return sSQL

    End Function

    Public Function Printer_SelectField(ByVal FieldName As String, ByVal Site As String, ByVal Printer As String, Optional WhereEnabled As Boolean = False) As String
        Dim SQL As String = ""
        SQL = String.Format("SELECT {0} FROM HZP_Printers WHERE HZ_Site = '{1}' AND HZ_Printer = '{2}'", FieldName, Site, Printer)
        ' Enabled filtering is opt-in here (default False), unlike Printer_Select where
        ' EnabledOnly defaults to True.
        If WhereEnabled Then SQL &= " AND HZ_Enabled='Y'"
        Return SQL
    End Function

    ''' <summary>
    ''' Builds a printer list for a site by appending optional AND filters to one WHERE clause and
    ''' always ending with ORDER BY HZ_Printer.
    ''' </summary>
    Public Function Printer_Select(ByVal FieldName As String,
                           ByVal Site As String,
                           Optional ByVal Zone As String = Nothing,
                           Optional ByVal EnabledOnly As Boolean = True,
                           Optional ByVal IncludeWindows As Boolean = True,
                           Optional ByVal IncludeBluetooth As Boolean = True) As String
        Dim SQL As String = String.Format("SELECT {0} FROM HZP_Printers WHERE HZ_Site = '{1}' ", FieldName, Site)
        ' A zone filter still admits 'BT' printers from any zone; if IncludeBluetooth is False the
        ' later clause then drops them again, leaving only the zone's non-BT printers.
        If Not String.IsNullOrEmpty(Zone) Then SQL &= String.Format(" AND (HZ_Zone = '{0}' OR HZ_ComPort='BT') ", Zone)
        If EnabledOnly Then SQL &= " AND HZ_Enabled='Y' "
        ' Under SQL null comparison a NULL port already fails HZ_ComPort<>'Windows'; the IS NOT
        ' NULL test states that exclusion outright.
        If Not IncludeWindows Then SQL &= " AND (HZ_ComPort<>'Windows' AND HZ_ComPort IS NOT NULL) "
        ' Rows whose HZ_ComPort is NULL also fail this <> test, so excluding Bluetooth drops
        ' printers with no port value as well.
        If Not IncludeBluetooth Then SQL &= " AND HZ_ComPort<>'BT' "

        SQL &= " ORDER BY HZ_Printer "
        Return SQL
    End Function

    Public Function Printer_RetrieveDefaultWithinZone(ByVal sSite As String, ByVal sZone As String) As String
        ' Returns the enabled printers flagged as the zone default; if several carry the flag, all
        ' of them are returned.
        Return "select * from hzp_printers where hz_site = '" & sSite & "' AND hz_zone = '" & sZone & "' AND hz_zonedefault = 'Y' AND HZ_Enabled = 'Y' "

    End Function
#End Region

#Region "  -- User --"

    Public Function User_SelectField(ByVal Field As String, ByVal User As String) As String
        ' Single quotes in the user name are doubled, so O'Neil is sent as 'O''Neil' and stays one
        ' string literal.
        Return String.Format("select {0} from hzt_users where HZ_User = '{1}'", Field, Replace(User, "'", "''"))
    End Function

#End Region

#Region "  --Site --"


    Public Function Site_SelectAll() As String
        ' Every site row, ordered by site code.
        Return "select * from hzp_site order by HZ_Site"

    End Function

    Public Function Site_SelectField(ByVal FieldName As String, ByVal Site As String) As String
        Return String.Format("SELECT {0} FROM HZP_Site WHERE HZ_Site = '{1}'", FieldName, Site)
    End Function

#End Region

#Region "  --Zone --"

    ''' <summary>
    ''' Checks if a Zone exists in HZP_Zone.
    ''' The query returns the row if it exists else no rows.
    ''' </summary>
    ''' <param name="sSite">site</param>
    ''' <param name="sZone">zone</param>
    Public Function Zone_CheckExists(ByVal sSite As String, ByVal sZone As String) As String
        Return "select * from hzp_zone where hz_site = '" & sSite & "' and hz_zone = '" & sZone & "'"
    End Function

#End Region

#Region " --StorageUnits--"

    Public Function StorageUnit_CheckExists(ByVal sSite As String, ByVal sStorageUnit As String, Optional Target As eStorageUnits = eStorageUnits.HZP_Storage_Units) As String
        ' Both values have single quotes doubled; the table comes from Target's member name, so
        ' the same check can read the current units table or the unit history.
        Return "SELECT * FROM " & Target.ToString & " WHERE HZ_Site = '" & Replace(sSite, "'", "''") & "' AND HZ_Unit = '" & Replace(sStorageUnit, "'", "''") & "' "
    End Function

    Public Function StorageUnit_Count(ByVal sStorageUnit As String, Optional Target As eStorageUnits = eStorageUnits.HZP_Storage_Units) As String
        ' Counts rows for the unit in the chosen table without any site filter, so a unit code
        ' present in two sites counts twice.
        Return "SELECT Count(HZ_Unit) FROM " & Target.ToString & " WHERE HZ_Unit = '" & sStorageUnit & "' "
    End Function

    Public Function StorageUnit_CountInHistory(Unit As String, ShippingID As String) As String
        ' Counts history rows for the unit that belong to one shipping ID.
        Return "SELECT Count(HZ_Unit) FROM HZT_Storage_Unit_History WHERE HZ_Unit = '" & Unit & "' AND HZ_ShippingID = '" & ShippingID & "'"
    End Function

    Public Function StorageUnit_CountUnClassifiedItems(ByVal Unit As String) As String
        ' Joins each tracked item in the unit to its waste master row and counts against the
        ' hazard flag; items whose waste code has no master row drop out through the inner join.
        Return String.Format("SELECT     COUNT(HZP_Waste_Master.HZ_IsHazardous) AS CountUnclassified " & _
                             "FROM    HZP_TrackingID " & _
                             "    INNER JOIN    HZP_Waste_Master " & _
                             "ON HZP_TrackingID.HZ_Waste = HZP_Waste_Master.HZ_Waste " & _
                             "WHERE " & _
                             "    (HZP_TrackingID.HZ_Unit = '{0}') AND " & _
                             "    (HZP_Waste_Master.HZ_IsHazardous IS NULL OR HZP_Waste_Master.HZ_IsHazardous = 'M') ", Unit)
    End Function

    Public Function StorageUnit_GetMinOriginalDate(Unit As String) As String
        ' HZ_OriginalDate is read as Unix seconds; DATETIME turns it into 'YYYY-MM-DD HH:MM:SS'
        ' text, whose string order matches time order, so MIN gives the earliest date. A unit with
        ' no items yields one row holding NULL.
        Return String.Format("SELECT MIN(DATETIME(HZ_OriginalDate,'unixepoch')) AS MinOriginalDate " & _
                             "FROM HZP_TrackingID " & _
                             "WHERE HZ_Unit = '{0}'; ", Unit)

    End Function


    Public Function StorageUnit_UOMOfFirstQuantifiedNonComponent(Unit As String, PercentageUOM As String) As String
        ' Returns the original UOM of one item in the unit whose UOM is not the percentage UOM,
        ' comparing both sides case-insensitively; with LIMIT 1 and no ORDER BY, which qualifying
        ' row supplies it is left to the engine.
        Return String.Format("SELECT  HZ_OriginalUOM " & _
                             "FROM HZP_TrackingID " & _
                             "WHERE " & _
                                 "    (UPPER(HZ_Unit) = UPPER('{0}')) AND " & _
                                 "    (UPPER(HZ_OriginalUOM) <> UPPER('{1}')) " & _
                                 "    LIMIT 1", Unit, PercentageUOM)
    End Function

    Public Function StorageUnit_SelectField(ByVal FieldName As String, ByVal StorageUnit As String, Target As eStorageUnits) As String
        ' The unit is matched case-insensitively through UPPER on both sides; unlike the other
        ' storage-unit builders, Target has no default here.
        Return String.Format("SELECT {0} FROM {1} WHERE UPPER(HZ_UNIT) = UPPER('{2}')", FieldName, Target.ToString, StorageUnit)
    End Function

    Public Function StorageUnit_SelectComplianceDaysOfZoneType(Unit As String) As String
        ' Follows unit to zone (matched on site and zone) to zone type and returns that type's
        ' HZ_ComplainceDays column, spelled as the table has it; a unit whose zone or zone type
        ' row is missing returns no row because both joins are inner.
        Return String.Format("SELECT " & _
             " " + vbTab + "HZP_Zone_Types.HZ_ComplainceDays" & _
             " FROM " & _
             " " + vbTab + "HZP_Storage_Units " & _
             " INNER JOIN HZP_Zone" & _
             "  " + vbTab + "ON HZP_Storage_Units.HZ_Site = HZP_Zone.HZ_Site AND" & _
             "  " + vbTab + "HZP_Storage_Units.HZ_Zone = HZP_Zone.HZ_Zone" & _
             " INNER JOIN HZP_Zone_Types" & _
             "  " + vbTab + "ON HZP_Zone.HZ_ZoneType = HZP_Zone_Types.HZ_ZoneType" & _
             " WHERE " & _
             " " + vbTab + "HZP_Storage_Units.HZ_Unit = '{0}'", Unit)
    End Function

#End Region

#Region " --StorageUnitTypes--"

    Public Function StorageUnitType_SelectField(ByVal FieldName As String, ByVal sStorageUnitType As String) As String
        Return String.Format("SELECT {0} FROM HZP_Storage_Unit_Types WHERE HZ_UnitType = '{1}'", FieldName, sStorageUnitType)
    End Function

    Public Function StorageUnitType_SelectUnitType(ByVal sStorageUnitType As String) As String
        ' Returns the type code only when it exists, so callers can use the row count as an
        ' existence check.
        Return "SELECT HZ_UnitType FROM HZP_Storage_Unit_Types WHERE HZ_UnitType = '" & sStorageUnitType & "'"
    End Function
#End Region

#Region "StorageUnitStatus"
    Public Function StorageUnitStatus_SelectFieldByUnit(ByVal FieldName As String, ByVal Unit As String) As String
        ' FieldName is prefixed with the status table name, so it must be a single column of
        ' HZP_Storage_Unit_Status; the unit's HZ_UnitStatus is the join key.
        Return String.Format("SELECT HZP_Storage_Unit_Status.{0} " & _
                             "FROM " & _
                             " HZP_Storage_Unit_Status  " & _
                             "INNER JOIN HZP_Storage_Units  " & _
                             "ON HZP_Storage_Unit_Status.HZ_UnitStatus = HZP_Storage_Units.HZ_UnitStatus " & _
                             "WHERE (HZP_Storage_Units.HZ_Unit = '{1}') ", FieldName, Unit)
    End Function
#End Region

#Region "   --Zones--"

    Public Function Zone_SelectField(ByVal FieldName As String, ByVal Site As String, ByVal Zone As String) As String
        ' Site and zone together identify one zone row.
        Return String.Format("SELECT {0} FROM HZP_Zone WHERE HZ_Site = '{1}' AND HZ_Zone = '{2}'", FieldName, Site, Zone)
    End Function

    Public Function Zone_SelectField(ByVal FieldName As String, ByVal Zone As String) As String
        ' Without a site, the zone is matched in every site, so one row per site carrying that
        ' zone code can come back.
        Return String.Format("SELECT {0} FROM HZP_Zone WHERE HZ_Zone = '{1}'", FieldName, Zone)
    End Function

    Public Function Zone_GetCompliance(Site As String, Zone As String) As String
        ' Uses an implicit comma join with the join condition in WHERE, which behaves as an inner
        ' join: a zone whose type is missing from HZP_Zone_Types returns nothing.
        Return "SELECT HZ_ComplianceZone from HZP_ZONE, HZP_Zone_Types " & _
                "WHERE HZP_Zone.HZ_ZoneType = HZP_Zone_Types.HZ_ZoneType " & _
                        "and HZP_Zone.hz_site = '" & Site & "' and HZP_Zone.hz_zone = '" & Zone & "'"
    End Function

#End Region


    Public Function Location_SelectField(ByVal FieldName As String, ByVal Site As String, ByVal Zone As String,
                               ByVal Location As String) As String
        ' A location is keyed by site, zone and location together.
        Return String.Format("SELECT {0} FROM HZP_Location WHERE HZ_Site = '{1}' AND HZ_Zone = '{2}' AND HZ_Location = '{3}'", FieldName, Site, Zone, Location)
    End Function

    Public Function TrackingID_Extension_SelectField(ByVal Fields As String, ByVal TrackingID As String) As String
        ' Fields may be a comma list; the tracking ID is matched case-insensitively.
        Return String.Format("SELECT " & _
                             " " + vbTab + "{0}" & _
                              " FROM " & _
                              " " + vbTab + "HZP_TrackingID_Extension" & _
                              " WHERE " & _
                              " " + vbTab + "(UPPER(HZ_TrackingID) = UPPER('{1}')) ", Fields, TrackingID)

    End Function

    Public Function StorageUnit_RetrieveTheOriginal_UOM_ForAnyOfThisWasteAlreadyInUnit(ByVal sStorageUnit As String, ByVal sWasteCode As String) As String
        ' Returns one row per tracked item of that waste in the unit, so the same UOM can appear
        ' many times.
        Return "select HZ_OriginalUOM from HZP_TrackingID where HZ_Unit = '" & sStorageUnit & "' and HZ_Waste = '" & sWasteCode & "'"
    End Function

    Public Function StorageUnit_RetrieveAllWasteInUnitWithLabSmallCodeNotEqualToSpecified(ByVal sStorageUnit As String, ByVal sLabSmallCode As String) As String
        ' Picks the unit's tracked items whose waste has a lab-small code that is set and differs
        ' from the given one; items whose waste has no code are left out by the explicit IS NOT
        ' NULL.
        Return "select * from HZP_TrackingId where HZ_Unit = '" & sStorageUnit & "' and HZ_Waste in (select HZ_Waste from HZP_Waste_Master where (HZ_LabSmallCode <> '" & sLabSmallCode & "' AND HZ_LabSmallCode IS NOT NULL))"
    End Function

    Public Function StorageUnit_RetrieveAllNonLabSmallWasteInUnit(ByVal sStorageUnit As String) As String
        ' Items whose HZ_LabSmallYorN is NULL match neither this query nor the 'Y' query below.
        Return "select * from HZP_TrackingId where HZ_Unit = '" & sStorageUnit & "' and HZ_LabSmallYorN = 'N'"
    End Function

    Public Function StorageUnit_RetrieveAllLabSmallWasteInUnit(ByVal sStorageUnit As String) As String
        Return "select * from HZP_TrackingId where HZ_Unit = '" & sStorageUnit & "' and HZ_LabSmallYorN = 'Y'"
    End Function

#Region "   --ProjectRef--"

    Public Function ProjectRef_CheckExists(ByVal sProjectRef As String) As String
        ' Existence checks such as this return full rows; callers judge existence by whether any
        ' row comes back.
        Return "select * from hzp_projects where hz_project = '" & sProjectRef & "'"
    End Function

#End Region

#Region "   --UnitType -- "

    Public Function UnitType_CheckExists(ByVal sUnitType As String) As String
        Return "select * from hzp_storage_unit_types where hz_unittype = '" & sUnitType & "'"
    End Function
#End Region


#Region "   --UOM--"

    Public Function UOM_CheckExists(ByVal sUOM As String) As String
        Return "select * from HZT_UOM_Types where HZ_UOM = '" & sUOM & "'"
    End Function

    Public Function UOMTypes_Description(ByVal UOM As String) As String
        ' UPPER on both sides makes the UOM match case-insensitive, unlike UOM_CheckExists just
        ' above.
        Return "SELECT HZ_Description FROM HZT_UOM_Types WHERE UPPER(HZ_UOM) = UPPER('" & UOM & "')"
    End Function

    Public Function UOMTypes_Count(ByVal UOM As String) As String
        Return "SELECT Count(*) FROM HZT_UOM_Types WHERE UPPER(HZ_UOM) = UPPER('" & UOM & "')"
    End Function


    Public Function UOM_CanOneUOMbeConvertedToAnotherUOM(ByVal sFromUOM As String, ByVal sToUOM As String) As String
        ' Returns the factor only for the stated direction from → to; no row means no direct
        ' conversion row exists for that pair.
        Return "SELECT HZ_ConvFactor FROM HZT_UOM WHERE (upper(HZ_UOM) = upper('" & sFromUOM & "') AND upper(HZ_ToUOM) = UPPER('" & sToUOM & "'))"
    End Function

#End Region

#Region "   --Wastes--"

    Public Function WasteCode_DetermineWasteCodeForProductCodeAndWasteZone(ByVal sSite As String, ByVal sProductCode As String, ByVal sZone As String) As String
        ' Looks up the waste code mapped to a product for one specific zone.
        Return "SELECT HZ_Waste FROM HZP_XRef_Product_Waste WHERE HZ_Site = '" & sSite & "' AND HZ_Product = '" & sProductCode & "' AND HZ_Zone = '" & sZone & "'"
    End Function

    Public Function WasteCode_DetermineWasteCodeForProductCode(ByVal sSite As String, ByVal sProductCode As String) As String
        ' Same lookup, but only rows whose zone is the literal '*'.
        Return "SELECT HZ_Waste FROM HZP_XRef_Product_Waste WHERE HZ_Site = '" & sSite & "' AND HZ_Product = '" & sProductCode & "' AND HZ_Zone = '*'"
    End Function


    Public Function WasteCode_SelectField(ByVal FieldName As String, ByVal WasteCode As String) As String
        ' Exact, case-sensitive match on the waste code; WasteMaster_SelectField below matches
        ' case-insensitively.
        Return String.Format("SELECT {0} FROM HZP_Waste_Master WHERE HZ_Waste = '{1}'", FieldName, WasteCode)
    End Function

    Public Function WasteCode_CheckExists(ByVal sWasteCode As String) As String
        Return "SELECT * FROM HZP_Waste_Master WHERE HZ_Waste = '" & sWasteCode & "'"
    End Function

    Public Function WasteCode_IsOneWasteCodeCompatibleWithAnotherWasteCode(ByVal sWasteCode1 As String, ByVal sWasteCode2 As String) As String
        ' Returns waste 1's memberships in any compatibility group that waste 2 also belongs to;
        ' any returned row means the two share at least one group.
        Return "select * from HZP_Compatibility_Members where HZ_Waste = '" & sWasteCode1 & "' and HZ_CompatibilityGroup in (select HZ_CompatibilityGroup from HZP_Compatibility_Members where HZ_Waste = '" & sWasteCode2 & "')"
    End Function

    Public Function WasteCode_SelectComponents(ByVal sWasteCode As String) As String
        ' Returns the bill-of-waste rows of the waste, matched case-insensitively.
        Return "SELECT * FROM HZP_Bill_of_Waste WHERE UPPER(HZ_Waste) = UPPER('" + sWasteCode + "')"
    End Function


#End Region

#Region "   --WasteMaster--"
    Public Function WasteMaster_SelectField(ByVal FieldName As String, ByVal sWasteCode As String) As String
        Return String.Format("SELECT {0} FROM HZP_Waste_Master WHERE UPPER(HZ_Waste) = UPPER('{1}')", FieldName, sWasteCode)
    End Function


#End Region

#Region "   --MobileMenu--"

    Public Function MobileMenu_RetrieveParameterDetailsForMobileMenuOption(ByVal sMenuName As String, ByVal sMenuOptionDisplayName As String) As String
        ' Menu name and display name together select the applet detail rows of one menu option.
        Return "select * from HZP_MobileMenusAppletDetails where HZ_MenuName = '" & sMenuName & "' AND HZ_AppDisplayName = '" & sMenuOptionDisplayName & "'"
    End Function

#End Region

    ''' <summary>
    ''' Builds one query for the tracked items of many units, using an IN list of upper-cased unit
    ''' codes.
    ''' </summary>
    Public Function StorageUnit_RetrieveAllTrackedItemsInStorageUnits(ByVal Units As List(Of Storage_Xref_Waste)) As String
        Dim SQL As String = ""

        Dim sDelimiter As String = ""
        Dim IN_List As String = ""
        ' The delimiter starts empty and becomes ", " after the first pass, so units "a" and "B"
        ' give "'A', 'B'" with no leading comma; each HZ_Unit must be non-null because ToUpper is
        ' called on it.
        For Each Unit In Units
            IN_List &= sDelimiter & "'" & Unit.HZ_Unit.ToUpper & "'"
            sDelimiter = ", "
        Next

        ' Both sides are upper-cased, so the IN test is case-insensitive; an empty Units list
        ' yields "IN ()".
        SQL = "select * from HZP_TrackingID where UPPER(HZ_Unit) IN (" & IN_List & ")"


        Return SQL
    End Function

    Public Function StorageUnit_SelectFirstTrackingID(ByVal Unit As String) As String
        Dim SQL As String

        ' Ordering by HZ_IsHazardous descending puts 'Y' before 'N' before 'M' as text, and SQLite
        ' sorts NULL last in descending order, so a hazardous item's tracking ID is returned when
        ' the unit has one.
        SQL = "   SELECT                                                              " & _
            "HZP_TrackingID.HZ_TrackingID                                  " & _
            "FROM                                                                " & _
            "HZP_TrackingID                                                " & _
            "INNER JOIN HZP_Waste_Master                                         " & _
            "ON HZP_TrackingID.HZ_Waste = HZP_Waste_Master.HZ_Waste        " & _
            "WHERE                                                               " & _
            "HZP_TrackingID.HZ_Unit = '" & Unit & "'                       " & _
            "ORDER BY                                                            " & _
            "HZP_Waste_Master.HZ_IsHazardous DESC LIMIT 1               "

        Return SQL
    End Function

    Public Function StorageUnit_RetrieveTopHazWasteCodesinStorageUnit(ByVal Unit As String, ByVal AdditionalWaste As String) As String
        Dim SQL As String

        ' The inner select keeps the smallest UN number per waste, so a waste with several UN
        ' numbers yields one row and the left join keeps wastes that have none (HZ_UNNumber NULL).
        SQL = "SELECT" & _
            " " + vbTab + "HZP_Waste_Master.HZ_Waste," & _
            " " + vbTab + "HZP_Waste_Master.HZ_HazardClass," & _
            " " + vbTab + "HZP_Waste_Master.HZ_PackingGroup," & _
            " " + vbTab + "First_HZP_XRef_Waste_UNNumbers.HZ_UNNumber" & _
            " FROM" & _
            " " + vbTab + "HZP_Waste_Master" & _
            " " + vbTab + "LEFT OUTER JOIN" & _
            " " + vbTab + "(" & _
            " " + vbTab + "SELECT HZ_Waste, MIN(HZ_UNNumber) AS HZ_UNNumber" & _
            " FROM HZP_XRef_Waste_UNNumbers" & _
            " GROUP BY HZ_Waste" & _
            " " + vbTab + ") AS First_HZP_XRef_Waste_UNNumbers" & _
            " " + vbTab + vbTab + "ON HZP_Waste_Master.HZ_Waste = First_HZP_XRef_Waste_UNNumbers.HZ_Waste" & _
            " WHERE" & _
            " " + vbTab + "HZP_Waste_Master.HZ_HazardClass IS NOT NULL AND" & _
            " " + vbTab + "(" & _
            " " + vbTab + "HZP_Waste_Master.HZ_Waste='" & AdditionalWaste & "' OR" & _
            " " + vbTab + "HZP_Waste_Master.HZ_Waste IN" & _
            " " + vbTab + "(SELECT HZ_Waste FROM HZP_TrackingID WHERE HZ_Unit='" & Unit & "')" & _
            " " + vbTab + ")" & _
            " ORDER BY" & _
            " " + vbTab + "HZP_Waste_Master.HZ_HazardClass," & _
            " " + vbTab + "HZP_Waste_Master.HZ_PackingGroup   LIMIT 1 "

        Return SQL
    End Function

    Public Function StorageUnit_RetrieveAllOtherWasteCodesInStorageUnit(ByVal StorageUnitToSearchIn As String, ByVal WasteCodeToExclude As String, Optional ByVal TargetTrackingIDTable As eTrackingID = eTrackingID.HZP_TrackingID) As String

        ' DISTINCT gives each other waste code once even when many items share it; the left join
        ' keeps codes missing from the waste master, with HZ_IsHazardous NULL for them.
        Return String.Format("SELECT DISTINCT ti.HZ_Waste, waste.HZ_IsHazardous " & _
                             "FROM {0} ti " & _
                             "LEFT OUTER JOIN HZP_Waste_Master waste " & _
                             "ON waste.HZ_Waste = ti.HZ_Waste " & _
                             "WHERE ti.HZ_Unit = '{1}' AND ti.HZ_Waste <> '{2}'", TargetTrackingIDTable.ToString, StorageUnitToSearchIn, WasteCodeToExclude)
    End Function


#Region "   --TrackedItem - TrackingID --"
    Public Function TrackedItem_DetermineWasteCode(ByVal sTrackedItem As String) As String
        ' Tracking IDs are matched case-insensitively in this and the following lookups.
        Return "SELECT HZ_Waste FROM HZP_TrackingID WHERE UPPER(HZ_TrackingID) = UPPER('" & sTrackedItem & "')"
    End Function

    Public Function TrackedItem_SumUnquantifiedQty(ByVal sStorageUnit As String, ByVal sPercentageUOM As String, Optional Target As eTrackingID = eTrackingID.HZP_TrackingID) As String
        ' COALESCE turns the NULL that SUM gives over no rows into 0, so a unit with no
        ' percentage-UOM items reports 0 rather than NULL.
        Return "SELECT COALESCE(SUM(HZ_Qty),0) AS SumOfQty FROM " & Target.ToString & " WHERE UPPER(HZ_Unit) = UPPER('" & sStorageUnit & "') AND UPPER(HZ_OriginalUOM) = UPPER('" & sPercentageUOM & "')  "

    End Function

    Public Function TrackedItem_CheckExists(ByVal sTrackedItem As String) As String
        Return "SELECT HZ_TrackingID FROM HZP_TrackingID WHERE UPPER(HZ_TrackingID) = UPPER('" & sTrackedItem & "')"
    End Function

    Public Function TrackedItem_SelectField(ByVal FieldName As String, ByVal TrackedItem As String, Optional Target As eTrackingID = eTrackingID.HZP_TrackingID) As String

        ' FieldName may be a list; the statement ends with a semicolon.
        Return String.Format("SELECT {0} FROM {1} WHERE UPPER(HZ_TrackingID) = UPPER('{2}'); ", FieldName, Target.ToString, TrackedItem)
    End Function


    Public Function TrackedItem_SelectTrackedItemAndAnyComponents(ByVal TrackingID As String) As String
        ' Returns the item itself plus every item whose HZ_OriginalPhantom names it; ascending
        ' order puts a NULL phantom first in SQLite, so a parent with no phantom of its own
        ' precedes its components.
        Return String.Format("SELECT HZ_TrackingID, HZ_Waste " & _
                             "FROM HZP_TrackingID AS trk " & _
                             "WHERE (UPPER(HZ_TrackingID) = UPPER('{0}')) OR " & _
                                 "(UPPER(HZ_OriginalPhantom) = UPPER('{0}')) " & _
                             "ORDER BY HZ_OriginalPhantom", TrackingID)
    End Function


    Public Function TrackedItem_SelectFirstTrackIDAndShipIDInUnitInAnotherShipment(ByVal Unit As String, ByVal ShipID As String) As String
        ' Tracking ID and shipping ID come back joined as "ID,ShipID" in one column, so callers
        ' must split on the comma; each matching row is returned, as there is no LIMIT.
        Return "SELECT HZ_TrackingID || ',' || HZ_ShippingID AS TrkAndShip " & _
                    "FROM HZP_TrackingID " & _
                    "WHERE " & _
                    " UPPER(HZ_Unit) = UPPER('" & Unit & "') " & _
                    "AND HZ_ShippingID IS NOT NULL " & _
                    "AND HZ_ShippingID <> '' " & _
                    "AND UPPER(HZ_ShippingID) <> UPPER('" & ShipID & "') COLLATE NOCASE"

    End Function
    ''' <summary>
    ''' Per waste in the unit, sums item quantities and attaches the factor for converting the
    ''' waste's master UOM to RequestedUOM; for example a waste in 'LB' with items of 3 and 4 and a
    ''' request for 'KG' gives one row with TotalQtyPerWaste 7 and the LB→KG factor.
    ''' </summary>
    Public Function StorageUnit_RetrieveDetailsToCalculateTotalQtyOfTrackedItemsInUnitInRequestedUOM_PerWasteCode(ByVal RequestedUOM As String, ByVal StorageUnit As String, ByVal TargetTable As eTrackingID) As String
        Return "SELECT UPPER(a.HZ_Waste) as HZ_Waste, UPPER(b.HZ_UOM) as ShippingUOM , " & _
                     "UPPER(a.HZ_OriginalUOM) as HZ_OriginalUOM, SUM(a.HZ_QTY) as TotalQtyPerWaste, " & _
                     "CASE WHEN UPPER(b.HZ_UOM) = UPPER('" & RequestedUOM & "') THEN 0 ELSE c.HZ_ConvFactor END AS ConvFactor " & _
                     "FROM " & TargetTable.ToString & " a " & _
                     "LEFT OUTER JOIN HZP_WASTE_MASTER b ON a.HZ_Waste=b.HZ_WASTE " & _
                     "LEFT OUTER JOIN HZT_UOM c ON c.HZ_UOM=b.HZ_UOM " & _
                     "AND UPPER(c.HZ_TOUOM)=UPPER('" & RequestedUOM & "') " & _
                     "WHERE HZ_TrackingID IN ( " & _
                     "SELECT HZ_TrackingID FROM " & TargetTable.ToString & " WHERE HZ_Unit = '" & StorageUnit & "' ) " & _
                     "GROUP BY UPPER(a.HZ_Waste), UPPER(b.HZ_UOM), UPPER(a.HZ_OriginalUOM), c.HZ_ConvFactor COLLATE NOCASE"

    End Function

    Public Function StorageUnit_RetrieveTrackedItemsAndTheirQtyInRequestedUOM(ByVal RequestedUOM As String, ByVal StorageUnit As String, ByVal TargetTable As eTrackingID) As String
        ' Same conversion logic as the per-waste query above but one row per tracked item; here
        ' the UOM join is also case-insensitive.
        Return "SELECT UPPER(a.HZ_TrackingID) as HZ_TrackingID, UPPER(a.HZ_Waste) as HZ_Waste , UPPER(b.HZ_UOM) as ShippingUOM, " & _
                     "UPPER(a.HZ_OriginalUOM) as HZ_OriginalUOM, a.HZ_QTY as HZ_QTY, " & _
                     "CASE WHEN UPPER(b.HZ_UOM) = UPPER('" & RequestedUOM & "') THEN 0 ELSE c.HZ_ConvFactor END AS ConvFactor " & _
                     "FROM " & TargetTable.ToString & " a " & _
                     "LEFT OUTER JOIN HZP_WASTE_MASTER b ON a.HZ_Waste=b.HZ_WASTE " & _
                     "LEFT OUTER JOIN HZT_UOM c ON UPPER(c.HZ_UOM)=UPPER(b.HZ_UOM) " & _
                     "AND UPPER(c.HZ_TOUOM)=UPPER('" & RequestedUOM & "') " & _
                     "WHERE HZ_TrackingID IN ( " & _
                     "SELECT HZ_TrackingID FROM " & TargetTable.ToString & " WHERE UPPER(HZ_Unit) = UPPER('" & StorageUnit & "') ) " & _
                     "GROUP BY UPPER(a.HZ_TrackingID), UPPER(a.HZ_Waste), UPPER(b.HZ_UOM), UPPER(a.HZ_OriginalUOM), a.HZ_Qty, c.HZ_ConvFactor COLLATE NOCASE"
    End Function

    Public Function TrackedItem_RetrieveUnquantifiedWasteForStorageUnit(ByVal sStorageUnit As String, ByVal sPercentageUOM As String, Target As eTrackingID) As String
        ' Returns the unit's items recorded in the percentage UOM, from the table named by Target.
        Return String.Format("SELECT * FROM {0} WHERE UPPER(HZ_Unit) = UPPER('{1}') AND UPPER(HZ_OriginalUOM) = UPPER('{2}') COLLATE NOCASE", Target.ToString, sStorageUnit, sPercentageUOM)
    End Function


    Public Function TrackedItem_RetrieveForStorageUnit(ByVal sStorageUnit As String, ByVal Target As eTrackingID, Optional ComponentWasteType As cEnums.eComponentWaste = cEnums.eComponentWaste.All) As String
        Dim sSQL As String

        ' The template keeps {0} (table) and {1} (unit) as placeholders so the clauses appended
        ' below can reuse them; String.Format is applied only at the end to fill every occurrence.
        sSQL = "SELECT * FROM {0} AS tk INNER JOIN HZP_Waste_Master AS wm ON tk.HZ_Waste = wm.HZ_Waste WHERE tk.HZ_Unit = '{1}' "
        If ComponentWasteType = cEnums.eComponentWaste.ExcludeComponents Then
            ' ExcludeComponents keeps only items that did not come from a phantom parent (phantom
            ' NULL or empty).
            sSQL = sSQL & " AND (HZ_OriginalPhantom IS NULL OR HZ_OriginalPhantom = '')"
        ElseIf ComponentWasteType = cEnums.eComponentWaste.ExcludePhantoms Then
            ' ExcludePhantoms drops items that some other item in the unit names as its phantom;
            ' the IS NOT NULL filter is needed because NOT IN against a list holding a NULL yields
            ' no rows at all.
            sSQL = sSQL & " AND HZ_TrackingID NOT IN (SELECT HZ_OriginalPhantom FROM {0} WHERE HZ_Unit = '{1}' AND HZ_OriginalPhantom IS NOT NULL) "
        End If

        Return String.Format(sSQL, Target.ToString, sStorageUnit)

    End Function

    Public Function TrackedItem_SelectQuantifiedExceptComponents(ByVal sStorageUnit As String, ByVal sSysPercentUOM As String, Target As eTrackingID) As String

        ' Placeholder {1} is the percentage UOM and {2} the unit, in the reverse order of the
        ' method's parameters; the result holds non-percentage, non-component items.
        Return String.Format( _
                        "SELECT" & _
                        " * FROM {0}" & _
                        " WHERE " & _
                        " (UPPER(HZ_OriginalUOM) <> UPPER('{1}')) AND " & _
                        " (UPPER(HZ_Unit) = UPPER('{2}')) AND " & _
                        "((HZ_OriginalPhantom IS NULL OR HZ_OriginalPhantom = ''))", Target.ToString, sSysPercentUOM, sStorageUnit)
    End Function


    Public Function TrackedItem_FirstWasteInUnit(Unit As String) As String
        ' Among the unit's items with no phantom parent, ordering by HZ_OriginalDate descending
        ' with LIMIT 1 returns the waste of the most recently dated one.
        Return "SELECT HZ_Waste FROM HZP_TrackingID WHERE (HZ_Unit = '" + Unit + "') AND (HZ_OriginalPhantom IS NULL OR HZ_OriginalPhantom = '') ORDER BY HZ_OriginalDate DESC LIMIT 1"
    End Function

#End Region

#Region "   --Shipping--"

    Public Function Shipping_SelectField(ByVal FieldName As String, ByVal ShippingID As String) As String
        ' FieldName is inserted unquoted, so it may be a list of columns.
        Return String.Format("SELECT {0} FROM HZP_ShippingIDs WHERE HZ_ShippingID = '{1}'", FieldName, ShippingID)
    End Function

#End Region

#Region "   --StorageUnit--"

    Public Function StorageUnit_SelectDistinctQuantifiedStatus(ByVal StorageUnit As String, ByVal PercentageUOM As String) As String
        ' UNION removes duplicate labels, and LIMIT 1 applies to the whole union, so a unit
        ' returns no row when empty and one label otherwise; neither half has an ORDER BY, so with
        ' mixed rows which label returns is left to the engine.
        Return String.Format("SELECT " & _
                             "    'UnQuantified' AS State FROM " & _
                             "    HZP_TrackingID WHERE " & _
                             "    (UPPER(HZ_OriginalUOM) = UPPER('{0}')) AND (UPPER(HZ_Unit) = UPPER('{1}')) " & _
                             " UNION SELECT " & _
                             "    'Quantified' AS State FROM " & _
                             "    HZP_TrackingID AS HZT_TrackingID_1 WHERE " & _
                             "    (UPPER(HZ_OriginalUOM) <> UPPER('{0}')) AND (UPPER(HZ_Unit) = UPPER('{1}')) " & _
                             "    LIMIT 1 ", PercentageUOM, StorageUnit)
    End Function

    Public Function StorageUnit_Get1stHazardousWaste(Unit As String) As String
        ' Returns the waste of every item in the unit whose waste is flagged 'Y'; there is no
        ' LIMIT, so one row per matching item.
        Return "SELECT  " & _
                    " HZP_TrackingID.HZ_Waste" & _
                    " FROM " & _
                    " " + vbTab + "HZP_TrackingID INNER JOIN HZP_Waste_Master" & _
                    " ON " & _
                    " " + vbTab + "HZP_TrackingID.HZ_Waste = HZP_Waste_Master.HZ_Waste" & _
                    " WHERE " & _
                    " " + vbTab + "(UPPER(HZP_TrackingID.HZ_Unit) = UPPER('" + Unit + "')) AND " & _
                    " " + vbTab + "(HZP_Waste_Master.HZ_IsHazardous = 'Y') "
    End Function

    Public Function StorageUnit_GetOverpackContentsGrpByWaste(Unit As String) As String
        ' Finds the units whose HZ_InUnit is the given unit and groups them by their last waste,
        ' summing the quantities of items held in those inner units; UnitCount is the constant 0
        ' from this query, and MIN picks one UOM per group.
        Return "SELECT" & _
                    " " + vbTab + "HZP_Storage_Units.HZ_LastWaste," & _
                    " " + vbTab + "HZP_Waste_Master.HZ_Description," & _
                    " " + vbTab + "0 AS UnitCount," & _
                    " " + vbTab + "SUM(HZP_TrackingID.HZ_Qty) AS HZ_Qty," & _
                    " " + vbTab + "MIN(HZP_Waste_Master.HZ_UOM) AS HZ_UOM" & _
                    " FROM" & _
                    " " + vbTab + "HZP_Waste_Master" & _
                    " " + vbTab + " JOIN HZP_Storage_Units" & _
                    " " + vbTab + vbTab + "ON HZP_Waste_Master.HZ_Waste = HZP_Storage_Units.HZ_LastWaste" & _
                    " " + vbTab + "JOIN HZP_TrackingID" & _
                    " " + vbTab + vbTab + "ON HZP_Storage_Units.HZ_Unit = HZP_TrackingID.HZ_Unit" & _
                    " WHERE" & _
                    " " + vbTab + "(HZP_Storage_Units.HZ_InUnit = '" + Unit + "')" & _
                    " GROUP BY" & _
                    " " + vbTab + "HZP_Storage_Units.HZ_LastWaste," & _
                    "    HZP_Waste_Master.HZ_Description" & _
                    " ORDER BY" & _
                    " " + vbTab + "HZP_Waste_Master.HZ_Description "
    End Function

    Public Function StorageUnit_SumQty(ByVal Unit As String, NullToZero As Boolean) As String
        Dim SQL As String
        SQL = "SELECT "
        ' SUM over no rows yields NULL; with NullToZero the query returns 0 instead, so an empty
        ' unit gives 0 rather than NULL.
        If NullToZero Then
            SQL &= "COALESCE (SUM(HZ_Qty),0) AS SumQty "
        Else
            SQL &= "SUM(HZ_Qty) AS SumQty "
        End If

        SQL &= "FROM  HZP_TrackingID WHERE " & _
                        " UPPER(HZ_Unit) = UPPER('" + Unit + "');"
        Return SQL

    End Function

#End Region

#Region "   --SystemParams--"

    Public Function SystemParams_Retrieve_UOMSymbol_For_Kilograms() As String
        ' No WHERE clause here, so every system-parameter row is returned.
        Return "select HZ_KgUOM from HZT_SysParams"
    End Function

    Public Function SystemParams_Retrieve_PercentageUOM() As String
        Return "select HZ_PercentageUOM from HZT_SysParams"

    End Function

    Public Function SysParams_SelectAll() As String
        ' Reads only the row whose HZ_SysParamsKey is 1.
        Return "SELECT * FROM HZT_SysParams WHERE HZ_SysParamsKey = 1"
    End Function

    Public Function SysParams_SelectField(ByVal FieldName As String) As String
        Return String.Format("SELECT {0} FROM HZT_SysParams WHERE HZ_SysParamsKey = 1", FieldName)
    End Function

    Public Function Client_NextIDs_Select(ByVal FieldList As String, ByVal Client As String, ByVal IDType As cClientNextIDs.eIDType) As String
        ' IDType.ToString puts the enum member's name into the query as the stored ID type; rows
        ' come back in HZ_Seq order.
        Return String.Format("SELECT {0} FROM HZP_Client_NextIDs WHERE " & _
                             " (HZ_Client = '{1}') AND " & _
                             " (HZ_NextIDType = '{2}') ORDER BY " & _
                             " HZ_Seq ", FieldList, Client, IDType.ToString)
    End Function


#End Region

#End Region

End Module
End Namespace
