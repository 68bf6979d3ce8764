' Loads items from rows of delimited text. The constructor reads a control row that names an item
' type and chooses between stems or non-versionable items and versions. The first row given to
' ProcessDataRow is read as a header: it maps each column to a field or valid-link key, with an
' optional default. Every later row becomes one new item with its fields and links. ProcessDataRow
' relies on mblnHeaderRead to route that first call to ProcessHeaderRow, which fills the parallel
' Cols and DefaultValues lists and creates the link lookup cache that LoadDataRow, BuildNewLink
' and FindLinkedItem use afterwards. Shared helpers turn entered text such as names, dates and
' booleans into stored forms, checking group/user pairs against the membership list built once in
' the constructor. Header problems throw, while most data-row problems are logged and returned as
' a nonzero code.
Imports ZalvaRen.Cimera
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Controls
Imports ZalvaRen.Cimera.UI
Public Class ItemController : Inherits Controller

    ''' <summary>
    ''' Header column IDs in column order, one entry per header cell; an ignored column holds "" so
    ''' index i here always matches cell i of a data row.
    ''' </summary>
    Public Cols As New Common.Strings
    ''' <summary>
    ''' Default for the column at the same index in Cols; field defaults are already converted by
    ''' GetFieldValue when the header is read, link defaults are kept as typed.
    ''' </summary>
    Public DefaultValues As New Common.Strings
    ''' <summary>
    ''' Field definitions that header names and data cells are resolved against; the constructor
    ''' replaces this with the item type's stem or version field set.
    ''' </summary>
    Public Fields As Common.FieldDefCollection = New FieldDefCollection
    ''' <summary>
    ''' Valid link keys allowed as link columns, gathered for the item type and its ancestors.
    ''' </summary>
    Public ValidLinkKeys As Common.KeyList
    Public CIType As CIObject.CIObjectType
    Public ItemType As ItemType
    ''' <summary>
    ''' Cache of resolved link targets keyed by valid link key and target spec; it is created only
    ''' when the header is read, so FindLinkedItem needs the header processed first.
    ''' </summary>
    Private mzSavedLinkedItems As SavedLinkedItems
    ''' <summary>
    ''' Entries of the form groupID/userID for each user with a role on a workflow group, used to
    ''' check group/user field values.
    ''' </summary>
    Private mzGroupsAndUsersList As Strings
    ''' <summary>
    ''' Stays False until a header row has passed every check; from then on ProcessDataRow treats
    ''' rows as data.
    ''' </summary>
    Private mblnHeaderRead As Boolean = False

    ''' <summary>
    ''' Element 0 of the control data selects the mode and element 1 names the item type; any
    ''' further elements must be blank.
    ''' </summary>
    Public Sub New(rzControlData As Strings, rzMessageLog As MessageLog, rzLogLevel As LogLevel, rblnValidate As Boolean)
        MyBase.New(rzMessageLog, rzLogLevel, rblnValidate)

        'Item, Type
        If rzControlData.Count < 2 Then
            Throw New ControlDataException("Invalid number of parameters: " & rzControlData.Count)
        End If

        'Get the item type
        If rzControlData(1).ToUpper.StartsWith("TYP:") Then
            If CimeraGlobal.gzSession.Cache.CITypes.Exists(rzControlData(1)) Then
                ItemType = CimeraGlobal.gzSession.Cache.CITypes.Item(rzControlData(1))
            End If
        Else
            For i = 1 To CimeraGlobal.gzSession.Cache.CITypes.Count
                If CimeraGlobal.gzSession.Cache.CITypes.Item(i).Name.ToUpper = rzControlData(1).ToUpper Then
                    ItemType = CimeraGlobal.gzSession.Cache.CITypes.Item(i)
                    Exit For
                End If
            Next
        End If

        'Error if there are more args following the item type
        If rzControlData.Count > 2 Then
            ' Trailing blank cells, as from a padded row, are tolerated; any non-blank extra value
            ' is an error.
            For i = 2 To rzControlData.Count - 1
                If rzControlData(i).Trim <> "" Then Throw New ControlDataException("Unexpected control data: " & rzControlData(i))
            Next
        End If

        If Me.ItemType Is Nothing Then Throw New ControlDataException("Invalid Item Type specified: " & rzControlData(1))

        Dim errInfo As New ErrorInfo
        ' A nonzero result is shown to the user, but only codes above Action.Err stop construction.
        ' Otherwise loading goes on with whatever pairs were gathered.
        Dim iRet As Integer = GetGroupsAndUsersList(Me.mzGroupsAndUsersList, errInfo)
        If iRet > 0 Then
            Form_ErrorDisplay.Display(errInfo)
            If iRet > Action.Err Then
                Throw New ControlDataException("Unable to load group / user list from server")
            End If
        End If

        ' The keyword compare is case-insensitive. With "$$ITEM" a versionable type loads stems
        ' and any other type loads non-versionable items, both using CIFields; any other keyword
        ' loads versions using CIVFields.
        If rzControlData(0).ToUpper = "$$ITEM" Then
            'Do we want to create item stems or non-versionable items?
            If Me.ItemType.IsVersionable Then
                Me.CIType = CIObject.CIObjectType.CIStem
            Else
                Me.CIType = CIObject.CIObjectType.NonVersionableCI
            End If
            Me.Fields = Me.ItemType.CIFields
            ' Ancestors are included so links defined on parent types are accepted; stems ask for
            ' the CIStem basic object type, while the version branch below asks for CI.
            Me.ValidLinkKeys = CimeraGlobal.gzSession.Cache.ValidLinks.GetAllValidLinksKeysReferencingItemTypes(CimeraGlobal.gzSession.Cache.CITypes.GetAncestors(Me.ItemType.ObjectID), ge_BasicObjectType.CIStem, CimeraGlobal.gzSession.Cache, False)
        Else
            Me.CIType = CIObject.CIObjectType.CIVersion
            Me.Fields = Me.ItemType.CIVFields
            Me.ValidLinkKeys = CimeraGlobal.gzSession.Cache.ValidLinks.GetAllValidLinksKeysReferencingItemTypes(CimeraGlobal.gzSession.Cache.CITypes.GetAncestors(Me.ItemType.ObjectID), ge_BasicObjectType.CI, CimeraGlobal.gzSession.Cache, False)
        End If


    End Sub

    ''' <summary>
    ''' Returns 0 for the header row, and 8 when a cell or link cannot be resolved or versions are
    ''' requested. Otherwise it returns the code from CreateCI, or 0 in validate mode. Header errors
    ''' are not caught here and reach the caller as exceptions.
    ''' </summary>
    Public Overrides Function ProcessDataRow(rzValues As Common.Strings) As Integer
        If Me.mblnHeaderRead = False Then
            'This is the header row
            Return Me.ProcessHeaderRow(rzValues)
        End If

        'This is the data row
        Dim rzColValues As Common.StringCollection = Nothing
        Try
            ' A bad cell value, or a blank cell whose default could not be used, surfaces as
            ' InvalidDataException from GetFieldValue, and the row is skipped before any object is
            ' built.
            rzColValues = Me.LoadDataRow(rzValues)
        Catch ex1 As InvalidDataException
            Me.MessageLog.WriteLine("> Invalid data: " & ex1.Message)
            Return 8
        End Try

        Dim rzCI As CIObject = Nothing
        ' The constructor always sets CIType to one of these three cases, so rzCI is set whenever
        ' control gets past this Select.
        Select Case Me.CIType
            Case CIObject.CIObjectType.NonVersionableCI
                'Create a new CI
                'Get the initial status for the ItemType life cycle
                Dim rstrStatusObjID As String = CimeraGlobal.gzSession.Cache.LifeCycles.Item(Me.ItemType.LifeCycleObjectID).InitialStatusObjectID
                rzCI = New NonVersionableCI(Me.ItemType.ObjectID, "", rstrStatusObjID, "")
            Case CIObject.CIObjectType.CIVersion
                Me.MessageLog.WriteLine("> Can't process versions yet - sorry")
                Return 8
            Case CIObject.CIObjectType.CIStem
                'Create a new stem
                rzCI = New CIStem(Me.ItemType.ObjectID, "", "")
        End Select

        'Now load the fields
        For Each FldID As String In rzColValues.Keys
            ' A field already present on the new object is overwritten; any other is added with
            ' Maintain access.
            If FldID.StartsWith("FLD:") Then
                If rzCI.Fields.Exists(FldID) Then
                    rzCI.Fields.Item(FldID).Value = rzColValues.Item(FldID)
                Else
                    rzCI.Fields.Add(New FieldData(FldID, "", ge_AccessLevel.Maintain, rzColValues.Item(FldID)))
                End If
            Else
                'Maybe a valid link
                If rzColValues.Item(FldID) <> "" Then
                    Try
                        Dim rstrLinkedItems() As String = Split(rzColValues.Item(FldID), "||")
                        For Each zLinkedItem As String In rstrLinkedItems
                            If zLinkedItem.Trim <> "" Then
                                'NOTE: currently only works for CIs - any versions will be ignored!!!
                                Dim rzLink As CILink = Me.BuildNewLink(FldID, zLinkedItem)
                                ' Nothing comes back only for an optional "~" column whose target
                                ' was not found; the row carries on without that link.
                                If rzLink Is Nothing Then
                                    If Me.LogLevel < LogLevel.Error Then
                                        Me.MessageLog.WriteLine("> Unable to create link to '" & zLinkedItem.Trim & "' - not found")
                                    End If
                                Else
                                    rzCI.LinkSets.AddLink(rzLink, False)
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        ' Any other link failure, such as an unknown link field, an ambiguous
                        ' target or a failed query, abandons the whole row before the item is
                        ' created.
                        Me.MessageLog.WriteLine("> Unable to create link to '" & rzColValues.Item(FldID) & "' - " & ex.Message)
                        Return 8
                    End Try
                End If
            End If
        Next

        'And create the item
        Dim iRet As Integer = 0
        ' In validate mode the row is fully resolved, including link target queries, but nothing
        ' is created on the server.
        If Not Me.IsValidate Then
            Dim rzErrInfo As New ErrorInfo
            iRet = CimeraGlobal.gzSession.CreateCI(rzCI, Nothing, rzErrInfo)
            ' The return code is compared with the log level, so only results at least as severe
            ' as the configured level are written.
            If iRet >= Me.LogLevel Then
                Me.MessageLog.WriteLine("> " & rzErrInfo.ToString)
            End If

            ' Success is reported only for codes up to Action.Err and only at Verbose or more
            ' detailed log levels.
            If iRet <= Action.Err AndAlso Me.LogLevel <= ge_LogLevel.Verbose Then
                Me.MessageLog.WriteLine("> Created CI: " & rzCI.ObjectID & " " & CimeraGlobal.gzSession.Cache.ResolveObjectReferences(rzCI.ToObjectSpec.ToString))
            End If
        End If
        Return iRet
    End Function

    ''' <summary>
    ''' Builds Cols and DefaultValues in header order and checks that the columns needed for the
    ''' chosen object type are present. A header that throws leaves mblnHeaderRead False, so a
    ''' further call would read the next row as a header again.
    ''' </summary>
    Private Function ProcessHeaderRow(rzHeaderValues As Common.Strings) As Integer
        Try
            'This is the first row - should contain the header info

            Dim rzSplitValues() As String
            For Each strColValue As String In rzHeaderValues
                Dim strFieldID As String = ""
                Dim strDefault As String = ""


                ' Splits on the first "=" only, so "Notes=a=b" gives column NOTES with default
                ' "a=b"; column names are trimmed and uppercased, defaults only trimmed.
                rzSplitValues = strColValue.Split(New Char() {"="c}, 2)
                If rzSplitValues.Length = 1 Then
                    'Column header
                    strFieldID = strColValue.Trim.ToUpper
                Else
                    'Should have column header = default value format
                    strFieldID = rzSplitValues(0).Trim.ToUpper
                    strDefault = rzSplitValues(1).Trim
                End If

                ' A blank header keeps a placeholder so later positions still line up with the
                ' data cells.
                If strFieldID = "" Then
                    'Ignore the column
                    Me.Cols.Add("")
                    Me.DefaultValues.Add("")
                ElseIf strFieldID.StartsWith("VLK:") OrElse strFieldID.StartsWith("~VLK:") Then
                    'A valid Link Key
                    'Just check that the field ID is valid in the item type
                    Dim strVLKKey As String = strFieldID.Substring(strFieldID.IndexOf("VLK:"))
                    If Not Me.ValidLinkKeys.Exists(strVLKKey) Then
                        Throw New HeaderDataException("Valid Link '" & strVLKKey & "' is not applicable for this item type")
                    End If
                    Me.Cols.Add(strFieldID)
                    Me.DefaultValues.Add(strDefault)
                Else
                    'A field ID
                    Dim strFID As String = GetFieldID(Me.Fields, strFieldID)
                    ' The duplicate check covers field columns only.
                    If strFID.StartsWith("FLD:") AndAlso Me.Cols.Exists(strFID) Then
                        Throw New HeaderDataException("Duplicate field column: " & strFieldID)
                    End If
                    ' The default is converted with the same rules as data cells, so an invalid
                    ' default fails the header once instead of every row.
                    Me.Cols.Add(strFID)
                    Me.DefaultValues.Add(ItemController.GetFieldValue(Me.ItemType, Me.Fields.Item(strFID), strDefault, mzGroupsAndUsersList))
                End If
            Next

            'Need to check that certain things exist (like stuff required when creating
            Select Case Me.CIType
                ' Stems and non-versionable items need bucket and name columns; only the presence
                ' of the column is checked here, not that each cell has a value.
                Case CIObject.CIObjectType.NonVersionableCI, CIObject.CIObjectType.CIStem
                    If Me.Cols.Exists("FLD:O$CIBUCKET") = False Then
                        Throw New HeaderDataException("Required field 'FLD:O$CIBUCKET' was not supplied")
                    ElseIf Me.Cols.Exists("FLD:A$CINAME") = False Then
                        Throw New HeaderDataException("Required field 'FLD:A$CINAME' was not supplied")
                    End If
                ' Versions need the stem ID and version name columns.
                Case CIObject.CIObjectType.CIVersion
                    'Check that the stem ID field exists
                    If Me.Cols.Exists("FLD:A$CIVCIID") = False Then
                        Throw New HeaderDataException("No field specified for the Item Stem (FLD:A$CIVCIID) - cannot add Item Versions without this")

                    ElseIf Me.Cols.Exists("FLD:A$CIVERSIONNAME") = False Then
                        Throw New HeaderDataException("No field specified for the Item Stem (FLD:A$CIVERSIONNAME) - cannot add Item Versions without this")

                    End If
            End Select
            'Create a LinkedItem collection
            Me.mzSavedLinkedItems = New SavedLinkedItems

            ' The debug dump lists each column index with its ID and any default.
            If Me.LogLevel = LogLevel.Debug Then
                Me.MessageLog.WriteLine("> Columns and defaults:")
                For i As Integer = 0 To Me.Cols.Count - 1
                    Dim rstrMsg As String = ">  Column " & i.ToString.PadLeft(3) & ": "
                    If Me.Cols(i) = "" Then
                        Me.MessageLog.WriteLine(rstrMsg & "Ignored")
                    Else
                        rstrMsg &= Me.Cols(i)
                        If Me.DefaultValues(i) <> "" Then
                            rstrMsg &= " default: '" & Me.DefaultValues.Item(i) & "'"
                        End If
                        Me.MessageLog.WriteLine(rstrMsg)
                    End If
                Next
            End If

            ' Set last, so only a header that passed every check switches later rows to data mode.
            Me.mblnHeaderRead = True
            Return 0
        Catch ex1 As InvalidDataException
            ' Conversion errors from defaults are reported as header errors.
            Throw New HeaderDataException(ex1.Message)
        End Try

    End Function

    ''' <summary>
    ''' Accepts a "FLD:" ID or a field name; the input is uppercased, names are compared
    ''' case-insensitively with a 1-based scan and the first match wins. No match throws
    ''' HeaderDataException, even during a data row when called from BuildNewLink, where
    ''' ProcessDataRow's link handler turns it into a failed row.
    ''' </summary>
    Private Function GetFieldID(rzFields As FieldDefCollection, rstrFieldNameOrID As String) As String
        'Given a string, it's either the obj ID or the name of a field
        Dim strFldNameOrID As String = rstrFieldNameOrID.ToUpper
        If strFldNameOrID.StartsWith("FLD:") Then
            If rzFields.Exists(strFldNameOrID) Then
                Return rzFields.Item(strFldNameOrID).ID
            End If
        Else
            For i As Integer = 1 To rzFields.Count
                If strFldNameOrID = rzFields.Item(i).Name.ToUpper Then
                    Return rzFields.Item(i).ID
                End If
            Next
        End If

        Throw New HeaderDataException("Invalid field '" & rstrFieldNameOrID & "' specified")

    End Function


    ''' <summary>
    ''' Turns one target spec into an unsaved CILink; a key starting with "~" marks an optional
    ''' link. The spec is split on "|": the first part names the target item, optionally as
    ''' "Type\Name". Every further part must be "field=value" and sets a field on the link.
    ''' </summary>
    Private Function BuildNewLink(rstrValidLinkKey As String, rstrLinkData As String) As CILink
        Dim blnOptional As Boolean = False
        Dim strLink As String = rstrValidLinkKey

        If strLink.StartsWith("~") Then
            'This is an optional link - passed as ~VLK: 
            blnOptional = True
            strLink = strLink.Substring(1)
        End If

        ' FindLinkedItem reads the direction again from the same key to decide which end of the
        ' valid link the target must satisfy.
        Dim strValidLinkID As String = ValidLink.ExtractIDfromValidLinkKey(strLink)
        Dim rzDirection As ValidLink.eDirection = ValidLink.ExtractDirectionfromValidLinkKey(strLink)

        'rstrLinkData could contain a '\' delimited path:
        'e.g. if the VLK was "Projects to Customers",
        'then rstrItemSpecs could be Customer Name\User Name\Group Name\CML to Commodity
        'Each element is a list of fields
        Dim rstrSubPaths() As String = rstrLinkData.Split(New Char() {"|"c})

        'Get the linked item
        Dim rstrVTO As String = ""

        Dim rzLink As CILink

        ' Only the not-found case is optional: LinkedItemNotFoundException does not derive from
        ' LinkedItemException, so ambiguous or failed lookups still throw for "~" columns.
        Try
            rstrVTO = Me.FindLinkedItem(strLink, rstrSubPaths(0).Trim)
        Catch ex As LinkedItemNotFoundException
            If blnOptional Then
                Return Nothing
            Else
                Throw ex
            End If
        End Try
        ' The found object ID becomes the link's target with Standard detail; link fields are
        ' added below when the spec has more parts.
        rzLink = New CILink("", ge_CILinkDetail.Standard, strValidLinkID, rzDirection, "", rstrVTO, "", "")

        If rstrSubPaths.Count = 1 Then
            Return rzLink
        End If

        ' Link field names resolve against the Link object behind the valid link, not against the
        ' item type's fields.
        Dim rzValidLink As ValidLink = CimeraGlobal.gzSession.Cache.ValidLinks.Item(strValidLinkID)
        Dim rzLinkItem As Link = CimeraGlobal.gzSession.Cache.Links.Item(rzValidLink.LinkObjectID)
        For r As Integer = 1 To rstrSubPaths.Count - 1
            ' Splits on the first "=" only, so "Note=a=b" sets field Note to "a=b".
            Dim rstrLinkKeyValue() As String = Split(rstrSubPaths(r), "=", 2)
            'key=value should be minimum
            If rstrLinkKeyValue.Count <> 2 Then
                Throw New LinkedItemException("Invalid field data format '" & rstrSubPaths(r) & "'. Expected format: field=data")
            End If

            Dim rstrFldID As String = Me.GetFieldID(rzLinkItem.Fields, rstrLinkKeyValue(0).Trim)
            ' Values are converted with the item-field rules, with bucket and status names looked
            ' up for this controller's item type.
            Dim rstrValue As String = ItemController.GetFieldValue(Me.ItemType, rzLinkItem.Fields.Item(rstrFldID), rstrLinkKeyValue(1), Me.mzGroupsAndUsersList)

            rzLink.Fields.Add(New FieldData(rstrFldID, "", ge_AccessLevel.Maintain, rstrValue))
        Next

        Return rzLink

    End Function

    ''' <summary>
    ''' Returns a collection keyed by column ID with a value for each non-ignored column. Missing or
    ''' blank cells, including cells past the end of a short row, take the column default, which for
    ''' fields is already converted. Non-blank field cells go through GetFieldValue, while link
    ''' cells stay raw text for BuildNewLink.
    ''' </summary>
    Private Function LoadDataRow(rzValues As Strings) As Common.StringCollection
        Dim rzValueCollection As New Common.StringCollection

        For i As Integer = 0 To Me.Cols.Count - 1
            If Me.Cols.Item(i) <> "" Then
                Dim rstrValue As String = ""
                ' OrElse stops before indexing when the row has fewer cells than the header.
                If i >= rzValues.Count OrElse rzValues(i).Trim = "" Then
                    'Default value
                    rzValueCollection.Add(Me.DefaultValues.Item(i), Me.Cols.Item(i))
                Else
                    If Me.Cols.Item(i).StartsWith("FLD:") Then
                        rzValueCollection.Add(ItemController.GetFieldValue(Me.ItemType, Me.Fields(Me.Cols.Item(i)), rzValues(i), mzGroupsAndUsersList), Me.Cols.Item(i))
                    Else
                        rzValueCollection.Add(rzValues.Item(i), Me.Cols.Item(i))
                    End If
                End If

            End If
        Next

        ' The debug dump shows each column's resolved value, or marks it ignored.
        If Me.LogLevel = LogLevel.Debug Then
            Me.MessageLog.WriteLine("> Resolved values:")
            For i As Integer = 0 To Me.Cols.Count - 1
                Dim rstrMsg As String = ">  Column " & i.ToString.PadLeft(3) & ": "
                If Me.Cols(i) = "" Then
                    'Ignored
                    Me.MessageLog.WriteLine(rstrMsg & "Ignored")
                Else
                    rstrMsg &= Me.Cols(i) & "=" & rzValueCollection(Me.Cols(i))
                    Me.MessageLog.WriteLine(rstrMsg)
                End If

            Next
        End If

        Return rzValueCollection

    End Function

    Private Class FieldValue
        Public FieldID As String
        Public Value As String

        Public Sub New(rstrFieldID As String, rstrValue As String)
            Me.FieldID = rstrFieldID
            Me.Value = rstrValue
        End Sub
    End Class

    ''' <summary>
    ''' Converts one input value into the stored form for the field's type. Blank input is returned
    ''' unchanged; matching uses the trimmed upper-case text. Any failure leaves as
    ''' InvalidDataException, because other exceptions, such as a date CDate cannot parse, are
    ''' wrapped below. For example, a Boolean field turns "yes" into "True".
    ''' </summary>
    Public Shared Function GetFieldValue(rzItemType As ItemType, rzFieldDef As FieldDef, rstrValue As String, _
                                         rzGroupsAndUsersList As Strings) As String
        'Given a value passed via dataloader, return the correct system value to put into a field
        ' e.g. a date maybe passed in many formats, but we want to convert it to one consistent format
        ' a bucket passed as a name needs to be converted into its ID
        ' etc
        If rstrValue.Trim = "" Then Return rstrValue
        Dim rstrUpper As String = rstrValue.ToUpper.Trim

        'Something might be enclosed within "", but we do nothing at the moment

        Try
            Select Case rzFieldDef.Type
                Case FieldDef.FieldType.Bucket
                    ' A "BKT:" value is returned as given; a name must match one of the buckets
                    ' for the item type.
                    If rstrUpper.StartsWith("BKT:") Then Return rstrValue
                    For Each rzBucket As Bucket In CimeraGlobal.gzSession.Cache.Buckets.GetAllBucketsForType(rzItemType.ObjectID)
                        If rzBucket.Name.ToUpper = rstrUpper Then
                            Return rzBucket.ObjectID
                        End If
                    Next
                    Throw New InvalidDataException("Invalid Bucket specified '" & rstrValue & "'")
                Case FieldDef.FieldType.Status
                    ' Statuses are matched by name only among those of the item type's life cycle.
                    If rstrUpper.StartsWith("STA:") Then Return rstrValue
                    For Each rstrStatusID As String In CimeraGlobal.gzSession.Cache.LifeCycles.Item(rzItemType.LifeCycleObjectID).GetAllStatusIDs
                        Dim rzStatus As Status = CimeraGlobal.gzSession.Cache.Statuses.Item(rstrStatusID)
                        If rzStatus.Name.ToUpper = rstrUpper Then
                            'Return the Status ID
                            Return rzStatus.ObjectID
                        End If
                    Next
                    Throw New InvalidDataException("Invalid Status specified '" & rstrValue & "'")
                Case FieldDef.FieldType.Group
                    Return GetGroupObjID(rstrValue)
                Case FieldDef.FieldType.User
                    Return GetUserObjID(rstrValue)
                Case FieldDef.FieldType.GroupUser
                    ' GroupUser needs "group/user"; a bare group is rejected here before
                    ' GetGroupUserObjID is reached.
                    Dim strSplit() As String = rstrValue.Split("/"c)
                    If strSplit.Length = 1 Then
                        Throw New InvalidDataException("User is not optional and must be provided")
                    Else
                        Return GetGroupUserObjID(rstrValue, rzGroupsAndUsersList, False)
                    End If
                Case FieldDef.FieldType.GroupUserOptional
                    Return GetGroupUserObjID(rstrValue, rzGroupsAndUsersList, True)
                Case FieldDef.FieldType.Date_
                    ' CDate parses by the current culture's rules, so accepted formats follow the
                    ' machine settings; the result is written in the system's own format.
                    Dim rzDate As CimeraDate = New CimeraDate(CDate(rstrValue))
                    Return rzDate.ToString
                Case FieldDef.FieldType.Time_
                    Dim rzTime As CimeraTime = New CimeraTime(CDate(rstrValue))
                    Return rzTime.ToString
                Case FieldDef.FieldType.DateTime_
                    ' DateTime input is read as client time.
                    Dim rzDateTime As CimeraDateTime = New CimeraDateTime(CDate(rstrValue), CimeraDateTime.TimeZoneMode.ClientTime)
                    Return rzDateTime.ToString
                Case FieldDef.FieldType.Alphanumeric
                    ' The length limit applies to the untrimmed value.
                    If rstrValue.Length > 255 Then
                        Throw New InvalidDataException("Alphanumeric data exceeds 255 characters")
                    End If
                    Return rstrValue
                ' A match returns the list's own spelling, so "high" becomes "High" if the list
                ' holds "High". Unmatched values are rejected for single-choice sets but passed
                ' through unchanged for multi-choice sets.
                Case FieldDef.FieldType.OptionSetMulti, FieldDef.FieldType.OptionSetSingle
                    'Need a list of possible values
                    For Each rstrOption As String In rzFieldDef.GetRangeSelectionList
                        If rstrUpper = rstrOption.ToUpper Then
                            Return rstrOption
                        End If
                    Next
                    If rzFieldDef.Type = FieldDef.FieldType.OptionSetSingle Then
                        Throw New InvalidDataException("Value not in list: " & rzFieldDef.GetRangeSelectionList.ToString)
                    End If
                    Return rstrValue
                Case FieldDef.FieldType.Boolean
                    ' Accepted spellings are trimmed and case-insensitive, and the output is
                    ' always "True" or "False".
                    Select Case rstrUpper
                        Case "TRUE", "1", "YES"
                            Return "True"
                        Case "FALSE", "0", "NO"
                            Return "False"
                        Case Else
                            Throw New InvalidDataException("Boolean must be True or False")
                    End Select
                Case Else
                    Return rstrValue
            End Select

        Catch ex As Exception
            If TypeOf ex Is InvalidDataException Then
                Throw ex
            Else
                ' Wrapping means callers only need to catch InvalidDataException for bad values.
                Throw New InvalidDataException("Unhandled error processing field value: " & ex.Message)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Builds "groupID/userID" for each user the session reports with a role on each workflow
    ''' group; other groups are skipped. The list is replaced at the start, a code above Action.Err
    ''' returns at once with only the groups done so far, and otherwise 0 is returned.
    ''' </summary>
    Public Shared Function GetGroupsAndUsersList(ByRef rzGroupsAndUsersList As Strings, rzErr As ErrorInfo) As Integer
        'Returns the list of users, and groups that they belong to
        rzGroupsAndUsersList = New Strings
        For Each rzGroup As Group In CimeraGlobal.gzSession.Cache.Groups
            If rzGroup.IsWorkflow Then
                Dim rzUsers As UserCollection = Nothing
                Dim iRet As Integer = CimeraGlobal.gzSession.GetUsersWithRoleOnGroup(rzGroup.ObjectID, rzUsers, rzErr)
                If iRet > Action.Err Then
                    Return iRet
                End If
                For Each rzUser As User In rzUsers
                    rzGroupsAndUsersList.Add(rzGroup.ObjectID & "/" & rzUser.ObjectID)
                Next
            End If
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Resolves "group" or "group/user". With no "/" an optional user gives "groupID/" and a
    ''' required one throws. With a user the pair must be in the membership list, so "Ops/admin"
    ''' passes only if that user has a role on Ops. Parts after a second "/" are ignored.
    ''' </summary>
    Private Shared Function GetGroupUserObjID(rstrGroupOptUser As String, rzGroupsAndUsersList As Strings, rblnUserOptional As Boolean) As String
        Dim rstrSplit() As String = rstrGroupOptUser.Split("/"c)

        Dim strGroupID As String = GetGroupObjID(rstrSplit(0))

        If rstrSplit.Length = 1 Then
            If rblnUserOptional = False Then
                Throw New InvalidDataException("User must be specified within group '" & rstrSplit(0).Trim & "'")
            End If
            Return strGroupID & "/"
        End If

        Dim strUserID As String = GetUserObjID(rstrSplit(1))

        'Need to check that the user can be on that group
        If rzGroupsAndUsersList.Contains(strGroupID.ToUpper & "/" & strUserID.ToUpper) = False Then
            Throw New InvalidDataException("User '" & rstrSplit(1).Trim & " is not a member of group '" & rstrSplit(0).Trim & "'")
        End If

        Return strGroupID & "/" & strUserID

    End Function


    ''' <summary>
    ''' A "GRP:" value is checked for existence and returned trimmed and uppercased. A name is
    ''' matched case-insensitively, must belong to a workflow group and yields that group's stored
    ''' object ID.
    ''' </summary>
    Private Shared Function GetGroupObjID(rstrGroup As String) As String
        Dim strGroup As String = rstrGroup.ToUpper.Trim
        If strGroup.StartsWith("GRP:") Then
            If Not CimeraGlobal.gzSession.Cache.Groups.Exists(strGroup) Then
                Throw New InvalidDataException("Invalid Group specified '" & rstrGroup.Trim & "'")
            End If
        Else
            'Group specified by name?
            For Each rzGroup As Group In CimeraGlobal.gzSession.Cache.Groups
                If rzGroup.Name.ToUpper = strGroup Then
                    If rzGroup.IsWorkflow = False Then
                        Throw New InvalidDataException("Group '" & rstrGroup.Trim & "' is not enabled for workflow")
                    End If
                    Return rzGroup.ObjectID
                End If
            Next
            Throw New InvalidDataException("Invalid Group specified '" & rstrGroup.Trim & "'")

        End If
        Return strGroup
    End Function

    ''' <summary>
    ''' A "USR:" value is checked for existence and returned trimmed and uppercased. Other text is
    ''' matched, case-insensitively, against full name or login ID; the first match wins and a
    ''' disabled user is rejected.
    ''' </summary>
    Private Shared Function GetUserObjID(rstrUser As String) As String
        Dim strUser As String = rstrUser.ToUpper.Trim
        If strUser.StartsWith("USR:") Then
            If Not CimeraGlobal.gzSession.Cache.Users.Exists(strUser) Then
                Throw New InvalidDataException("Invalid User specified '" & rstrUser.Trim & "'")

            End If
        Else
            'User specified by userid/username?
            For Each rzUser As User In CimeraGlobal.gzSession.Cache.Users
                If (rzUser.FullName.ToUpper = strUser OrElse rzUser.Userid.ToUpper = strUser) Then
                    If rzUser.IsEnabled = False Then
                        Throw New InvalidDataException("User '" & rstrUser.Trim & "' is disabled")
                    End If
                    Return rzUser.ObjectID
                End If
            Next
            Throw New InvalidDataException("Invalid User specified '" & rstrUser.Trim & "'")

        End If
        Return strUser
    End Function

    ''' <summary>
    ''' Returns the object ID of the single item a spec names for a valid link key. The spec is a
    ''' name or object ID, optionally prefixed by "Type\". Results are cached for the rest of the
    ''' load, so a repeated target costs one query. No match throws LinkedItemNotFoundException;
    ''' several matches throw LinkedItemException.
    ''' </summary>
    Private Function FindLinkedItem(rstrValidLinkKey As String, rstrName As String) As String
        Dim rstrItemTypeID As String = ""
        Dim rstrItemName As String

        If mzSavedLinkedItems.Exists(rstrValidLinkKey, rstrName) Then
            Return mzSavedLinkedItems.GetLinkedItem(rstrValidLinkKey, rstrName)
        End If

        If rstrName.Contains("\") Then
            'e.g. Bucket\Name
            Dim rstrSplits() As String = rstrName.Split(New String() {"\"}, 2, StringSplitOptions.None)

            'Find the item type
            rstrItemTypeID = rstrSplits(0).Trim
            rstrItemName = rstrSplits(1).Trim
        Else
            rstrItemName = rstrName.Trim
        End If

        If rstrItemTypeID <> "" Then
            ' The type may be given by ID or name; an unknown one is an error even for optional
            ' links.
            rstrItemTypeID = Me.GetItemType(rstrItemTypeID)
            If rstrItemTypeID = "" Then
                Throw New LinkedItemException("Invalid Item Type specified")
            End If
        End If

        'Now need to query for items that are among those types - can only link to items anyhow
        Dim rzDirection As ValidLinkAndDirection = CimeraGlobal.gzSession.Cache.ValidLinks.GetValidLinkFromKey(rstrValidLinkKey)
        Dim rzValidTypes As ValidLinkTypes = Nothing
        ' The target end is Part2 for a Part1to2 link and Part1 otherwise, and its allowed types
        ' bound the search.
        If rzDirection.Direction = ValidLink.eDirection.Part1to2 Then
            rzValidTypes = rzDirection.ValidLink.Part2.ValidLinkTypes
        Else
            rzValidTypes = rzDirection.ValidLink.Part1.ValidLinkTypes
        End If

        Dim rzCond As QueryCondition = Nothing
        ' Text that IsCI accepts as an object ID is matched on the ID field; anything else is
        ' matched on the item name.
        If CIObject.IsCI(rstrItemName) Then
            rzCond = New QueryCondition("FLD:A$CIOBJID", QueryCondition.QueryOperator.Equals, rstrItemName)
        Else
            rzCond = New QueryCondition("FLD:A$CINAME", QueryCondition.QueryOperator.Equals, rstrItemName)
        End If

        Dim rzOR As New QueryOR

        For Each rzValidType As ValidTypeCriteria In rzValidTypes
            ' Each allowed type adds "condition AND type among that type and its descendants". A
            ' "Type\" prefix keeps only an allowed type whose ID equals it exactly, and version
            ' targets are skipped.
            If rstrItemTypeID = "" OrElse rzValidType.CITypeID = rstrItemTypeID Then
                If rzValidType.CIObjType <> CIObject.CIObjectType.CIVersion Then
                    rzOR.QueryBlocks.Add(New QueryAND(rzCond, New QueryCondition("FLD:O$CITYPE", QueryCondition.QueryOperator.Includes, CimeraGlobal.gzSession.Cache.CITypes.GetDescendents(rzValidType.CITypeID))))
                End If
            End If
        Next

        If rzOR.QueryBlocks.Count = 0 Then
            If rstrItemTypeID = "" Then
                Throw New LinkedItemException("No valid Item Types to be linked to - versions currently not supported")
            Else
                Throw New LinkedItemException("Specified Item Type is not valid for this type of link")
            End If
        End If

        Dim rzQuery As New CIQuery(CIObject.CIObjectType.MultiType, ge_CIDetail.StemAndCurrentVersion, ge_CIDetail.Standard, ge_CIDetail.Standard, rzOR)

        Dim rzErrInfo As New ErrorInfo
        Dim rzLiveObjects As New LiveObjects
        Dim rintRet As Integer = CimeraGlobal.gzSession.Query(rzQuery, rzLiveObjects, rzErrInfo)
        ' A failed query is an error, not "not found", so an optional link cannot skip it.
        If rintRet > Action.Err Then Throw New LinkedItemException(rzErrInfo.ToString)
        ' Exactly one match is required; a name shared by two items of the allowed types fails the
        ' row.
        Select Case rzLiveObjects.Count
            Case 0
                Throw New LinkedItemNotFoundException("No linkable item found '" & rstrName & "'")
            Case 1
                'Do nothing
            Case Else
                Throw New LinkedItemException("Multiple linkable items found for '" & rstrName & "'")
        End Select
        ' The cache key is the link key with "~" removed and the spec text exactly as passed.
        mzSavedLinkedItems.AddLinkedItem(rstrValidLinkKey, rstrName, rzLiveObjects.GetLiveObject(1).ObjectID)

        Return rzLiveObjects.GetLiveObject(1).ObjectID

    End Function

    ''' <summary>
    ''' An ID the cache knows is returned as given. Otherwise built item types are scanned by name,
    ''' case-insensitively, and "" means no match.
    ''' </summary>
    Private Function GetItemType(rstrNameOrID As String) As String
        'Given a value, try and find the item type.

        If CimeraGlobal.gzSession.Cache.CITypes.Exists(rstrNameOrID) Then
            Return rstrNameOrID
        Else
            'Not known, but is it a name?
            For Each rzCIType As ItemType In CimeraGlobal.gzSession.Cache.CITypes.BuiltItemTypes
                If rzCIType.Name.ToUpper = rstrNameOrID.ToUpper Then
                    Return rzCIType.ObjectID
                End If
            Next
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Raised for link targets or link data that cannot be used; it is not a base of
    ''' LinkedItemNotFoundException.
    ''' </summary>
    Private Class LinkedItemException : Inherits Exception

        Public Sub New(rstrMsg As String)
            MyBase.New(rstrMsg)
        End Sub
    End Class

    ''' <summary>
    ''' Raised only when a lookup finds nothing, which BuildNewLink catches so it can skip optional
    ''' links.
    ''' </summary>
    Private Class LinkedItemNotFoundException : Inherits Exception


        Public Sub New(rstrMsg As String)
            MyBase.New(rstrMsg)
        End Sub

    End Class


End Class
