' Stands in for the host program's API (ZalvaRen.Cimera.Common): item types, fields, statuses, buckets, groups, roles, users and links.
Namespace ZalvaRen.Cimera.Common

    ''' <summary>
    ''' Anything the cache holds under an object id; it reads as its name.
    ''' </summary>
    Public MustInherit Class NamedObject
        Public Property ObjectID As String
        Public Property Name As String

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class ItemType
        Inherits NamedObject

        Public Property IsVersionable As Boolean
        Public Property LifeCycleObjectID As String
        Public Property ParentObjectID As String
        Public ReadOnly Property CIFields As New FieldDefCollection
        Public ReadOnly Property CIVFields As New FieldDefCollection
        Public ReadOnly Property CIDisplayItems As New FormDisplayItemCollection
        Public ReadOnly Property CIVDisplayItems As New FormDisplayItemCollection
    End Class

    ''' <summary>
    ''' The kind of data a field holds. Where ItemController and Form_DataEditor name the same kind
    ''' of field, the two names are one value.
    ''' </summary>
    Public Enum FieldFormat
        RECORDID
        INCREMENTAL_ID
        RELATIONSHIP
        OPTION_LIST
        WHOLE_NUMBER
        REAL_NUMBER
        YES_NO
        DATE_TIME
        ' Plain text and memo fields.
        TEXT
    End Enum

    Public Class FieldDef

        Public Enum FieldType
            Alphanumeric
            U_DATA_MEMO_JOURNAL
            U_DATA_MEMO_UNLIMITED
            U_DATA_BUCKET
            Bucket = U_DATA_BUCKET
            U_DATA_LIFECYCLE_STATUS
            Status = U_DATA_LIFECYCLE_STATUS
            U_DATA_GROUP
            Group = U_DATA_GROUP
            U_DATA_USER
            User = U_DATA_USER
            U_DATA_GROUP_USER
            GroupUser = U_DATA_GROUP_USER
            U_DATA_GROUP_OPTIONAL_USER
            GroupUserOptional = U_DATA_GROUP_OPTIONAL_USER
            DATESTAMP
            Date_ = DATESTAMP
            TIMESTAMP
            Time_ = TIMESTAMP
            DATETIME
            DateTime_ = DATETIME
            YES_NO
            [Boolean] = YES_NO
            OPTION_LIST
            OptionSetSingle = OPTION_LIST
            U_DATA_TERRITORY_NAMES
            OptionSetMulti = U_DATA_TERRITORY_NAMES
        End Enum

        Public Property ID As String
        Public Property Name As String
        Public Property Type As FieldType
        Public Property Format As FieldFormat
        Friend ReadOnly Property Options As New Strings

        ''' <summary>
        ''' The values an option set offers, in the repository's spelling.
        ''' </summary>
        Public Function GetRangeSelectionList() As Strings
            Return Options
        End Function
    End Class

    ''' <summary>
    ''' A field's label on the item form.
    ''' </summary>
    Public Class FormDisplayItem
        Public Property DisplayItemLabelTextOrLabelText As String
    End Class

    Public Class LifeCycle
        Inherits NamedObject

        Public Property InitialStatusObjectID As String
        Friend ReadOnly Property StatusIDs As New Strings

        Public Function GetAllStatusIDs() As Strings
            Return StatusIDs
        End Function
    End Class

    Public Class Status
        Inherits NamedObject
    End Class

    Public Class Bucket
        Inherits NamedObject

        ''' <summary>
        ''' The item types whose items may be stored in this bucket.
        ''' </summary>
        Friend ReadOnly Property ItemTypeIDs As New Strings
    End Class

    Public Class Group
        Inherits NamedObject

        Public Property IsWorkflow As Boolean
    End Class

    Public Class Role
        Inherits NamedObject
    End Class

    Public Class User
        Inherits NamedObject

        Public Enum eAccessLevel
            None
            [ReadOnly]
            Standard
        End Enum

        Public ReadOnly Property Userid As String
        Public ReadOnly Property FullName As String
        Public ReadOnly Property IsAdministrator As Boolean
        Public ReadOnly Property IsEnabled As Boolean
        Friend ReadOnly Property Email As String
        Friend ReadOnly Property AccessLevel As eAccessLevel

        ''' <summary>
        ''' The full name joins the first name and the surname. The last argument carries the
        ''' host's account options, which this stand-in does not use.
        ''' </summary>
        Public Sub New(ByVal rstrObjectID As String, ByVal rstrUserid As String, ByVal rstrFirstName As String, _
                       ByVal rstrSurname As String, ByVal rstrEmail As String, ByVal rblnIsAdministrator As Boolean, _
                       ByVal rblnIsEnabled As Boolean, ByVal rzAccessLevel As eAccessLevel, ByVal rintOptions As Integer)
            ObjectID = rstrObjectID
            Userid = rstrUserid
            FullName = (rstrFirstName & " " & rstrSurname).Trim
            Name = FullName
            Email = rstrEmail
            IsAdministrator = rblnIsAdministrator
            IsEnabled = rblnIsEnabled
            AccessLevel = rzAccessLevel
        End Sub
    End Class

    Public Class MemberPrivileges
        Public ReadOnly Property GroupMemberships As New GroupMembershipCollection
    End Class

    ''' <summary>
    ''' A user's roles on one group.
    ''' </summary>
    Public Class GroupMembership
        Public Property GroupObjectID As String
        Public ReadOnly Property Roles As New Strings
    End Class

    Public Class GroupMembershipCollection
        Inherits CimeraCollection(Of GroupMembership)

        ''' <summary>
        ''' Adds a role on a group; a second role on the same group joins the first membership.
        ''' </summary>
        Public Overloads Sub Add(ByVal rstrGroupObjectID As String, ByVal rstrRoleObjectID As String)
            If Not Exists(rstrGroupObjectID) Then
                MyBase.Add(rstrGroupObjectID, New GroupMembership With {.GroupObjectID = rstrGroupObjectID})
            End If
            If Not Item(rstrGroupObjectID).Roles.Contains(rstrRoleObjectID) Then
                Item(rstrGroupObjectID).Roles.Add(rstrRoleObjectID)
            End If
        End Sub

        Public Function GetGroups() As Strings
            Dim lzGroups As New Strings
            For Each lzMembership As GroupMembership In Me
                lzGroups.Add(lzMembership.GroupObjectID)
            Next
            Return lzGroups
        End Function
    End Class

    ''' <summary>
    ''' A kind of link between items, with the fields that a link of this kind carries.
    ''' </summary>
    Public Class Link
        Inherits NamedObject

        Public ReadOnly Property Fields As New FieldDefCollection
    End Class

    ''' <summary>
    ''' Which item types a link may join. Its keys (VLK:id:P1, VLK:id:P2) say from which part the
    ''' link is made.
    ''' </summary>
    Public Class ValidLink
        Inherits NamedObject

        Public Enum eDirection
            Part1to2 = 1
            Part2to1 = 2
        End Enum

        Public Property LinkObjectID As String
        Public ReadOnly Property Part1 As New ValidLinkPart
        Public ReadOnly Property Part2 As New ValidLinkPart

        Friend Function GetKey(ByVal rzDirection As eDirection) As String
            Return "VLK:" & ObjectID & If(rzDirection = eDirection.Part1to2, ":P1", ":P2")
        End Function

        Public Shared Function ExtractIDfromValidLinkKey(ByVal rstrKey As String) As String
            Return rstrKey.Substring(4, rstrKey.LastIndexOf(":"c) - 4)
        End Function

        Public Shared Function ExtractDirectionfromValidLinkKey(ByVal rstrKey As String) As eDirection
            Return If(rstrKey.EndsWith(":P2"), eDirection.Part2to1, eDirection.Part1to2)
        End Function
    End Class

    Public Class ValidLinkPart
        Public ReadOnly Property ValidLinkTypes As New ValidLinkTypes
    End Class

    Public Class ValidLinkTypes
        Inherits List(Of ValidTypeCriteria)
    End Class

    ''' <summary>
    ''' An item type, and the kind of object of that type, allowed on one side of a valid link.
    ''' </summary>
    Public Class ValidTypeCriteria
        Public Property CITypeID As String
        Public Property CIObjType As CIObject.CIObjectType
    End Class

    Public Class ValidLinkAndDirection
        Public Property ValidLink As ValidLink
        Public Property Direction As ValidLink.eDirection
    End Class

End Namespace
