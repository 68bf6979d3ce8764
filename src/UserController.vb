' Loads users from rows of spreadsheet-style values, one user per row, on top of the Controller
' base class. The constructor rejects any non-blank control data after the first entry.
' ProcessDataRow reads eight fixed columns and converts the three flag columns. Each further
' role|group column becomes a group membership, resolved against the session cache by FindRole and
' FindGroup. The row is then optionally logged, and the user is created unless the controller is
' only validating. The return value acts as a severity code: 0 on success, 8 for any rejected row,
' or whatever CreateUser reports.
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Controls

Public Class UserController
    Inherits Controller

    Public Sub New(ByVal rzControlData As Strings, _
                   ByVal rzMessageLog As Cimera_Plugins_Dataloader.MessageLog, _
                   ByVal rzLogLevel As Cimera_Plugins_Dataloader.LogLevel, _
                   ByVal rblnValidate As Boolean)

        MyBase.New(rzMessageLog, rzLogLevel, rblnValidate)

        'No Arguments are processed so just check none arguments provided.
        'Argument processing is only desined to ignore additional columns that are provided.  
        If rzControlData.Count > 1 Then
            ' Entry 0 is never checked, and blank or whitespace-only entries pass, so trailing
            ' empty columns are tolerated.
            For lintCount As Integer = 1 To rzControlData.Count - 1
                If rzControlData.Item(lintCount).Trim <> "" Then
                    Throw (New ControlDataException("Unexpected control data: " & rzControlData.Item(lintCount)))
                End If
            Next
        End If

    End Sub
    '-----------------------------------------------------------------------------------------------------------
    Public Overrides Function ProcessDataRow(ByVal rzValues As Strings) As Integer
        'Return the number of expected number of columns
        'With defaulted values
        'Arguments: none
        'Process
        'Create User specifying additional Groups and Roles

        Dim lintReturnValue As Integer

        Dim lstrUserID As String
        Dim lstrFirstName As String
        Dim lstrSurname As String
        Dim lstrEmailAddress As String
        Dim lblnIsAdmin As Boolean
        Dim lblnCanLogon As Boolean
        Dim lblnIsReadOnly As Boolean
        Dim lstrUserPassword As String

        '-----------------------------------------------------------------------------------------------------

        If rzValues.Count < 8 Then
            MessageLog.WriteLine("> Invalid number of columns. Expected at least 8 but found " & rzValues.Count)
            ' The same 8 is returned for every rejected value below, and only results up to 4 are
            ' later treated as a created user.
            Return 8
        End If

        lstrUserID = rzValues.Item(0)
        lstrFirstName = rzValues.Item(1)
        lstrSurname = rzValues.Item(2)
        lstrEmailAddress = rzValues.Item(3)

        'Can use defaulted values for these

        lblnIsAdmin = False
        If rzValues.Item(4) <> "" Then
            Try
                ' Assigning text to a Boolean uses VB conversion: "True" or "False" in any case
                ' and numeric text are accepted ("0" is False, any other number True), while other
                ' text, including a lone space, throws and rejects the row.
                lblnIsAdmin = rzValues.Item(4)
            Catch ex As Exception
                MessageLog.WriteLine("> Invalid value '" & rzValues.Item(4) & "' in column 5 (Is User Administrator?).")
                Return 8
            End Try
        End If

        lblnCanLogon = True
        If rzValues.Item(5) <> "" Then
            Try
                lblnCanLogon = rzValues.Item(5)
            Catch ex As Exception
                MessageLog.WriteLine("> Invalid value '" & rzValues.Item(5) & "' in column 6 (Can User Logon?).")
                Return 8
            End Try
        End If

        lblnIsReadOnly = False
        If rzValues.Item(6) <> "" Then
            Try
                lblnIsReadOnly = rzValues.Item(6)
            Catch ex As Exception
                MessageLog.WriteLine("> Invalid value '" & rzValues.Item(6) & "' in column 7 (Read Only User?).")
                Return 8
            End Try
        End If

        lstrUserPassword = rzValues.Item(7)

        ' Read-only wins over logon: IsReadOnly True gives ReadOnly even when CanLogon is False,
        ' otherwise CanLogon picks Standard or None.
        Dim lobjUser As New User("", lstrUserID, lstrFirstName, lstrSurname, lstrEmailAddress, lblnIsAdmin, True, _
                                 IIf(lblnIsReadOnly, User.eAccessLevel.ReadOnly, IIf(lblnCanLogon, User.eAccessLevel.Standard, User.eAccessLevel.None)), 0)

        Dim lobjMemberPrivs As New MemberPrivileges

        'Now process any group memberships
        If rzValues.Count > 7 Then
            ' Each column from index 8 (sheet column 9) on holds one role|group pair, and blank
            ' columns are skipped.
            For lintCount As Integer = 8 To rzValues.Count - 1
                If rzValues.Item(lintCount).Trim <> "" Then
                    Dim lstrValues() As String = Split(rzValues.Item(lintCount), "|")
                    ' "Editor|Sales" splits into two parts, but "Editor" alone gives one and
                    ' "a|b|c" gives three, and either rejects the whole row.
                    If lstrValues.Count <> 2 Then
                        MessageLog.WriteLine("> Invalid Group Membership in column " & lintCount + 1 & " '" & rzValues.Item(lintCount) & "'. Format: role|group")
                        Return 8
                    End If
                    Dim lstrRole As String = FindRole(lstrValues(0))
                    If lstrRole = "" Then
                        MessageLog.WriteLine("> Invalid Role in column " & lintCount + 1 & " '" & lstrValues(0) & "'. Expected Role name or object id")
                        Return 8
                    End If
                    Dim lstrGroup As String = FindGroup(lstrValues(1))
                    If lstrGroup = "" Then
                        MessageLog.WriteLine("> Invalid Group in column " & lintCount + 1 & " '" & lstrValues(1) & "'. Expected Group name or object id")
                        Return 8
                    End If
                    ' Both values are resolved object IDs at this point, not the names typed in
                    ' the sheet.
                    lobjMemberPrivs.GroupMemberships.Add(lstrGroup, lstrRole)
                End If
            Next
        End If

        If Me.LogLevel = LogLevel.Debug Then
            Dim lzLog As New Strings
            lzLog.Add("Userid=" & lstrUserID)
            lzLog.Add("Firstname=" & lstrFirstName)
            lzLog.Add("Surname=" & lstrSurname)
            lzLog.Add("Email=" & lstrEmailAddress)
            lzLog.Add("Admin?=" & lblnIsAdmin)
            lzLog.Add("Logon?=" & lblnCanLogon)
            lzLog.Add("ReadOnly?=" & lblnIsReadOnly)
            ' The password itself is never logged: a non-empty one shows as asterisks, an empty
            ' one as nothing.
            lzLog.Add("Password=" & If(lstrUserPassword <> "", "********", ""))
            lzLog.Add("Surname=" & lstrSurname)
            For Each lobjMemb As GroupMembership In lobjMemberPrivs.GroupMemberships
                For Each lstrRole As String In lobjMemb.Roles
                    ' Converts the stored group and role IDs back to names for the log line.
                    lzLog.Add("Group Membership=" & gzSession.Cache.Groups.Item(lobjMemb.GroupObjectID).Name & "/" & gzSession.Cache.Roles.Item(lstrRole).Name)
                Next
            Next
            MessageLog.WriteLine("Values: " & lzLog.ToString(" "))
        End If

        lintReturnValue = 0
        ' In validate mode the row is still fully parsed and its roles and groups resolved, but
        ' nothing is created and 0 is returned.
        If Not Me.IsValidate Then
            Dim lzErrorInfo As New ErrorInfo
            lintReturnValue = gzSession.CreateUser(lobjUser, lobjMemberPrivs, lstrUserPassword, Nothing, lzErrorInfo)

            If lintReturnValue > 0 Then MessageLog.WriteLine("> " & lzErrorInfo.ToString)

            ' A result of 4 logs both the error info and the created line, while 8 logs only the
            ' error; LogLevel compares numerically, so only Debug and Info settings report
            ' creations.
            If lintReturnValue <= 4 AndAlso Me.LogLevel <= LogLevel.Info Then
                MessageLog.WriteLine("> Created User: " & lobjUser.Userid)
            End If
        End If

        Return lintReturnValue

    End Function

    ''' <summary>
    ''' An exact object ID match wins first. Otherwise the first cached group whose name matches
    ''' ignoring case is used, so "sales" finds "Sales". An empty string means not found, which
    ''' ProcessDataRow reports as an invalid group.
    ''' </summary>
    Private Function FindGroup(ByVal rstrGrpObjIdOrName As String) As String

        'Given a value from the spreadsheet try to find the Group object id.  This function expects formatted 
        'values to be exact objectid or name (i.e. no wildcard match and is case insensitive).

        If gzSession.Cache.Groups.Exists(rstrGrpObjIdOrName) Then Return rstrGrpObjIdOrName

        'So it's a name.
        For Each lobjGroup As Group In gzSession.Cache.Groups
            If lobjGroup.Name.ToUpper = rstrGrpObjIdOrName.ToUpper Then
                Return lobjGroup.ObjectID
            End If
        Next

        Return ""

    End Function
    ''' <summary>
    ''' Uses the same order as FindGroup: exact ID first, then the first case-insensitive name
    ''' match, else an empty string.
    ''' </summary>
    Private Function FindRole(ByVal rstrRoleObjIdOrName As String) As String

        'Given a value from the spreadsheet try to find the Role object id.  This function expects formatted 
        'values to be exact objectid or name (i.e. no wildcard match and is case insensitive).

        If gzSession.Cache.Roles.Exists(rstrRoleObjIdOrName) Then Return rstrRoleObjIdOrName

        'So it's a name.
        For Each lobjRole As Role In gzSession.Cache.Roles
            If lobjRole.Name.ToUpper = rstrRoleObjIdOrName.ToUpper Then
                Return lobjRole.ObjectID
            End If
        Next

        Return ""

    End Function

End Class
