' Stands in for the host program's API (ZalvaRen.Cimera.Common): the session with the host's server, kept in memory and loaded from a repository file.
Namespace ZalvaRen.Cimera.Common

    Public Enum CimeraPlugInResults
        cpiOK = 0
        cpiError = 4
        cpiDataMissing = 16
    End Enum

    ''' <summary>
    ''' What went wrong, for the caller and the error dialog. ToString gives the message.
    ''' </summary>
    Public Class ErrorInfo
        Public Property Message As String = ""
        Public Property Detail As String = ""
        Public Property RC As Integer
        Public Property SubCode As Integer

        Public Overrides Function ToString() As String
            Return Message
        End Function
    End Class

    ''' <summary>
    ''' Why a change was made, when the caller gives a reason.
    ''' </summary>
    Public Class ReasonInfo
    End Class

    ''' <summary>
    ''' The server's side of a session, in memory: the repository file's definitions (Cache), its
    ''' items and the users' group memberships. Each accepted change writes one line to standard
    ''' output.
    ''' </summary>
    Public Class Session

        Private Const mintRefused As Integer = 8
        Private mzItems As New List(Of CIObject)
        Private mzPrivileges As New Dictionary(Of String, MemberPrivileges)
        Private mintNextItem As Integer = 1
        Private mintNextUser As Integer = 1

        Public ReadOnly Property Cache As New Cache

        Public Sub New(ByVal rstrRepositoryPath As String)
            LoadRepository(XDocument.Load(rstrRepositoryPath).Root)
        End Sub

#Region " Items "
        ''' <summary>
        ''' Stores a new item under a new object id, with its created and updated times; an item
        ''' without a status takes its life cycle's initial status. Refuses an
        ''' item without a name, one whose bucket is missing or does not serve its type, and one
        ''' linking to an item that does not exist.
        ''' </summary>
        Public Function CreateCI(ByVal rzCI As CIObject, ByVal rzReason As ReasonInfo, ByVal rzErrInfo As ErrorInfo) As Integer
            Dim lstrBucket As String = rzCI.GetValue("FLD:O$CIBUCKET")
            If rzCI.GetValue("FLD:A$CINAME").Trim = "" Then Return Refuse(rzErrInfo, "The item has no name (FLD:A$CINAME)")
            If Not Cache.Buckets.Exists(lstrBucket) Then Return Refuse(rzErrInfo, "Bucket '" & lstrBucket & "' does not exist")
            If Not Cache.Buckets(lstrBucket).ItemTypeIDs.Contains(rzCI.CIType) Then
                Return Refuse(rzErrInfo, "Bucket '" & Cache.Buckets(lstrBucket).Name & "' does not hold items of type '" & rzCI.CIType & "'")
            End If
            For Each lzLink As CILink In rzCI.LinkSets
                If FindItem(lzLink.ToObjectID) Is Nothing Then Return Refuse(rzErrInfo, "Linked item '" & lzLink.ToObjectID & "' does not exist")
            Next

            Dim lstrNow As String = New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.ServerLocal).ToString
            rzCI.SetValue("FLD:A$CIOBJID", "CI:" & mintNextItem.ToString("000000"))
            rzCI.SetValue("FLD:A$CICREATED", lstrNow)
            rzCI.SetValue("FLD:A$CIUPDATED", lstrNow)
            If rzCI.ObjType = CIObject.CIObjectType.NonVersionableCI AndAlso rzCI.GetValue("FLD:O$CISTATUS") = "" Then
                rzCI.SetValue("FLD:O$CISTATUS", Cache.LifeCycles(Cache.CITypes(rzCI.CIType).LifeCycleObjectID).InitialStatusObjectID)
            End If
            mintNextItem += 1
            mzItems.Add(rzCI.Copy)
            Report("CreateCI", rzCI.ObjectID & " " & Cache.ResolveObjectReferences(rzCI.ToObjectSpec.ToString("; ")))
            Return 0
        End Function

        ''' <summary>
        ''' Hands out a copy of the stored item, holding every field of its type.
        ''' </summary>
        Public Function GetCIForUpdate(ByVal rstrObjectID As String, ByRef rzCI As CIObject, ByVal rzErrInfo As ErrorInfo) As Integer
            Dim lzStored As CIObject = FindItem(rstrObjectID)
            If lzStored Is Nothing Then Return Refuse(rzErrInfo, "Item '" & rstrObjectID & "' does not exist")
            rzCI = lzStored.Copy
            Dim lzType As ItemType = Cache.CITypes(rzCI.CIType)
            For Each lzField As FieldDef In If(rzCI.ObjType = CIObject.CIObjectType.CIVersion, lzType.CIVFields, lzType.CIFields)
                If Not rzCI.Fields.Exists(lzField.ID) Then rzCI.SetValue(lzField.ID, "")
            Next
            Return 0
        End Function

        ''' <summary>
        ''' Writes the copy's fields back to the stored item and sets its updated time.
        ''' </summary>
        Public Function UpdateCI(ByVal rzCI As CIObject, ByVal rzReason As ReasonInfo, ByVal rzErrInfo As ErrorInfo) As Integer
            Dim lzStored As CIObject = FindItem(rzCI.ObjectID)
            If lzStored Is Nothing Then Return Refuse(rzErrInfo, "Item '" & rzCI.ObjectID & "' does not exist")
            For Each lzField As FieldData In rzCI.Fields
                lzStored.SetValue(lzField.ID, lzField.Value)
            Next
            lzStored.SetValue("FLD:A$CIUPDATED", New CimeraDateTime(Now, CimeraDateTime.TimeZoneMode.ServerLocal).ToString)
            Report("UpdateCI", lzStored.ObjectID & " " & Cache.ResolveObjectReferences(lzStored.ToObjectSpec.ToString("; ")))
            Return 0
        End Function

        ''' <summary>
        ''' Fills the live objects with copies of the stored items that meet the query.
        ''' </summary>
        Public Function Query(ByVal rzQuery As CIQuery, ByVal rzLiveObjects As LiveObjects, ByVal rzErrInfo As ErrorInfo) As Integer
            For Each lzCI As CIObject In mzItems
                If rzQuery.IsMetBy(lzCI) Then rzLiveObjects.Add(lzCI.Copy)
            Next
            Return 0
        End Function

        Private Function FindItem(ByVal rstrObjectID As String) As CIObject
            Return mzItems.FirstOrDefault(Function(rzCI) rzCI.ObjectID = rstrObjectID)
        End Function
#End Region

#Region " Users "
        ''' <summary>
        ''' Adds the user, under a new object id, and its group memberships. A Userid already in use,
        ''' in any letter case, is refused.
        ''' </summary>
        Public Function CreateUser(ByVal rzUser As User, ByVal rzPrivileges As MemberPrivileges, ByVal rstrPassword As String, _
                                   ByVal rzReason As ReasonInfo, ByVal rzErrInfo As ErrorInfo) As Integer
            If Cache.Users.Any(Function(rzOld) String.Equals(rzOld.Userid, rzUser.Userid, StringComparison.OrdinalIgnoreCase)) Then
                Return Refuse(rzErrInfo, "Userid '" & rzUser.Userid & "' is already in use")
            End If
            Do
                rzUser.ObjectID = "USR:" & mintNextUser.ToString("0000")
                mintNextUser += 1
            Loop While Cache.Users.Exists(rzUser.ObjectID)
            Cache.Users.Add(rzUser.ObjectID, rzUser)
            mzPrivileges(rzUser.ObjectID) = rzPrivileges

            Dim lzMemberships As New Strings
            For Each lzMembership As GroupMembership In rzPrivileges.GroupMemberships
                lzMemberships.Add(lzMembership.Roles.ToString("+") & "|" & lzMembership.GroupObjectID)
            Next
            Report("CreateUser", rzUser.ObjectID & " " & Cache.ResolveObjectReferences(rzUser.Userid & "; " & rzUser.FullName & "; " & rzUser.Email & _
                   "; administrator=" & rzUser.IsAdministrator & "; access=" & rzUser.AccessLevel.ToString & "; password " & _
                   If(rstrPassword = "", "none", "set") & "; " & lzMemberships.ToString(", ")))
            Return 0
        End Function

        ''' <summary>
        ''' The users who hold any role on the group.
        ''' </summary>
        Public Function GetUsersWithRoleOnGroup(ByVal rstrGroupObjectID As String, ByRef rzUsers As UserCollection, ByVal rzErrInfo As ErrorInfo) As Integer
            rzUsers = New UserCollection
            For Each lzUser As User In Cache.Users
                Dim lzMemberships As GroupMembershipCollection = GetMemberPrivileges(lzUser.ObjectID).GroupMemberships
                If lzMemberships.Exists(rstrGroupObjectID) AndAlso lzMemberships(rstrGroupObjectID).Roles.Count > 0 Then
                    rzUsers.Add(lzUser.ObjectID, lzUser)
                End If
            Next
            Return 0
        End Function

        ''' <summary>
        ''' The user's group memberships, as the host hands them to a plug-in.
        ''' </summary>
        Public Function GetMemberPrivileges(ByVal rstrUserObjectID As String) As MemberPrivileges
            If Not mzPrivileges.ContainsKey(rstrUserObjectID) Then mzPrivileges(rstrUserObjectID) = New MemberPrivileges
            Return mzPrivileges(rstrUserObjectID)
        End Function
#End Region

        Private Function Refuse(ByVal rzErrInfo As ErrorInfo, ByVal rstrMessage As String) As Integer
            rzErrInfo.Message = rstrMessage
            rzErrInfo.RC = mintRefused
            Return mintRefused
        End Function

        Private Shared Sub Report(ByVal rstrAction As String, ByVal rstrWhat As String)
            Console.WriteLine(rstrAction & ": " & rstrWhat)
        End Sub

#Region " Repository file "
        ''' <summary>
        ''' Reads the repository file's elements in order, so a definition can refer to the ones
        ''' before it (an item type to its parent, whose fields it inherits).
        ''' </summary>
        Private Sub LoadRepository(ByVal rzRoot As XElement)
            For Each lzElement As XElement In rzRoot.Elements
                Dim lstrID As String = CStr(lzElement.Attribute("ObjectID"))
                Dim lstrName As String = CStr(lzElement.Attribute("Name"))
                Select Case lzElement.Name.LocalName
                    Case "Status"
                        Cache.Statuses.Add(lstrID, New Status With {.ObjectID = lstrID, .Name = lstrName})
                    Case "LifeCycle"
                        Dim lzLifeCycle As New LifeCycle With {.ObjectID = lstrID, .Name = lstrName, .InitialStatusObjectID = CStr(lzElement.Attribute("InitialStatus"))}
                        AddAll(lzLifeCycle.StatusIDs, lzElement.Attribute("Statuses"))
                        Cache.LifeCycles.Add(lstrID, lzLifeCycle)
                    Case "Bucket"
                        Dim lzBucket As New Bucket With {.ObjectID = lstrID, .Name = lstrName}
                        AddAll(lzBucket.ItemTypeIDs, lzElement.Attribute("ItemTypes"))
                        Cache.Buckets.Add(lstrID, lzBucket)
                    Case "Group"
                        Cache.Groups.Add(lstrID, New Group With {.ObjectID = lstrID, .Name = lstrName, .IsWorkflow = CBool(lzElement.Attribute("IsWorkflow"))})
                    Case "Role"
                        Cache.Roles.Add(lstrID, New Role With {.ObjectID = lstrID, .Name = lstrName})
                    Case "User"
                        Cache.Users.Add(lstrID, New User(lstrID, CStr(lzElement.Attribute("Userid")), CStr(lzElement.Attribute("FirstName")), _
                                                         CStr(lzElement.Attribute("Surname")), CStr(lzElement.Attribute("Email")), _
                                                         CBool(lzElement.Attribute("IsAdministrator")), CBool(lzElement.Attribute("IsEnabled")), _
                                                         User.eAccessLevel.Standard, 0))
                        For Each lzMembership As XElement In lzElement.Elements("Membership")
                            GetMemberPrivileges(lstrID).GroupMemberships.Add(CStr(lzMembership.Attribute("Group")), CStr(lzMembership.Attribute("Role")))
                        Next
                    Case "ItemType"
                        LoadItemType(lzElement, lstrID, lstrName)
                    Case "Link"
                        Dim lzLink As New Link With {.ObjectID = lstrID, .Name = lstrName}
                        For Each lzField As XElement In lzElement.Elements("Field")
                            lzLink.Fields.Add(CStr(lzField.Attribute("ID")), LoadFieldDef(lzField))
                        Next
                        Cache.Links.Add(lstrID, lzLink)
                    Case "ValidLink"
                        Dim lzValidLink As New ValidLink With {.ObjectID = lstrID, .Name = lstrName, .LinkObjectID = CStr(lzElement.Attribute("Link"))}
                        LoadValidLinkPart(lzValidLink.Part1, lzElement.Elements("Part1"))
                        LoadValidLinkPart(lzValidLink.Part2, lzElement.Elements("Part2"))
                        Cache.ValidLinks.Add(lstrID, lzValidLink)
                    Case "Item"
                        LoadItem(lzElement, lstrID)
                End Select
            Next
        End Sub

        Private Shared Sub AddAll(ByVal rzTarget As Strings, ByVal rzList As XAttribute)
            If rzList Is Nothing Then Exit Sub
            For Each lstrValue As String In rzList.Value.Split("|"c)
                rzTarget.Add(lstrValue)
            Next
        End Sub

        Private Sub LoadItemType(ByVal rzElement As XElement, ByVal rstrID As String, ByVal rstrName As String)
            Dim lzType As New ItemType With {.ObjectID = rstrID, .Name = rstrName, .IsVersionable = CBool(rzElement.Attribute("IsVersionable")), _
                                             .LifeCycleObjectID = CStr(rzElement.Attribute("LifeCycle")), .ParentObjectID = If(CStr(rzElement.Attribute("Parent")), "")}
            If Cache.CITypes.Exists(lzType.ParentObjectID) Then
                Dim lzParent As ItemType = Cache.CITypes(lzType.ParentObjectID)
                For Each lzField As FieldDef In lzParent.CIFields
                    lzType.CIFields.Add(lzField.ID, lzField)
                    If lzParent.CIDisplayItems.Exists(lzField.ID) Then lzType.CIDisplayItems.Add(lzField.ID, lzParent.CIDisplayItems(lzField.ID))
                Next
                For Each lzField As FieldDef In lzParent.CIVFields
                    lzType.CIVFields.Add(lzField.ID, lzField)
                    If lzParent.CIVDisplayItems.Exists(lzField.ID) Then lzType.CIVDisplayItems.Add(lzField.ID, lzParent.CIVDisplayItems(lzField.ID))
                Next
            End If
            For Each lzField As XElement In rzElement.Elements
                Dim lblnVersion As Boolean = lzField.Name.LocalName = "VersionField"
                Dim lstrFieldID As String = CStr(lzField.Attribute("ID"))
                If lblnVersion Then lzType.CIVFields.Add(lstrFieldID, LoadFieldDef(lzField)) Else lzType.CIFields.Add(lstrFieldID, LoadFieldDef(lzField))
                If lzField.Attribute("Label") IsNot Nothing Then
                    Dim lzDisplay As New FormDisplayItem With {.DisplayItemLabelTextOrLabelText = CStr(lzField.Attribute("Label"))}
                    If lblnVersion Then lzType.CIVDisplayItems.Add(lstrFieldID, lzDisplay) Else lzType.CIDisplayItems.Add(lstrFieldID, lzDisplay)
                End If
            Next
            Cache.CITypes.Add(rstrID, lzType)
        End Sub

        Private Shared Function LoadFieldDef(ByVal rzElement As XElement) As FieldDef
            Dim lzField As New FieldDef With {.ID = CStr(rzElement.Attribute("ID")), .Name = CStr(rzElement.Attribute("Name")), _
                .Type = CType([Enum].Parse(GetType(FieldDef.FieldType), CStr(rzElement.Attribute("Type"))), FieldDef.FieldType), _
                .Format = CType([Enum].Parse(GetType(FieldFormat), CStr(rzElement.Attribute("Format"))), FieldFormat)}
            AddAll(lzField.Options, rzElement.Attribute("Options"))
            Return lzField
        End Function

        Private Shared Sub LoadValidLinkPart(ByVal rzPart As ValidLinkPart, ByVal rzElements As IEnumerable(Of XElement))
            For Each lzElement As XElement In rzElements
                rzPart.ValidLinkTypes.Add(New ValidTypeCriteria With {.CITypeID = CStr(lzElement.Attribute("Type")), _
                    .CIObjType = CType([Enum].Parse(GetType(CIObject.CIObjectType), CStr(lzElement.Attribute("ObjType"))), CIObject.CIObjectType)})
            Next
        End Sub

        ''' <summary>
        ''' An existing item (CI: and digits), its values and its links; new ids follow the highest.
        ''' </summary>
        Private Sub LoadItem(ByVal rzElement As XElement, ByVal rstrID As String)
            Dim lzCI As CIObject = CIObject.Create(CType([Enum].Parse(GetType(CIObject.CIObjectType), CStr(rzElement.Attribute("ObjType"))), CIObject.CIObjectType), _
                                                   CStr(rzElement.Attribute("Type")))
            lzCI.SetValue("FLD:A$CIOBJID", rstrID)
            For Each lzValue As XElement In rzElement.Elements("Value")
                lzCI.SetValue(CStr(lzValue.Attribute("Field")), lzValue.Value)
            Next
            For Each lzLinkElement As XElement In rzElement.Elements("Link")
                Dim lzLink As New CILink("", ge_CILinkDetail.Standard, CStr(lzLinkElement.Attribute("ValidLink")), _
                    CType([Enum].Parse(GetType(ValidLink.eDirection), CStr(lzLinkElement.Attribute("Direction"))), ValidLink.eDirection), _
                    rstrID, CStr(lzLinkElement.Attribute("To")), "", "")
                For Each lzValue As XElement In lzLinkElement.Elements("Value")
                    lzLink.Fields.Add(New FieldData(CStr(lzValue.Attribute("Field")), "", ge_AccessLevel.Maintain, lzValue.Value))
                Next
                lzCI.LinkSets.AddLink(lzLink, False)
            Next
            mzItems.Add(lzCI)
            mintNextItem = Math.Max(mintNextItem, CInt(rstrID.Substring(3)) + 1)
        End Sub
#End Region

    End Class

End Namespace
