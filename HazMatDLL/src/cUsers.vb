' Reads single fields of a user's HZT_Users record and resolves the current user's installation
' code. GetRow runs the field-list query, GetStringField picks the value out of the returned row,
' and its second overload turns that result into a plain string or an exception.
' CurrentUser.InstallationCode prefers the value held by FENDELIOModelClass and falls back to the
' user table.
#Region " Imports "

Imports System

Imports HazMat.DataObjects

#End Region

Public Class cUsers

#Region " HZT_Users "

	Public Enum eHZT_Users
		HZ_User
		HZ_InstallationCode
		HZ_InitialMenu
		HZ_InitialHazMenu
		HZ_InitialInsMenu
		HZ_FullName
		HZ_EmailAddress
		HZ_Enabled
		HZ_UserDatabase
		HZ_Site
		HZ_Zone
		HZ_WebAllowed
		HZ_MobileAllowed
		HZ_ClientAllowed
		HZ_AuthorityLevel
		HZ_PasswordFixed
		HZ_Employee
		HZ_BusinessCard
		HZ_Roles
		HZ_Language
	End Enum

	Public Class HZT_UsersFieldList
		Inherits cFieldList(Of eHZT_Users)

		Public Sub New()
			MyBase.New("HZT_Users")
		End Sub

	End Class

#End Region

	Public Shared Function GetRow(ByVal User As String, ByRef Row As HZT_Users, _
																Optional ByVal Fields As HZT_UsersFieldList = Nothing) As cRetval

		If Fields Is Nothing Then
			Fields = New HZT_UsersFieldList
		End If

		Dim Rows As List(Of HZT_Users) = Nothing
		' A failed command is an Error and an empty result is Invalid. When more than one row
		' comes back, only the first is kept.
		Dim success As Boolean = IMECdb.ExecuteQuery(Of HZT_Users)(HazMatDLL.SQLs.Query.User_SelectField(Fields.List(True), User), Rows, "U")
		If success = False Then
			Return New cRetval(eRetval.Error, "Error retrieving record for " & User & ".")

		ElseIf Rows.Count = 0 Then
			Return New cRetval(eRetval.Invalid, "User " & User & " does not exist.")

		Else
			Row = Rows(0)
			Return New cRetval(eRetval.Valid)

		End If

	End Function

	Public Shared Function GetStringField(ByVal User As String, ByVal Field As eHZT_Users, ByRef Value As String) As cRetval

		Dim Fields As New HZT_UsersFieldList
		Fields.Add(Field)

		Dim dt As HZT_Users = Nothing
		mRetVal.r = GetRow(User, dt, Fields)
		If Not mRetVal.r.IsValid Then
			Return mRetVal.r
		End If

		' Only HZ_InstallationCode is supported. Any other field still runs the query and then
		' returns an Error.
		Select Case Field
			Case eHZT_Users.HZ_InstallationCode
				Value = dt.HZ_InstallationCode
			Case Else
				Return New cRetval(eRetval.Error, "Requested user field not supported")
		End Select

		Return New cRetval(eRetval.Valid)

	End Function

	Public Shared Function GetStringField(ByVal User As String, ByVal Field As eHZT_Users) As String

		Dim result As String
		Dim retval As cRetval = GetStringField(User, Field, result)
		mRetVal.r = retval
		' Errors, such as a failed query or an unsupported field, throw. A user who does not exist
		' yields an empty string instead.
		If mRetVal.r.IsError Then
			Throw New Exception("Error looking up User table for user " & User)

		ElseIf mRetVal.r.IsInvalid Then
			Return ""

		Else
			Return result
		End If

	End Function

    Public Class CurrentUser

        Public Shared Function InstallationCode() As String

            Dim result As String = Nothing
            Try
                ' Any exception from the model is swallowed so that the user table can be tried.
                ' An empty value falls back the same way.
                result = FENDELIOModelClass.InstallationCode

            Catch
                result = Nothing

            End Try
            If String.IsNullOrEmpty(result) = False Then
                Return result

            End If

            Dim UserID As String = CurrentUser.UserID
            If String.IsNullOrEmpty(UserID) Then
                Throw New Exception("cUsers.CurrentUser.UserID is not set.")

            End If

            Return cUsers.GetStringField(UserID, eHZT_Users.HZ_InstallationCode)

        End Function


        Public Shared Function UserID() As String

            Try
                ' Failure to read the name gives an empty string, which InstallationCode turns
                ' into an exception.
                UserID = FENDELIOModelClass.Up_User_name
            Catch
                UserID = ""
            End Try

            Return UserID

        End Function

    End Class
End Class
