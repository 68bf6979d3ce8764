' Stands in for the host program's API (ZalvaRen.Cimera.Common): items, their field values and their links.
Namespace ZalvaRen.Cimera.Common

    Public Enum ge_AccessLevel
        Maintain
    End Enum

    Public Enum ge_BasicObjectType
        CI
        CIStem
    End Enum

    Public Enum ge_CIDetail
        Standard
        StemAndCurrentVersion
    End Enum

    Public Enum ge_CILinkDetail
        Standard
    End Enum

    Public Enum ge_LogLevel
        Verbose = 1
    End Enum

    Public Class FieldData
        Public ReadOnly Property ID As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property Access As ge_AccessLevel
        Public Property Value As String

        Public Sub New(ByVal rstrID As String, ByVal rstrName As String, ByVal rzAccess As ge_AccessLevel, ByVal rstrValue As String)
            ID = rstrID
            Name = rstrName
            Access = rzAccess
            Value = rstrValue
        End Sub
    End Class

    ''' <summary>
    ''' A link from an item to another item, made through a valid link in one direction.
    ''' </summary>
    Public Class CILink
        Public ReadOnly Property ValidLinkID As String
        Public ReadOnly Property Direction As ValidLink.eDirection
        Public ReadOnly Property FromObjectID As String
        Public ReadOnly Property ToObjectID As String
        Public ReadOnly Property Fields As New FieldDataCollection

        Public Sub New(ByVal rstrObjectID As String, ByVal rzDetail As ge_CILinkDetail, ByVal rstrValidLinkID As String, _
                       ByVal rzDirection As ValidLink.eDirection, ByVal rstrFromObjectID As String, ByVal rstrToObjectID As String, _
                       ByVal rstrFromVersionID As String, ByVal rstrToVersionID As String)
            ValidLinkID = rstrValidLinkID
            Direction = rzDirection
            FromObjectID = rstrFromObjectID
            ToObjectID = rstrToObjectID
        End Sub

        Friend Function Copy() As CILink
            Dim lzCopy As New CILink("", ge_CILinkDetail.Standard, ValidLinkID, Direction, FromObjectID, ToObjectID, "", "")
            For Each lzField As FieldData In Fields
                lzCopy.Fields.Add(New FieldData(lzField.ID, lzField.Name, lzField.Access, lzField.Value))
            Next
            Return lzCopy
        End Function
    End Class

    Public Class CILinkCollection
        Inherits List(Of CILink)

        ''' <summary>
        ''' Adds the link beside the item's others; no caller asks to replace them.
        ''' </summary>
        Public Sub AddLink(ByVal rzLink As CILink, ByVal rblnReplace As Boolean)
            Add(rzLink)
        End Sub
    End Class

    ''' <summary>
    ''' An item, item stem or item version. Its object id and item type are its fields
    ''' FLD:A$CIOBJID and FLD:O$CITYPE.
    ''' </summary>
    Public MustInherit Class CIObject

        Public Enum CIObjectType
            NonVersionableCI = 1
            CIStem = 2
            CIVersion = 3
            CIVEnum = CIVersion
            MultiType = 9
        End Enum

        Public ReadOnly Property Fields As New FieldDataCollection
        Public ReadOnly Property LinkSets As New CILinkCollection
        Public MustOverride ReadOnly Property ObjType As CIObjectType

        Protected Sub New(ByVal rstrCIType As String, ByVal rstrObjectID As String)
            SetValue("FLD:O$CITYPE", rstrCIType)
            If rstrObjectID <> "" Then SetValue("FLD:A$CIOBJID", rstrObjectID)
        End Sub

        Public ReadOnly Property ObjectID As String
            Get
                Return GetValue("FLD:A$CIOBJID")
            End Get
        End Property

        Public ReadOnly Property CIType As String
            Get
                Return GetValue("FLD:O$CITYPE")
            End Get
        End Property

        ''' <summary>
        ''' Item object ids are CI: followed by digits.
        ''' </summary>
        Public Shared Function IsCI(ByVal rstrValue As String) As Boolean
            Return rstrValue Like "CI:#*" AndAlso Not rstrValue.Substring(3) Like "*[!0-9]*"
        End Function

        ''' <summary>
        ''' Every value and link, as "field=value" and "valid link->item" entries.
        ''' </summary>
        Public Function ToObjectSpec() As Strings
            Dim lzSpec As New Strings
            For Each lzField As FieldData In Fields
                If lzField.Value <> "" Then lzSpec.Add(lzField.ID & "=" & lzField.Value)
            Next
            For Each lzLink As CILink In LinkSets
                lzSpec.Add(lzLink.ValidLinkID & "->" & lzLink.ToObjectID)
                For Each lzField As FieldData In lzLink.Fields
                    lzSpec.Add(lzField.ID & "=" & lzField.Value)
                Next
            Next
            Return lzSpec
        End Function

        ''' <summary>
        ''' A field's value, "" when the item lacks it.
        ''' </summary>
        Friend Function GetValue(ByVal rstrFieldID As String) As String
            If Fields.Exists(rstrFieldID) Then Return Fields(rstrFieldID).Value
            Return ""
        End Function

        Friend Sub SetValue(ByVal rstrFieldID As String, ByVal rstrValue As String)
            If Fields.Exists(rstrFieldID) Then
                Fields(rstrFieldID).Value = rstrValue
            Else
                Fields.Add(New FieldData(rstrFieldID, "", ge_AccessLevel.Maintain, rstrValue))
            End If
        End Sub

        Friend Shared Function Create(ByVal rzObjType As CIObjectType, ByVal rstrCIType As String) As CIObject
            Select Case rzObjType
                Case CIObjectType.CIStem
                    Return New CIStem(rstrCIType, "", "")
                Case CIObjectType.CIVersion
                    Return New CIVersion(rstrCIType, "")
                Case Else
                    Return New NonVersionableCI(rstrCIType, "", "", "")
            End Select
        End Function

        Friend Function Copy() As CIObject
            Dim lzCopy As CIObject = Create(ObjType, CIType)
            For Each lzField As FieldData In Fields
                lzCopy.SetValue(lzField.ID, lzField.Value)
            Next
            For Each lzLink As CILink In LinkSets
                lzCopy.LinkSets.Add(lzLink.Copy)
            Next
            Return lzCopy
        End Function
    End Class

    Public Class NonVersionableCI
        Inherits CIObject

        Public Sub New(ByVal rstrCIType As String, ByVal rstrObjectID As String, ByVal rstrStatusObjectID As String, ByVal rstrBucketObjectID As String)
            MyBase.New(rstrCIType, rstrObjectID)
            If rstrStatusObjectID <> "" Then SetValue("FLD:O$CISTATUS", rstrStatusObjectID)
            If rstrBucketObjectID <> "" Then SetValue("FLD:O$CIBUCKET", rstrBucketObjectID)
        End Sub

        Public Overrides ReadOnly Property ObjType As CIObjectType
            Get
                Return CIObjectType.NonVersionableCI
            End Get
        End Property
    End Class

    Public Class CIStem
        Inherits CIObject

        Public Sub New(ByVal rstrCIType As String, ByVal rstrObjectID As String, ByVal rstrBucketObjectID As String)
            MyBase.New(rstrCIType, rstrObjectID)
            If rstrBucketObjectID <> "" Then SetValue("FLD:O$CIBUCKET", rstrBucketObjectID)
        End Sub

        Public Overrides ReadOnly Property ObjType As CIObjectType
            Get
                Return CIObjectType.CIStem
            End Get
        End Property
    End Class

    Public Class CIVersion
        Inherits CIObject

        Public Sub New(ByVal rstrCIType As String, ByVal rstrObjectID As String)
            MyBase.New(rstrCIType, rstrObjectID)
        End Sub

        Public Overrides ReadOnly Property ObjType As CIObjectType
            Get
                Return CIObjectType.CIVersion
            End Get
        End Property
    End Class

End Namespace
