' Gathers the module's shared database lookups and the checks run before hazardous waste is
' received, moved, combined or loaded. Each method builds SQL, either from Query members or from
' inline strings whose values are quoted through EscapeSql, and runs it through
' IMECdb.ExecuteQuery or RecordExist. The simple lookups return a Boolean that is False only when
' a query fails, and report whether the record was found through a separate ByRef flag such as
' bLogicSuccess or bRecordExists. The move checks return a cRetval of Valid, Invalid or Error.
' IsAllowedAtTargetSiteZone runs them in a fixed order and stops at the first result that is not
' Valid, while their Zone and BatchNo forms show a count, then re-run the same check for the first
' offending storage unit. Several methods write the shared mRetVal.r, so it holds whatever the
' last of them stored.
Imports HazMat.DataObjects
Imports HazMat.DataStore.Abstractions
Imports HazMat.Utility

''' <summary>
''' Every member of the module is shared. Apart from the database, two kinds of state are touched
''' across calls: mRetVal.r, which the validators and load-limit checks overwrite, and the
''' message-box fields that CheckLoadLimit_Quantified clears on entry.
''' </summary>
Public Module modCommonFuncs

   ''' <summary>
   ''' Prepares a value for use inside a single-quoted SQL literal by doubling each apostrophe.
   ''' Every inline query in this module passes its values through this function before
   ''' String.Format places them between quotes.
   ''' </summary>
   Private Function EscapeSql(value As String) As String
      ' A Nothing value becomes an empty string, so a query built from it compares against ''
      ' instead of failing inside Replace.
      If value Is Nothing Then Return ""
      ' For example, the unit ID A'B becomes A''B, which SQL reads back as the single literal A'B
      ' instead of ending the string after A.
      Return value.Replace("'", "''")
   End Function

#Region "Functions Involving Multiple Tables"

#Region "System Parameters"

   ''' <summary>
   ''' Reads the percentage unit of measure from the system parameters table. The return value
   ''' reports only whether the query ran, and bLogicSuccess reports whether a parameter row was
   ''' found. sPercentageUOM is written only when a row exists, so when the row is missing the
   ''' caller's value is left unchanged.
   ''' </summary>
   Public Function SystemParams_Retrieve_PercentageUOM(ByRef sPercentageUOM As String,
                                                       ByRef bLogicSuccess As Boolean) As Boolean

      Dim bRetrievedOK As Boolean
      Dim dt As List(Of HZT_SysParams) = New List(Of HZT_SysParams)
      Dim sSQL As String

      ' Defaults to True so that only the empty-result branch below can clear it. A query failure
      ' returns False with bLogicSuccess still True.
      bLogicSuccess = True

      sSQL = SQLs.Query.SystemParams_Retrieve_PercentageUOM

      ' The list is filled by the query. When ExecuteQuery reports failure, the list contents are
      ' not read.
      bRetrievedOK = IMECdb.ExecuteQuery(sSQL, dt)
      If Not bRetrievedOK Then
         dt = Nothing
         ' False here means the query itself failed, as opposed to the result True with
         ' bLogicSuccess False, which means the row is missing.
         Return False
      End If

      ' Count <= 0 covers an empty result. When several rows come back, only the first is read.
      If dt.Count <= 0 Then
         bLogicSuccess = False
         dt = Nothing
         ' A missing parameter row is a logic failure, not a query failure, so the method still
         ' returns True.
         Return True
      End If

      ' --- Get the Percentage UOM Value
      sPercentageUOM = dt(0).HZ_PercentageUOM.ToString.Trim()


      dt = Nothing
      Return True

   End Function

#End Region

#Region "Compatibility Checks"

   ''' <summary>
   '''  Given a Waste Code, this determines the Most Hazardous UN Number associated with a Waste Code, 
   ''' </summary>
   ''' <param name="WasteCode">String</param>
   ''' <param name="MostHazardousUNNumber">ByRef String</param>
   Public Function WasteCode_RetrieveMostHazardousUNNumber(WasteCode As String,
                                                       ByRef MostHazardousUNNumber As String,
                                                       Optional WasteCodeDesc As String = "") As cRetval
      ' Finds the UN numbers cross-referenced to the waste code and takes the first one in hazard
      ' class order. The result is Error when the query fails or throws, Invalid when no UN number
      ' is linked, and Valid with MostHazardousUNNumber set when one is found. WasteCodeDesc only
      ' changes the wording of the error messages: when it is non-empty, the messages that name
      ' both the description and the code are used.
      Dim sMsg As String = ""
      ' Starts as Nothing rather than as an empty list, which is why the Finally block checks it
      ' before clearing.
      Dim dt As List(Of HZT_DangerousGoodsList) = Nothing
      Dim sSQL As String

      Try
         ' Joins the dangerous goods list to the waste/UN cross reference and sorts by
         ' dgl.HZ_HazardClass ascending, so row 0 holds the UN number whose hazard class sorts
         ' first. For example, if the waste links to UN numbers in classes 3 and 8, the class 3
         ' row comes first and its UN number is returned. The waste code is escaped because it
         ' sits inside quotes.
         sSQL = String.Format("SELECT dgl.HZ_UNNumber as  HZ_UNNumber FROM HZT_DangerousGoodsList dgl INNER JOIN HZP_XRef_Waste_UNNumbers " &
                              "xref ON xref.HZ_UNNumber = dgl.HZ_UNNumber WHERE xref.HZ_Waste = '{0}' ORDER BY dgl.HZ_HazardClass",
                              EscapeSql(WasteCode))

         If Not IMECdb.ExecuteQuery(sSQL, dt) Then
            ' The message that includes a description takes the description as its first argument
            ' and the code as its second. The other message takes only the code.
            If Not String.IsNullOrEmpty(WasteCodeDesc) Then
               sMsg = String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_UN_Number_for_Waste_Code_Waste_Desc, WasteCodeDesc, WasteCode)
            Else
               sMsg = String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_UN_Number_for_Waste_Code, WasteCode)
            End If
            ' A failed query gives an Error result, which callers can tell apart from the Invalid
            ' result for a waste with no linked UN number.
            Return New cRetval(eRetval.Error, sMsg)
         End If

         ' Both a Nothing list and an empty list mean no cross-referenced UN number exists. That
         ' is a data problem, so it is reported as Invalid.
         If dt Is Nothing OrElse dt.Count = 0 Then
            If Not String.IsNullOrEmpty(WasteCodeDesc) Then
               sMsg = String.Format(My.Resources.ResourcesNew.ERROR_No_UN_Number_for_Waste_Code_Waste_Desc, WasteCodeDesc, WasteCode)
            Else
               sMsg = String.Format(My.Resources.ResourcesNew.ERROR_No_UN_Number_for_Waste_Code, WasteCode)
            End If
            Return New cRetval(eRetval.Invalid, sMsg)
         Else 'Most Hazardous UN No = 1st UN number (sorted by Hazard Class) 
            ' Only the first sorted row is used. Any further UN numbers for the waste are ignored.
            MostHazardousUNNumber = dt(0).HZ_UNNumber.ToString()
            Return New cRetval(eRetval.Valid)
         End If

      Catch ex As Exception
         ' Any exception, including one from formatting the resource strings or reading the row,
         ' becomes an Error result carrying the exception message instead of propagating to the
         ' caller.
         sMsg = "Exception in [WasteCode_RetrieveMostHazardousUNNumber()]. Ex = " & ex.Message
         Return New cRetval(eRetval.Error, sMsg)
      Finally
         ' Runs on every exit path, including the Returns inside Try, so the list is cleared
         ' whether the method succeeded, found nothing or caught an exception.
         If dt IsNot Nothing Then
            dt.Clear()
            dt = Nothing
         End If
      End Try

   End Function

   ''' <summary>
   ''' Reports whether two waste codes are listed together as compatible. The Boolean result is
   ''' False only when the existence check fails. bAreCompatible is True only when a
   ''' compatibility-member record matches the query built from both codes, so a pair with no such
   ''' record reads as incompatible.
   ''' </summary>
   Public Function WasteCode_AreTwoWasteCodesCompatible(sWasteCode1 As String,
                                                        sWasteCode2 As String,
                                                        ByRef bAreCompatible As Boolean) As Boolean

      ' Cleared first so that a failed query never leaves a True from the caller in place.
      bAreCompatible = False

      Dim bRecordExists As Boolean = False

      ' RecordExist answers whether the compatibility query returns any row and writes the answer
      ' to bRecordExists. The query text comes from the Query helper, which receives the two codes
      ' in the order given.
      If Not IMECdb.RecordExist(Of HZP_Compatibility_Members)(
                           Query.WasteCode_IsOneWasteCodeCompatibleWithAnotherWasteCode(sWasteCode1, sWasteCode2),
                           bRecordExists) Then
         ' A query failure returns False and leaves bAreCompatible False.
         Return False
      End If


      ' Compatibility is set only by finding a record. No record marks a pair as incompatible;
      ' incompatible simply means no matching record.
      If bRecordExists Then
         bAreCompatible = True
      End If

      ' True means the question was answered, whatever the answer in bAreCompatible.
      Return True

   End Function

#End Region

#Region "Waste Code from Product Code and Zone"

   ''' <summary>
   ''' Resolves the waste code for a product at a site. A mapping specific to the waste zone is
   ''' preferred, and a mapping without a zone is the fallback. The return value is False only if
   ''' either query fails. bLogicSuccess is False when neither query returns a row, and in that case
   ''' sWasteCode keeps whatever the caller passed in.
   ''' </summary>
   Public Function WasteCode_ResolveWasteCodeForProductCode(sSite As String,
                                                            sProductCode As String,
                                                            sWasteZone As String,
                                                            ByRef sWasteCode As String,
                                                            ByRef bLogicSuccess As Boolean) As Boolean

      Dim bFoundOne As Boolean
      Dim dt As List(Of HZP_XRef_Product_Waste) = New List(Of HZP_XRef_Product_Waste)

      ' Starts True so that only the no-mapping case below clears it.
      bLogicSuccess = True
      bFoundOne = False

      ' ---  First, try to determine the Waste Code for the Product given the Zone
      If Not IMECdb.ExecuteQuery(Of HZP_XRef_Product_Waste)(Query.WasteCode_DetermineWasteCodeForProductCodeAndWasteZone(sSite, sProductCode, sWasteZone),
                                                            dt) Then
         ' A failed zone-specific query stops the method without trying the product-only fallback.
         dt = Nothing
         Return False
      End If

      ' When several mappings match the product and zone, the first returned row wins.
      If dt.Count > 0 Then
         bFoundOne = True
         ' The value is trimmed, so padding in the column does not reach the caller. bFoundOne
         ' then suppresses the fallback query.
         sWasteCode = dt(0).HZ_Waste.ToString.Trim
      End If

      ' --- If not yet found, we have to at least find a Waste code for the product (no zone)
      If Not bFoundOne Then

         ' The same list is passed to the second query. Only its Count after this call decides the
         ' outcome.
         If Not IMECdb.ExecuteQuery(Of HZP_XRef_Product_Waste)(Query.WasteCode_DetermineWasteCodeForProductCode(sSite, sProductCode),
                                                               dt) Then
            dt = Nothing
            Return False
         End If

         ' A product that has only a mapping without a zone still resolves here, even though the
         ' zone lookup found nothing. Its first row supplies the code.
         If dt.Count > 0 Then
            sWasteCode = dt(0).HZ_Waste.ToString.Trim
         Else
            ' Neither lookup found a mapping. The caller learns this through bLogicSuccess, while
            ' the method still reports that its queries ran.
            bLogicSuccess = False
         End If

      End If

      ' ---

      dt = Nothing

      ' Reached whenever all the queries that were needed ran, whether or not a code was resolved.
      Return True

   End Function

#End Region

#Region "Storage Units"

   ''' <summary>
   ''' Lists the waste codes other than WasteCodeToExclude that are held in a storage unit, and
   ''' reports through bRecordExists whether any were found. The query comes from the Query helper,
   ''' which also receives the tracking-ID member of SQLs.eTrackingID. The Boolean result is False
   ''' only when the query fails, and in that case bRecordExists is left as the caller set it.
   ''' </summary>
   Public Function StorageUnit_RetrieveAllOtherWasteCodesInUnit(StorageUnitToSearchIn As String,
                                                                WasteCodeToExclude As String,
                                                                ByRef dtWasteCodes As List(Of dblOtherWasteCodesInStorageUnit),
                                                                ByRef bRecordExists As Boolean) As Boolean

      '  This looks into the Storage Unit and determine if the Unit contains any OTHER known waste material OTHER than the Waste Code specified
      '  This routine is to be used primarily in Processing or Mixing for Unknown/Combined/etc Waste Codes, to prevent them from being used
      '  if there is presently a different known Waste Material in the Unit.

      If dtWasteCodes IsNot Nothing Then
         ' A list passed in is replaced by a new empty one so that earlier rows are not mixed into
         ' the result. A Nothing list is passed to the query as Nothing.
         dtWasteCodes = Nothing
         dtWasteCodes = New List(Of dblOtherWasteCodesInStorageUnit)
      End If

      ' The query text is built with the unit, the excluded code and the tracking-ID identifier,
      ' and the rows land in dtWasteCodes.
      If Not IMECdb.ExecuteQuery(Of dblOtherWasteCodesInStorageUnit)(
                               Query.StorageUnit_RetrieveAllOtherWasteCodesInStorageUnit(StorageUnitToSearchIn,
                                                                                         WasteCodeToExclude,
                                                                                         SQLs.eTrackingID.HZP_TrackingID),
                               dtWasteCodes) Then
         Return False
      End If

      ' Both a Nothing list and an empty list give False, so a Nothing list after the query reads
      ' as "no records" instead of raising an exception.
      bRecordExists = (dtWasteCodes IsNot Nothing) AndAlso (dtWasteCodes.Count > 0)

      Return True

   End Function

#End Region

#End Region

#Region "Functions Involving Single Tables"

   ''' <summary>
   ''' Used to retrieve a particular Zone's details.
   ''' </summary>
   ''' <param name="sSite">String</param>
   ''' <param name="sWasteZone">String</param>
   ''' <param name="bLogicSuccess">ByRef Boolean (returns False if Zone cannot be found</param>
   ''' <param name="bLocationRequired">ByRef Boolean (True if the Zone Requires Location Details to be Completed)</param>
   Public Function Zone_CheckExists(sSite As String,
                                    sWasteZone As String,
                                    ByRef bLogicSuccess As Boolean,
                                    ByRef bLocationRequired As Boolean) As Boolean

      ' Checks that a site/zone pair exists and, if it does, whether the zone needs location
      ' details. The Boolean result is False only on query failure. bLogicSuccess is False when no
      ' zone row exists. bLocationRequired is written only when the zone is found, so for a
      ' missing zone it keeps the caller's value.
      Dim dt As List(Of HZP_Zone) = New List(Of HZP_Zone)

      ' Defaults to True; only an empty result clears it.
      bLogicSuccess = True

      '  Does the Site & Zone combination exist? 
      If Not IMECdb.ExecuteQuery(Of HZP_Zone)(Query.Zone_CheckExists(sSite, sWasteZone), dt) Then
         dt = Nothing
         Return False
      End If


      ' Zero rows means the site/zone combination is unknown.
      If dt.Count = 0 Then
         bLogicSuccess = False
      Else
         ' Only the exact trimmed value Y sets the flag, with no case folding, so a lower-case y
         ' gives False. Only the first row is examined.
         If dt(0).HZ_LocationReqd.ToString.Trim = "Y" Then
            bLocationRequired = True
         Else
            bLocationRequired = False
         End If
      End If

      dt = Nothing

      Return True

   End Function

#Region "UOMs"

   ''' <summary>
   ''' Checks that a unit of measure code exists in the UOM types table. The result is False only
   ''' when the existence query fails. bLogicSuccess carries the answer and stays True when a record
   ''' exists.
   ''' </summary>
   Public Function UOM_CheckExists(sUOM As String,
                                  ByRef bLogicSuccess As Boolean) As Boolean

      Dim bRecordExists As Boolean

      ' Preset to True, so a query failure, which returns early, leaves it True alongside a False
      ' return value.
      bLogicSuccess = True

      '  Does the UOM exist? 
      If Not IMECdb.RecordExist(Of HZT_UOM_Types)(Query.UOM_CheckExists(sUOM),
                                                  bRecordExists) Then
         ' The return reports only that the query did not run; bLogicSuccess is not consulted in
         ' that case.
         Return False
      End If


      ' A missing UOM is reported as a logic failure rather than through the return value.
      If Not bRecordExists Then
         bLogicSuccess = False
      End If

      Return True

   End Function

   ''' <summary>
   ''' This is used by the Receive logic to determine if the UOM applies to the Waste Code as a Shipping/Secondary UOM.
   ''' This is so the QTY AWAITING Receival can be converted into the UOM used for receival (if applicable)
   ''' </summary>
   ''' <param name="sUOM">String (The Transaction UOM)</param>
   ''' <param name="sWasteCode">String. (The Waste Code Involved in the Transaction)</param>
   ''' <param name="bIsTheShippingUOM">ByRef Boolean (True if the UOM is the Shipping UOM for the Waste Code (same as the Waste Code's UOM)</param>
   ''' <param name="bIsTheSecondaryUOM">ByRef Boolean (True if the UOM is the Secondary UOM for the Waste Code</param>
   ''' <param name="sShippingUOM">ByRef String (The Shipping UOM)</param>
   ''' <param name="sSecondaryUOM">ByRef String (The Secondary UOM)</param>
   ''' <param name="dSecondaryUOMtoShippingUOMConvFactor">ByRef Decmial. (The UOM Conversion Qty to convert the Secondary UOM into the Shipping UOM)</param>
   ''' <param name="bLogicSuccess">ByRef Boolean (False if the Waste Code does not exist)</param>
   ''' <returns>Boolean. If the Query failed to function.</returns>
   Public Function UOM_IsUOMTheShippingOrSecondaryUOMforWasteCode(sUOM As String,
                                                                  sWasteCode As String,
                                                                  ByRef bIsTheShippingUOM As Boolean,
                                                                  ByRef bIsTheSecondaryUOM As Boolean,
                                                                  ByRef sShippingUOM As String,
                                                                  ByRef sSecondaryUOM As String,
                                                                  ByRef dSecondaryUOMtoShippingUOMConvFactor As Decimal,
                                                                  ByRef bLogicSuccess As Boolean) As Boolean

      ' Loads the waste master row for the code, records its shipping and secondary UOMs, and
      ' compares the transaction UOM against each of them without regard to case. The conversion
      ' factor from the same row is returned whichever UOM matched, and even when neither matched.
      ' The Boolean result is False only if the query fails. bLogicSuccess is False when the waste
      ' code does not exist.
      Dim dt As List(Of HZP_Waste_Master) = New List(Of HZP_Waste_Master)

      bLogicSuccess = True

      ' Both flags are cleared before any query, so an early return never leaves a stale True. The
      ' UOM strings and the factor are written only once a waste row is found.
      bIsTheShippingUOM = False
      bIsTheSecondaryUOM = False

      '  Does the Waste Code exist? 
      If Not IMECdb.ExecuteQuery(Of HZP_Waste_Master)(Query.WasteCode_CheckExists(sWasteCode),
                                                      dt) Then
         dt = Nothing
         ' On query failure, the ByRef UOM strings and the factor keep the caller's values.
         Return False
      End If


      ' An unknown waste code is reported through bLogicSuccess with a True return, and the output
      ' UOMs stay as passed in.
      If dt.Count = 0 Then
         bLogicSuccess = False
         dt = Nothing
         Return True
      End If


      '  This is the Shipping UOM for the Waste Code
      sShippingUOM = ""
      ' The field read is wrapped so that a value that cannot be turned into a string, such as a
      ' missing one, leaves the shipping UOM as an empty string instead of aborting the check.
      Try
         sShippingUOM = dt(0).HZ_UOM.ToString.Trim()
      Catch ex As Exception

      End Try

      '  This is the Secondary UOM for the Waste Code
      sSecondaryUOM = ""
      ' Handled the same way as the shipping UOM: a failed read leaves sSecondaryUOM empty.
      Try
         sSecondaryUOM = dt(0).HZ_SecondaryUOM.ToString.Trim()
      Catch ex As Exception

      End Try

      '  Is UOM the Shipping Unit or Secondary UOM?
      If (sShippingUOM.ToUpper() = sUOM.ToUpper()) Then
         ' The shipping UOM is tested first, so if both UOMs equal the transaction UOM, only
         ' bIsTheShippingUOM is set. For example, with shipping KG, secondary DRUM and transaction
         ' drum, KG does not match, but the upper-cased DRUM = DRUM sets the secondary flag.
         bIsTheShippingUOM = True
      ElseIf (sSecondaryUOM.ToUpper() = sUOM.ToUpper()) Then
         bIsTheSecondaryUOM = True
      End If

      '   The UOM Conversion Factor is the Qty used in converting the 2ndary UOM -> Shipping UOM
      Try
         ' The factor is read whichever UOM matched, as a UOM converted into the secondary UOM
         ' needs it too. A value that cannot be converted gives 0.
         dSecondaryUOMtoShippingUOMConvFactor = Convert.ToDecimal(dt(0).HZ_ConvFactor)
      Catch ex As Exception
         ' A conversion failure, whether from Nothing or from a non-numeric value, gives a factor
         ' of 0, and the caller receives that zero.
         dSecondaryUOMtoShippingUOMConvFactor = 0D
      End Try

      dt = Nothing

      Return True

   End Function

   ''' <summary>
   ''' This determines if a Transaction UOM can be converted into the specified Shipping/Symbol UOM for the Waste Code.
   ''' The Shipping UOM/Symbol can each be blank/not specified
   ''' </summary>
   Public Function UOM_CanUOMbeConvertedToShippingOrSecondaryUOM(sUOM As String,
                                                                 sShippingUOM As String,
                                                                 sSecondaryUOM As String,
                                                                 ByRef dUOMConversionFactorToUse As Decimal,
                                                                 ByRef bCanBeConvertedToShippingUOM As Boolean,
                                                                 ByRef bCanBeConvertedToSecondaryUOM As Boolean) As Boolean

      ' Tests whether a transaction UOM can be converted to the shipping UOM and, failing that, to
      ' the secondary UOM, and returns the factor of whichever conversion was found. The Boolean
      ' result is False only when a conversion query fails. When neither conversion exists, both
      ' flags are False and dUOMConversionFactorToUse keeps the caller's value.
      Dim dt As List(Of HZT_UOM) = New List(Of HZT_UOM)

      ' Cleared at entry, so every return path, including the query failures, leaves the flags
      ' accurate.
      bCanBeConvertedToShippingUOM = False
      bCanBeConvertedToSecondaryUOM = False

      '  Can UOM be converted to the Shipping UOM?
      If Not IMECdb.ExecuteQuery(Of HZT_UOM)(
                                           Query.UOM_CanOneUOMbeConvertedToAnotherUOM(sUOM, sShippingUOM),
                                           dt) Then

         ' A failed shipping-UOM query stops the method before the secondary UOM is tried.
         dt = Nothing
         Return False

      ElseIf dt.Count > 0 Then

         ' -YES, It can be converted to the Shipping UOM
         bCanBeConvertedToShippingUOM = True
         ' The shipping flag stays True even if the factor cannot be read and becomes 0. On the
         ' secondary path below, a zero factor clears the flag; here it does not.
         Try
            dUOMConversionFactorToUse = Convert.ToDecimal(dt(0).HZ_ConvFactor)
         Catch ex As Exception
            dUOMConversionFactorToUse = 0D
         End Try
         dt = Nothing
         ' Once a shipping conversion is found, the secondary UOM is not queried.
         Return True

      End If

      ' -Can the UOM be converted into the Secondary UOM?
      If sSecondaryUOM.Trim <> "" Then
         ' Tried only when a secondary UOM is given. A blank or all-space secondary UOM skips the
         ' query, and the method returns with both flags False.
         If Not IMECdb.ExecuteQuery(Of HZT_UOM)(
                                              Query.UOM_CanOneUOMbeConvertedToAnotherUOM(sUOM, sSecondaryUOM),
                                              dt) Then
            dt = Nothing
            Return False
         ElseIf dt.Count > 0 Then
            ' -YES, It can be converted to the Secondary UOM
            Try
               ' The flag is set only after the factor converts, so a conversion failure leaves it
               ' False with a factor of 0.
               dUOMConversionFactorToUse = Convert.ToDecimal(dt(0).HZ_ConvFactor)
               bCanBeConvertedToSecondaryUOM = True
            Catch ex As Exception
               bCanBeConvertedToSecondaryUOM = False
               dUOMConversionFactorToUse = 0D
            End Try
            ' A stored factor of 0 is not accepted as a usable secondary conversion. For example,
            ' a table row with factor 0 leaves the flag False while the factor output is 0.
            If dUOMConversionFactorToUse = 0D And bCanBeConvertedToSecondaryUOM Then
               ' Can not get zero conv factor
               bCanBeConvertedToSecondaryUOM = False
            End If
         End If
      End If

      dt = Nothing
      Return True

   End Function

#End Region

#Region "UnitType"

   ''' <summary>
   ''' Checks that a storage unit type exists. The result is False only when the existence query
   ''' fails, and bLogicSuccess reports whether the type was found.
   ''' </summary>
   Public Function UnitType_CheckExists(sUnitType As String,
                                        ByRef bLogicSuccess As Boolean) As Boolean

      Dim bRecordExists As Boolean

      bLogicSuccess = True


      '  Does the Unit Type exist?
      If Not IMECdb.RecordExist(Of HZP_Storage_Unit_Types)(Query.UnitType_CheckExists(sUnitType),
                                                           bRecordExists) Then
         Return False
      End If

      ' A missing type clears bLogicSuccess while the method still returns True.
      If Not bRecordExists Then
         bLogicSuccess = False
      End If

      Return True

   End Function

#End Region

#Region "Projects"

   ''' <summary>
   ''' Checks that a project reference exists. The result is False only on query failure, and
   ''' bLogicSuccess is False when no project record matches.
   ''' </summary>
   Public Function ProjectRef_CheckExists(sProjectRef As String, ByRef bLogicSuccess As Boolean) As Boolean
      Dim bRecordExists As Boolean

      bLogicSuccess = True

      '  Does the Project Ref exist?
      If Not IMECdb.RecordExist(Of HZP_Projects)(Query.ProjectRef_CheckExists(sProjectRef),
                                                 bRecordExists) Then
         Return False
      End If

      ' A missing project is a logic failure, not a query failure.
      If Not bRecordExists Then
         bLogicSuccess = False
      End If

      Return True

   End Function

#End Region

#Region "Tracking IDs"

   ''' <param name="sTrackingID">String. TrackingID to check whether exists</param>
   ''' <param name="bRecordExists">ByRef Boolean. (Returns True if TrackingID exists)</param>
   ''' <returns> Returns false if query fails to execute </returns>
   Public Function TrackingID_CheckExists(sTrackingID As String,
                                     ByRef bRecordExists As Boolean) As Boolean

    ' The If expression returns exactly the Boolean that RecordExist returned. So the result means
    ' the query ran, and bRecordExists holds whether the tracking ID was found.
    Return If(IMECdb.RecordExist(Of HZP_TrackingID)(Query.TrackedItem_CheckExists(sTrackingID),
                                      bRecordExists), True, False)

   End Function

#End Region

#End Region

   ''' <summary>
   ''' Sets both ByRef flags to True and returns True. The method itself opens nothing and runs no
   ''' query.
   ''' </summary>
   Public Function ConnectToHazMatDatabase(ByRef bICreatedIMECdbClass As Boolean,
                                           ByRef bIConnectedToDB As Boolean) As Boolean

      bICreatedIMECdbClass = True
      bIConnectedToDB = True
      Return True

   End Function

   Public Sub DisconnectFromHazMatDatabase(bICreatedIMECdbClass As Boolean,
                                           bIConnectedToDB As Boolean)
      bICreatedIMECdbClass = False
      bIConnectedToDB = False

   End Sub

#Region "Move Logic"

   ''' <summary>
   ''' Runs the selected move validations in a fixed order: unit clean, unit empty, waste
   ''' classified, waste quantified, haz/non-haz state, hazard class, then disposal route. It
   ''' returns the first result that is not Valid. Each check has its own flag, and all flags are
   ''' off by default, so a call with no flags returns Valid. Results pass through the shared
   ''' mRetVal.r, which is left holding the last result computed.
   ''' </summary>
   Public Function IsAllowedAtTargetSiteZone(TypeOfTrackedItem As cEnums.eTypeOfTrackedItem,
                                            Optional PerformCheck_HazNonHazState As Boolean = False,
                                            Optional PerformCheck_HazardClass As Boolean = False,
                                            Optional PerformCheck_DisposalRoute As Boolean = False,
                                            Optional PerformCheck_WasteIsClassified As Boolean = False,
                                            Optional PerformCheck_WasteIsQuantified As Boolean = False,
                                            Optional PerformCheck_UnitIsClean As Boolean = False,
                                            Optional PerformCheck_UnitIsEmpty As Boolean = False,
                                            Optional BatchNoToValidate As String = "",
                                            Optional HazardClassToValidate As String = "",
                                            Optional StorageUnitToValidate As String = "",
                                            Optional TrackedItemToValidate As String = "",
                                            Optional WasteCodeToValidate As String = "",
                                            Optional ZoneOfStorageUnitsToValidate As String = "",
                                            Optional SiteOfStorageUnitsToValidate As String = "",
                                            Optional StorageUnitToMoveTo As String = "",
                                            Optional SiteToMoveTo As String = "",
                                            Optional ZoneToMoveTo As String = "") As cRetval

      ' -Set the Default Return Value for this calculation
      mRetVal.r = New cRetval(eRetval.Valid)

      ' -Is the Unit Clean?
      If PerformCheck_UnitIsClean Then
         ' The clean and empty checks validate the source units, identified by batch, by unit, or
         ' by zone plus the site of the units being moved. They do not receive the target site or
         ' zone.
         mRetVal.r = Unit_CheckIsClean(TypeOfTrackedItem,
                                       BatchNoToValidate,
                                       StorageUnitToValidate,
                                       ZoneOfStorageUnitsToValidate,
                                       SiteOfStorageUnitsToValidate)
         ' Stops at the first failure, so later checks never run and the caller sees only this one
         ' reason.
         If Not mRetVal.r.IsValid Then
            Return mRetVal.r
         End If
      End If

      ' -Is the Unit Empty
      If PerformCheck_UnitIsEmpty Then
         ' The empty check receives the same source identifiers as the clean check.
         mRetVal.r = Unit_CheckIsEmpty(TypeOfTrackedItem,
                                       BatchNoToValidate,
                                       StorageUnitToValidate,
                                       ZoneOfStorageUnitsToValidate,
                                       SiteOfStorageUnitsToValidate)
         If Not mRetVal.r.IsValid Then
            Return mRetVal.r
         End If
      End If

      ' -Has all existing waste been classified?
      If PerformCheck_WasteIsClassified Then
         ' The classified and quantified checks also look only at the source. The classified check
         ' can also use the waste code, and both can use the tracked item. Neither receives the
         ' target.
         mRetVal.r = Waste_CheckAllWasteIsClassified(TypeOfTrackedItem,
                                                     BatchNoToValidate,
                                                     StorageUnitToValidate,
                                                     TrackedItemToValidate,
                                                     WasteCodeToValidate,
                                                     ZoneOfStorageUnitsToValidate,
                                                     SiteOfStorageUnitsToValidate)
         If Not mRetVal.r.IsValid Then
            Return mRetVal.r
         End If
      End If

      ' -Has all existing waste been quantified?
      If PerformCheck_WasteIsQuantified Then
         ' WasteCodeToValidate is not passed here, so the quantified check has no waste-code mode.
         mRetVal.r = Waste_CheckAllWasteIsQuantified(TypeOfTrackedItem,
                                                     BatchNoToValidate,
                                                     StorageUnitToValidate,
                                                     TrackedItemToValidate,
                                                     ZoneOfStorageUnitsToValidate,
                                                     SiteOfStorageUnitsToValidate)
         If Not mRetVal.r.IsValid Then
            Return mRetVal.r
         End If
      End If

      ' -Haz/Non-Haz allowed at Site/Zone?
      If PerformCheck_HazNonHazState Then
         ' The haz/non-haz and hazard class checks receive the target unit or target site/zone,
         ' but not SiteOfStorageUnitsToValidate. For Zone and BatchNo items, they therefore search
         ' for source units at the target site.
         mRetVal.r = Waste_CheckIfHazardousStateIsAllowedAtSiteZone(TypeOfTrackedItem,
                                                                    BatchNoToValidate,
                                                                    StorageUnitToValidate,
                                                                    TrackedItemToValidate,
                                                                    WasteCodeToValidate,
                                                                    ZoneOfStorageUnitsToValidate,
                                                                    StorageUnitToMoveTo,
                                                                    SiteToMoveTo,
                                                                    ZoneToMoveTo)
         If Not mRetVal.r.IsValid Then
            Return mRetVal.r
         End If
      End If

      ' -Hazard Class allowed at Site/Zone?
      If PerformCheck_HazardClass Then
         ' Only the hazard class check receives HazardClassToValidate. It uses that value when the
         ' tracked-item type is HazardClass.
         mRetVal.r = HazardClass_CheckIfAllowedAtSiteZone(TypeOfTrackedItem,
                                                          BatchNoToValidate,
                                                          HazardClassToValidate,
                                                          StorageUnitToValidate,
                                                          TrackedItemToValidate,
                                                          WasteCodeToValidate,
                                                          ZoneOfStorageUnitsToValidate,
                                                          StorageUnitToMoveTo,
                                                          SiteToMoveTo,
                                                          ZoneToMoveTo)
         If Not mRetVal.r.IsValid Then
            Return mRetVal.r
         End If
      End If

      ' -Disposal Route allowed at Site/Zone
      If PerformCheck_DisposalRoute Then
         ' DisposalRoute_Validate takes the zone before the storage unit, an order that differs
         ' from the other checks. The arguments here follow its signature.
         mRetVal.r = DisposalRoute_Validate(TypeOfTrackedItem,
                                            BatchNoToValidate,
                                            ZoneOfStorageUnitsToValidate,
                                            StorageUnitToValidate,
                                            TrackedItemToValidate,
                                            StorageUnitToMoveTo,
                                            SiteToMoveTo,
                                            ZoneToMoveTo)
         If Not mRetVal.r.IsValid Then
            Return mRetVal.r
         End If
      End If

      ' Valid when every enabled check passed, including when no check was enabled.
      Return mRetVal.r

   End Function

#End Region

#Region "Haz/Non-Haz Classification (HazardState) Check"

   ''' <summary>
   ''' Given:
   ''' 1) a Site and Zone (which is Haz/Non-Haz Waste only (or both), or
   ''' 2) a Storage Unit (which is in a Zone that is Haz/Non-Haz Waste only (or both), or
   ''' 3) a Zone (which is Haz/Non-Haz Waste only (or both),
   ''' 4) the Waste Code of 1 Tracked Item in a Storage Unit (which is in a Zone that is Haz/Non-Haz Waste only (or both), or
   ''' 5) the Waste Code of a specified Tracked Item of a Storage Unit in a Zone that is Haz/Non-Haz Waste only (or both),
   ''' 6) the Waste Codes of Tracked Item(s) in a Storage Unit in a Zone that is Haz/Non-Haz Waste only (or both),
   ''' is the Haz/Non-Haz part of the the Waste Code(s) classified as Hazardous when not allowed, and vice versa?
   ''' </summary>
   ''' <returns>r As cRetval.</returns>
   Public Function Waste_CheckIfHazardousStateIsAllowedAtSiteZone(TypeOfTrackedItem As cEnums.eTypeOfTrackedItem,
                                                                  Optional BatchNoToValidate As String = "",
                                                                  Optional StorageUnitToValidate As String = "",
                                                                  Optional TrackedItemToValidate As String = "",
                                                                  Optional WasteCodeToValidate As String = "",
                                                                  Optional ZoneOfStorageUnitsToValidate As String = "",
                                                                  Optional StorageUnitToMoveTo As String = "",
                                                                  Optional SiteToMoveTo As String = "",
                                                                  Optional ZoneToMoveTo As String = "") As cRetval

      ' Checks whether waste being moved has a haz/non-haz classification that the target
      ' site/zone forbids. It first confirms that the identifier for the chosen type is present,
      ' then resolves the target site/zone and reads the zone's hazardous-only and
      ' non-hazardous-only flags. It then searches for waste classified the opposite way or as
      ' 'M'. A match is Invalid, with a message naming the first offender. Zone and BatchNo
      ' matches show a message box, then re-run the check for the first offending unit. Query
      ' failures and exceptions return Error.
      Dim sMessage As String = ""
      ' Appended to the setup-error messages so that the text names the routine that refused the
      ' request. It begins with two line breaks.
      Dim sZoneSuffix As String = String.Format("{0}{0}Waste_CheckIfHazardousStateIsAllowedAtSiteZone()", vbNewLine)


      sMessage = ""

      ' Each supported type needs its own identifier. For example, a BatchNo check with an empty
      ' batch number is Invalid before any query runs.
      Select Case TypeOfTrackedItem
         Case cEnums.eTypeOfTrackedItem.BatchNo
            If String.IsNullOrEmpty(BatchNoToValidate) Then
               sMessage = String.Format("Cannot validate the Haz/Non-Haz Classification of the Waste and determine if it is allowed at the Target Site/Zone." &
                                        "{0}{0}The Batch No. to validate has not been specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.StorageUnit
            If String.IsNullOrEmpty(StorageUnitToValidate) Then
               sMessage = String.Format("Cannot validate the Haz/Non-Haz Classification of the Waste and determine if it is allowed at the Target Site/Zone." & _
                                        "{0}{0}The Storage Unit to validate has not been specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.TrackedItem
            If String.IsNullOrEmpty(TrackedItemToValidate) Then
               sMessage = String.Format("Cannot validate the Haz/Non-Haz Classification of the Waste and determine if it is allowed at the Target Site/Zone." &
                                        "{0}{0}The Tracked Item to validate has not been specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.WasteCode
            If String.IsNullOrEmpty(WasteCodeToValidate) Then
               sMessage = String.Format("Cannot validate the Haz/Non-Haz Classification of the Waste and determine if it is allowed at the Target Site/Zone." &
                                        "{0}{0}The Profile ID to validate has not been specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.Zone
            If String.IsNullOrEmpty(ZoneOfStorageUnitsToValidate) Then
               sMessage = String.Format("Cannot validate the Haz/Non-Haz Classification of the Waste and determine if it is allowed at the Target Site/Zone." &
                                        "{0}{0}The Zone containing the Storage Unit(s) to validate has not been specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ' Any other type, including HazardClass, has no haz-state check and passes as Valid.
         Case Else
            'If eTrackedItem was TypeOfTrackedItem: eTypeOfTrackedItem.WasteCodeDesc, Then exit 
            Return New cRetval(eRetval.Valid)

      End Select


      '  At this point we know that the item to validate when moving is either Batch# (batch associated with 1+ Storage Unit(s)), a single
      '  Storage Unit, a single TrackingID (all of the Tracked Item of the Waste Material associated with the Tracked Item), 
      '  Waste Code (all Tracked Item(s) associated with this Waste Code, or a Zone.
      '  Therefore, if neither the StorageUnitToMoveTo or either a SIte or Zone is Not specified, then exit

      If String.IsNullOrEmpty(StorageUnitToMoveTo) Then
         ' A target is required: either a storage unit to move to, or both a site and a zone. When
         ' no target unit is given, a site without a zone, or a zone without a site, is rejected.
         If String.IsNullOrEmpty(SiteToMoveTo) OrElse String.IsNullOrEmpty(ZoneToMoveTo) Then
            Select Case TypeOfTrackedItem
               Case cEnums.eTypeOfTrackedItem.BatchNo
                  sMessage = String.Format("Cannot validate the Haz/Non-Haz Classification of the Waste associated with the Batch No. and determine" &
                                           " if it is allowed at the Target Site/Zone.{0}{0}Neither the 'Storage Unit to Move TO' or the 'Site/Zone' to " &
                                           "move to have been specified.{1}", vbNewLine, sZoneSuffix)
               Case cEnums.eTypeOfTrackedItem.StorageUnit
                  sMessage = String.Format("Cannot validate the Haz/Non-Haz Classification of the Storage Unit and determine if it is allowed " &
                                           "at the Target Site/Zone.{0}{0}Neither the 'Storage Unit to Move TO' or the 'Site/Zone' to move to " &
                                           "have been specified.{1}", vbNewLine, sZoneSuffix)
               Case cEnums.eTypeOfTrackedItem.TrackedItem
                  sMessage = String.Format("Cannot validate the Haz/Non-Haz Classification of the Tracked Item and determine if it is allowed " &
                                           "at the Target Site/Zone.{0}{0}Neither the 'Storage Unit to Move TO' or the 'Site/Zone' to move to " &
                                           "have been specified.{1}", vbNewLine, sZoneSuffix)
               Case cEnums.eTypeOfTrackedItem.WasteCode
                  sMessage = String.Format("Cannot validate the Haz/Non-Haz Classification of the Profile ID and determine if it is allowed " &
                                           "at the Target Site/Zone.{0}{0}Neither the 'Storage Unit to Move TO' or the 'Site/Zone' to move to " &
                                           "have been specified.{1}", vbNewLine, sZoneSuffix)
               Case cEnums.eTypeOfTrackedItem.Zone
                  sMessage = String.Format("Cannot validate the Haz/Non-Haz Classification of the Storage Unit(s) within the Zone and determine if " &
                                           "they are allowed at the Target Site/Zone.{0}{0}Neither the 'Storage Unit to Move TO' or the " &
                                           "'Site/Zone' to move to have been specified.{1}",
                                           vbNewLine, sZoneSuffix)
            End Select

            ' Every type reaching this point matched one of the cases in the first Select, so one
            ' of the messages above has been set.
            Return New cRetval(eRetval.Invalid, sMessage)
         End If
      End If

      ' Both restriction flags start False and are set only by a Y in the zone row.
      Dim bHazardousOnly As Boolean = False
      Dim bNonHazardousOnly As Boolean = False

      Dim sWasteCodeWithOffendingHazState As String = ""
      Dim sWasteDesc As String = ""
      Dim sWasteHazState As String = ""

      ' From here on, query failures return Error, and unexpected exceptions are caught below and
      ' also returned as Error.
      Try

         ' -If the Storage Unit to Move TO has been passed, then get the Site and Zone
         If Not String.IsNullOrEmpty(StorageUnitToMoveTo) Then
            ' A target storage unit takes precedence over any site and zone passed in: the unit's
            ' own HZ_Site and HZ_Zone replace them. The parameters are ByVal, so the replacement
            ' is local to this call.
            Dim u2 As List(Of HZP_Storage_Units) = Nothing
            If Not IMECdb.ExecuteQuery(Of HZP_Storage_Units)(
                                 String.Format("SELECT HZ_Site, HZ_Zone FROM HZP_Storage_Units WHERE HZ_Unit = '{0}'", EscapeSql(StorageUnitToMoveTo)),
                                 u2) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Site_Zone_of_Target_Storage_Unit, StorageUnitToMoveTo, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If
            ' A target unit with no record is Invalid rather than Error, because the query ran but
            ' found nothing.
            If u2 Is Nothing OrElse u2.Count = 0 Then
               sMessage = String.Format("Unexpected issue - No Storage Unit record was found for the Target Storage Unit ({0}).{1}",
                                        StorageUnitToMoveTo, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If
            ' Blank or whitespace values become empty strings; other values are trimmed.
            SiteToMoveTo = If(String.IsNullOrWhiteSpace(u2(0).HZ_Site), "", u2(0).HZ_Site).ToString().Trim()
            ZoneToMoveTo = If(String.IsNullOrWhiteSpace(u2(0).HZ_Zone), "", u2(0).HZ_Zone).ToString().Trim()
         End If
         ' --- So at this point we now have the Site/Zone to check given the unit being moved.
         ' --- If we moved a Zone, then we have the Site/Zone that the Units to be moved are currently located in

         ' -Get the Haz/Non-Haz restriction for the Site/Zone
         Dim z As List(Of HZP_Zone) = Nothing
         ' Reads the restriction flags of the resolved target site/zone. Only the first row is
         ' used.
         If Not IMECdb.ExecuteQuery(Of HZP_Zone)(
                             String.Format("SELECT HZ_HazOnly, HZ_NonHazOnly FROM HZP_Zone WHERE HZ_Site = '{0}' AND HZ_Zone = '{1}'",
                                           EscapeSql(SiteToMoveTo), EscapeSql(ZoneToMoveTo)),
                            z) Then
            sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Site_Zone_Allows_Hazardous_or_Non_Hazardous_Waste_or_Both,
                                     SiteToMoveTo, ZoneToMoveTo, sZoneSuffix)
            Return New cRetval(eRetval.Error, sMessage)
         End If
         ' An unknown target site/zone is Invalid, because the check cannot decide without its
         ' restriction flags.
         If z Is Nothing OrElse z.Count = 0 Then
            sMessage = String.Format("Unexpected issue - No Zone record was found for the Site/Zone ({0}/{1}).{2}",
                                     SiteToMoveTo, ZoneToMoveTo, sZoneSuffix)
            Return New cRetval(eRetval.Invalid, sMessage)
         End If

         '  Does the Site Zone only allow Hazardous Waste?
         bHazardousOnly = False
         ' The Nothing test guards the ToString call. The flag counts only when it trims and
         ' upper-cases to Y, so y and ' Y ' also count.
         If z(0).HZ_HazOnly IsNot Nothing AndAlso z(0).HZ_HazOnly.ToString().ToUpper().Trim() = "Y" Then
            bHazardousOnly = True
         End If

         '  Does the Site Zone only allow Non-Hazardous Waste?
         bNonHazardousOnly = False
         ' Read the same way as the hazardous-only flag.
         If z(0).HZ_NonHazOnly IsNot Nothing AndAlso z(0).HZ_NonHazOnly.ToString().ToUpper().Trim() = "Y" Then
            bNonHazardousOnly = True
         End If

         '  If either are false, then no restriction on Haz/Non-Haz
         If Not (bHazardousOnly OrElse bNonHazardousOnly) Then Return New cRetval(eRetval.Valid)


         '  In this logic, the Haz/Non-Haz part of the waste code(s) should not match the Site/Zone restriction
         '  Therefore, the Waste Code's value of HZ_IsHazardous should be "N" for bHazardousOnly and "Y" if NonHazardous

         If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.WasteCode Then

            ' Each branch uses a list of its own. The Is Nothing test below covers the case where
            ' the query leaves the list unset.
            Dim w As List(Of HZP_Waste_Master) = Nothing
            ' Looks for the opposite classification. In a hazardous-only zone it searches for
            ' HZ_IsHazardous = 'N', otherwise for 'Y', and in both cases also for 'M'. If both
            ' zone flags are Y, the hazardous-only reading wins, because the If tests
            ' bHazardousOnly first. Finding the waste row therefore means the move is not allowed.
            If Not IMECdb.ExecuteQuery(Of HZP_Waste_Master)(
                                String.Format("SELECT HZ_Description, HZ_IsHazardous FROM HZP_Waste_Master WHERE HZ_Waste = '{0}' " & _
                                              "AND ( HZ_IsHazardous = '{1}' OR HZ_IsHazardous = 'M' )",
                                               EscapeSql(WasteCodeToValidate), If(bHazardousOnly, "N", "Y").ToString()),
                               w) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_Haz_Non_Haz_Classification_of_Profile_ID, WasteCodeToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            ' No row means either that the waste has the allowed classification or that it is
            ' missing from the master. Both pass as Valid.
            If w Is Nothing OrElse w.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               ' The description and classification come from the matching row. The classification
               ' is upper-cased so that the 'M' comparison below ignores case.
               sWasteDesc = If(String.IsNullOrWhiteSpace(w(0).HZ_Description), "", w(0).HZ_Description).ToString().Trim()
               sWasteHazState = If(String.IsNullOrWhiteSpace(w(0).HZ_IsHazardous), "", w(0).HZ_IsHazardous).ToString().ToUpper().Trim()
               ' Four messages cover the hazardous-only and non-hazardous-only zones, each crossed
               ' with an 'M' or an opposite classification. For example, a hazardous-only zone and
               ' a waste stored as N gives the "classified as Non-Hazardous" text.
               If bHazardousOnly Then
                  If sWasteHazState = "M" Then
                     sMessage = String.Format("The Site/Zone ({1}/{2}) allows only Hazardous Waste.{0}{0}The Waste ({3} - {4}) " & _
                                              "is classified as 'Maybe' Hazardous.",
                                              vbNewLine, SiteToMoveTo, ZoneToMoveTo, WasteCodeToValidate, sWasteDesc)
                  Else
                     sMessage = String.Format("The Site/Zone ({1}/{2}) allows only Hazardous Waste.{0}{0}The Waste ({3} - {4}) " & _
                                              "is classified as Non-Hazardous.",
                                              vbNewLine, SiteToMoveTo, ZoneToMoveTo, WasteCodeToValidate, sWasteDesc)
                  End If
               Else
                  If sWasteHazState = "M" Then
                     sMessage = String.Format("The Site/Zone ({1}/{2}) allows only Non-Hazardous Waste.{0}{0}The Waste ({3} - {4}) " & _
                                              "is classified as 'Maybe' Hazardous.",
                                              vbNewLine, SiteToMoveTo, ZoneToMoveTo, WasteCodeToValidate, sWasteDesc)
                  Else
                     sMessage = String.Format("The Site/Zone ({1}/{2}) allows only Non-Hazardous Waste.{0}{0}The Waste ({3} - {4}) " & _
                                              "is classified as Hazardous.",
                                              vbNewLine, SiteToMoveTo, ZoneToMoveTo, WasteCodeToValidate, sWasteDesc)
                  End If
               End If
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.TrackedItem Then

            Dim ti As List(Of dblWasteHazardCheck) = Nothing
            ' For a single tracked item, the waste is reached through the item's HZ_Waste link,
            ' and the same opposite-or-M test is applied. No quantity filter is used, so the item
            ' is checked even when its quantity is zero.
            If Not IMECdb.ExecuteQuery(Of dblWasteHazardCheck)(
                                String.Format(
                                "SELECT ti.HZ_Waste, wm.HZ_Description, wm.HZ_IsHazardous FROM HZP_TrackingID ti JOIN HZP_Waste_Master wm ON wm.HZ_Waste = ti.HZ_Waste " &
                                "WHERE ti.HZ_TrackingID = '{0}' AND ( wm.HZ_IsHazardous = '{1}' OR wm.HZ_IsHazardous = 'M' )",
                                EscapeSql(TrackedItemToValidate), If(bHazardousOnly, "N", "Y").ToString()),
                                ti) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_Haz_Non_Haz_Classification_of_Waste_Stream_Associated_with_Tracked_Item, TrackedItemToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            ' No row covers both an allowed classification and a tracking ID with no matching
            ' waste master row, because the JOIN is an inner join.
            If ti Is Nothing OrElse ti.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               ' The offending waste code is taken from the tracked item so that the message can
               ' name it alongside the item.
               sWasteCodeWithOffendingHazState = If(String.IsNullOrWhiteSpace(ti(0).HZ_Waste), "", ti(0).HZ_Waste).ToString().Trim()
               sWasteDesc = If(String.IsNullOrWhiteSpace(ti(0).HZ_Description), "", ti(0).HZ_Description).ToString().Trim()
               sWasteHazState = If(String.IsNullOrWhiteSpace(ti(0).HZ_IsHazardous), "", ti(0).HZ_IsHazardous).ToString().ToUpper().Trim()
               If bHazardousOnly Then
                  If sWasteHazState = "M" Then
                     sMessage = String.Format(
                             "The Site/Zone ({1}/{2}) allows only Hazardous Waste.{0}{0}The Waste ({3} - {4}) Of the Tracked Item ({5}) Is classified As 'Maybe' Hazardous.",
                             vbNewLine, SiteToMoveTo, ZoneToMoveTo, sWasteCodeWithOffendingHazState, sWasteDesc, TrackedItemToValidate)
                  Else
                     sMessage = String.Format(
                             "The Site/Zone ({1}/{2}) allows only Hazardous Waste.{0}{0}The Waste ({3} - {4}) of the Tracked Item ({5}) is classified as Non-Hazardous.",
                             vbNewLine, SiteToMoveTo, ZoneToMoveTo, sWasteCodeWithOffendingHazState, sWasteDesc, TrackedItemToValidate)
                  End If
               Else
                  If sWasteHazState = "M" Then
                     sMessage = String.Format(
                             "The Site/Zone ({1}/{2}) allows only Non-Hazardous Waste.{0}{0}The Waste ({3} - {4}) of the Tracked Item ({5}) is classified as 'Maybe' Hazardous.",
                             vbNewLine, SiteToMoveTo, ZoneToMoveTo, sWasteCodeWithOffendingHazState, sWasteDesc, TrackedItemToValidate)
                  Else
                     sMessage = String.Format(
                             "The Site/Zone ({1}/{2}) allows only Non-Hazardous Waste.{0}{0}The Waste ({3} - {4}) of the Tracked Item ({5}) is classified as Hazardous.",
                             vbNewLine, SiteToMoveTo, ZoneToMoveTo, sWasteCodeWithOffendingHazState, sWasteDesc, TrackedItemToValidate)
                  End If
               End If
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.StorageUnit Then

            Dim t1 As List(Of dblWasteHazardCheck) = Nothing
            ' For a storage unit, only tracked items with HZ_Qty > 0 count. DISTINCT collapses
            ' items that share a waste code, description and classification into one row, so each
            ' remaining row is a separate offending waste stream.
            If Not IMECdb.ExecuteQuery(Of dblWasteHazardCheck)(
                                String.Format(
                                "SELECT DISTINCT ti.HZ_Waste, wm.HZ_Description, wm.HZ_IsHazardous FROM HZP_TrackingID ti JOIN HZP_Waste_Master wm " &
                                "ON wm.HZ_Waste = ti.HZ_Waste WHERE ti.HZ_Unit = '{0}' AND ti.HZ_Qty > 0 AND ( wm.HZ_IsHazardous = '{1}' OR " &
                                "wm.HZ_IsHazardous = 'M' ) ",
                                EscapeSql(StorageUnitToValidate), If(bHazardousOnly, "N", "Y").ToString()),
                               t1) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_Haz_Non_Haz_Classification_of_Waste_Streams_Associated_with_Tracked_Item_in_Storage_Unit, StorageUnitToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If t1 Is Nothing OrElse t1.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               ' With several offenders, a message box shows the count before the detailed message
               ' for the first row is returned. The box appears during validation, before the
               ' caller sees the result.
               If t1.Count > 1 Then
                  sMessage = String.Format(
                          "The Storage Unit ({1}) contains {2} Waste Streams whose Haz/Non-Haz Classification is restricted at the Site/Zone ({3}/{4})." &
                          "{0}{0}The details of the 1st offending Waste Stream will be displayed.",
                          vbNewLine, StorageUnitToValidate, t1.Count.ToString().Trim(), SiteToMoveTo, ZoneToMoveTo)
                  FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Haz/Non-Haz Classification")
               End If
               ' Only row 0 supplies the details. The query has no ORDER BY, so which stream comes
               ' first is not fixed.
               sWasteCodeWithOffendingHazState = If(String.IsNullOrWhiteSpace(t1(0).HZ_Waste), "", t1(0).HZ_Waste).ToString().Trim()
               sWasteDesc = If(String.IsNullOrWhiteSpace(t1(0).HZ_Description), "", t1(0).HZ_Description).ToString().Trim()
               sWasteHazState = If(String.IsNullOrWhiteSpace(t1(0).HZ_IsHazardous), "", t1(0).HZ_IsHazardous).ToString().ToUpper().Trim()
               If bHazardousOnly Then
                  If sWasteHazState = "M" Then
                     sMessage = String.Format(
                             "The Site/Zone ({1}/{2}) allows only Hazardous Waste.{0}{0}The Waste ({3} - {4}) in the Storage Unit ({5}) is classified as 'Maybe' Hazardous.",
                             vbNewLine, SiteToMoveTo, ZoneToMoveTo, sWasteCodeWithOffendingHazState, sWasteDesc, StorageUnitToValidate)
                  Else
                     sMessage = String.Format(
                             "The Site/Zone ({1}/{2}) allows only Hazardous Waste.{0}{0}The Waste ({3} - {4}) in the Storage Unit ({5}) is classified as Non-Hazardous.",
                             vbNewLine, SiteToMoveTo, ZoneToMoveTo, sWasteCodeWithOffendingHazState, sWasteDesc, StorageUnitToValidate)
                  End If
               Else
                  If sWasteHazState = "M" Then
                     sMessage = String.Format(
                             "The Site/Zone ({1}/{2}) allows only Non-Hazardous Waste.{0}{0}The Waste ({3} - {4}) in the Storage Unit ({5}) is classified as 'Maybe' Hazardous.",
                             vbNewLine, SiteToMoveTo, ZoneToMoveTo, sWasteCodeWithOffendingHazState, sWasteDesc, StorageUnitToValidate)
                  Else
                     sMessage = String.Format(
                             "The Site/Zone ({1}/{2}) allows only Non-Hazardous Waste.{0}{0}The Waste ({3} - {4}) in the Storage Unit ({5}) is classified as Hazardous.",
                             vbNewLine, SiteToMoveTo, ZoneToMoveTo, sWasteCodeWithOffendingHazState, sWasteDesc, StorageUnitToValidate)
                  End If
               End If
               Return New cRetval(eRetval.Invalid, sMessage)

            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.Zone Then

            Dim u3 As List(Of dblUnit) = Nothing
            ' For a zone, the query lists units at SiteToMoveTo in ZoneOfStorageUnitsToValidate
            ' that hold any positive-quantity tracked item whose waste is classified the opposite
            ' way or as 'M'. The source zone is searched at the target site, because no separate
            ' source site is passed in.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format(
                                "SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' AND HZ_Zone = '{1}' " & _
                                "AND HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_Qty > 0 AND HZ_Waste IN ( SELECT HZ_Waste " & _
                                "FROM HZP_Waste_Master WHERE ( HZ_IsHazardous = '{2}' OR HZ_IsHazardous = 'M' ) ) )",
                                EscapeSql(SiteToMoveTo), EscapeSql(ZoneOfStorageUnitsToValidate), If(bHazardousOnly, "N", "Y").ToString()),
                               u3) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_Haz_Non_Haz_Classification_of_Waste_Within_the_Storage_Units_Within_the_Site_Zone, SiteToMoveTo, ZoneOfStorageUnitsToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u3 Is Nothing OrElse u3.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               ' Only the first unit found is examined in detail; the count goes into the message
               ' box.
               Dim sUnitID As String = If(String.IsNullOrWhiteSpace(u3(0).HZ_Unit), "", u3(0).HZ_Unit).ToString().Trim()
               sMessage = String.Format(
                       "The Site/Zone ({1}/{2}) contains {3} Storage Unit(s) that contain Waste whose Haz/Non-Haz classification is restricted at the Site/Zone ({1}/{4})." &
                       "{0}{0}The details of the 1st offending Storage Unit will be displayed.", vbNewLine, SiteToMoveTo, ZoneOfStorageUnitsToValidate, u3.Count.ToString().Trim(),
                       ZoneToMoveTo)
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Haz/Non-Haz Classification")
               ' The recursion re-runs the whole check for that one unit with the same target
               ' site/zone. The nested call reads the zone flags again and returns the message for
               ' the first offending waste in that unit. For example, three offending units give a
               ' box saying 3, followed by the detailed result for u3(0).
               Return Waste_CheckIfHazardousStateIsAllowedAtSiteZone(cEnums.eTypeOfTrackedItem.StorageUnit, "", sUnitID, "", "", "", "", SiteToMoveTo, ZoneToMoveTo)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.BatchNo Then

            Dim u4 As List(Of dblUnit) = Nothing
            ' For a batch, a unit qualifies in either of two ways. Either the unit's own
            ' HZ_LotNumber equals the batch at SiteToMoveTo and it holds offending waste, or it
            ' holds tracked items carrying that lot number, lies at that site and holds offending
            ' waste. SQL binds AND tighter than OR, so the first three conditions form one arm and
            ' the second IN block forms the other.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format(
                                 "SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' AND HZ_LotNumber = '{1}' " & _
                                 "AND HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_Qty > 0 AND HZ_Waste IN ( SELECT HZ_Waste " & _
                                 "FROM HZP_Waste_Master WHERE ( HZ_IsHazardous = '{2}' OR HZ_IsHazardous = 'M' ) ) ) " & _
                                 "OR HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_LotNumber = '{1}' " & _
                                 "AND HZ_Unit IN ( SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' ) " & _
                                 "AND HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_Qty > 0 AND HZ_Waste IN ( SELECT HZ_Waste " & _
                                 "FROM HZP_Waste_Master WHERE ( HZ_IsHazardous = '{2}' OR HZ_IsHazardous = 'M' ) ) ) )",
                                EscapeSql(SiteToMoveTo), EscapeSql(BatchNoToValidate), If(bHazardousOnly, "N", "Y").ToString()),
                               u4) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_Haz_Non_Haz_Classification_of_Waste_Within_the_Storage_Units_Within_the_Storage_Units_Associated_with_Batch_Number, BatchNoToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u4 Is Nothing OrElse u4.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               Dim sUnitID As String = If(String.IsNullOrWhiteSpace(u4(0).HZ_Unit), "", u4(0).HZ_Unit).ToString().Trim()
               sMessage = String.Format(
                       "The Batch No. ({1}) is associated with {2} Storage Unit(s) that contain Waste whose Haz/Non-Haz classification is restricted at the Site/Zone ({3}/{4})." &
                       "{0}{0}The details of the 1st offending Storage Unit will be displayed.", vbNewLine, BatchNoToValidate, u4.Count.ToString().Trim(),
                       SiteToMoveTo, ZoneToMoveTo)
               ' As in the zone case, the count is shown in a box before the first unit is checked
               ' in detail.
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Haz/Non-Haz Classification")

               ' Passes the resolved target site/zone rather than a target unit, so the nested
               ' call does not look the unit up again.
               Return Waste_CheckIfHazardousStateIsAllowedAtSiteZone(cEnums.eTypeOfTrackedItem.StorageUnit, "", sUnitID, "", "", "", "", SiteToMoveTo, ZoneToMoveTo)

            End If

         End If

         ' -An Unexpected Exit Point from the Function        
         sMessage = String.Format("Unexpected exit point within 'Waste_CheckIfHazardousStateIsAllowedAtSiteZone()'. eTypeOfTrackedItem = {0}.",
                                  TypeOfTrackedItem.ToString)
         ' Reached only if a type passes the first Select without having a branch above. Every
         ' type accepted there does have one.
         Return New cRetval(eRetval.Invalid, sMessage)

      Catch ex As Exception
         sMessage = String.Format("Exception within 'Waste_CheckIfHazardousStateIsAllowedAtSiteZone()'. eTypeOfTrackedItem = {0}. Ex = {1}",
                                  TypeOfTrackedItem.ToString(), ex.Message)
         ' Exceptions carry the type and the exception message back as an Error result instead of
         ' propagating.
         Return New cRetval(eRetval.Error, sMessage)
      End Try

   End Function

#End Region

#Region "Hazard Class Check"

   ''' <summary>
   ''' Given:
   ''' 1) a Hazard Class, Site, and Zone, or
   ''' 2) a Storage Unit (which is in a Zone), or
   ''' 3) a Zone,
   ''' 4) the Waste Code of 1 Tracked Item in a Storage Unit (which is in a Zone), or
   ''' 5) the Waste Code of a specified Tracked Item of a Storage Unit in a Zone
   ''' 6) the Waste Codes of Tracked Item(s) in a Storage Unit in a Zone
   ''' is the Hazard Class restricted at the Site and Zone when the Storage Units or Tracked Items are moved there?
   ''' </summary>
   ''' <param name="TypeOfTrackedItem">Used to determine what to check</param>
   ''' <returns>r As cRetval</returns>
   Public Function HazardClass_CheckIfAllowedAtSiteZone(TypeOfTrackedItem As cEnums.eTypeOfTrackedItem,
                                                        Optional BatchNoToValidate As String = "",
                                                        Optional HazardClassToValidate As String = "",
                                                        Optional StorageUnitToValidate As String = "",
                                                        Optional TrackedItemToValidate As String = "",
                                                        Optional WasteCodeToValidate As String = "",
                                                        Optional ZoneOfStorageUnitsToValidate As String = "",
                                                        Optional StorageUnitToMoveTo As String = "",
                                                        Optional SiteToMoveTo As String = "",
                                                        Optional ZoneToMoveTo As String = "") As cRetval

      ' Checks whether the hazard class of waste being moved is listed as restricted for the
      ' target site/zone in HZP_HAZ_Restricted_Locn_HazClass_XRef. It first confirms that the
      ' identifier for the chosen type is present, then resolves the target as the haz-state check
      ' does. A query for each type then looks for restricted classes, and any row is Invalid with
      ' a message naming the first offender. The Zone and BatchNo cases show a count, then re-run
      ' the check for the first offending unit.
      Dim sMessage As String = ""
      Dim sZoneSuffix As String = String.Format("{0}{0}HazardClass_CheckIfAllowedAtSiteZone()", vbNewLine)
      sMessage = ""

      ' This Select has no Case Else, unlike the haz-state and disposal-route checks. A type not
      ' listed here is therefore not passed as Valid: it continues to the target checks and ends
      ' at the unexpected-exit Invalid result below.
      Select Case TypeOfTrackedItem

         Case cEnums.eTypeOfTrackedItem.BatchNo
            If String.IsNullOrEmpty(BatchNoToValidate) Then
               sMessage = String.Format("Cannot validate the Hazard Class of the Waste and determine if it is allowed at the Target Site/Zone." &
                                        "{0}{0}The Batch No. to validate has not been specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ' HazardClass is accepted only by this check, and it needs HazardClassToValidate.
         Case cEnums.eTypeOfTrackedItem.HazardClass
            If String.IsNullOrEmpty(HazardClassToValidate) Then
               sMessage = String.Format("Cannot validate the Hazard Class of the Waste and determine if it is allowed at the Target Site/Zone." &
                                        "{0}{0}The Hazard Class to validate has not been specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.StorageUnit
            If String.IsNullOrEmpty(StorageUnitToValidate) Then
               sMessage = String.Format("Cannot validate the Hazard Class of the Waste and determine if it is allowed at the Target Site/Zone." &
                                        "{0}{0}The Storage Unit to validate has not been specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.TrackedItem
            If String.IsNullOrEmpty(TrackedItemToValidate) Then
               sMessage = String.Format("Cannot validate the Hazard Class of the Waste and determine if it is allowed at the Target Site/Zone." &
                                        "{0}{0}The Tracked Item to validate has not been specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.WasteCode
            If String.IsNullOrEmpty(WasteCodeToValidate) Then
               sMessage = String.Format("Cannot validate the Hazard Class of the Waste and determine if it is allowed at the Target Site/Zone." &
                                        "{0}{0}The Profile ID to validate has not been specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.Zone
            If String.IsNullOrEmpty(ZoneOfStorageUnitsToValidate) Then
               sMessage = String.Format("Cannot validate the Hazard Class of the Waste and determine if it is allowed at the Target Site/Zone." &
                                        "{0}{0}The Zone containing the Storage Unit(s) to validate has not been specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

      End Select


      ' Follows the same target rule as the other move checks: a target unit, or both a site and a
      ' zone.
      If String.IsNullOrEmpty(StorageUnitToMoveTo) Then
         If String.IsNullOrEmpty(SiteToMoveTo) OrElse String.IsNullOrEmpty(ZoneToMoveTo) Then
            Select Case TypeOfTrackedItem
               Case cEnums.eTypeOfTrackedItem.BatchNo
                  sMessage = String.Format("Cannot validate the Hazard Class of the Storage Unit(s) for the Batch No. and determine if they are allowed at" & _
                                           " the Target Site/Zone.{0}{0}Neither the 'Storage Unit to Move TO' or the 'Site/Zone' to move to have been " & _
                                           "specified.{1}", vbNewLine, sZoneSuffix)
               Case cEnums.eTypeOfTrackedItem.HazardClass
                  sMessage = String.Format("Cannot validate the Hazard Class and determine if it is allowed at the Target Site/Zone.{0}{0}Neither the 'Storage Unit to " & _
                                           "Move TO' or the 'Site/Zone' to move to have been specified.{1}", vbNewLine, sZoneSuffix)
               Case cEnums.eTypeOfTrackedItem.StorageUnit
                  sMessage = String.Format("Cannot validate the Hazard Class of the Storage Unit and determine if it is allowed at the Target Site/Zone." &
                                           "{0}{0}Neither the 'Storage Unit to Move TO' or the 'Site/Zone' to move to have been specified." &
                                           "{1}", vbNewLine, sZoneSuffix)
               Case cEnums.eTypeOfTrackedItem.TrackedItem
                  sMessage = String.Format("Cannot validate the Hazard Class of the Tracked Item and determine if it is allowed at the Target Site/Zone." & _
                                           "{0}{0}Neither the 'Storage Unit to Move TO' or the 'Site/Zone' to move to have been specified." & _
                                           "{1}", vbNewLine, sZoneSuffix)
               Case cEnums.eTypeOfTrackedItem.WasteCode
                  sMessage = String.Format("Cannot validate the Hazard Class of the Waste Code and determine if it is allowed at the Target Site/Zone." & _
                                           "{0}{0}Neither the 'Storage Unit to Move TO' or the 'Site/Zone' to move to have been specified.{1}",
                                           vbNewLine, sZoneSuffix)
               Case cEnums.eTypeOfTrackedItem.Zone
                  sMessage = String.Format("Cannot validate the Hazard Class of the Storage Unit(s) within the Zone and determine if they allowed at the " & _
                                           "Target Site/Zone.{0}{0}Neither the 'Storage Unit to Move TO' or the 'Site/Zone' to move to have been " & _
                                           "specified.{1}", vbNewLine, sZoneSuffix)
            End Select

            Return New cRetval(eRetval.Invalid, sMessage)
         End If
      End If

      Dim sSQLStmt As String = ""

      Dim sWasteCodeWithOffendingHazClass As String = ""
      Dim sHazardClass As String = ""
      Dim sWasteDesc As String = ""
      Dim sHazClassDesc As String = ""

      Try
         '  -If the Storage Unit to Move TO has been passed, then get the Site and Zone 
         If Not String.IsNullOrEmpty(StorageUnitToMoveTo) Then
            ' A target unit, when given, replaces SiteToMoveTo and ZoneToMoveTo with the unit's
            ' stored site and zone.
            Dim u2 As List(Of HZP_Storage_Units) = Nothing
            If Not IMECdb.ExecuteQuery(Of HZP_Storage_Units)(
                                 String.Format("SELECT HZ_Site, HZ_Zone FROM HZP_Storage_Units WHERE HZ_Unit = '{0}'", EscapeSql(StorageUnitToMoveTo)),
                                 u2) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Site_Zone_of_Target_Storage_Unit, StorageUnitToMoveTo, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If
            If u2 Is Nothing OrElse u2.Count = 0 Then
               sMessage = String.Format("Unexpected issue - No Storage Unit record was found for the Target Storage Unit ({0}).{1}",
                              StorageUnitToMoveTo, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If
            SiteToMoveTo = If(String.IsNullOrWhiteSpace(u2(0).HZ_Site), "", u2(0).HZ_Site).ToString().Trim()
            ZoneToMoveTo = If(String.IsNullOrWhiteSpace(u2(0).HZ_Zone), "", u2(0).HZ_Zone).ToString().Trim()
         End If
         ' -So at this point we now have the Site/Zone to check given the unit being moved.
         ' --If we moved a Zone, then we have the Site/Zone that the Units to be moved are currently located in

         ' -Is the Hazard Class Restricted at this Site and Zone?
         If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.HazardClass Then

            Dim h As List(Of dblRestricted) = Nothing
            ' For a bare hazard class, a row in the restriction table for that class at the target
            ' site/zone means the class is barred. The LEFT OUTER JOIN only adds the class
            ' description, so a restriction whose class has no description row is still found.
            If Not IMECdb.ExecuteQuery(Of dblRestricted)(
                                String.Format(
                                          "SELECT t1.HZ_HazardClass, haz.HZ_Description AS HazardDesc FROM HZP_HAZ_Restricted_Locn_HazClass_XRef t1 " &
                                          "LEFT OUTER JOIN HZP_UN_Hazard_Classes haz ON haz.HZ_HazardClass = t1.HZ_HazardClass " &
                                          "WHERE t1.HZ_HazardClass = '{0}' AND t1.HZ_Site = '{1}' AND t1.HZ_Zone = '{2}'",
                                          EscapeSql(HazardClassToValidate), EscapeSql(SiteToMoveTo), EscapeSql(ZoneToMoveTo)),
                               h) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Hazard_Class_is_Restricted_at_Site_Zone, HazardClassToValidate, SiteToMoveTo, ZoneToMoveTo, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            ' Absence from the restriction table means the class is allowed; no table lists
            ' permitted classes.
            If h Is Nothing OrElse h.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               ' A missing description becomes an empty string so that the message still formats.
               sHazClassDesc = If(String.IsNullOrWhiteSpace(h(0).HazardDesc), "", h(0).HazardDesc).ToString().Trim()
               sMessage = String.Format("The Hazard Class ({0} - {1}) is restricted at the Site/Zone ({2}/{3}).",
                                        HazardClassToValidate, sHazClassDesc, SiteToMoveTo, ZoneToMoveTo)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.WasteCode Then

            Dim w As List(Of dblRestricted) = Nothing
            ' For a waste code, the waste master row qualifies when its hazard class is among the
            ' classes restricted at the target site/zone. The joined class table only supplies the
            ' description.
            If Not IMECdb.ExecuteQuery(Of dblRestricted)(
                                           String.Format(
                                             "SELECT wm.HZ_Description AS WasteCodeDesc, wm.HZ_HazardClass, haz.HZ_Description AS HazardDesc FROM HZP_Waste_Master wm " &
                                             "LEFT OUTER JOIN HZP_UN_Hazard_Classes haz ON haz.HZ_HazardClass = wm.HZ_HazardClass WHERE wm.HZ_Waste = '{0}' " &
                                             "AND wm.HZ_HazardClass IN ( SELECT HZ_HazardClass FROM HZP_HAZ_Restricted_Locn_HazClass_XRef " &
                                             "WHERE HZ_Site = '{1}' AND HZ_Zone = '{2}' )",
                                             EscapeSql(WasteCodeToValidate), EscapeSql(SiteToMoveTo), EscapeSql(ZoneToMoveTo)),
                               w) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Profile_ID_has_Hazard_Class_that_is_Restricted_at_Site_Zone, WasteCodeToValidate, SiteToMoveTo, ZoneToMoveTo, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            ' No row covers three cases: a waste code with an unrestricted class, one with no
            ' class at all, and one missing from the master.
            If w Is Nothing OrElse w.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               sWasteDesc = If(String.IsNullOrWhiteSpace(w(0).WasteCodeDesc), "", w(0).WasteCodeDesc).ToString().Trim()
               sHazardClass = If(String.IsNullOrWhiteSpace(w(0).HZ_HazardClass), "", w(0).HZ_HazardClass).ToString().Trim()
               sHazClassDesc = If(String.IsNullOrWhiteSpace(w(0).HazardDesc), "", w(0).HazardDesc).ToString().Trim()
               sMessage = String.Format("The Waste ({0} - {1}) has a Hazard Class ({2} - {3}) that is restricted at the Site/Zone ({4}/{5}).",
                                        WasteCodeToValidate, sWasteDesc, sHazardClass, sHazClassDesc, SiteToMoveTo, ZoneToMoveTo)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.TrackedItem Then

            Dim t As List(Of dblRestricted) = Nothing
            ' For a tracked item, the joins are LEFT OUTER, but the WHERE test on
            ' wm.HZ_HazardClass drops items whose waste has no master row or no class, so such
            ' items pass as Valid. No quantity filter is applied.
            If Not IMECdb.ExecuteQuery(Of dblRestricted)(
                                           String.Format(
                                             "SELECT ti.HZ_Waste, wm.HZ_Description AS WasteCodeDesc, wm.HZ_HazardClass, haz.HZ_Description AS HazardDesc " &
                                             "FROM HZP_TrackingID ti LEFT OUTER JOIN HZP_Waste_Master wm ON wm.HZ_Waste = ti.HZ_Waste " &
                                             "LEFT OUTER JOIN HZP_UN_Hazard_Classes haz ON haz.HZ_HazardClass = wm.HZ_HazardClass " &
                                             "WHERE ti.HZ_TrackingID = '{0}' AND wm.HZ_HazardClass IN ( SELECT HZ_HazardClass FROM " &
                                             "HZP_HAZ_Restricted_Locn_HazClass_XRef WHERE HZ_Site = '{1}' AND HZ_Zone = '{2}' )",
                                             EscapeSql(TrackedItemToValidate), EscapeSql(SiteToMoveTo), EscapeSql(ZoneToMoveTo)),
                               t) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Waste_of_Tracked_Item_has_Hazard_Class_that_is_Restricted_at_Site_Zone, TrackedItemToValidate, SiteToMoveTo, ZoneToMoveTo, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If t Is Nothing OrElse t.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               sWasteCodeWithOffendingHazClass = If(String.IsNullOrWhiteSpace(t(0).HZ_Waste), "", t(0).HZ_Waste).ToString().Trim()
               sWasteDesc = If(String.IsNullOrWhiteSpace(t(0).WasteCodeDesc), "", t(0).WasteCodeDesc).ToString().Trim()
               sHazardClass = If(String.IsNullOrWhiteSpace(t(0).HZ_HazardClass), "", t(0).HZ_HazardClass).ToString().Trim()
               sHazClassDesc = If(String.IsNullOrWhiteSpace(t(0).HazardDesc), "", t(0).HazardDesc).ToString().Trim()
               sMessage = String.Format(
                       "The Waste ({0} - {1}) of the Tracked Item ({2}) has a Hazard Class ({3} - {4}) that is restricted at the Site/Zone ({5}/{6}).",
                       sWasteCodeWithOffendingHazClass, sWasteDesc, TrackedItemToValidate, sHazardClass, sHazClassDesc, SiteToMoveTo, ZoneToMoveTo)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.StorageUnit Then

            Dim t As List(Of dblRestricted) = Nothing
            ' For a storage unit, only tracked items with HZ_Qty > 0 are considered. DISTINCT
            ' gives one row per combination of waste, description and class.
            If Not IMECdb.ExecuteQuery(Of dblRestricted)(
                                           String.Format(
                                             "SELECT DISTINCT ti.HZ_Waste, wm.HZ_Description AS WasteCodeDesc, wm.HZ_HazardClass, haz.HZ_Description AS HazardDesc " &
                                             "FROM HZP_TrackingID ti LEFT OUTER JOIN HZP_Waste_Master wm ON wm.HZ_Waste = ti.HZ_Waste " &
                                             "LEFT OUTER JOIN HZP_UN_Hazard_Classes haz ON haz.HZ_HazardClass = wm.HZ_HazardClass " &
                                             "WHERE ti.HZ_Unit = '{0}' AND ti.HZ_Qty > 0 AND " &
                                             "wm.HZ_HazardClass IN ( SELECT HZ_HazardClass FROM HZP_HAZ_Restricted_Locn_HazClass_XRef " &
                                             "WHERE HZ_Site = '{1}' AND HZ_Zone = '{2}' )",
                                             EscapeSql(StorageUnitToValidate), EscapeSql(SiteToMoveTo), EscapeSql(ZoneToMoveTo)),
                               t) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Storage_Unit_Contains_Waste_that_has_Hazard_Class_that_is_Restricted_at_Site_Zone, StorageUnitToValidate, SiteToMoveTo, ZoneToMoveTo, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If t Is Nothing OrElse t.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               ' A count above one is announced in a box before the first row's details are
               ' returned.
               If t.Count > 1 Then
                  sMessage = String.Format(
                          "The Storage Unit ({1}) contains {2} Waste Streams whose Hazard Class is restricted at " &
                          "the Site/Zone ({3}/{4}).{0}{0}The details of the 1st offending Waste Stream will be displayed.",
                          vbNewLine, StorageUnitToValidate, t.Count.ToString().Trim(), SiteToMoveTo, ZoneToMoveTo)
                  FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Hazard Class")
               End If
               sWasteCodeWithOffendingHazClass = If(String.IsNullOrWhiteSpace(t(0).HZ_Waste), "", t(0).HZ_Waste).ToString().Trim()
               sWasteDesc = If(String.IsNullOrWhiteSpace(t(0).WasteCodeDesc), "", t(0).WasteCodeDesc).ToString().Trim()
               sHazardClass = If(String.IsNullOrWhiteSpace(t(0).HZ_HazardClass), "", t(0).HZ_HazardClass).ToString().Trim()
               sHazClassDesc = If(String.IsNullOrWhiteSpace(t(0).HazardDesc), "", t(0).HazardDesc).ToString().Trim()
               sMessage = String.Format("The Waste ({0} - {1}) in the Storage Unit ({2}) has a Hazard Class ({3} - {4}) that is restricted at " &
                                        "the Site/Zone ({5}/{6}).",
                                        sWasteCodeWithOffendingHazClass, sWasteDesc, StorageUnitToValidate, sHazardClass,
                                        sHazClassDesc, SiteToMoveTo, ZoneToMoveTo)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.Zone Then

            Dim u3 As List(Of dblUnit) = Nothing
            ' For a zone, units at SiteToMoveTo in ZoneOfStorageUnitsToValidate qualify when they
            ' hold positive-quantity waste whose class is restricted at that site and
            ' ZoneToMoveTo. Placeholder {0} supplies the site both for the units and for the
            ' restriction.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format("SELECT HZ_Unit FROM HZP_Storage_Units WHERE " &
                                              "HZ_Site = '{0}' AND HZ_Zone = '{1}' AND HZ_Unit IN ( SELECT DISTINCT HZ_Unit " &
                                              "FROM HZP_TrackingID WHERE HZ_Qty > 0 AND HZ_Waste IN ( SELECT HZ_Waste FROM " &
                                              "HZP_Waste_Master WHERE HZ_HazardClass IN ( SELECT HZ_HazardClass FROM " &
                                              "HZP_HAZ_Restricted_Locn_HazClass_XRef WHERE HZ_Site = '{0}' AND HZ_Zone = '{2}' ) ) )",
                                              EscapeSql(SiteToMoveTo), EscapeSql(ZoneOfStorageUnitsToValidate), EscapeSql(ZoneToMoveTo)),
                               u3) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Site_Zone_Contains_Storage_Units_that_Contain_Waste_that_has_Hazard_Class_Restricted_at_Site_Zone, SiteToMoveTo, ZoneOfStorageUnitsToValidate, ZoneToMoveTo, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u3 Is Nothing OrElse u3.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               Dim sUnitID As String = If(String.IsNullOrWhiteSpace(u3(0).HZ_Unit), "", u3(0).HZ_Unit).ToString().Trim()
               sMessage = String.Format(
                       "The Site/Zone ({1}/{2}) contains {3} Storage Unit(s) that contain Waste that has a Hazard Class that is restricted at the Site/Zone ({1}/{4})." &
                       "{0}{0}The details of the 1st offending Storage Unit will be displayed.", vbNewLine, SiteToMoveTo, ZoneOfStorageUnitsToValidate,
                       u3.Count.ToString().Trim(), ZoneToMoveTo)
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Hazard Class")
               ' The arguments follow this method's signature: the unit ID goes in the
               ' StorageUnitToValidate slot, and the resolved target site/zone go last.
               Return HazardClass_CheckIfAllowedAtSiteZone(cEnums.eTypeOfTrackedItem.StorageUnit, "", "", sUnitID, "", "", "", "", SiteToMoveTo, ZoneToMoveTo)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.BatchNo Then

            Dim u4 As List(Of dblUnit) = Nothing
            ' For a batch, the same two-arm lot-number test as the haz-state check is used, with
            ' the offending condition replaced by a hazard class restricted at the target
            ' site/zone.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format("SELECT HZ_Unit FROM HZP_Storage_Units WHERE " &
                                              "HZ_Site = '{0}' AND HZ_LotNumber = '{1}' AND HZ_Unit IN ( SELECT DISTINCT HZ_Unit " &
                                              "FROM HZP_TrackingID WHERE HZ_Qty > 0 AND HZ_Waste IN ( SELECT HZ_Waste FROM " &
                                              "HZP_Waste_Master WHERE HZ_HazardClass IN ( SELECT HZ_HazardClass FROM " &
                                              "HZP_HAZ_Restricted_Locn_HazClass_XRef WHERE HZ_Site = '{0}' AND HZ_Zone = '{2}' ) ) ) " &
                                              "OR HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_LotNumber = '{1}' " &
                                              "AND HZ_Unit IN ( SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' ) " &
                                              "AND HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_Qty > 0 AND HZ_Waste IN ( " &
                                              "SELECT HZ_Waste FROM HZP_Waste_Master WHERE HZ_HazardClass IN ( SELECT HZ_HazardClass FROM " &
                                              "HZP_HAZ_Restricted_Locn_HazClass_XRef WHERE HZ_Site = '{0}' AND HZ_Zone = '{2}' ) ) ) )",
                                              EscapeSql(SiteToMoveTo), EscapeSql(BatchNoToValidate), EscapeSql(ZoneToMoveTo)),
                               u4) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Batch_Number_Associated_with_any_Storage_Units_that_Contain_Waste_that_has_a_Hazard_Class_that_is_Restricted_at_Site_Zone, BatchNoToValidate, SiteToMoveTo, ZoneToMoveTo, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u4 Is Nothing OrElse u4.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               Dim sUnitID As String = If(String.IsNullOrWhiteSpace(u4(0).HZ_Unit), "", u4(0).HZ_Unit).ToString().Trim()
               sMessage = String.Format(
                       "The Batch No. ({1}) is associated with {2} Storage Unit(s) that contain Waste that has a Hazard Class that is restricted at the Site/Zone ({3}/{4})." &
                       "{0}{0}The details of the 1st offending Storage Unit will be displayed.", vbNewLine, BatchNoToValidate, u4.Count.ToString().Trim(), SiteToMoveTo, ZoneToMoveTo)
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Hazard Class")

               Return HazardClass_CheckIfAllowedAtSiteZone(cEnums.eTypeOfTrackedItem.StorageUnit, "", "", sUnitID, "", "", "", "", SiteToMoveTo, ZoneToMoveTo)

            End If

         End If

         ' -An Unexpected Exit Point from the Function 
         sMessage = String.Format("Unexpected exit point within 'HazardClass_CheckIfAllowedAtSiteZone()'. eTypeOfTrackedItem = {0}.",
                                  TypeOfTrackedItem.ToString())
         ' Reached by a type that has no branch above, such as one not listed in the first Select.
         Return New cRetval(eRetval.Invalid, sMessage)

      Catch ex As Exception
         sMessage = String.Format("Exception within 'HazardClass_CheckIfAllowedAtSiteZone()'. eTypeOfTrackedItem = {0}. Ex = {1}",
                                  TypeOfTrackedItem.ToString(), ex.Message)
         Return New cRetval(eRetval.Error, sMessage)
      End Try

   End Function

#End Region

#Region "Disposal Route Check"

   ''' <summary>
   ''' Given the:
   ''' 1) a Zone (Containing Storage Units), or
   ''' 2) a Storage Unit (Contains one or more Tracked Items, or a specific Tracked Item,
   '''  is this Storage Unit or Tracked item allowed for Disposal at the TargetSiteZone specified.  
   ''' This should only be called for TrackingIDs that are being moved into other Storage Units.
   ''' Validates whether or not the TrackingIDs disposal route is compatible with the Target Site/Zone of these Tracking IDs.
   ''' </summary>
   Public Function DisposalRoute_Validate(TypeOfTrackedItem As cEnums.eTypeOfTrackedItem,
                                          Optional BatchNoToValidate As String = "",
                                          Optional ZoneOfStorageUnitsToValidate As String = "",
                                          Optional StorageUnitToValidate As String = "",
                                          Optional TrackedItemToValidate As String = "",
                                          Optional StorageUnitToMoveTo As String = "",
                                          Optional SiteToMoveTo As String = "",
                                          Optional ZoneToMoveTo As String = "") As cRetval

      ' Checks that the disposal route of the units or tracked items being moved includes the
      ' target site/zone as a stop. The Zone and BatchNo cases list units whose route has no stop
      ' at the target and check the first one. A StorageUnit uses the unit's own route when it has
      ' one, and otherwise each tracked item's route. A TrackedItem uses its own route.
      ' DisposalRoute_CheckIfSiteAndZoneAreOnRoute makes each route decision, and the first
      ' failure is returned.
      Dim sMessage As String = ""
      Dim sZoneSuffix As String = String.Format("{0}{0}DisposalRoute_Validate()", vbNewLine)
      sMessage = ""

      Select Case TypeOfTrackedItem
         Case cEnums.eTypeOfTrackedItem.BatchNo
            If String.IsNullOrEmpty(BatchNoToValidate) Then
               sMessage = String.Format("Cannot validate the Disposal Route.{0}{0}The Batch No. of the Storage Unit(s) to validate has not been specified." &
                                        "{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.StorageUnit
            If String.IsNullOrEmpty(StorageUnitToValidate) Then
               sMessage = String.Format("Cannot validate the Disposal Route.{0}{0}The Storage Unit to validate has not been specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.TrackedItem
            If String.IsNullOrEmpty(TrackedItemToValidate) Then
               sMessage = String.Format("Cannot validate the Disposal Route.{0}{0}The Tracked Item to validate has not been specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.Zone
            If String.IsNullOrEmpty(ZoneOfStorageUnitsToValidate) Then
               sMessage = String.Format("Cannot validate the Disposal Route.{0}{0}The Zone containing the Storage Unit(s) to validate has not been " &
                                        "specified.{1}",
                                        vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ' WasteCode, HazardClass and any other type have no disposal route to check here, so they
         ' pass as Valid.
         Case Else
            '  If eTrackedItem was TypeOfTrackedItem: eTypeOfTrackedItem.WasteCodeDesc, Then exit 
            Return New cRetval(eRetval.Valid)

      End Select

      '  At this point we know that the item to validate when moving is either a Batch#, a single
      '  Storage Unit, a single TrackingID (all of the Tracked Item of the Waste Material associated with the Tracked Item), or a Zone.
      '  Therefore, if neither the StorageUnitToMoveTo or either a Site or Zone is Not specified, then exit

      If String.IsNullOrEmpty(StorageUnitToMoveTo) Then
         ' Requires a target unit, or both a target site and a target zone, as the other move
         ' checks do.
         If String.IsNullOrEmpty(SiteToMoveTo) OrElse String.IsNullOrEmpty(ZoneToMoveTo) Then
            Select Case TypeOfTrackedItem
               Case cEnums.eTypeOfTrackedItem.BatchNo
                  sMessage = String.Format("Cannot validate the Disposal Route for the Storage Unit(s) associated with the Batch No.{0}{0}" &
                                           "Neither the 'Storage Unit to Move TO' or the 'Site/Zone' to move to have been specified.{1}", vbNewLine,
                                           sZoneSuffix)
               Case cEnums.eTypeOfTrackedItem.StorageUnit
                  sMessage = String.Format("Cannot validate the Disposal Route for the Storage Unit.{0}{0}Neither the 'Storage Unit to Move TO' " &
                                           "or the 'Site/Zone' to move to have been specified.{1}", vbNewLine, sZoneSuffix)
               Case cEnums.eTypeOfTrackedItem.TrackedItem
                  sMessage = String.Format("Cannot validate the Disposal Route for the Tracked Item.{0}{0}Neither the 'Storage Unit to Move TO' " &
                                           "or the 'Site/Zone' to move to have been specified.{1}", vbNewLine, sZoneSuffix)
               Case cEnums.eTypeOfTrackedItem.Zone
                  sMessage = String.Format("Cannot validate the Disposal Route for the Storage Unit(s) within the Zone.{0}{0}Neither the " &
                                           "'Storage Unit to Move TO' or the 'Site/Zone' to move to have been specified.{1}", vbNewLine,
                                           sZoneSuffix)
            End Select

            Return New cRetval(eRetval.Invalid, sMessage)
         End If
      End If

      ' Set when the storage unit's own route was checked. It then stops the per-tracked-item
      ' route checks below from running.
      Dim bUsedTrackedItemDisposalRoute As Boolean = False
      Dim sDisposalRouteID As String = ""

      Dim sDisposalRouteDesc As String = ""
      Dim sLastWasteCode As String = ""
      Dim sLastWasteDesc As String = ""

      Try
         '  -If the Storage Unit to Move TO has been passed, then get the Site and Zone 
         If Not String.IsNullOrEmpty(StorageUnitToMoveTo) Then
            ' A target storage unit replaces the site/zone arguments with its stored location.
            Dim u2 As List(Of HZP_Storage_Units) = Nothing
            If Not IMECdb.ExecuteQuery(Of HZP_Storage_Units)(
                                 String.Format("SELECT HZ_Site, HZ_Zone FROM HZP_Storage_Units WHERE HZ_Unit = '{0}'", EscapeSql(StorageUnitToMoveTo)),
                                 u2) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Site_Zone_of_Target_Storage_Unit, StorageUnitToMoveTo, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If
            If u2 Is Nothing OrElse u2.Count = 0 Then
               sMessage = String.Format("Unexpected issue - No Storage Unit record was found for the Target Storage Unit ({0}).{1}",
                              StorageUnitToMoveTo, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If
            SiteToMoveTo = If(String.IsNullOrWhiteSpace(u2(0).HZ_Site), "", u2(0).HZ_Site).ToString().Trim()
            ZoneToMoveTo = If(String.IsNullOrWhiteSpace(u2(0).HZ_Zone), "", u2(0).HZ_Zone).ToString().Trim()
         End If
         ' -So at this point we now have the Site/Zone to check given the unit being moved.

         If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.Zone Then
            Dim u3 As List(Of dblUnitDisposal) = Nothing
            ' Lists units at SiteToMoveTo in the source zone whose non-null route has no detail
            ' row for the target site and ZoneToMoveTo. Units without a route are not listed, so
            ' they do not block the move.
            If Not IMECdb.ExecuteQuery(Of dblUnitDisposal)(
                                String.Format("SELECT units.HZ_Unit AS HZ_Unit, units.HZ_DisposalRouteID AS HZ_DisposalRouteID, units.HZ_LastWaste AS HZ_LastWaste, " &
                                              "routes.HZ_RouteDescription AS HZ_RouteDescription, wm.HZ_Description AS WasteDescription " &
                                              "FROM HZP_Storage_Units units LEFT OUTER JOIN HZP_Disposal_Route_Header routes ON routes.HZ_RouteID = units.HZ_DisposalRouteID " &
                                              "LEFT OUTER JOIN HZP_Waste_Master wm ON wm.HZ_Waste = units.HZ_LastWaste " &
                                              "WHERE units.HZ_Site = '{0}' AND units.HZ_Zone = '{1}' AND ( units.HZ_DisposalRouteID IS NOT NULL AND units.HZ_DisposalRouteID " &
                                              "NOT IN ( SELECT HZ_RouteID FROM HZP_Disposal_Route_Detail WHERE HZ_Site = '{0}' AND HZ_Zone = '{2}' ) )",
                                               EscapeSql(SiteToMoveTo), EscapeSql(ZoneOfStorageUnitsToValidate), EscapeSql(ZoneToMoveTo)),
                               u3) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Disposal_Routes_for_Storage_Units_within_Zone, ZoneOfStorageUnitsToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            ' Any listed unit breaks the route rule. The count is shown in a box, and the first
            ' unit is re-checked to produce the detailed message.
            If u3 IsNot Nothing AndAlso u3.Count > 0 Then ' Match = Bad
               sMessage = String.Format(
                       "{1} Storage Unit(s) in the Site/Zone ({2}/{3}) were found to have Disposal Route(s) that are incompatible with the " &
                       "Disposal Zone you have specified.{0}{0}The details of the 1st offending Storage Unit found will be displayed.",
                       vbNewLine, u3.Count.ToString().Trim(), SiteToMoveTo, ZoneOfStorageUnitsToValidate)
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Disposal Route")
               Dim sUnitID As String = If(String.IsNullOrWhiteSpace(u3(0).HZ_Unit), "", u3(0).HZ_Unit).ToString().Trim()
               sDisposalRouteID = If(String.IsNullOrWhiteSpace(u3(0).HZ_DisposalRouteID), "", u3(0).HZ_DisposalRouteID).ToString().Trim()
               sDisposalRouteDesc = If(String.IsNullOrWhiteSpace(u3(0).HZ_RouteDescription), "", u3(0).HZ_RouteDescription).ToString().Trim()
               sLastWasteCode = If(String.IsNullOrWhiteSpace(u3(0).HZ_LastWaste), "", u3(0).HZ_LastWaste).ToString().Trim()
               sLastWasteDesc = If(String.IsNullOrWhiteSpace(u3(0).WasteDescription), "", u3(0).WasteDescription).ToString().Trim()
               ' Checking the first unit's single route builds a message showing its site, zone,
               ' unit, waste and route. The unit was listed because its route lacks that stop, so
               ' the matching query in the single-route check finds no row and reports Invalid.
               mRetVal.r = DisposalRoute_CheckIfSiteAndZoneAreOnRoute(TypeOfTrackedItem:=cEnums.eTypeOfTrackedItem.StorageUnit,
                                                                      DisposalRouteID:=sDisposalRouteID,
                                                                      DisposalRouteDesc:=sDisposalRouteDesc,
                                                                      StorageUnitOrTrackingID:=sUnitID,
                                                                      SiteToMoveTo:=SiteToMoveTo,
                                                                      ZoneToMoveTo:=ZoneToMoveTo,
                                                                      WasteCode:=sLastWasteCode,
                                                                      WasteDesc:=sLastWasteDesc)
               ' When the re-check passes, execution continues past the later If blocks, which do
               ' not match Zone, and ends at the final Valid.
               If Not mRetVal.r.IsValid Then
                  Return mRetVal.r
               End If
            Else
               ' No listed unit means every routed unit in the zone has the target as a stop.
               Return New cRetval(eRetval.Valid)
            End If

         End If

         If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.BatchNo Then ' own Group

            Dim u4 As List(Of dblUnitDisposal) = Nothing
            ' For a batch, only units whose own HZ_LotNumber matches at SiteToMoveTo are
            ' considered. Unlike the other batch checks, this one does not consult tracked-item
            ' lot numbers.
            If Not IMECdb.ExecuteQuery(Of dblUnitDisposal)(
                                String.Format("SELECT units.HZ_Unit AS HZ_Unit, units.HZ_DisposalRouteID AS HZ_DisposalRouteID, units.HZ_LastWaste AS HZ_LastWaste, " &
                                              "routes.HZ_RouteDescription AS HZ_RouteDescription, wm.HZ_Description AS WasteDescription " &
                                              "FROM HZP_Storage_Units units LEFT OUTER JOIN HZP_Disposal_Route_Header routes ON routes.HZ_RouteID = units.HZ_DisposalRouteID " &
                                              "LEFT OUTER JOIN HZP_Waste_Master wm ON wm.HZ_Waste = units.HZ_LastWaste WHERE units.HZ_Site = '{0}' AND " &
                                              "units.HZ_LotNumber = '{1}' AND ( units.HZ_DisposalRouteID IS NOT NULL AND units.HZ_DisposalRouteID NOT " &
                                              "IN ( SELECT HZ_RouteID FROM HZP_Disposal_Route_Detail WHERE HZ_Site = '{0}' AND HZ_Zone = '{2}' ) )",
                                              EscapeSql(SiteToMoveTo), EscapeSql(BatchNoToValidate), EscapeSql(ZoneToMoveTo)),
                               u4) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Disposal_Routes_for_Storage_Units_for_Batch_Number, BatchNoToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u4 IsNot Nothing AndAlso u4.Count > 0 Then ' Match = Bad
               sMessage = String.Format(
                       "{1} Storage Unit(s) for the Batch No. ({2}) were found to have Disposal Route(s) that are incompatible with the " &
                       "Disposal Zone you have specified.{0}{0}The details of the 1st offending Storage Unit found will be displayed.",
                       vbNewLine, u4.Count.ToString().Trim(), BatchNoToValidate)
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Disposal Route")
               Dim sUnitID As String = If(String.IsNullOrWhiteSpace(u4(0).HZ_Unit), "", u4(0).HZ_Unit).ToString().Trim()
               sDisposalRouteID = If(String.IsNullOrWhiteSpace(u4(0).HZ_DisposalRouteID), "", u4(0).HZ_DisposalRouteID).ToString().Trim()
               sDisposalRouteDesc = If(String.IsNullOrWhiteSpace(u4(0).HZ_RouteDescription), "", u4(0).HZ_RouteDescription).ToString().Trim()
               sLastWasteCode = If(String.IsNullOrWhiteSpace(u4(0).HZ_LastWaste), "", u4(0).HZ_LastWaste).ToString().Trim()
               sLastWasteDesc = If(String.IsNullOrWhiteSpace(u4(0).WasteDescription), "", u4(0).WasteDescription).ToString().Trim()
               mRetVal.r = DisposalRoute_CheckIfSiteAndZoneAreOnRoute(TypeOfTrackedItem:=cEnums.eTypeOfTrackedItem.StorageUnit,
                                                                      DisposalRouteID:=sDisposalRouteID,
                                                                      DisposalRouteDesc:=sDisposalRouteDesc,
                                                                      StorageUnitOrTrackingID:=sUnitID,
                                                                      SiteToMoveTo:=SiteToMoveTo,
                                                                      ZoneToMoveTo:=ZoneToMoveTo,
                                                                      WasteCode:=sLastWasteCode,
                                                                      WasteDesc:=sLastWasteDesc)
               If Not mRetVal.r.IsValid Then
                  Return mRetVal.r
               End If

            Else
               Return New cRetval(eRetval.Valid)
            End If

         End If

         If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.StorageUnit Then
            Dim u4 As List(Of dblUnitDisposal) = Nothing
            ' Reads the unit's own route, its last waste and their descriptions. The unit's site
            ' is not filtered, so the unit is found wherever it is.
            If Not IMECdb.ExecuteQuery(Of dblUnitDisposal)(
                                String.Format("SELECT units.HZ_DisposalRouteID AS HZ_DisposalRouteID, units.HZ_LastWaste AS HZ_LastWaste, " &
                                              "routes.HZ_RouteDescription AS HZ_RouteDescription, wm.HZ_Description AS WasteDescription " &
                                              "FROM HZP_Storage_Units units LEFT OUTER JOIN HZP_Disposal_Route_Header routes ON routes.HZ_RouteID = units.HZ_DisposalRouteID " &
                                              "LEFT OUTER JOIN HZP_Waste_Master wm ON wm.HZ_Waste = units.HZ_LastWaste WHERE units.HZ_Unit = '{0}'",
                                              EscapeSql(StorageUnitToValidate)),
                               u4) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Retreiving_Disposal_Route_for_Storage_Unit, StorageUnitToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If
            ' A unit ID with no storage unit record is Invalid.
            If u4 Is Nothing OrElse u4.Count = 0 Then
               sMessage = String.Format("Unexpected issue - No Storage Unit record was found for the Storage Unit ({0}).{1}",
                              StorageUnitToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If
            sDisposalRouteID = If(String.IsNullOrWhiteSpace(u4(0).HZ_DisposalRouteID), "", u4(0).HZ_DisposalRouteID).ToString().Trim()
            sDisposalRouteDesc = If(String.IsNullOrWhiteSpace(u4(0).HZ_RouteDescription), "", u4(0).HZ_RouteDescription).ToString().Trim()
            sLastWasteCode = If(String.IsNullOrWhiteSpace(u4(0).HZ_LastWaste), "", u4(0).HZ_LastWaste).ToString().Trim()
            sLastWasteDesc = If(String.IsNullOrWhiteSpace(u4(0).WasteDescription), "", u4(0).WasteDescription).ToString().Trim()
            ' An empty unit route falls through to checking the routes of the unit's tracked
            ' items.
            If Not String.IsNullOrEmpty(sDisposalRouteID) Then
               bUsedTrackedItemDisposalRoute = True
               ' The unit's own route decides the outcome. If it passes,
               ' bUsedTrackedItemDisposalRoute keeps the tracked-item loop from running and the
               ' method returns Valid.
               mRetVal.r = DisposalRoute_CheckIfSiteAndZoneAreOnRoute(TypeOfTrackedItem:=TypeOfTrackedItem,
                                                                      DisposalRouteID:=sDisposalRouteID,
                                                                      DisposalRouteDesc:=sDisposalRouteDesc,
                                                                      StorageUnitOrTrackingID:=StorageUnitToValidate,
                                                                      SiteToMoveTo:=SiteToMoveTo,
                                                                      ZoneToMoveTo:=ZoneToMoveTo,
                                                                      WasteCode:=sLastWasteCode,
                                                                      WasteDesc:=sLastWasteDesc)
               If Not mRetVal.r.IsValid Then
                  Return mRetVal.r
               End If
            End If
         End If

         ' VB binds And tighter than OrElse, so this reads: a TrackedItem, or a StorageUnit whose
         ' own route was not checked.
         If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.TrackedItem OrElse
            TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.StorageUnit And Not bUsedTrackedItemDisposalRoute Then
            Dim u4 As List(Of dblItemsDisposal) = Nothing
            Dim sSQLwhere As String = ""
            ' Both sides are compared with UPPER, so tracking IDs and unit IDs match here
            ' regardless of case. The other queries in this module compare exactly.
            If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.TrackedItem Then
               sSQLwhere = String.Format("UPPER(ti.HZ_TrackingiD) = UPPER('{0}')", EscapeSql(TrackedItemToValidate))
            Else
               sSQLwhere = String.Format("UPPER(ti.HZ_Unit) = UPPER('{0}')", EscapeSql(StorageUnitToValidate))
            End If

            ' Loads every tracked item for the item or unit, with its route and the descriptions.
            ' No quantity filter is applied, so zero-quantity items are checked too.
            If Not IMECdb.ExecuteQuery(Of dblItemsDisposal)(
                   String.Format("SELECT ti.HZ_TrackingiD AS HZ_TrackingiD, ti.HZ_DisposalRouteID AS HZ_DisposalRouteID, ti.HZ_Waste AS HZ_Waste, " &
                                 "routes.HZ_RouteDescription AS HZ_RouteDescription, wm.HZ_Description AS WasteDescription " &
                                 "FROM HZP_TrackingID ti LEFT OUTER JOIN HZP_Disposal_Route_Header routes ON routes.HZ_RouteID = ti.HZ_DisposalRouteID " &
                                 "LEFT OUTER JOIN HZP_Waste_Master wm ON wm.HZ_Waste = ti.HZ_Waste " &
                                 "WHERE {0}", sSQLwhere),
                   u4) Then
               If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.StorageUnit Then
                  sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Disposal_Routes_for_Tracked_Items_in_Storage_Unit, StorageUnitToValidate, sZoneSuffix)
               Else
                  sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Retrieving_Disposal_Routes_for_Tracked_Item, TrackedItemToValidate, sZoneSuffix)
               End If
               Return New cRetval(eRetval.Error, sMessage)
            End If

            ' A unit with no tracked items passes, but a tracking ID with no record is Invalid.
            If u4 Is Nothing OrElse u4.Count = 0 Then
               If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.StorageUnit Then
                  Return New cRetval(eRetval.Valid)
               Else
                  sMessage = String.Format("Unexpected issue - No record was found for the Tracked Item ({0}).{1}",
                                 TrackedItemToValidate, sZoneSuffix)
                  Return New cRetval(eRetval.Invalid, sMessage)
               End If
            End If

            ' Collects the routes already checked so that items sharing a route are checked only
            ' once. List.Contains compares with the element type's Equals, so a repeat is skipped
            ' only when two instances with the same RouteID compare equal.
            Dim RoutesID As New List(Of ArrayRouteIDsChecked)
            Dim sTrackingID As String = ""
            For k As Integer = 0 To u4.Count - 1
               sDisposalRouteID = If(String.IsNullOrWhiteSpace(u4(k).HZ_DisposalRouteID), "", u4(k).HZ_DisposalRouteID).ToString().Trim()
               sDisposalRouteDesc = If(String.IsNullOrWhiteSpace(u4(k).HZ_RouteDescription), "", u4(k).HZ_RouteDescription).ToString().Trim()
               sTrackingID = If(String.IsNullOrWhiteSpace(u4(k).HZ_TrackingiD), "", u4(k).HZ_TrackingiD).ToString().Trim()
               sLastWasteCode = If(String.IsNullOrWhiteSpace(u4(k).HZ_Waste), "", u4(k).HZ_Waste).ToString().Trim()
               sLastWasteDesc = If(String.IsNullOrWhiteSpace(u4(k).WasteDescription), "", u4(k).WasteDescription).ToString().Trim()
               ' Items without a route are skipped and do not block the move.
               If Not String.IsNullOrEmpty(sDisposalRouteID) Then
                  If Not RoutesID.Contains(New ArrayRouteIDsChecked With {.RouteID = sDisposalRouteID}) Then
                     ' Each route is checked with the first item that carries it. InStorageUnit
                     ' names the unit, for the message, only when a whole unit is being validated.
                     mRetVal.r = DisposalRoute_CheckIfSiteAndZoneAreOnRoute(TypeOfTrackedItem:=cEnums.eTypeOfTrackedItem.TrackedItem,
                                                                            DisposalRouteID:=sDisposalRouteID,
                                                                            DisposalRouteDesc:=sDisposalRouteDesc,
                                                                            StorageUnitOrTrackingID:=sTrackingID,
                                                                            SiteToMoveTo:=SiteToMoveTo,
                                                                            ZoneToMoveTo:=ZoneToMoveTo,
                                                                            WasteCode:=sLastWasteCode,
                                                                            WasteDesc:=sLastWasteDesc,
                                                                            InStorageUnit:= _
                                                                               If(TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.StorageUnit, StorageUnitToValidate, ""))
                     ' The first failing route ends the loop and is returned.
                     If Not mRetVal.r.IsValid Then
                        Return mRetVal.r
                     End If

                     ' Recorded only after the route passes, since a failure has already returned.
                     RoutesID.Add(New ArrayRouteIDsChecked With {.RouteID = sDisposalRouteID})
                  End If
               End If
            Next

         End If

         ' Reached when every route that was checked passed, or when no route applied.
         Return New cRetval(eRetval.Valid)

      Catch ex As Exception
         sMessage = String.Format("Exception within 'DisposalRoute_Validate()'. eTypeOfTrackedItem = {0}. Ex = {1}",
                                  TypeOfTrackedItem.ToString(), ex.Message)
         Return New cRetval(eRetval.Error, sMessage)
      End Try

   End Function

#End Region

#Region "Disposal Route Check Site/Zone On Route"

   ''' <summary>
   ''' Decides whether a single route has a stop at the target site and zone by looking for a
   ''' matching row in HZP_Disposal_Route_Detail. Missing inputs are Invalid, a failed query is
   ''' Error, no matching stop is Invalid with the item's details, and a matching stop is Valid.
   ''' </summary>
   Public Function DisposalRoute_CheckIfSiteAndZoneAreOnRoute(TypeOfTrackedItem As cEnums.eTypeOfTrackedItem,
                                                              DisposalRouteID As String,
                                                              DisposalRouteDesc As String,
                                                              StorageUnitOrTrackingID As String,
                                                              SiteToMoveTo As String,
                                                              ZoneToMoveTo As String,
                                                              WasteCode As String, WasteDesc As String,
                                                              Optional InStorageUnit As String = "") As cRetval

      Dim sMessage As String = ""
      Dim sZoneSuffix As String = String.Format("{0}{0}DisposalRoute_CheckIfSiteAndZoneAreOnRoute()", vbNewLine)

      Try

         ' When several inputs are empty, the checks below run in order and each one overwrites
         ' sMessage, so only the last missing input is reported. For example, with both the route
         ' ID and the zone empty, the message says the zone was not specified.
         If String.IsNullOrEmpty(DisposalRouteID) OrElse
            String.IsNullOrEmpty(StorageUnitOrTrackingID) OrElse
            String.IsNullOrEmpty(SiteToMoveTo) OrElse
            String.IsNullOrEmpty(ZoneToMoveTo) Then
            If String.IsNullOrEmpty(DisposalRouteID) Then
               sMessage = String.Format("Cannot validate the Disposal Route. The Disposal Route ID has not been specified.{0}", sZoneSuffix)
            End If
            If String.IsNullOrEmpty(StorageUnitOrTrackingID) Then
               ' The type only selects the wording. Any type other than StorageUnit is described
               ' as a tracked item.
               If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.StorageUnit Then
                  sMessage = String.Format("Cannot validate the Disposal Route. The Storage Unit to validate has not been specified.{0}",
                                           sZoneSuffix)
               Else
                  sMessage = String.Format("Cannot validate the Disposal Route. The Tracked Item to validate has not been specified.{0}",
                                           sZoneSuffix)
               End If
            End If
            If String.IsNullOrEmpty(SiteToMoveTo) Then
               sMessage = String.Format("Cannot validate the Disposal Route. The Site to Move TO has not been specified.{0}", sZoneSuffix)
            End If
            If String.IsNullOrEmpty(ZoneToMoveTo) Then
               sMessage = String.Format("Cannot validate the Disposal Route. The Zone to Move TO has not been specified.{0}", sZoneSuffix)
            End If

            Return New cRetval(eRetval.Invalid, sMessage)
         End If

         Dim z As List(Of HZP_Disposal_Route_Detail) = Nothing
         Dim sStatement As String = ""
         ' The details block in the messages shows Unit for a storage unit, and Item plus In Unit
         ' for anything else. InStorageUnit may be empty.
         If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.StorageUnit Then
            sStatement = String.Format("{0}{0}Site: {1}{0}Zone: {2}{0}Unit: {3}{0}Waste: {4}{0}Desc: {5}{0}Route: {6}",
                                       vbNewLine, SiteToMoveTo, ZoneToMoveTo, StorageUnitOrTrackingID, WasteCode, WasteDesc, DisposalRouteDesc)
         Else
            sStatement = String.Format("{0}{0}Site: {1}{0}Zone: {2}{0}Item: {3}{0}In Unit: {4}{0}Waste: {5}{0}Desc: {6}{0}Route: {7}",
                                       vbNewLine, SiteToMoveTo, ZoneToMoveTo, StorageUnitOrTrackingID, InStorageUnit, WasteCode, WasteDesc, DisposalRouteDesc)
         End If

         ' Narrows the route's stops to the target site and zone. Only the presence of a row
         ' matters, so ORDER BY HZ_Seq has no effect on the decision.
         If Not IMECdb.ExecuteQuery(Of HZP_Disposal_Route_Detail)(
                            String.Format("SELECT HZ_Site, HZ_Zone FROM HZP_Disposal_Route_Detail WHERE HZ_RouteID = '{0}' AND HZ_Site = '{1}' AND " &
                            "HZ_Zone = '{2}' ORDER BY HZ_Seq", EscapeSql(DisposalRouteID), EscapeSql(SiteToMoveTo), EscapeSql(ZoneToMoveTo)),
                            z) Then
            sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Validating_Disposal_Route, sStatement, sZoneSuffix)
            Return New cRetval(eRetval.Error, sMessage)
         End If

         ' No stop at the target means the move breaks the route.
         If z Is Nothing OrElse z.Count = 0 Then
            sMessage = String.Format("Disposal Route Non-Conformance. The Target Site/Zone is not a valid Route Stop.{0}", sStatement)
            Return New cRetval(eRetval.Invalid, sMessage)
         Else
            Return New cRetval(eRetval.Valid)
         End If

      Catch ex As Exception
         sMessage = "Exception within 'DisposalRoute_CheckIfSiteAndZoneAreOnRoute()'. Ex = " & ex.Message
         ' Exceptions return as Error, with the exception message appended.
         Return New cRetval(eRetval.Error, sMessage)
      End Try

   End Function

#End Region

#Region "Waste Classified/Quantified/Clean/Empty Check"

   ''' <summary>
   ''' Given:
   ''' 1) a Zone (Containing Storage Units), or
   ''' 3) the Waste Code of 1 Tracked Item in a Storage Unit, or
   ''' 4) the Waste Code of a specified Tracked Item of a Storage Unit
   ''' is all waste classified as is the storage unit at the Site and Zone 
   ''' </summary>
   ''' <param name="TypeOfTrackedItem">Used to determine what to check</param>
   Public Function Waste_CheckAllWasteIsClassified(TypeOfTrackedItem As cEnums.eTypeOfTrackedItem,
                                                   Optional BatchNoToValidate As String = "",
                                                   Optional StorageUnitToValidate As String = "",
                                                   Optional TrackedItemToValidate As String = "",
                                                   Optional WasteCodeToValidate As String = "",
                                                   Optional ZoneOfStorageUnitsToValidate As String = "",
                                                   Optional SiteOfStorageUnitsToValidate As String = "") As cRetval

      ' Checks that all waste involved has been classified, where unclassified means
      ' HZ_IsHazardous is NULL or 'M'. The batch and zone checks also need the site of the source
      ' units, because their queries filter on it. Finding an unclassified waste is Invalid, with
      ' a message naming the first one. The zone and batch cases show a count, then re-check the
      ' first offending unit.
      Dim sMessage As String = ""
      Dim sZoneSuffix As String = String.Format("{0}{0}Waste_CheckAllWasteIsClassified()", vbNewLine)

      Select Case TypeOfTrackedItem
         ' A batch needs both its number and the site of its units. For example, a batch number
         ' with an empty site is Invalid without any query.
         Case cEnums.eTypeOfTrackedItem.BatchNo
            If String.IsNullOrEmpty(BatchNoToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Classified_Batch_Number_Not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            Else
               If String.IsNullOrEmpty(SiteOfStorageUnitsToValidate) Then
                  sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Classified_Batch_Number_Site_of_Storage_Unit_Not_Specified, vbNewLine, sZoneSuffix)
                  Return New cRetval(eRetval.Invalid, sMessage)
               End If
            End If
         Case cEnums.eTypeOfTrackedItem.StorageUnit
            If String.IsNullOrEmpty(StorageUnitToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Classified_Storage_Unit_to_Validate_Not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.TrackedItem
            If String.IsNullOrEmpty(TrackedItemToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Classified_Tracked_Item_Not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.WasteCode
            If String.IsNullOrEmpty(WasteCodeToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Classified_Profile_ID_Not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.Zone
            If String.IsNullOrEmpty(ZoneOfStorageUnitsToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Classified_Zone_Containing_Storage_Unit_Not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            Else
               If String.IsNullOrEmpty(SiteOfStorageUnitsToValidate) Then
                  sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Classified_Validate_by_Zone_Site_of_Storage_Unit_Not_Specified, vbNewLine, sZoneSuffix)
                  Return New cRetval(eRetval.Invalid, sMessage)
               End If
            End If

         ' HazardClass and any other unlisted type have nothing to classify here and pass.
         Case Else
            'If eTrackedItem was TypeOfTrackedItem: eTypeOfTrackedItem.WasteCodeDesc, Then exit 
            Return New cRetval(eRetval.Valid)

      End Select


      Dim sWasteCode As String = ""
      Dim sWasteDesc As String = ""

      Try

         If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.WasteCode Then


            Dim t2 As List(Of HZP_Waste_Master) = Nothing
            ' For a waste code, a master row with a NULL or 'M' classification means unclassified.
            ' A code with no master row finds nothing and passes.
            If Not IMECdb.ExecuteQuery(Of HZP_Waste_Master)(
                                String.Format(
                                "SELECT HZ_Description FROM HZP_Waste_Master WHERE HZ_Waste = '{0}' AND ( HZ_IsHazardous IS NULL OR " &
                                "HZ_IsHazardous = 'M' )",
                                EscapeSql(WasteCodeToValidate)),
                               t2) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Profile_ID_has_been_Classified, WasteCodeToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If t2 Is Nothing OrElse t2.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               sWasteDesc = If(String.IsNullOrWhiteSpace(t2(0).HZ_Description), "", t2(0).HZ_Description).ToString().Trim()
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Waste_has_not_been_Classified, WasteCodeToValidate, sWasteDesc)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.TrackedItem Then

            Dim ti1 As List(Of dblWasteAndDesc) = Nothing
            ' For a tracked item, the inner join means that an item whose waste has no master row
            ' finds nothing and passes. No quantity filter applies.
            If Not IMECdb.ExecuteQuery(Of dblWasteAndDesc)(
                                String.Format(
                                "SELECT ti.HZ_Waste, wm.HZ_Description " &
                                "FROM HZP_TrackingID ti JOIN HZP_Waste_Master wm ON wm.HZ_Waste = ti.HZ_Waste " &
                                "WHERE ti.HZ_TrackingID = '{0}' AND ( wm.HZ_IsHazardous IS NULL OR wm.HZ_IsHazardous = 'M' )",
                                EscapeSql(TrackedItemToValidate)),
                               ti1) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Waste_Stream_Associated_with_Tracked_Item_has_been_Classified, TrackedItemToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If ti1 Is Nothing OrElse ti1.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               sWasteCode = If(String.IsNullOrWhiteSpace(ti1(0).HZ_Waste), "", ti1(0).HZ_Waste).ToString().Trim()
               sWasteDesc = If(String.IsNullOrWhiteSpace(ti1(0).HZ_Description), "", ti1(0).HZ_Description).ToString().Trim()
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Waste_of_Tracked_Item_has_not_been_Classified,
                                        sWasteCode, sWasteDesc, TrackedItemToValidate)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.StorageUnit Then

            Dim t1 As List(Of dblWasteAndDesc) = Nothing
            ' For a storage unit, only positive-quantity items count, and DISTINCT gives one row
            ' per unclassified waste.
            If Not IMECdb.ExecuteQuery(Of dblWasteAndDesc)(
                                String.Format(
                                "SELECT DISTINCT ti.HZ_Waste, wm.HZ_Description FROM HZP_TrackingID ti JOIN HZP_Waste_Master wm " &
                                "ON wm.HZ_Waste = ti.HZ_Waste WHERE ti.HZ_Unit = '{0}' AND ti.HZ_Qty > 0 " &
                                "AND ( wm.HZ_IsHazardous IS NULL OR wm.HZ_IsHazardous = 'M' )",
                                EscapeSql(StorageUnitToValidate)),
                               t1) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Waste_Streams_Associated_with_the_Tracked_Items_in_Storage_Unit_have_been_Classified, StorageUnitToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If t1 Is Nothing OrElse t1.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               ' More than one unclassified waste stream is announced with its count in a box
               ' before the first one is reported.
               If t1.Count > 1 Then
                  sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Storage_Unit_Contains_Waste_Streams_that_have_not_been_Classified, vbNewLine, StorageUnitToValidate, t1.Count.ToString().Trim())
                  FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Waste Classification")
               End If
               sWasteCode = If(String.IsNullOrWhiteSpace(t1(0).HZ_Waste), "", t1(0).HZ_Waste).ToString().Trim()
               sWasteDesc = If(String.IsNullOrWhiteSpace(t1(0).HZ_Description), "", t1(0).HZ_Description).ToString().Trim()
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Waste_in_Storage_Unit_has_not_been_Classified, sWasteCode, sWasteDesc, StorageUnitToValidate)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.Zone Then

            Dim u3 As List(Of dblUnit) = Nothing
            ' For a zone, the query lists units at the source site and zone that hold
            ' positive-quantity unclassified waste. Unlike the haz-state check, this check uses
            ' SiteOfStorageUnitsToValidate.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format(
                                "SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' AND HZ_Zone = '{1}' " &
                                "AND HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_Qty > 0 AND HZ_Waste IN ( SELECT HZ_Waste " &
                                "FROM HZP_Waste_Master WHERE ( HZ_IsHazardous IS NULL OR HZ_IsHazardous = 'M' ) ) )",
                                EscapeSql(SiteOfStorageUnitsToValidate), EscapeSql(ZoneOfStorageUnitsToValidate)),
                               u3) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Waste_Within_Storage_Unit_Within_Site_Zone_has_been_Classified, SiteOfStorageUnitsToValidate, ZoneOfStorageUnitsToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u3 Is Nothing OrElse u3.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               Dim sUnitID As String = If(String.IsNullOrWhiteSpace(u3(0).HZ_Unit), "", u3(0).HZ_Unit).ToString().Trim()
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Site_Zone_Contains_Storage_Units_that_Contain_Waste_that_has_not_been_Classified, vbNewLine, SiteOfStorageUnitsToValidate, ZoneOfStorageUnitsToValidate, u3.Count.ToString().Trim())
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Waste Classification")
               ' Recurses with the StorageUnit type so that the detailed message names the first
               ' unit's first unclassified waste.
               Return Waste_CheckAllWasteIsClassified(cEnums.eTypeOfTrackedItem.StorageUnit, "", sUnitID, "", "", "", "")
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.BatchNo Then

            Dim u4 As List(Of dblUnit) = Nothing
            ' For a batch, the two-arm lot-number test is used: either the unit's own lot number
            ' at the site, or tracked items carrying that lot number in units at the site. Either
            ' way, the unit must hold unclassified positive-quantity waste.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format(
                                "SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' AND HZ_LotNumber = '{1}' " &
                                "AND HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_Qty > 0 AND HZ_Waste IN ( SELECT HZ_Waste " &
                                 "FROM HZP_Waste_Master WHERE ( HZ_IsHazardous IS NULL OR HZ_IsHazardous = 'M' ) ) ) " &
                                 "OR HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_LotNumber = '{1}' " &
                                 "AND HZ_Unit IN ( SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' ) " &
                                 "AND HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_Qty > 0 AND HZ_Waste IN ( SELECT HZ_Waste " &
                                 "FROM HZP_Waste_Master WHERE ( HZ_IsHazardous IS NULL OR HZ_IsHazardous = 'M' ) ) ) )",
                                               EscapeSql(SiteOfStorageUnitsToValidate), EscapeSql(BatchNoToValidate)),
                               u4) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Waste_Within_Storage_Unit_Associated_with_Batch_Number_has_been_Classified, BatchNoToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u4 Is Nothing OrElse u4.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               Dim sUnitID As String = If(String.IsNullOrWhiteSpace(u4(0).HZ_Unit), "", u4(0).HZ_Unit).ToString().Trim()
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Batch_Number_is_Associated_with_Storage_Unit_that_Contain_Waste_that_has_not_been_Classified,
                                        vbNewLine, BatchNoToValidate, u4.Count.ToString().Trim())
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Waste Classification")
               Return Waste_CheckAllWasteIsClassified(cEnums.eTypeOfTrackedItem.StorageUnit, "", sUnitID, "", "", "", "")
            End If

         End If

         '  -An Unexpected Exit Point from the Function
         sMessage = String.Format("Unexpected exit point within 'Waste_CheckAllWasteIsClassified()'. eTypeOfTrackedItem = {0}.",
                                  TypeOfTrackedItem.ToString)
         ' Reached only if a type passes the Select but has no branch. Every type accepted there
         ' has one.
         Return New cRetval(eRetval.Invalid, sMessage)

      Catch ex As Exception
         sMessage = String.Format("Exception within 'Waste_CheckAllWasteIsClassified()'. eTypeOfTrackedItem = {0}. Ex = {1}",
                                  TypeOfTrackedItem.ToString(), ex.Message)
         Return New cRetval(eRetval.Error, sMessage)
      End Try

   End Function

   ''' <summary>
   ''' Given:
   ''' 1) a Zone (Containing Storage Units), or
   ''' 4) the Waste Code of 1 Tracked Item in a Storage Unit, or
   ''' 5) the Waste Code of a specified Tracked Item of a Storage Unit
   ''' 6) the Waste Codes of Tracked Item(s) in a Storage Unit
   ''' is the Tracked Item(s)'s/storage units Waste quantified 
   ''' </summary>
   ''' <param name="TypeOfTrackedItem">Used to determine what to check</param>
   Public Function Waste_CheckAllWasteIsQuantified(TypeOfTrackedItem As cEnums.eTypeOfTrackedItem,
                                                   Optional BatchNoToValidate As String = "",
                                                   Optional StorageUnitToValidate As String = "",
                                                   Optional TrackedItemToValidate As String = "",
                                                   Optional ZoneOfStorageUnitsToValidate As String = "",
                                                   Optional SiteOfStorageUnitsToValidate As String = "") As cRetval

      ' Checks that waste has been quantified, where a tracked item recorded in the percentage UOM
      ' counts as unquantified. The percentage UOM must be set, and the batch and zone checks need
      ' the source site. Any item found in that UOM is Invalid. The zone and batch cases show a
      ' count, then re-check the first offending unit.
      Dim sMessage As String = ""
      Dim sZoneSuffix As String = String.Format("{0}{0}Waste_CheckAllWasteIsQuantified()", vbNewLine)

      ' Every query below compares the items' HZ_OriginalUOM against this value.
      Dim sPercentUOM As String = cUOM.PercentUOM

      ' Without that UOM, no item could be recognised as unquantified, so the check is refused as
      ' Invalid instead of passing everything.
      If String.IsNullOrEmpty(sPercentUOM) Then
         sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Quantified_Unquantified_UOM_is_Blank, vbNewLine, sZoneSuffix)
         Return New cRetval(eRetval.Invalid, sMessage)
      End If

      sMessage = ""

      Select Case TypeOfTrackedItem
         Case cEnums.eTypeOfTrackedItem.BatchNo
            If String.IsNullOrEmpty(BatchNoToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Quantified_Batch_Number_to_Validate_Not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            Else
               If String.IsNullOrEmpty(SiteOfStorageUnitsToValidate) Then
                  sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Quantified_To_Validate_by_Batch_Number_Site_of_Storage_Units_to_Validate_Not_Specified, vbNewLine, sZoneSuffix)
                  Return New cRetval(eRetval.Invalid, sMessage)
               End If
            End If
         Case cEnums.eTypeOfTrackedItem.StorageUnit
            If String.IsNullOrEmpty(StorageUnitToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Quantified_Storage_Unit_Not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.TrackedItem
            If String.IsNullOrEmpty(TrackedItemToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Quantified_Tracked_Item_Not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         Case cEnums.eTypeOfTrackedItem.Zone
            If String.IsNullOrEmpty(ZoneOfStorageUnitsToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Quantified_Zone_Containing_Storage_Units_Not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            Else
               If String.IsNullOrEmpty(SiteOfStorageUnitsToValidate) Then
                  sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Waste_has_been_Quantified_to_Validate_by_Zone_the_Site_of_Storage_Unit_to_Validate_not_Specified, vbNewLine, sZoneSuffix)
                  Return New cRetval(eRetval.Invalid, sMessage)
               End If
            End If

         ' WasteCode is not listed here, so a waste code alone passes, along with any other
         ' unlisted type.
         Case Else
            'If eTrackedItem was TypeOfTrackedItem: eTypeOfTrackedItem.WasteCodeDesc, Then exit 
            Return New cRetval(eRetval.Valid)

      End Select

      Dim sWasteCode As String = ""
      Dim sWasteDesc As String = ""

      Try

         If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.TrackedItem Then

            Dim ti1 As List(Of dblWasteAndDesc) = Nothing
            ' A tracked item whose original UOM is the percentage UOM is unquantified. The join to
            ' the waste master only supplies the description, so an item without a master row
            ' finds nothing.
            If Not IMECdb.ExecuteQuery(Of dblWasteAndDesc)(
                                String.Format(
                                "SELECT ti.HZ_Waste, wm.HZ_Description " &
                                "FROM HZP_TrackingID ti JOIN HZP_Waste_Master wm ON wm.HZ_Waste = ti.HZ_Waste " &
                                "WHERE ti.HZ_TrackingID = '{0}' AND ti.HZ_OriginalUOM = '{1}'",
                                EscapeSql(TrackedItemToValidate), EscapeSql(sPercentUOM)),
                               ti1) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Waste_Stream_Associated_with_Tracked_Item_has_been_Quantified, TrackedItemToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If ti1 Is Nothing OrElse ti1.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               sWasteCode = If(String.IsNullOrWhiteSpace(ti1(0).HZ_Waste), "", ti1(0).HZ_Waste).ToString().Trim()
               sWasteDesc = If(String.IsNullOrWhiteSpace(ti1(0).HZ_Description), "", ti1(0).HZ_Description).ToString().Trim()
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Waste_of_Tracked_Item_has_not_been_Quantified, sWasteCode, sWasteDesc, TrackedItemToValidate)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.StorageUnit Then

            Dim t1 As List(Of dblWasteAndDesc) = Nothing
            ' For a storage unit no quantity filter is applied, unlike in the classification
            ' check. Zero-quantity items recorded in the percentage UOM therefore still fail the
            ' unit.
            If Not IMECdb.ExecuteQuery(Of dblWasteAndDesc)(
                                String.Format(
                                "SELECT DISTINCT ti.HZ_Waste, wm.HZ_Description FROM HZP_TrackingID ti JOIN HZP_Waste_Master wm " &
                                "ON wm.HZ_Waste = ti.HZ_Waste WHERE ti.HZ_Unit = '{0}' " &
                                "AND ti.HZ_OriginalUOM = '{1}'",
                                EscapeSql(StorageUnitToValidate), EscapeSql(sPercentUOM)),
                               t1) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_all_the_Waste_Streams_Associated_with_Tracked_Items_in_Storage_Unit_have_been_Quantified, StorageUnitToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If t1 Is Nothing OrElse t1.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               ' With several unquantified streams, the count is shown in a box before the first
               ' stream's details are returned.
               If t1.Count > 1 Then
                  sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Storage_Unit_Contains_Waste_Streams_that_have_not_been_Quantified, vbNewLine, StorageUnitToValidate, t1.Count.ToString().Trim())
                  FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, My.Resources.ResourcesNew.Waste_Classification)
               End If
               sWasteCode = If(String.IsNullOrWhiteSpace(t1(0).HZ_Waste), "", t1(0).HZ_Waste).ToString().Trim()
               sWasteDesc = If(String.IsNullOrWhiteSpace(t1(0).HZ_Description), "", t1(0).HZ_Description).ToString().Trim()
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Waste_in_Storage_Unit_has_not_been_Quantified, sWasteCode, sWasteDesc, StorageUnitToValidate)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.Zone Then

            Dim u3 As List(Of dblUnit) = Nothing
            ' For a zone, any unit at the source site and zone that holds a tracked item in the
            ' percentage UOM is listed, again without a quantity filter.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format(
                                "SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' " &
                                "AND HZ_Zone = '{1}' " &
                                "AND HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_OriginalUOM = '{2}' )",
                                EscapeSql(SiteOfStorageUnitsToValidate), EscapeSql(ZoneOfStorageUnitsToValidate), EscapeSql(sPercentUOM)),
                               u3) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_all_Waste_Within_Storage_Unit_Within_Site_Zone_has_been_Quantified, SiteOfStorageUnitsToValidate, ZoneOfStorageUnitsToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u3 Is Nothing OrElse u3.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               Dim sUnitID As String = If(String.IsNullOrWhiteSpace(u3(0).HZ_Unit), "", u3(0).HZ_Unit).ToString().Trim()
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Site_Zone_Contains_Storage_Units_that_Contain_Waste_that_has_not_been_Quantified, vbNewLine, SiteOfStorageUnitsToValidate, ZoneOfStorageUnitsToValidate, u3.Count.ToString().Trim())
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, My.Resources.ResourcesNew.Waste_Quantified)
               ' The nested call reports the first unquantified waste of the first listed unit.
               Return Waste_CheckAllWasteIsQuantified(cEnums.eTypeOfTrackedItem.StorageUnit, "", sUnitID, "", "", "")
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.BatchNo Then

            Dim u4 As List(Of dblUnit) = Nothing
            ' The batch query has the same two-arm lot-number shape as the other batch checks,
            ' with the percentage-UOM test in place of the waste condition.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format(
                                "SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' AND HZ_LotNumber = '{1}' " &
                                "AND HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_OriginalUOM = '{2}' ) " &
                                "OR HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_LotNumber = '{1}' " &
                                "AND HZ_Unit IN ( SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' ) " &
                                "AND HZ_Unit IN ( SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_OriginalUOM = '{2}' ) )",
                                EscapeSql(SiteOfStorageUnitsToValidate), EscapeSql(BatchNoToValidate), EscapeSql(sPercentUOM)),
                               u4) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_all_Waste_Within_Storage_Unit_Associated_with_Batch_Number_has_Been_Quantified, BatchNoToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u4 Is Nothing OrElse u4.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               Dim sUnitID As String = If(String.IsNullOrWhiteSpace(u4(0).HZ_Unit), "", u4(0).HZ_Unit).ToString().Trim()
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Batch_Number_is_Associated_with_Storage_Units_that_Contain_Waste_that_has_not_been_Quantified, vbNewLine, BatchNoToValidate, u4.Count.ToString().Trim())
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, My.Resources.ResourcesNew.Waste_Quantified)
               Return Waste_CheckAllWasteIsQuantified(cEnums.eTypeOfTrackedItem.StorageUnit, "", sUnitID, "", "", "")
            End If

         End If

         ' -An Unexpected Exit Point from the Function       
         sMessage = String.Format("Unexpected exit point within 'Waste_CheckAllWasteIsQuantified()'. eTypeOfTrackedItem = {0}.", TypeOfTrackedItem.ToString)
         Return New cRetval(eRetval.Invalid, sMessage)

      Catch ex As Exception
         sMessage = String.Format("Exception within 'Waste_CheckAllWasteIsQuantified()'. eTypeOfTrackedItem = {0}. Ex = {1}",
                                  TypeOfTrackedItem.ToString(), ex.Message)
         Return New cRetval(eRetval.Error, sMessage)
      End Try

   End Function

#End Region

#Region "Unit Clean/Empty Check"

   ''' <summary>
   ''' Checks that source storage units are clean, meaning HZ_Clean is exactly 'Y'; NULL and any
   ''' other value count as not clean. A single unit is checked directly. For a zone or a batch, the
   ''' units that are not clean are listed, the count is shown and the first unit is re-checked for
   ''' its message. Types other than batch, unit and zone pass as Valid.
   ''' </summary>
   Public Function Unit_CheckIsClean(TypeOfTrackedItem As cEnums.eTypeOfTrackedItem,
                                     Optional BatchNoToValidate As String = "",
                                     Optional StorageUnitToValidate As String = "",
                                     Optional ZoneOfStorageUnitsToValidate As String = "",
                                     Optional SiteOfStorageUnitsToValidate As String = "") As cRetval

      Dim sMessage As String = ""
      Dim sZoneSuffix As String = String.Format("{0}{0}Unit_CheckIsClean()", vbNewLine)
      sMessage = ""

      Select Case TypeOfTrackedItem
         ' The batch and zone modes also need the site of the units, because their queries filter
         ' on it.
         Case cEnums.eTypeOfTrackedItem.BatchNo
            If String.IsNullOrEmpty(BatchNoToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Storage_Units_are_Clean_Batch_Number_not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            Else
               If String.IsNullOrEmpty(SiteOfStorageUnitsToValidate) Then
                  sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Storage_Units_are_Clean_to_Validate_by_Batch_Number_Site_of_Storage_Units_must_be_Specified, vbNewLine, sZoneSuffix)
                  Return New cRetval(eRetval.Invalid, sMessage)
               End If
            End If
         Case cEnums.eTypeOfTrackedItem.StorageUnit
            If String.IsNullOrEmpty(StorageUnitToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Storage_Unit_is_Clean_Storage_Unit_not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If
         Case cEnums.eTypeOfTrackedItem.Zone
            If String.IsNullOrEmpty(ZoneOfStorageUnitsToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Storage_Units_are_Clean_Zone_Containing_Storage_Units_to_Validate_not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            Else
               If String.IsNullOrEmpty(SiteOfStorageUnitsToValidate) Then
                  sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Storage_Units_are_Clean_to_Validate_by_Zone_the_Site_of_Storage_Unit_must_be_Specified, vbNewLine, sZoneSuffix)
                  Return New cRetval(eRetval.Invalid, sMessage)
               End If
            End If

         Case Else
            'If eTrackedItem was TypeOfTrackedItem: eTypeOfTrackedItem.WasteCodeDesc, Then exit 
            Return New cRetval(eRetval.Valid)
      End Select


      Try

         If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.StorageUnit Then

            Dim u4 As List(Of dblUnit) = Nothing
            ' Any row means the unit is not clean. A unit ID with no record returns no row, so it
            ' passes.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format(
                                "SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Unit = '{0}' AND (HZ_Clean IS NULL OR HZ_Clean <> 'Y')",
                                EscapeSql(StorageUnitToValidate)),
                               u4) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Storage_Unit_is_Clean, StorageUnitToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u4 Is Nothing OrElse u4.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               sMessage = String.Format(My.Resources.ResourcesNew.INFO_Storage_Unit_not_Clean, StorageUnitToValidate)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.Zone Then

            Dim u3 As List(Of dblUnit) = Nothing
            ' Lists every unit in the site and zone that is not clean. A zone with no units
            ' passes.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format(
                                "SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' AND HZ_Zone = '{1}' AND (HZ_Clean IS NULL OR HZ_Clean <> 'Y')",
                                EscapeSql(SiteOfStorageUnitsToValidate), EscapeSql(ZoneOfStorageUnitsToValidate)),
                               u3) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_all_the_Storage_Units_Within_Site_Zone_are_Clean, SiteOfStorageUnitsToValidate, ZoneOfStorageUnitsToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u3 Is Nothing OrElse u3.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               ' The first unit listed is chosen for the detailed re-check.
               Dim sUnitID As String = u3(0).HZ_Unit.ToString.Trim
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Site_Zone_Contains_Storage_Units_that_are_not_Clean, vbNewLine, SiteOfStorageUnitsToValidate, ZoneOfStorageUnitsToValidate, u3.Count.ToString().Trim())
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, My.Resources.ResourcesNew.INFO_Unit_Clean_Dirty)
               ' The recursion checks the chosen unit on its own. Since that unit was just listed
               ' as not clean, the nested call returns the single-unit Invalid message.
               Return Unit_CheckIsClean(cEnums.eTypeOfTrackedItem.StorageUnit, "", sUnitID, "", "")
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.BatchNo Then

            Dim u3 As List(Of dblUnit) = Nothing
            ' For a batch, only the units' own HZ_LotNumber is used here; tracked-item lot numbers
            ' are not consulted.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format(
                                "SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' AND HZ_LotNumber = '{1}' AND (HZ_Clean IS NULL OR HZ_Clean <> 'Y')",
                                EscapeSql(SiteOfStorageUnitsToValidate), EscapeSql(BatchNoToValidate)),
                               u3) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_all_Storage_Units_Associated_with_Batch_Number_are_Clean, BatchNoToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u3 Is Nothing OrElse u3.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               Dim sUnitID As String = u3(0).HZ_Unit.ToString.Trim
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Batch_Number_is_Associated_with_Storage_Units_that_are_not_Clean,
                                        vbNewLine, BatchNoToValidate, u3.Count.ToString().Trim())
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, My.Resources.ResourcesNew.INFO_Unit_Clean_Dirty)
               Return Unit_CheckIsClean(cEnums.eTypeOfTrackedItem.StorageUnit, "", sUnitID, "", "")
            End If

         End If

         '  -An Unexpected Exit Point from the Function      
         sMessage = String.Format("Unexpected exit point within 'Unit_CheckIsClean()'. eTypeOfTrackedItem = {0}.", TypeOfTrackedItem.ToString)
         Return New cRetval(eRetval.Invalid, sMessage)

      Catch ex As Exception
         sMessage = String.Format("Exception within 'Unit_CheckIsClean()'. eTypeOfTrackedItem = {0}. Ex = {1}", TypeOfTrackedItem.ToString(),
                                  ex.Message)
         Return New cRetval(eRetval.Error, sMessage)
      End Try

   End Function

   ''' <summary>
   ''' Checks that source storage units are empty, meaning no tracking ID record refers to the unit
   ''' at all. Quantities are not considered, so an item with zero quantity still makes the unit
   ''' non-empty. The zone and batch modes list occupied units, show a count, then re-check the
   ''' first one.
   ''' </summary>
   Public Function Unit_CheckIsEmpty(TypeOfTrackedItem As cEnums.eTypeOfTrackedItem,
                                     Optional BatchNoToValidate As String = "",
                                     Optional StorageUnitToValidate As String = "",
                                     Optional ZoneOfStorageUnitsToValidate As String = "",
                                     Optional SiteOfStorageUnitsToValidate As String = "") As cRetval

      Dim sMessage As String = ""
      Dim sZoneSuffix As String = String.Format("{0}{0}Unit_CheckIsEmpty()", vbNewLine)

      Select Case TypeOfTrackedItem
         Case cEnums.eTypeOfTrackedItem.BatchNo
            If String.IsNullOrEmpty(BatchNoToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Storage_Units_are_Empty_Batch_Number_not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            Else
               If String.IsNullOrEmpty(SiteOfStorageUnitsToValidate) Then
                  sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Storage_Units_are_Empty_to_Validate_by_Batch_Number_Site_of_Storage_Unit_must_be_Specified, vbNewLine, sZoneSuffix)
                  Return New cRetval(eRetval.Invalid, sMessage)
               End If
            End If
         Case cEnums.eTypeOfTrackedItem.StorageUnit
            If String.IsNullOrEmpty(StorageUnitToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Storage_Unit_is_Empty_Storage_Unit_to_Validate_not_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If
         Case cEnums.eTypeOfTrackedItem.Zone
            If String.IsNullOrEmpty(ZoneOfStorageUnitsToValidate) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Storage_Units_are_Empty_Zone_Containing_Storage_Unit_to_Validate_has_not_been_Specified, vbNewLine, sZoneSuffix)
               Return New cRetval(eRetval.Invalid, sMessage)
            Else
               If String.IsNullOrEmpty(SiteOfStorageUnitsToValidate) Then
                  sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Validate_Storage_Units_are_Empty_to_Validate_by_Zone_Site_of_Storage_Unit_must_be_Specified, vbNewLine, sZoneSuffix)
                  Return New cRetval(eRetval.Invalid, sMessage)
               End If
            End If

         Case Else
            'If eTrackedItem was TypeOfTrackedItem: eTypeOfTrackedItem.WasteCodeDesc, Then exit 
            Return New cRetval(eRetval.Valid)
      End Select

      Try

         If TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.StorageUnit Then

            Dim u4 As List(Of dblUnit) = Nothing
            ' Any tracked item row for the unit, whatever its quantity, makes the unit non-empty.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format(
                                "SELECT DISTINCT HZ_Unit FROM HZP_TrackingID WHERE HZ_Unit = '{0}'",
                                EscapeSql(StorageUnitToValidate)),
                               u4) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_Storage_Unit_is_Empty, StorageUnitToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            ' An unknown unit ID also has no tracked items, so it passes as empty.
            If u4 Is Nothing OrElse u4.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Storage_Unit_not_Empty, StorageUnitToValidate)
               Return New cRetval(eRetval.Invalid, sMessage)
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.Zone Then

            Dim u3 As List(Of dblUnit) = Nothing
            ' Lists the units in the site and zone that appear in any tracked item row.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format(
                                "SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' AND HZ_Zone = '{1}' AND HZ_Unit IN (SELECT DISTINCT HZ_Unit " &
                               "FROM HZP_TrackingID)",
                                EscapeSql(SiteOfStorageUnitsToValidate), EscapeSql(ZoneOfStorageUnitsToValidate)),
                               u3) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_Storage_Units_Within_Site_Zone_are_Empty, SiteOfStorageUnitsToValidate, ZoneOfStorageUnitsToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u3 Is Nothing OrElse u3.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               Dim sUnitID As String = u3(0).HZ_Unit.ToString.Trim
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Site_Zone_Contains_Storage_Units_that_are_not_Empty, vbNewLine, SiteOfStorageUnitsToValidate, ZoneOfStorageUnitsToValidate, u3.Count.ToString().Trim())
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Unit Empty/Dirty")
               Return Unit_CheckIsEmpty(cEnums.eTypeOfTrackedItem.StorageUnit, "", sUnitID, "", "")
            End If

         ElseIf TypeOfTrackedItem = cEnums.eTypeOfTrackedItem.BatchNo Then

            Dim u3 As List(Of dblUnit) = Nothing
            ' For a batch, the units' own lot number selects them, as in the clean check.
            If Not IMECdb.ExecuteQuery(Of dblUnit)(
                                String.Format(
                                "SELECT HZ_Unit FROM HZP_Storage_Units WHERE HZ_Site = '{0}' AND HZ_LotNumber = '{1}' AND HZ_Unit IN (SELECT DISTINCT " &
                                "HZ_Unit FROM HZP_TrackingID)",
                                EscapeSql(SiteOfStorageUnitsToValidate), EscapeSql(BatchNoToValidate)),
                               u3) Then
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Storage_Units_Associated_with_Batch_Number_are_Empty, BatchNoToValidate, sZoneSuffix)
               Return New cRetval(eRetval.Error, sMessage)
            End If

            If u3 Is Nothing OrElse u3.Count = 0 Then ' No Match = Good
               Return New cRetval(eRetval.Valid)
            Else ' Match = Bad
               Dim sUnitID As String = u3(0).HZ_Unit.ToString.Trim
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Batch_Number_is_Associated_with_Storage_Units_that_are_not_Empty, vbNewLine, BatchNoToValidate, u3.Count.ToString().Trim())
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Unit Empty/Dirty")
               Return Unit_CheckIsEmpty(cEnums.eTypeOfTrackedItem.StorageUnit, "", sUnitID, "", "")
            End If

         End If

         '  -An Unexpected Exit Point from the Function      
         sMessage = String.Format("Unexpected exit point within 'Unit_CheckIsEmpty()'. eTypeOfTrackedItem = {0}.",
                                  TypeOfTrackedItem.ToString)
         Return New cRetval(eRetval.Invalid, sMessage)

      Catch ex As Exception
         sMessage = String.Format("Exception within 'Unit_CheckIsEmpty()'. eTypeOfTrackedItem = {0}. Ex = {1}", TypeOfTrackedItem.ToString(),
                                  ex.Message)
         Return New cRetval(eRetval.Error, sMessage)
      End Try


   End Function

#End Region

#Region "Tracking IDs Check - BatchReceive"

   ''' <summary>
   ''' Returns False only if the existence query fails, and passes the answer through bRecordExists.
   ''' The query selecting non-lab-small waste in the unit comes from the Query helper.
   ''' </summary>
   Public Function StorageUnit_CheckIfAnyNonLabSmallWasteAlreadyInUnit(sStorageUnit As String,
                                                                       ByRef bRecordExists As Boolean) As Boolean
      If Not IMECdb.RecordExist(Of HZP_TrackingID)(Query.StorageUnit_RetrieveAllNonLabSmallWasteInUnit(sStorageUnit), bRecordExists) Then
         Return False
      Else
         Return True
      End If
   End Function

   ''' <summary>
   ''' Same contract as the non-lab-small check, using the query for lab-small waste in the unit.
   ''' </summary>
   Public Function StorageUnit_CheckIfAnyLabSmallWasteAlreadyInUnit(sStorageUnit As String,
                                                                    ByRef bRecordExists As Boolean) As Boolean
      If Not IMECdb.RecordExist(Of HZP_TrackingID)(Query.StorageUnit_RetrieveAllLabSmallWasteInUnit(sStorageUnit), bRecordExists) Then
         Return False
      Else
         Return True
      End If
   End Function

   ''' <summary>
   ''' Same contract, asking whether the unit holds waste whose lab-small code differs from
   ''' sLabSmallCode.
   ''' </summary>
   Public Function StorageUnit_CheckIfAnyWasteAlreadyInUnitWithDifferentLabSmallCode(sStorageUnit As String,
                                                                                    sLabSmallCode As String,
                                                                                    ByRef bRecordExists As Boolean) As Boolean
      If Not IMECdb.RecordExist(Of HZP_TrackingID)(Query.StorageUnit_RetrieveAllWasteInUnitWithLabSmallCodeNotEqualToSpecified(sStorageUnit, sLabSmallCode),
                                                   bRecordExists) Then
         Return False
      Else
         Return True
      End If
   End Function

   ''' <summary>
   ''' Finds the original UOM already recorded for this waste in the unit. bRecordExists starts
   ''' False and is set only when a row is found, and sOriginalUOM is written only then, from the
   ''' first row.
   ''' </summary>
   Public Function StorageUnit_RetrieveTheOriginal_UOM_ForAnyOfThisWasteAlreadyInTheUnit(sStorageUnit As String,
                                                                                         sWasteCode As String,
                                                                                         ByRef sOriginalUOM As String,
                                                                                         ByRef bRecordExists As Boolean) As Boolean
      bRecordExists = False

      Dim dt As List(Of HZP_TrackingID) = New List(Of HZP_TrackingID)

      If Not IMECdb.ExecuteQuery(Of HZP_TrackingID)(Query.StorageUnit_RetrieveTheOriginal_UOM_ForAnyOfThisWasteAlreadyInUnit(sStorageUnit, sWasteCode),
                                                    dt) Then
         dt = Nothing
         Return False
      End If

      ' No row is not an error: the method returns True with bRecordExists False and sOriginalUOM
      ' unchanged.
      If dt.Count <= 0 Then
         dt = Nothing
         Return True
      End If


      ' The record does exist
      bRecordExists = True

      ' --- Get the Original UOM recorded within the Storage Unit
      sOriginalUOM = dt(0).HZ_OriginalUOM.ToString.Trim

      dt = Nothing

      Return True

   End Function

#End Region

#Region "UOM Conversion Checks"

   ''' <summary>
   ''' Looks up a conversion from the first UOM to the second and returns its factor. bLogicSuccess
   ''' is True whenever a conversion row exists, even when its factor cannot be read, in which case
   ''' the factor is 0. The factor multiplies a quantity in the first UOM to give the second; for
   ''' example, CheckLoadLimit_Quantified multiplies a tare-UOM maximum by it to get the
   ''' transaction-UOM maximum.
   ''' </summary>
   Public Function UOM_Can1stUOMbeConvertedTo2ndUOM(s1stUOM As String,
                                                    s2ndUOM As String,
                                                    ByRef decUOMConversionFactorToUse As Decimal,
                                                    ByRef bLogicSuccess As Boolean) As Boolean
      Dim dt As List(Of HZT_UOM) = New List(Of HZT_UOM)

      ' Defaults to False, so a failed query and a missing conversion both leave it False; only
      ' the return value tells the two apart.
      bLogicSuccess = False

      If Not IMECdb.ExecuteQuery(Of HZT_UOM)(Query.UOM_CanOneUOMbeConvertedToAnotherUOM(s1stUOM, s2ndUOM),
                                             dt) Then
         dt = Nothing
         ' A False return means the query failed, and the factor is left as passed in.
         Return False
      End If

      ' Only the first conversion row is used.
      If dt.Count > 0 Then
         Try
            decUOMConversionFactorToUse = Convert.ToDecimal(dt(0).HZ_ConvFactor)
         Catch ex As Exception
            decUOMConversionFactorToUse = 0D
         End Try
         ' Set even when the factor fell back to 0, so callers see a usable-looking conversion
         ' with a zero factor.
         bLogicSuccess = True
      End If

      dt = Nothing

      Return True

   End Function


#End Region

#Region "Check Load Limit Limit Checks"

#Region "Combining Units"

   ''' <summary>
   ''' Checks whether the combined contents of several source units fit within the target unit's
   ''' load limit. It picks one UOM from the first source unit, confirms that every source unit's
   ''' waste converts into that UOM, and sums each unit's waste in it. The total then goes to
   ''' CheckLoadLimit_Quantified for the target unit. Failures are prefixed with the routine name
   ''' and, if requested, shown in a box before being returned.
   ''' </summary>
   Public Function CheckLoadLimit_CombiningUnitsIntoUnit(FROMUnitIDs As List(Of String),
                                                         TOUnitID As String,
                                                         ByRef SummingOrConversionOfWeightsIsRequired As Boolean,
                                                         Optional VerifyQuantifiedStatusOfTwoUnitsAreEqual As Boolean = True,
                                                         Optional DisplayErrors As Boolean = False) As cRetval
      '  Determine the Total Weight of all of the Tracked Items in each of the FROM Units. If the TRANS UOMs are different, then
      '   they need to be converted into info that can be summed together. 
      '  Also, if only one of the UNITS are quantified, then the Unknown Units within that Unit should be found and converted to this UOM
      '  1) So call CheckLoadLimit_Quantified() passing the Sum of the Weight of all the Tracked Items of the FROM Unit's TOTAL
      '  Load Weight, Get the Max Qty of the TOUnit in terms of the FROM UOM (TRANS UOM).

      Dim dt As List(Of HZP_TrackingID) = New List(Of HZP_TrackingID)
      Dim sErrorMessage As String = ""

      ' True on every return; nothing else in the method changes the flag.
      SummingOrConversionOfWeightsIsRequired = True  'as cautious default before new logic settles out
      Dim sOriginalUOM As String = ""
        ' The UOM is the waste master UOM of one tracked item in the first source unit, taking the
        ' item whose waste sorts highest on HZ_IsHazardous. The list must hold at least one unit:
        ' FROMUnitIDs(0) throws on an empty list, and this method has no handler.
        If (Not IMECdb.ExecuteQuery(Of HZP_TrackingID)(String.Format("SELECT  ti.HZ_TrackingID as HZ_TrackingID, wm.HZ_UOM as HZ_OriginalUOM " &
                              "FROM HZP_TrackingID ti INNER JOIN HZP_Waste_Master wm ON wm.HZ_Waste = ti.HZ_Waste " &
                              "WHERE ti.HZ_Unit = '{0}' ORDER BY wm.HZ_IsHazardous DESC LIMIT 1", EscapeSql(FROMUnitIDs(0))),
                               dt, "U")) Then
            sErrorMessage = String.Concat(My.Resources.ResourcesNew.ERROR_Determining_UOM_in_Order_to_Perform_the_Load_Limit_Check,
                                    " (CheckLoadLimit_CombiningUnitsIntoUnit())")
            If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sErrorMessage,
                                                                  cEnums.MsgBoxStyle.Critical, My.Resources.ResourcesNew.INFO_Combining_Units)
            Return New cRetval(eRetval.Error, sErrorMessage)
        ElseIf dt Is Nothing OrElse dt.Count = 0 Then
            sErrorMessage = String.Concat(My.Resources.ResourcesNew.ERROR_Cannot_Determine_UOM_in_Order_to_Perform_Load_Limit_Check,
                                    " (CheckLoadLimit_CombiningUnitsIntoUnit())")
            If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sErrorMessage,
                                                                  cEnums.MsgBoxStyle.Exclamation, My.Resources.ResourcesNew.INFO_Combining_Units)
            Return New cRetval(eRetval.Invalid, sErrorMessage)
        End If
        ' Every source unit is summed in this UOM, so all of them must be convertible into it.
        sOriginalUOM = dt(0).HZ_OriginalUOM.ToString 'UOM of the material in the From unit

        Dim Summing_TrackingIDsWeightsOfAllUnits As Decimal = 0D
        For Each sUnitID As String In FROMUnitIDs
            Dim decWeight As Decimal = 0D
            ' A unit holding waste that cannot be converted into the chosen UOM stops the whole
            ' check. For example, one unit with an unconvertible item fails the combine even if
            ' the others would fit.
            mRetVal.r = cUnit.AllWasteInUnitCanBeConvertedIntoSpecifiedUOM(sUnitID, sOriginalUOM)
            If Not mRetVal.r.IsValid Then
                ' PrefixWith marks the result with the routine name before it is returned or
                ' shown.
                mRetVal.r.PrefixWith("(CheckLoadLimit_CombiningUnitsIntoUnit()) ")
                If DisplayErrors Then
                    FENDELIOHazCommonFunctions.FENDELIOMsg_Box(mRetVal.r.Message,
                                                       If(mRetVal.r.IsInvalid, cEnums.MsgBoxStyle.Exclamation, cEnums.MsgBoxStyle.Critical),
                                                       My.Resources.ResourcesNew.INFO_Combining_Units)
                End If
                Return mRetVal.r
            End If
            ' decWeight receives the unit's total in the chosen UOM and is then added to the
            ' running sum.
            mRetVal.r = cUnit.SumTheWasteInUnitInSpecifiedUOM(sUnitID, sOriginalUOM, decWeight)
            If Not mRetVal.r.IsValid Then
                mRetVal.r.PrefixWith("(CheckLoadLimit_CombiningUnitsIntoUnit()) ")
                If DisplayErrors Then
                    FENDELIOHazCommonFunctions.FENDELIOMsg_Box(mRetVal.r.Message,
                                                       If(mRetVal.r.IsInvalid, cEnums.MsgBoxStyle.Exclamation, cEnums.MsgBoxStyle.Critical),
                                                       My.Resources.ResourcesNew.INFO_Combining_Units)
                End If
                Return mRetVal.r
            End If
            ' For example, source units totalling 30 and 45 give 75 in the chosen UOM.
            Summing_TrackingIDsWeightsOfAllUnits = Summing_TrackingIDsWeightsOfAllUnits + decWeight
        Next
        Dim decSumOfAllFromWeights As Decimal = Summing_TrackingIDsWeightsOfAllUnits
        Dim QuantityInTransactionUOM As Decimal = decSumOfAllFromWeights
        Dim TransUOM As String = sOriginalUOM
        Dim UnitID As String = TOUnitID
        Dim UnitType As String = ""
        ' False means the target unit's current contents are not added to the total, so only the
        ' moved quantity is compared with the target's limit.
        Dim SumTransQtyAndQtyAlreadyInUnit = False
        ' True makes the limit check return Invalid when the target's maximum cannot be converted
        ' into the chosen UOM, instead of trying the reverse conversion.
        Dim MustBeAbleToConvertUnitsMaxQtyIntoTransUOM As Boolean = True
        ' Filled by CheckLoadLimit_Quantified with the target's maximum in its tare UOM and, where
        ' known, in the chosen UOM.
        Dim UnitsMaxQtyInTareUOM As Decimal = 0D
        Dim UnitsMaxQtyInTransUOM As Decimal = 0D


        ' UnitType is empty, so the limit check relies on the target unit record. If that record
        ' is not found the result is Invalid; if it has no maximum, the unit's own type supplies
        ' the limit.
        mRetVal.r = CheckLoadLimit_Quantified(QuantityInTransactionUOM,
                                           TransUOM,
                                           UnitID,
                                           UnitType,
                                           DisplayErrors,
                                           SumTransQtyAndQtyAlreadyInUnit,
                                           MustBeAbleToConvertUnitsMaxQtyIntoTransUOM,
                                           UnitsMaxQtyInTareUOM,
                                           UnitsMaxQtyInTransUOM)

        ' Failures from the limit check are prefixed and, if requested, shown before being
        ' returned.
        If Not mRetVal.r.IsValid Then
            mRetVal.r.PrefixWith("(CheckLoadLimit_CombiningUnitsIntoUnit()) ")
            If DisplayErrors Then
                FENDELIOHazCommonFunctions.FENDELIOMsg_Box(mRetVal.r.Message,
                                                   If(mRetVal.r.IsInvalid, cEnums.MsgBoxStyle.Exclamation, cEnums.MsgBoxStyle.Critical),
                                                   My.Resources.ResourcesNew.INFO_Combining_Units)
            End If
            Return mRetVal.r
        End If
        Return New cRetval(eRetval.Valid)

    End Function
#End Region

#Region "Quantified"

   ''' <summary>
   ''' Checks whether a transaction quantity, optionally plus the unit's current contents, stays
   ''' within the maximum for a storage unit or, failing that, for its unit type. The maximum is
   ''' held in a tare UOM. When the tare UOM differs from the transaction UOM, the method converts
   ''' the maximum into the transaction UOM if it can, and otherwise converts the quantities into
   ''' the tare UOM. A maximum of zero or less means no limit and is Valid. Exceeding the maximum is
   ''' Invalid, and query failures are Error.
   ''' </summary>
   Public Function CheckLoadLimit_Quantified(QuantityInTransUOM As Decimal,
                                             TransUOM As String,
                                             Optional UnitID As String = "",
                                             Optional UnitType As String = "",
                                             Optional DisplayErrors As Boolean = False,
                                             Optional SumTransQtyAndQtyAlreadyInUnit As Boolean = True,
                                             Optional MustBeAbleToConvertUnitsMaxQtyIntoTransUOM As Boolean = False,
                                             Optional ByRef UnitsMaxQtyInTareUOM As Decimal = 0D,
                                             Optional ByRef UnitsMaxQtyInTransUOM As Decimal = 0D) As cRetval

      Dim sMessage As String = ""
      ' Nullable so that "no maximum on the unit" can be told apart from a maximum of zero, which
      ' means no limit.
      Dim _MaxWeightQty As Nullable(Of Decimal) = Nothing
      Dim _TareWeightUOM As String = ""
      ' Stays 0 unless the unit's existing waste is summed, so the comparisons below add nothing
      ' when summing is off or no unit was read.
      Dim _CurrentWeight As Decimal = 0D
      Dim _MaxWeightQty_in_TransUOM As Decimal = 0D
      Dim _CanConvert As Boolean = False
      Dim _ConversionFactor As Decimal = 0D
      ' True while the limit comes from the storage unit and False once it comes from the unit
      ' type; only the message wording uses it.
      Dim _CheckingStorageUnitOrUnitType As Boolean

      ' Clears the shared message-box fields on entry so that nothing from an earlier call remains
      ' in them.
      FENDELIOModelClass.sMsgBoxMessage = ""
      FENDELIOModelClass.iStyle = 0
      FENDELIOModelClass.sScreenHeader = ""

      ' Both outputs start at 0 and stay there on the no-limit path and the early error paths.
      UnitsMaxQtyInTareUOM = 0D
      UnitsMaxQtyInTransUOM = 0D

      ' At least one of the unit ID and the unit type is needed.
      If String.IsNullOrEmpty(UnitID) AndAlso String.IsNullOrEmpty(UnitType) Then
         sMessage = My.Resources.ResourcesNew.ERROR_Cannot_Determine_if_Weight_Quantity_Exceeds_Max_Weight_Quantity_Limit_Storage_Unit_ID_or_Type_not_Specified & " (CheckLoadLimit_Quantified())"
         If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Check Unit Load Limit (Quantified")
         Return New cRetval(eRetval.Invalid, sMessage)
      End If

      _CheckingStorageUnitOrUnitType = True

      If Not String.IsNullOrEmpty(UnitID) Then

         Dim w8 As HZP_Storage_Units = Nothing
         ' Requests only the unit type, tare UOM and maximum fields of the unit row.
         Dim fl As cUnit.UnitFieldList = New cUnit.UnitFieldList(
                                                 cUnit.eHZT_Storage_Units.HZ_UnitType,
                                                 cUnit.eHZT_Storage_Units.HZ_TareUOM,
                                                 cUnit.eHZT_Storage_Units.HZ_MaxQty
                                                )

         ' A Valid result means the unit was read. An Invalid result, such as an unknown unit,
         ' falls through to the unit type path, and an Error stops the method.
         mRetVal.r = cUnit.GetRow(UnitID, w8, fl)
         If mRetVal.r.IsValid Then

            ' -Get the Unit's Type
            UnitType = w8.HZ_UnitType
            ' -Get the Unit Type's Tare Weight UOM
            _TareWeightUOM = w8.HZ_TareUOM

            ' -Get the Unit's Max Weight Qty. If it exists, use this value 
            If w8.HZ_MaxQty.HasValue Then
               _MaxWeightQty = New Nullable(Of Decimal)(w8.HZ_MaxQty.Value)
               ' A non-positive unit maximum means no limit. The method returns Valid before the
               ' current contents are summed, so any quantity passes.
               If _MaxWeightQty.Value <= 0D Then
                  UnitsMaxQtyInTareUOM = 0D
                  UnitsMaxQtyInTransUOM = 0D
                  Return New cRetval(eRetval.Valid)
               End If
            End If

            ' -Calculate the Unit's Current Weight Qty
            If SumTransQtyAndQtyAlreadyInUnit Then
               ' Before summing, every item already in the unit must be convertible into the
               ' transaction UOM, or the current weight could not be added.
               mRetVal.r = cUnit.AllWasteInUnitCanBeConvertedIntoSpecifiedUOM(UnitID, TransUOM)
               If Not mRetVal.r.IsValid Then
                  mRetVal.r.PrefixWith("(CheckLoadLimit_Quantified()) ")
                  If DisplayErrors Then
                     FENDELIOHazCommonFunctions.FENDELIOMsg_Box(mRetVal.r.Message,
                                                        If(mRetVal.r.IsInvalid, cEnums.MsgBoxStyle.Exclamation, cEnums.MsgBoxStyle.Critical),
                                                        "Check Unit Load Limit (Quantified")
                  End If
                  Return mRetVal.r
               End If

               ' The unit's current contents, in the transaction UOM, are added to the transaction
               ' quantity in every comparison below.
               mRetVal.r = cUnit.SumTheWasteInUnitInSpecifiedUOM(UnitID, TransUOM, _CurrentWeight)
               If Not mRetVal.r.IsValid Then
                  mRetVal.r.PrefixWith("(CheckLoadLimit_Quantified()) ")
                  If DisplayErrors Then
                     FENDELIOHazCommonFunctions.FENDELIOMsg_Box(mRetVal.r.Message,
                                                        If(mRetVal.r.IsInvalid, cEnums.MsgBoxStyle.Exclamation, cEnums.MsgBoxStyle.Critical),
                                                        "Check Unit Load Limit (Quantified")
                  End If
                  Return mRetVal.r
               End If
            End If
         ElseIf mRetVal.r.IsError Then
            ' Only an Error from reading the unit stops here. An Invalid result skips to the unit
            ' type lookup, using whatever unit type the caller gave.
            mRetVal.r.PrefixWith(String.Format("(CheckLoadLimit_Quantified()) - " & My.Resources.ResourcesNew.ERROR_Could_Not_Determine_Max_Weight_Quantity_for_Unit & " ",
                                               UnitID))
            If DisplayErrors Then
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(mRetVal.r.Message, cEnums.MsgBoxStyle.Critical, "Check Unit Load Limit (Quantified")
            End If
            Return mRetVal.r
         End If
      End If

      ' -If the Storage Unit wasn't retrieved, then search for a Unit Type Record
      If Not _MaxWeightQty.HasValue Then

         ' From here on, the limit comes from the unit type. This path is also taken when the unit
         ' was found but had no maximum, and in that case UnitType already holds the unit's own
         ' type.
         _CheckingStorageUnitOrUnitType = False

         ' -Do not continue if no Unit Type has been passed
         If String.IsNullOrEmpty(UnitType) Then
            ' No unit limit and no unit type leaves nothing to compare against, which is Invalid.
            sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Could_Not_Determine_if_Weight_Quantity_Exceeds_Max_Weight_Quantity_Limit & " (CheckLoadLimit_Quantified())",
                                     UnitID)
            If DisplayErrors Then
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Check Unit Load Limit (Quantified")
            End If
            Return New cRetval(eRetval.Invalid, sMessage)
         End If

         ' -Get the Unit Type's Max Weight Qty. and Tare Weight UOM
         Dim u7 As HZP_Storage_Unit_Types = Nothing
         Dim fl As cUnitTypes.cFieldList = New cUnitTypes.cFieldList(
                                                 cUnitTypes.eHZT_Storage_Unit_Types.HZ_Description,
                                                 cUnitTypes.eHZT_Storage_Unit_Types.HZ_TareUOM,
                                                 cUnitTypes.eHZT_Storage_Unit_Types.HZ_MaxQty
                                                )

         ' Reads the description, tare UOM and maximum for the type. Any failure, Invalid or
         ' Error, is prefixed and returned.
         mRetVal.r = cUnitTypes.GetRow(UnitType, u7, fl)
         If Not mRetVal.r.IsValid Then
            mRetVal.r.PrefixWith(String.Format("(CheckLoadLimit_Quantified()) - " & My.Resources.ResourcesNew.ERROR_Could_Not_Retrieve_Max_Weight_Quantity_Limit_for_Unit_Type,
                                                UnitType))
            If DisplayErrors Then
                FENDELIOHazCommonFunctions.FENDELIOMsg_Box(mRetVal.r.Message, If(mRetVal.r.IsInvalid, cEnums.MsgBoxStyle.Exclamation, cEnums.MsgBoxStyle.Critical), "Check Unit Load Limit (Quantified")
            End If
            Return mRetVal.r
         Else

            ' -Get the Unit's Type Description
            Dim UnitDescription As String = u7.HZ_Description
            ' -Get the Unit Type's Tare Weight UOM 
            _TareWeightUOM = u7.HZ_TareUOM
            ' -Get the Unit's Type's Max Weight Qty
            _MaxWeightQty = New Nullable(Of Decimal)(u7.HZ_MaxQty)
            ' As with the unit maximum, zero or less means no limit.
            If _MaxWeightQty.Value <= 0D Then
               UnitsMaxQtyInTareUOM = 0D
               UnitsMaxQtyInTransUOM = 0D
               Return New cRetval(eRetval.Valid)
            End If
         End If
      End If

      ' From here on, a positive maximum in the tare UOM is known.
      UnitsMaxQtyInTareUOM = _MaxWeightQty.Value
      ' -If the Max Qty UOM = the Transaction UOM, then we are done
      If _TareWeightUOM = TransUOM Then
         ' An exact match of the UOM strings fills the transaction-UOM output directly. The
         ' comparison below uses trimmed, upper-cased strings to decide whether a conversion is
         ' needed.
         UnitsMaxQtyInTransUOM = _MaxWeightQty.Value
      End If

      ' -So the Max Qty UOM <> the Transaction UOM
      '  Convert the Transaction Qty. to the Max Qty UOM
      If _TareWeightUOM.Trim.ToUpper <> TransUOM.Trim.ToUpper Then

         ' -Can the Max Qty UOM be Converted into the Transaction UOM?
         If Not UOM_Can1stUOMbeConvertedTo2ndUOM(_TareWeightUOM, TransUOM, _ConversionFactor, _CanConvert) Then
            ' A failed conversion query is an Error. When the query runs but finds no conversion,
            ' _CanConvert below handles it.
            sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_Max_Weight_Quantity_can_be_Converted_into_Transaction_UOM & " (CheckLoadLimit_Quantified())",
                                     If(_CheckingStorageUnitOrUnitType, "Storage Unit's", "Unit Type's"))
            If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Critical, "Check Unit Load Limit (Quantified")
            Return New cRetval(eRetval.Error, sMessage)
         End If
         ' When the caller requires the tare-to-transaction conversion and none exists, the check
         ' stops as Invalid without trying the reverse direction.
         If MustBeAbleToConvertUnitsMaxQtyIntoTransUOM AndAlso Not _CanConvert Then
            sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Determine_if_Weight_Quantity_Exceeds_Max_Weight_Quantity_Allowed_System_not_Configured_to_Perform_Calculations_Between_Transaction_UOM_and_Tare_Weight_UOM_1,
                        vbNewLine, TransUOM, _TareWeightUOM, If(_CheckingStorageUnitOrUnitType, "Storage Unit's", "Unit Type's"))
            If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Check Unit Load Limit (Quantified")
            Return New cRetval(eRetval.Invalid, sMessage)
         ElseIf _CanConvert Then ' -We can convert the Max Weight Qty from the Max Weight UOM to the Transaction UOM
            ' -Convert the Tare/New Weight into the Max Weight UOM. Then get the new total weight (with tran) and compare to Max
            _MaxWeightQty_in_TransUOM = _MaxWeightQty.Value * _ConversionFactor
            ' -Return the max Weight in Trans UOM
            UnitsMaxQtyInTransUOM = _MaxWeightQty_in_TransUOM
            ' -So can we add this weight?
            If QuantityInTransUOM + _CurrentWeight <= _MaxWeightQty_in_TransUOM Then
               ' With a convertible maximum, the total is compared in the transaction UOM. For
               ' example, a maximum of 500 tare units with factor 2 allows 1000 transaction units,
               ' so a quantity of 600 plus a current 300, 900 in all, passes.
               Return New cRetval(eRetval.Valid)
            End If
            ' The message includes the current contents only when there are any. It shows the
            ' values in the transaction UOM and repeats the maximum in the tare UOM.
            If _CurrentWeight > 0D Then
               sMessage = String.Format("The (Tran Weight/Qty + Current Weight/Qty) exceeds the Max Weight/Qty allowed for the {7}." & vbNewLine & vbNewLine &
                                        "Tran Qty: {1:n4} {2}" & vbNewLine &
                                        "Current Qty: {3:n4} {2}" & vbNewLine &
                                        "Max Qty: {4:n4} {2}" & vbNewLine & vbNewLine &
                                        "Max Qty (Tare UOM):" & vbNewLine &
                                        "{5:n4} {6}",
                                        vbNewLine, QuantityInTransUOM, TransUOM, _CurrentWeight, _MaxWeightQty_in_TransUOM,
                                        _MaxWeightQty.Value, _TareWeightUOM, If(_CheckingStorageUnitOrUnitType, "Storage Unit", "Unit Type"))
            Else
               sMessage = String.Format("The Weight/Qty exceeds the Max Weight/Qty allowed for the {6}." & vbNewLine & vbNewLine &
                                        "Tran Qty: {1:n4} {2}" & vbNewLine &
                                        "Max Qty: {3:n4} {2}" & vbNewLine & vbNewLine &
                                        "Max Qty (Tare UOM):" & vbNewLine &
                                        "{4:n4} {5}", vbNewLine, QuantityInTransUOM, TransUOM, _MaxWeightQty_in_TransUOM,
                                        _MaxWeightQty.Value, _TareWeightUOM, If(_CheckingStorageUnitOrUnitType, "Storage Unit", "Unit Type"))
            End If
            If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Check Unit Load Limit (Quantified")
            Return New cRetval(eRetval.Invalid, sMessage)
         End If

         ' -So we cannot convert the Max Qty into the Trans UOM
         ' -Can we Convert the Trans Qty into the Max Qty UOM?
         If Not UOM_Can1stUOMbeConvertedTo2ndUOM(TransUOM, _TareWeightUOM, _ConversionFactor, _CanConvert) Then
            ' Reverse direction: when the maximum cannot be converted into the transaction UOM,
            ' the transaction and current quantities are converted into the tare UOM instead.
            sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Determining_if_Transaction_Quantity_can_be_Converted_into_Max_Weight_Quantity_UOM & " (CheckLoadLimit_Quantified())",
                                     If(_CheckingStorageUnitOrUnitType, "Storage Unit's", "Unit Type's"))
            If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Critical, "Check Unit Load Limit (Quantified")
            Return New cRetval(eRetval.Error, sMessage)
         ElseIf _CanConvert Then ' -Convert the Tare/New Weight into the Max Weight UOM. Then get the new total weight (with tran) and compare to Max
            ' Here the variable holds the combined quantity converted into the tare UOM, not a
            ' maximum. For example, 600 plus 300 transaction units with factor 0.5 gives 450 tare
            ' units, which passes against a maximum of 500.
            _MaxWeightQty_in_TransUOM = (QuantityInTransUOM + _CurrentWeight) * _ConversionFactor
            If _MaxWeightQty_in_TransUOM <= _MaxWeightQty.Value Then Return New cRetval(eRetval.Valid)
            If _CurrentWeight > 0D Then
               sMessage = String.Format("The (Tran Weight/Qty + Current Weight/Qty) exceeds the Max Weight/Qty allowed for the {7}." & vbNewLine & vbNewLine &
                                        "Tran Qty: {1:n4} {2}" & vbNewLine &
                                        "Max Qty: {3:n4} {2}" & vbNewLine & vbNewLine &
                                        "Tran Qty (Tran UOM):" & vbNewLine &
                                        "{4:n4} {5}" &
                                        "Current Qty (Tran UOM):" & vbNewLine &
                                        "{6:n4} {5}", vbNewLine, _MaxWeightQty_in_TransUOM, _TareWeightUOM, _MaxWeightQty.Value,
                                        QuantityInTransUOM, TransUOM, _CurrentWeight, If(_CheckingStorageUnitOrUnitType, "Storage Unit",
                                                                                         "Unit Type"))
            Else
               sMessage = String.Format("The Weight/Qty exceeds the Max Weight/Qty allowed for the {6}." & vbNewLine & vbNewLine &
                                        "Tran Qty: {1:n4} {2}" & vbNewLine &
                                        "Max Qty: {3:n4} {2}" & vbNewLine & vbNewLine &
                                        "Tran Qty (Tran UOM):" & vbNewLine &
                                        "{4:n4} {5}", vbNewLine, _MaxWeightQty_in_TransUOM, _TareWeightUOM, _MaxWeightQty.Value, QuantityInTransUOM,
                                        TransUOM, If(_CheckingStorageUnitOrUnitType, "Storage Unit", "Unit Type"))
            End If
            If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Check Unit Load Limit (Quantified")
            Return New cRetval(eRetval.Invalid, sMessage)
         Else
            ' No conversion is defined in either direction, so the comparison cannot be made and
            ' the result is Invalid.
            sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Determine_if_Weight_Quantity_Exceeds_Max_Weight_Quantity_Allowed_System_not_Configured_to_Perform_Calculations_Between_Transaction_UOM_and_Tare_Weight_UOM_2,
                                     vbNewLine, TransUOM, _TareWeightUOM, If(_CheckingStorageUnitOrUnitType, "Storage Unit's", "Unit Type's"))
            If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Check Unit Load Limit (Quantified")
            Return New cRetval(eRetval.Invalid, sMessage)
         End If
      End If

      ' -Max Qty Entered in the Transaction UOM
      ' -Can we add this weight?
      If QuantityInTransUOM + _CurrentWeight <= _MaxWeightQty.Value Then
         ' The UOMs are the same apart from case and spacing, so the total is compared directly.
         ' For example, with a maximum of 100, a quantity of 60 plus a current 50 gives 110, which
         ' fails.
         Return New cRetval(eRetval.Valid)
      End If

      If _CurrentWeight > 0D Then
         sMessage = String.Format("The (Tran Weight/Qty + Current Weight/Qty) exceeds the Max Weight/Qty allowed for the {5}." & vbNewLine & vbNewLine &
                                  "Tran Qty: {1:n4} {2}" & vbNewLine &
                                  "Current Qty: {3:n4} {2}" & vbNewLine &
                                  "Max Qty: {4:n4} {2}",
                                  vbNewLine, QuantityInTransUOM, TransUOM, _CurrentWeight, _MaxWeightQty.Value, If(_CheckingStorageUnitOrUnitType, "Storage Unit",
                                                                                                             "Unit Type"))
      Else
         sMessage = String.Format("The Weight/Qty exceeds the Max Weight/Qty allowed for the {4}." & vbNewLine & vbNewLine &
                                  "Tran Qty: {1:n4} {2}" & vbNewLine &
                                  "Max Qty: {3:n4} {2}", vbNewLine, QuantityInTransUOM, TransUOM, _MaxWeightQty.Value, If(_CheckingStorageUnitOrUnitType,
                                                                                                                   "Storage Unit", "Unit Type"))
      End If
      If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Check Unit Load Limit (Quantified")
      Return New cRetval(eRetval.Invalid, sMessage)

   End Function

#End Region

#Region "Unquantified"

   ''' <summary>
   ''' Checks an estimated percentage-full value against a percentage load limit, taken from the
   ''' storage unit or, if the unit cannot be read, from its unit type. The percentage must be above
   ''' 0 and at most 100. A limit stored as zero, as a negative value or as more than 100 is treated
   ''' as 100.
   ''' </summary>
   Public Function CheckLoadLimit_Unquantified(ThePercentageValue As Decimal,
                                               Optional UnitID As String = "",
                                               Optional UnitType As String = "",
                                               Optional DisplayErrors As Boolean = False,
                                               Optional OverwriteCurrentWeightVolume As Boolean = False) As cRetval
      Dim sMessage As String = ""
      Dim _PercentLoadLimit As Decimal = 0D
      'Prevent an error if ThePercentageValue is less than or equal to 0, or greater than 100
      If ThePercentageValue <= 0D OrElse ThePercentageValue > 100D Then
         ' For example, 0 or 120 is refused before any lookup, while 100 is allowed.
         sMessage = My.Resources.ResourcesNew.Percentage_Estimate_Must_Be_Greater_0_Less_Or_Equal_100 & " (CheckLoadLimit_Unquantified())"
         If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Check Unit Load Limit (Unquantified")
         Return New cRetval(eRetval.Invalid, sMessage)
      End If

      ' Needs a unit ID or a unit type, as the quantified check does.
      If String.IsNullOrEmpty(UnitID) AndAlso String.IsNullOrEmpty(UnitType) Then
         sMessage = My.Resources.ResourcesNew.ERROR_Cannot_Determine_if_Percentage_Full_Exceeds_Percentage_Load_Limit_Neither_Storage_Unit_ID_or_Storage_Unit_Type_Specified & " (CheckLoadLimit_Unquantified())"
         If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Check Unit Load Limit (Unquantified")
         Return New cRetval(eRetval.Invalid, sMessage)
      End If

      If Not String.IsNullOrEmpty(UnitID) Then
         Dim StorageUnits As HZP_Storage_Units = Nothing
         ' Only the percentage load limit field of the unit row is read.
         Dim fl3 As cUnit.UnitFieldList = New cUnit.UnitFieldList(
                                                    cUnit.eHZT_Storage_Units.HZ_PercentLoadLimit
                                                   )

         mRetVal.r = cUnit.GetRow(UnitID, StorageUnits, fl3)
         If mRetVal.r.IsValid Then
            ' A limit that cannot be read leaves _PercentLoadLimit at 0, which the next line turns
            ' into 100.
            Try
               _PercentLoadLimit = StorageUnits.HZ_PercentLoadLimit
            Catch ex As Exception
            End Try
            ' Out-of-range limits become 100, so a unit without a sensible limit may be filled to
            ' 100 percent.
            If _PercentLoadLimit <= 0D OrElse _PercentLoadLimit > 100D Then _PercentLoadLimit = 100D
            ' -Check the Percent Full Limit
            If OverwriteCurrentWeightVolume Then
               ' When overwriting, the new percentage replaces what is in the unit and is compared
               ' alone. For example, 80 against a limit of 90 passes.
               If ThePercentageValue <= _PercentLoadLimit Then
                  Return New cRetval(eRetval.Valid)
               Else
                  sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Percentage_Full_Exceeds_Percentage_Load_Limit_for_Unit & " (CheckLoadLimit_Unquantified())", ThePercentageValue, _PercentLoadLimit, UnitID)
                  If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Check Unit Load Limit (Unquantified")
                  Return New cRetval(eRetval.Invalid, sMessage)
               End If
            End If

            Dim sum_SumUnquantifiedVolumes As Decimal = 0D
            ' Otherwise the unit's current unquantified percentages are summed and added to the
            ' new value. For example, 40 already in the unit plus 50 new gives 90, which passes a
            ' limit of 95 and fails a limit of 85.
            mRetVal.r = cUnit.SumUnquantified(UnitID, sum_SumUnquantifiedVolumes)
            If Not mRetVal.r.IsValid Then
                mRetVal.r.PrefixWith("(CheckLoadLimit_Unquantified()) ")
                If DisplayErrors Then
                    FENDELIOHazCommonFunctions.FENDELIOMsg_Box(mRetVal.r.Message,
                                                       If(mRetVal.r.IsInvalid, cEnums.MsgBoxStyle.Exclamation, cEnums.MsgBoxStyle.Critical),
                                                       "Check Unit Load Limit (Unquantified")
                End If
                Return mRetVal.r
            ElseIf sum_SumUnquantifiedVolumes + ThePercentageValue <= _PercentLoadLimit Then
                Return New cRetval(eRetval.Valid)
            ElseIf sum_SumUnquantifiedVolumes > 0D Then
                ' The message shows the current percentage only when the unit already holds some.
                sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Percentage_Full_Plus_Current_Percentage_Full_Exceeds_Percentage_Load_Limit_for_Unit & " (CheckLoadLimit_Unquantified())",
                                      ThePercentageValue, sum_SumUnquantifiedVolumes, _PercentLoadLimit, UnitID)
            Else
               sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Percentage_Full_Exceeds_Percentage_Load_Limit_for_Unit & " (CheckLoadLimit_Unquantified())",
                                  ThePercentageValue, _PercentLoadLimit, UnitID)
            End If
            If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Check Unit Load Limit (Unquantified")
            Return New cRetval(eRetval.Invalid, sMessage)
         ElseIf mRetVal.r.IsError Then
            ' A read Error stops here. An Invalid read, such as an unknown unit, falls through to
            ' the unit type.
            mRetVal.r.PrefixWith(String.Format("(CheckLoadLimit_Unquantified()) - " & My.Resources.ResourcesNew.ERROR_Could_not_Determine_Percentage_Load_Limit_for_Unit & " ",
                                               UnitID))
            If DisplayErrors Then
               FENDELIOHazCommonFunctions.FENDELIOMsg_Box(mRetVal.r.Message, cEnums.MsgBoxStyle.Critical, "Check Unit Load Limit (Unquantified")
            End If
            Return mRetVal.r
         End If
      End If

      ' Without a unit type the fallback cannot run, so the result is Invalid.
      If String.IsNullOrEmpty(UnitType) Then
         sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Cannot_Determine_if_Percentage_Full_Exceeds_Percentage_Load_Limit_No_Record_Found_No_Unit_Type_Specified & " (CheckLoadLimit_Unquantified())", UnitID)

         If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Check Unit Load Limit (Unquantified")
         Return New cRetval(eRetval.Invalid, sMessage)

      End If

      ' -We have the Unit Type to pick up the Percent Full Limit
      Dim sDescription As String = ""
      Dim StorageUnitTypes As HZP_Storage_Unit_Types = Nothing
      Dim fl4 As cUnitTypes.cFieldList = New cUnitTypes.cFieldList(
                                                    cUnitTypes.eHZT_Storage_Unit_Types.HZ_Description,
                                                    cUnitTypes.eHZT_Storage_Unit_Types.HZ_PercentLoadLimit
                                                   )

      ' The unit type's limit is read along with its description for the message. Failures are
      ' prefixed and returned.
      mRetVal.r = cUnitTypes.GetRow(UnitType, StorageUnitTypes, fl4)
      If Not mRetVal.r.IsValid Then
         mRetVal.r.PrefixWith(String.Format("(CheckLoadLimit_Unquantified()) - " & My.Resources.ResourcesNew.ERROR_Could_not_Retrieve_Percentage_Load_Limit_for_Unit_Type,
                                            UnitType))
         If DisplayErrors Then
            FENDELIOHazCommonFunctions.FENDELIOMsg_Box(mRetVal.r.Message, If(mRetVal.r.IsInvalid, cEnums.MsgBoxStyle.Exclamation, cEnums.MsgBoxStyle.Critical), "Check Unit Load Limit (Unquantified")
         End If
         Return mRetVal.r
      Else
         ' -Get the percentage full
         sDescription = StorageUnitTypes.HZ_Description
         ' An unreadable limit stays 0 and becomes 100 on the next line, as it does for units.
         Try
            _PercentLoadLimit = StorageUnitTypes.HZ_PercentLoadLimit
         Catch ex As Exception
         End Try
         If _PercentLoadLimit <= 0D OrElse _PercentLoadLimit > 100D Then _PercentLoadLimit = 100D
      End If

      ' -Check the Percent Full Limit
      If ThePercentageValue <= _PercentLoadLimit Then
         ' For a unit type, only the new percentage is compared; no current contents are summed on
         ' this path.
         Return New cRetval(eRetval.Valid)
      Else
         sMessage = String.Format(My.Resources.ResourcesNew.ERROR_Percentage_Full_Exceeds_Percentage_Load_Limit_for_Unit_Type & " (CheckLoadLimit_Unquantified())", ThePercentageValue, _PercentLoadLimit, UnitType, sDescription)
         If DisplayErrors Then FENDELIOHazCommonFunctions.FENDELIOMsg_Box(sMessage, cEnums.MsgBoxStyle.Exclamation, "Check Unit Load Limit (Unquantified")
         Return New cRetval(eRetval.Invalid, sMessage)
      End If

   End Function

#End Region

#End Region

#Region "Tracking IDs Functions"

   ''' <summary>
   ''' Creates a tracking ID record by passing every argument, in the same order, to the insert
   ''' routine and awaiting it. The optional values default to zero, empty strings and
   ''' SetDateReceived True. The task result is True only when the insert reports success.
   ''' </summary>
   Public Async Function TrackingIDs_CreateRecord(sTrackingID As String,
                                   decQtyInWasteCodeUOM As Decimal,
                                   decOriginalQty As Decimal,
                                   decShippedQty As Decimal,
                                   sOriginalUOM As String,
                                   sManuOrderNumber As String,
                                   sProjectRef As String,
                                   sSampleRef As String,
                                   sProductCode As String,
                                   sDispositionID As String,
                                   sShipmentID As String,
                                   iShippingSeq As Integer,
                                   sZoneCreated As String,
                                   sSiteCreated As String,
                                   sWasteCode As String,
                                   sUnitID As String,
                                   sSplitFrom As String,
                                   decDisposalCost As Decimal,
                                   decLaborCost As Decimal,
                                   decOverheadCost As Decimal,
                                   decInterSiteTransitCost As Decimal,
                                   decInternalCost As Decimal,
                                   sYear As String,
                                   sHowCompleted As String,
                                   sLotNumber As String,
                                   sLabSmallYorN As String,
                                   sOriginalPhantom As String,
                                   DRCode As String,
                                   Optional RevenuePerUOM As Decimal = 0D,
                                   Optional BusinessUnit As String = "",
                                   Optional WIMS_OriginalJobTicketNo As String = "",
                                   Optional WIMS_CurrentJobTicketNo As String = "",
                                   Optional WIMS_PreviousJobTicketNo As String = "",
                                   Optional DisposalRouteID As String = "",
                                   Optional ReceiptComment As String = "",
                                   Optional PreviousSite As String = "",
                                   Optional SetDateReceived As Boolean = True,
                                   Optional ContainerCodeOfTrackedItem As String = "") As Task(Of Boolean)

      If Not Await SQLs.Insert.TrackingID_CreateEntryInTrackingIDTable(sTrackingID,
                                                                       decQtyInWasteCodeUOM,
                                                                       decOriginalQty,
                                                                       decShippedQty,
                                                                       sOriginalUOM,
                                                                       sManuOrderNumber,
                                                                       sProjectRef,
                                                                       sSampleRef,
                                                                       sProductCode,
                                                                       sDispositionID,
                                                                       sShipmentID,
                                                                       iShippingSeq,
                                                                       sZoneCreated,
                                                                       sSiteCreated,
                                                                       sWasteCode,
                                                                       sUnitID,
                                                                       sSplitFrom,
                                                                       decDisposalCost,
                                                                       decLaborCost,
                                                                       decOverheadCost,
                                                                       decInterSiteTransitCost,
                                                                       decInternalCost,
                                                                       sYear,
                                                                       sHowCompleted,
                                                                       sLotNumber,
                                                                       sLabSmallYorN,
                                                                       sOriginalPhantom,
                                                                       DRCode,
                                                                       RevenuePerUOM,
                                                                       BusinessUnit,
                                                                       WIMS_OriginalJobTicketNo,
                                                                       WIMS_CurrentJobTicketNo,
                                                                       WIMS_PreviousJobTicketNo,
                                                                       DisposalRouteID,
                                                                       ReceiptComment,
                                                                       PreviousSite,
                                                                       SetDateReceived,
                                                                       ContainerCodeOfTrackedItem) Then
         ' Failure is reported only through the False result; no message is built here.
         Return False
      End If

      Return True

   End Function

#End Region


End Module
