' Stands in for the host program's API (ZalvaRen.Cimera.Common): the client's cache of the repository's definitions.
Imports System.Text.RegularExpressions

Namespace ZalvaRen.Cimera.Common

    Public Class ItemTypeCollection
        Inherits CimeraCollection(Of ItemType)

        ''' <summary>
        ''' The type followed by its parent, its parent's parent and so on.
        ''' </summary>
        Public Function GetAncestors(ByVal rstrObjectID As String) As Strings
            Dim lzIDs As New Strings
            Dim lstrID As String = rstrObjectID
            While lstrID <> "" AndAlso Exists(lstrID)
                lzIDs.Add(lstrID)
                lstrID = Item(lstrID).ParentObjectID
            End While
            Return lzIDs
        End Function

        ''' <summary>
        ''' The type and every type below it.
        ''' </summary>
        Public Function GetDescendents(ByVal rstrObjectID As String) As Strings
            Dim lzIDs As New Strings
            For Each lzType As ItemType In Me
                If GetAncestors(lzType.ObjectID).Contains(rstrObjectID) Then lzIDs.Add(lzType.ObjectID)
            Next
            Return lzIDs
        End Function

        Public ReadOnly Property BuiltItemTypes() As IEnumerable(Of ItemType)
            Get
                Return Me
            End Get
        End Property
    End Class

    Public Class BucketCollection
        Inherits CimeraCollection(Of Bucket)

        Public Function GetAllBucketsForType(ByVal rstrItemTypeID As String) As List(Of Bucket)
            Return Me.Where(Function(rzBucket) rzBucket.ItemTypeIDs.Contains(rstrItemTypeID)).ToList
        End Function
    End Class

    Public Class ValidLinkCollection
        Inherits CimeraCollection(Of ValidLink)

        ''' <summary>
        ''' The keys of the valid links that items of the given types may make: P1 keys where a
        ''' type is allowed on part 1, P2 keys where it is allowed on part 2. CIStem asks for items
        ''' and stems, CI for versions. No caller asks for the types below the given ones.
        ''' </summary>
        Public Function GetAllValidLinksKeysReferencingItemTypes(ByVal rzItemTypeIDs As Strings, ByVal rzObjectType As ge_BasicObjectType, _
                                                                 ByVal rzCache As Cache, ByVal rblnIncludeDescendents As Boolean) As KeyList
            Dim lzKeys As New KeyList
            For Each lzValidLink As ValidLink In Me
                If PartAllows(lzValidLink.Part1, rzItemTypeIDs, rzObjectType) Then lzKeys.Add(lzValidLink.GetKey(ValidLink.eDirection.Part1to2))
                If PartAllows(lzValidLink.Part2, rzItemTypeIDs, rzObjectType) Then lzKeys.Add(lzValidLink.GetKey(ValidLink.eDirection.Part2to1))
            Next
            Return lzKeys
        End Function

        Private Shared Function PartAllows(ByVal rzPart As ValidLinkPart, ByVal rzTypeIDs As Strings, ByVal rzObjectType As ge_BasicObjectType) As Boolean
            Return rzPart.ValidLinkTypes.Any(Function(rzCriteria) rzTypeIDs.Contains(rzCriteria.CITypeID) AndAlso _
                (rzCriteria.CIObjType = CIObject.CIObjectType.CIVersion) = (rzObjectType = ge_BasicObjectType.CI))
        End Function

        Public Function GetValidLinkFromKey(ByVal rstrKey As String) As ValidLinkAndDirection
            Return New ValidLinkAndDirection With {.ValidLink = Item(ValidLink.ExtractIDfromValidLinkKey(rstrKey)), _
                                                   .Direction = ValidLink.ExtractDirectionfromValidLinkKey(rstrKey)}
        End Function
    End Class

    ''' <summary>
    ''' The repository's definitions as the client holds them, and the names a user reads for ids.
    ''' </summary>
    Public Class Cache
        Public ReadOnly Property CITypes As New ItemTypeCollection
        Public ReadOnly Property Groups As New CimeraCollection(Of Group)
        Public ReadOnly Property Roles As New CimeraCollection(Of Role)
        Public ReadOnly Property Users As New UserCollection
        Public ReadOnly Property Statuses As New CimeraCollection(Of Status)
        Public ReadOnly Property Buckets As New BucketCollection
        Public ReadOnly Property LifeCycles As New CimeraCollection(Of LifeCycle)
        Public ReadOnly Property Links As New CimeraCollection(Of Link)
        Public ReadOnly Property ValidLinks As New ValidLinkCollection

        ''' <summary>
        ''' The name of whatever the id names (an item type, field, bucket, status, group, role,
        ''' user, link or valid link), or Nothing.
        ''' </summary>
        Private Function FindName(ByVal rstrID As String) As String
            For Each lzCollection As IEnumerable(Of NamedObject) In New IEnumerable(Of NamedObject)() {CITypes, Buckets, Statuses, Groups, Roles, Users, Links, ValidLinks, LifeCycles}
                Dim lzFound As NamedObject = lzCollection.FirstOrDefault(Function(rzObject) rzObject.ObjectID = rstrID)
                If lzFound IsNot Nothing Then Return lzFound.Name
            Next
            For Each lzFields As FieldDefCollection In CITypes.SelectMany(Function(rzType) {rzType.CIFields, rzType.CIVFields}).Concat(Links.Select(Function(rzLink) rzLink.Fields))
                If lzFields.Exists(rstrID) Then Return lzFields(rstrID).Name
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The text with every id in it that the cache knows replaced by its name.
        ''' </summary>
        Public Function ResolveObjectReferences(ByVal rstrText As String) As String
            Return Regex.Replace(rstrText, "\b[A-Z]{2,3}:[A-Z0-9_$]+", Function(rzMatch) If(FindName(rzMatch.Value), rzMatch.Value))
        End Function

        ''' <summary>
        ''' A stored value as a user reads it: a bucket, status or group id becomes its name, a user
        ''' id the user's full name, "GRP:.../USR:..." the group's name and the user's full name
        ''' joined by "/", and a group without a user ("GRP:.../") the group's name alone. Anything
        ''' else stays.
        ''' </summary>
        Public Overloads Function ToString(ByVal rstrValue As String) As String
            Dim lzParts() As String = rstrValue.Split("/"c)
            If lzParts.Length = 2 AndAlso Groups.Exists(lzParts(0)) AndAlso (lzParts(1) = "" OrElse Users.Exists(lzParts(1))) Then
                Return Groups(lzParts(0)).Name & If(lzParts(1) = "", "", "/" & Users(lzParts(1)).FullName)
            End If
            If Buckets.Exists(rstrValue) Then Return Buckets(rstrValue).Name
            If Statuses.Exists(rstrValue) Then Return Statuses(rstrValue).Name
            If Groups.Exists(rstrValue) Then Return Groups(rstrValue).Name
            If Users.Exists(rstrValue) Then Return Users(rstrValue).FullName
            Return rstrValue
        End Function
    End Class

End Namespace
