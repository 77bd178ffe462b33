Imports Xamarin.Forms

Public Class FENDELIOHazCommonFunctions

    Public Shared Function FENDELIOExecuteQuery(Of T As New)(ByVal sSQL As String, Optional ByRef dt As List(Of T) = Nothing, Optional ByRef ds As List(Of T) = Nothing _
                                        , Optional ByRef sProcessingMode As String = Nothing, Optional ByVal sSource As String = "U") As cRetval

        Using conn As SQLite.SQLiteConnection = DependencyService.Get(Of ISQLite).GetConnection(True)
            If sProcessingMode Is Nothing OrElse sProcessingMode.Trim() = "" Then
                sProcessingMode = "DT"
            End If
            sProcessingMode = sProcessingMode.Trim().ToUpper()
            Dim iLoopCount As Integer
            Dim sLastDatabaseError As String
            If Not (sProcessingMode = "DT" OrElse sProcessingMode = "DS") Then
                Dim s As String = "Querying database error: Unknown Mode: " & sProcessingMode
                cLog.WriteLine("FENDELIOExecuteQuery - FENDELIOHazCommonFunctions - " & s, cEnums.eLogType.Err)
                Return New cRetval(eRetval.Error, s)
            End If
            iLoopCount = 2
            sLastDatabaseError = "No"
            sSQL = sSQL.Replace("'NULL'", "NULL")
            sSQL = ReplaceEmptyStringLiteralsWithNull(sSQL)
            Do Until iLoopCount = 0
                Try
                    iLoopCount -= 1

                    If sProcessingMode = "DT" Then
                        dt = conn.Query(Of T)(sSQL)
                        conn.Query(Of T)(sSQL)
                    Else
                        ds = conn.Query(Of T)(sSQL)
                    End If
                    Try
                        conn.Close()
                    Catch

                    End Try
                    Return New cRetval(eRetval.Valid)

                Catch ex As Exception
                    sLastDatabaseError = "Database error. " & ex.Message
                    '? can't use cLog here as it is inheriently linked to the datastore from which this routine is called!
                    If iLoopCount <= 0 Then
                        Try
                            conn.Close()
                            sLastDatabaseError += " ..Connection Closed"
                        Catch
                            sLastDatabaseError += " ..Connection NOT Closed"
                        End Try
                        Return New cRetval(eRetval.Error, sLastDatabaseError)
                    End If
                End Try
            Loop
            Return New cRetval(eRetval.Error, "Error when querying database. More details (if available): " & sLastDatabaseError)
        End Using
    End Function



    Public Shared Function FENDELIOExecuteCommandQuery(Of T As New)(ByVal sSQL As String, Optional ByRef dt As List(Of T) = Nothing, Optional ByRef ds As List(Of T) = Nothing _
                                        , Optional ByRef sProcessingMode As String = Nothing, Optional ByVal sSource As String = "U") As cRetval

        Dim retVal As cRetval
        Dim iLoopCount As Integer = 50

        Do
            iLoopCount -= 1
            Using conn As SQLite.SQLiteConnection = DependencyService.Get(Of ISQLite).GetConnection(True)
                conn.BusyTimeout = TimeSpan.FromSeconds(5)
                If sProcessingMode Is Nothing OrElse sProcessingMode.Trim() = "" Then
                    sProcessingMode = "DT"
                End If
                sProcessingMode = sProcessingMode.Trim().ToUpper()
                Dim sLastDatabaseError As String
                If Not (sProcessingMode = "DT" OrElse sProcessingMode = "DS") Then
                    Dim s As String = "Querying database error: Unknown Mode: " & sProcessingMode
                    cLog.WriteLine("FENDELIOExecuteQuery - FENDELIOHazCommonFunctions - " & s, cEnums.eLogType.Err)
                    Return New cRetval(eRetval.Error, s)
                End If
                sLastDatabaseError = "No"
                sSQL = sSQL.Replace("'NULL'", "NULL")
                sSQL = ReplaceEmptyStringLiteralsWithNull(sSQL)
                Try

                    If sProcessingMode = "DT" Then
                        dt = conn.Query(Of T)(sSQL)
                    Else
                        ds = conn.Query(Of T)(sSQL)
                    End If

                    Try
                        conn.Close()
                    Catch
                    End Try
                    retVal = New cRetval(eRetval.Valid)
                    Exit Do

                Catch ex As Exception
                    sLastDatabaseError = "Database error. " & ex.Message
                    '? can't use cLog here as it is inheriently linked to the datastore from which this routine is called!
                    Try
                        conn.Close()
                        sLastDatabaseError += " ..Connection Closed"
                    Catch
                        sLastDatabaseError += " ..Connection NOT Closed"
                    End Try
                    If iLoopCount <= 0 Then
                        retVal = New cRetval(eRetval.Error, sLastDatabaseError)
                        Exit Do
                    End If
                End Try
            End Using
        Loop
        Return retVal

    End Function

    Public Shared Function FENDELIOExecuteNonQuery(ByVal sSQL As String, ByRef dRowsAffected As Integer, Optional ByVal sSource As String = "U") As cRetval

        Using conn As SQLite.SQLiteConnection = DependencyService.Get(Of ISQLite).GetConnection(True)
            Dim sLastDatabaseError As String = "No"
            sSQL = sSQL.Replace("'NULL'", "NULL")
            sSQL = ReplaceEmptyStringLiteralsWithNull(sSQL)
            dRowsAffected = 0
            Try
                dRowsAffected = conn.Execute(sSQL)
            Catch ex As Exception
                sLastDatabaseError = "Database error. " & ex.Message
                '? can't use cLog here as it is inheriently linked to the datastore from which this routine is called!
            Finally
                Try
                    conn.Close()
                Catch
                End Try
            End Try
            If sLastDatabaseError.StartsWith("Database error") Then
                Return New cRetval(eRetval.Error, sLastDatabaseError)
            Else
                Return New cRetval(eRetval.Valid)
            End If

        End Using
    End Function

    Public Shared Function FENDELIOExecuteStoredProc(ByVal sStoredProcedureName As String, ByRef dt As List(Of Object) _
                                                    , parms As List(Of FENDELIOSqlParameter) _
                                                    , Optional ByVal sSource As String = "U") As cRetval

        Return New cRetval(eRetval.Error, "Not Yet Implemented. (IMECIMECHazCommonFunctions.FENDELIOExecuteStoredProc")

    End Function
    Public Shared Function FENDELIOExecuteScalar(Of T As Class)(ByVal sSQL As String _
                                  , ByRef objReturned As T _
                                    , Optional ByVal sSource As String = "U") As cRetval

        Using conn As SQLite.SQLiteConnection = DependencyService.Get(Of ISQLite).GetConnection(True)
            Dim iLoopCount As Integer = 2
            Dim sLastDatabaseError As String = "No"
            sSQL = ModifySQLToUseNULLSyntaxWhereverEmptyStringIsFound(sSQL)
            sSQL = sSQL.Replace("'NULL'", "NULL")
            sSQL = ReplaceEmptyStringLiteralsWithNull(sSQL)
            Do Until iLoopCount = 0
                Try
                    iLoopCount -= 1

                    objReturned = conn.ExecuteScalar(Of T)(sSQL)

                    Try
                        conn.Close()
                    Catch

                    End Try
                    Return New cRetval(eRetval.Valid)

                Catch ex As Exception
                    sLastDatabaseError = "Database error. Using Scaler. " & ex.Message
                    '? can't use cLog here as it is inheriently linked to the datastore from which this routine is called!
                    If iLoopCount <= 0 Then
                        Return New cRetval(eRetval.Error, sLastDatabaseError)
                    End If
                End Try
            Loop
            Return New cRetval(eRetval.Error, "Error when querying database. Using Scaler. More details (if available): " & sLastDatabaseError)
        End Using
    End Function

    Public Shared Function ReplaceSQLValues(ByRef sSQL As String, ByVal sColumnName As String, ByVal sColumnValue As String) As String

        '========================================================
        ' Mod History:
        '========================================================
        '
        ' 2015-03-23. V3.11.64. Added NULL replacement if passed value is empty
        '   as an SQLite NOT NULL constraint error is thrown if an empty value is
        '   passed into a column that has been defined as NOT NULL.
        '========================================================
        Dim sError As String = ""
        Dim sFind As String
        'Get or set Column names here so they are synchronized
        sFind = "[" & sColumnName.Trim() & "]"
        If sColumnValue Is Nothing Then
            Try
                If sColumnValue.Trim() = "" Then
                    sSQL = sSQL.Replace(sFind, "")
                Else
                    sSQL = sSQL.Replace(sFind, "NULL")
                End If
            Catch ex As Exception
                sSQL = sSQL.Replace(sFind, "NULL")
            End Try
        Else
            sSQL = sSQL.Replace(sFind, sColumnValue.Trim())
        End If
        Return sError
    End Function

    Public Shared Function ReplaceSQLValues(ByRef sSQL As String, ByVal sColumnName As String, ByVal nColumnValue As Nullable(Of Decimal)) As String
        '========================================================
        ' Mod History:
        '========================================================
        '
        ' 2015-03-23. V3.11.64. Added NULL replacement if passed value is empty
        '   as an SQLite NOT NULL constraint error is thrown if an empty value is
        '   passed into a column that has been defined as NOT NULL.
        '
        '========================================================
        Dim sError As String = ""
        Dim sFind As String
        'Get or set Column names here so they are synchronized
        sFind = "[" & sColumnName.Trim() & "]"
        If nColumnValue.HasValue Then
            sSQL = sSQL.Replace(sFind, nColumnValue.Value.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Else
            sSQL = sSQL.Replace(sFind, "NULL")
        End If
        Return sError
    End Function


    Public Shared Function ReplaceSQLValues(ByRef sSQL As String, ByVal sColumnName As String, ByVal dColumnValue As Nullable(Of DateTime)) As String
        '========================================================
        ' Mod History:
        '========================================================
        '
        ' 2015-03-23. V3.11.64. Added NULL replacement if passed value is empty
        '   as an SQLite NOT NULL constraint error is thrown if an empty value is
        '   passed into a column that has been defined as NOT NULL.
        '
        '========================================================

        Dim sError As String = ""
        Dim sFind As String
        Dim sTempDateTime As String
        'Get or set Column names here so they are synchronized
        sFind = "[" & sColumnName.Trim() & "]"
        If dColumnValue.HasValue Then
            sTempDateTime = dColumnValue.Value.ToString("yyyy-MM-ddTHH:mm:ss.fff")
            sTempDateTime = "'" & sTempDateTime.Trim() & "'"
            sSQL = sSQL.Replace(sFind, sTempDateTime)
        Else
            sSQL = sSQL.Replace(sFind, "NULL")
        End If
        Return sError
    End Function

    Private Shared Function ModifySQLToUseNULLSyntaxWhereverEmptyStringIsFound(sSQL As String) As String
        ' 20th December 2014 - HD issue # 899676  - Not able to make updates to records from Android device in 3.08.65 version of HMS - Change #243 Medical Undertakings
        '
        ' All remaining empty dates found in the SQL command are replaced by NULL, this is important as this syntax is not allowed to be used with UPDATE statements.
        '
        If sSQL.ToUpper().IndexOf("UPDATE") > -1 And sSQL.ToUpper().IndexOf("UPDATE") < 3 Then
            Dim sUpdateClause As String = ""
            Dim sWhereClause As String = ""
            Dim sFirstPartOfSQL As String = ""
            Dim iSetPos As Integer = sSQL.ToUpper().IndexOf("SET")
            Dim iWherePos As Integer = sSQL.ToUpper().IndexOf("WHERE", iSetPos)
            Dim iLen As Integer = iWherePos - iSetPos
            ' 20th December 2014 - HD issue # 899676  - Not able to make updates to records from Android device in 3.08.65 version of HMS - Change #243 Medical Undertakings
            ' Replace all DR** remaining empty dates found in the SQL command with NULL as this syntax is not allowed with UPDATE statements
            sFirstPartOfSQL = sSQL.Substring(0, iSetPos)
            If iWherePos > 0 Then
                sUpdateClause = sSQL.Substring(iSetPos, iLen)
                sWhereClause = sSQL.Substring(iWherePos)
                sUpdateClause = sUpdateClause.Replace("= ''", " = NULL")
                sUpdateClause = sUpdateClause.Replace("=''", " = NULL")
            Else
                sUpdateClause = sSQL.Substring(iSetPos)
                sWhereClause = ""
                sUpdateClause = sUpdateClause.Replace("= ''", " = NULL")
                sUpdateClause = sUpdateClause.Replace("=''", " = NULL")
            End If
            sSQL = sFirstPartOfSQL & sUpdateClause & sWhereClause
        End If
        sSQL = sSQL.Replace("= ''", " IS NULL")
        sSQL = sSQL.Replace("=''", " IS NULL")
        sSQL = sSQL.Replace("<> ''", " IS NOT NULL")
        sSQL = sSQL.Replace("<>''", " IS NOT NULL")
        sSQL = ReplaceEmptyStringLiteralsWithNull(sSQL)
        Return sSQL
    End Function

    Private Shared Function ReplaceEmptyStringLiteralsWithNull(ByVal sSQL As String) As String
        ' Replaces empty string literals with NULL, leaving quotes inside literals untouched.
        Dim sb As New System.Text.StringBuilder()
        Dim bInLiteral As Boolean = False
        Dim i As Integer = 0
        Do While i < sSQL.Length
            Dim c As Char = sSQL(i)
            If c = "'"c Then
                If Not bInLiteral Then
                    If i + 1 < sSQL.Length AndAlso sSQL(i + 1) = "'"c AndAlso (i + 2 >= sSQL.Length OrElse sSQL(i + 2) <> "'"c) Then
                        sb.Append("NULL")
                        i += 2
                        Continue Do
                    End If
                    bInLiteral = True
                ElseIf i + 1 < sSQL.Length AndAlso sSQL(i + 1) = "'"c Then
                    sb.Append("''")
                    i += 2
                    Continue Do
                Else
                    bInLiteral = False
                End If
            End If
            sb.Append(c)
            i += 1
        Loop
        Return sb.ToString()
    End Function


    Public Shared Function Get_ConnectionString_InstallationCode_UserID(ByVal sSource As String, ByRef sConnectionString As String, ByRef sInstallationCode As String, ByRef sUserID As String) As cRetval
        '========================================================
        ' Mod History:
        '========================================================
        '
        '2014.11.07 	    v3.08.53 - Add userID to the log
        '========================================================

        If sSource Is Nothing OrElse sSource.Trim() = "" Then
            sSource = "U"
        End If
        sSource = sSource.Substring(0, 1).ToUpper()
        If Not sSource = "C" Then
            sSource = "U"
        End If
        Try
            If sSource = "C" Then
                sConnectionString = FENDELIOModelClass.currentCommonConnectionString
            Else
                sConnectionString = FENDELIOModelClass.currentUserConnectionString
            End If

            sInstallationCode = FENDELIOModelClass.InstallationCode2
            sUserID = FENDELIOModelClass.Up_User_name     'Add userID to the log
        Catch ex As Exception
            Return New cRetval(eRetval.Error, ex.Message)
        End Try
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function Get_Client(ByRef sClient As String) As cRetval
        Try
            sClient = FENDELIOModelClass.LogDeviceID
        Catch
            sClient = "DeviceName Not Available"
        End Try
        Return New cRetval(eRetval.Valid)
    End Function


    Public Shared Function Get_Message_Attributes(ByRef sClientMessageType As String, ByRef sClientMessageText As String) As cRetval

        'v3.07.43    XXX    Removing Trim from some output strings
        'v3.07.75    XXX    As all message types are setup on the web services server side (from the HazMatRCC database) the number - string description are simply returned to the client
        '   Therefore these will be different per customer as per the implementation of eTXT codes on the webservices server side
        Dim iMessageType As Integer = 0
        Try
            sClientMessageText = FENDELIOModelClass.sClientMessageText
            iMessageType = FENDELIOModelClass.iClientMessageType.Value
        Catch ex As Exception
            FENDELIOWebCommonFunctions.WriteToLog("Retrieving session variables - sClientMessageText and/or dClientMessageType error: " & ex.Message, 1)
            sClientMessageType = "Unknown message type"
            sClientMessageText = "No further information available"
            Return New cRetval(eRetval.Valid)
        End Try
        sClientMessageType = System.Enum.GetName(GetType(cEnums.eAction_Box), iMessageType)
        If String.IsNullOrEmpty(sClientMessageType) OrElse String.IsNullOrWhiteSpace(sClientMessageType) Then
            FENDELIOWebCommonFunctions.WriteToLog("No associated Enum description for cEnums.eAction_Box [" & iMessageType.ToString() & "]", 1)
            sClientMessageType = "Unknown message type"
            sClientMessageText = "No further information available"
        Else
            sClientMessageType = iMessageType.ToString()
        End If
        Return New cRetval(eRetval.Valid)
    End Function

    Public Shared Function Get_Message_Type_Description(ByVal iClientMessageEnum As Integer, ByRef sClientMessageType As String) As cRetval

        '   HOW: As per the Get_Message_Attributes function but returns only the message type description 
        '   WHY: Enum description string returned needed to be used in another call
        '   WHERE: HazMatModuleCommonClass in, FENDELIOExecuteParmsToString
        '   WHAT: Modified from Get_Enum_Description

        'v3.07.43    XXX    Removing Trim from some output strings
        'v3.07.75    XXX    As all message types are setup on the web services server side (from the HazMatRCC database) the number - string description are simply returned to the client
        '   Therefore these will be different per customer as per the implementation of eTXT codes on the webservices server side
        sClientMessageType = System.Enum.GetName(GetType(cEnums.eAction_Box), iClientMessageEnum)
        If String.IsNullOrEmpty(sClientMessageType) OrElse String.IsNullOrWhiteSpace(sClientMessageType) Then
            FENDELIOWebCommonFunctions.WriteToLog("No associated Enum description for cEnums.eAction_Box [" & iClientMessageEnum.ToString() & "]", 1)
            sClientMessageType = "Unknown message type"
        End If
        Return New cRetval(eRetval.Valid)
    End Function


    Public Shared Function Get_Enum_Number(ByVal sEnumDescription As String, ByVal eIDTypeAsArray As [Enum](), ByRef iEnum As Integer) As cRetval

        If sEnumDescription Is Nothing OrElse sEnumDescription.Trim() = "" Then
            Return New cRetval(eRetval.Invalid, "Enum Description to search for is nothing or empty error")
        End If
        sEnumDescription = sEnumDescription.Trim().ToUpper()
        Dim iNumber As Integer = eIDTypeAsArray.Count
        If (iNumber < 1) Then
            Return New cRetval(eRetval.Invalid, "Enum Description array is empty error")
        Else
            iEnum = 0
            Dim i As Integer = 0
            Dim bFoundEnumDescription As Boolean = False
            sEnumDescription = sEnumDescription.Trim().ToUpper()
            Do While bFoundEnumDescription = False And i < iNumber
                If eIDTypeAsArray(i).ToString.Trim().ToUpper() = sEnumDescription Then
                    bFoundEnumDescription = True
                    iEnum = eIDTypeAsArray(i).GetHashCode
                Else
                    i += 1
                End If
            Loop
            If bFoundEnumDescription = False Then
                Return New cRetval(eRetval.Invalid, "Required Enum Description value not found")
            Else
                Return New cRetval(eRetval.Valid)
            End If
        End If

    End Function


    Public Shared Function MakeEmptyStringIfEmpty(ByRef sToBecomeEmptyIfEmpty As String) As String

        If sToBecomeEmptyIfEmpty Is Nothing OrElse sToBecomeEmptyIfEmpty = Nothing OrElse sToBecomeEmptyIfEmpty.Trim() = "" Then
            sToBecomeEmptyIfEmpty = ""
        End If
        Return sToBecomeEmptyIfEmpty
    End Function
    Public Shared Function FENDELIOMsg_Box(ByVal sMsg As String _
                                        , Optional iMsgBoxStyle As cEnums.MsgBoxStyle = cEnums.MsgBoxStyle.Exclamation _
                                        , Optional ByVal sScreenHeader As String = "") As cEnums.MsgBoxResult

        ' 2014.10.29. Mod. Added screen header display value and just text lines in dialog box
        '========================================================
        ' Mod History:
        '========================================================
        '
        ' 2014-10-13. V3.08.45. Created, Replaced MsgBox call with this to avoid conflicts with Xamarin.Forms.MsgBox.
        '========================================================

        Dim ieAction_Box As cEnums.eAction_Box = cEnums.eAction_Box.NotSet

        If sMsg Is Nothing OrElse sMsg.Trim() = "" Then
            sMsg = ""
        End If
        If sScreenHeader Is Nothing OrElse sScreenHeader.Trim() = "" Then
            sScreenHeader = ""
        End If
        If iMsgBoxStyle = Nothing Then
            FENDELIOWebCommonFunctions.WriteToLog("MsgBox value of [Nothing] has a no associated HazMat value", 4)
            ieAction_Box = cEnums.eAction_Box.Unknown
        ElseIf iMsgBoxStyle = cEnums.MsgBoxStyle.Exclamation Then
            ieAction_Box = cEnums.eAction_Box.Exclamation
        ElseIf iMsgBoxStyle = cEnums.MsgBoxStyle.OkCancel Then
            ieAction_Box = cEnums.eAction_Box.OKCancel
        ElseIf iMsgBoxStyle = cEnums.MsgBoxStyle.Question Then
            ieAction_Box = cEnums.eAction_Box.Question
        ElseIf iMsgBoxStyle = cEnums.MsgBoxStyle.Critical Then
            ieAction_Box = cEnums.eAction_Box.Critical
        Else
            FENDELIOWebCommonFunctions.WriteToLog("MsgBox value of [" & iMsgBoxStyle.ToString.Trim() & "] has a no associated HazMat value", 4)
            ieAction_Box = cEnums.eAction_Box.Unknown
        End If
        FENDELIOModelClass.sMsgBoxMessage = sMsg
        FENDELIOModelClass.iStyle = ieAction_Box
        FENDELIOModelClass.sScreenHeader = sScreenHeader
        Return CType(-1, cEnums.MsgBoxResult)

    End Function


End Class
