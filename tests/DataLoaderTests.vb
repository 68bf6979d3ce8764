Imports Cimera_Plugins_Dataloader
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Controls

''' <summary>
''' The Data Loader's jobs through its window, against the sample repository: validating,
''' loading items, versions and users, control and header errors, and the log; then the rules
''' they rest on.
''' </summary>
Public Class DataLoaderTests

    ''' <summary>
    ''' Header row for the Customer type: columns are named by display name, "Bucket=Main" gives the
    ''' Bucket column a default for blank cells, and the last two columns take link targets.
    ''' </summary>
    Private Const mstrCustomers As String = "$$ITEM,Customer" & vbCrLf & _
        "Name,Bucket=Main,Status,Owner,Account Manager,Assigned To,Escalation,Due Date,Call Time,Review At,Priority,Regions,Active,VLK:VLD:PURCHASES:P1,~VLK:VLD:PURCHASES:P1" & vbCrLf

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test starts from a freshly opened sample
    ''' session with no forms open. Object ids therefore start again from the repository's own, and
    ''' the first item a test creates is CI:000008.
    ''' </summary>
    Public Sub New()
        OpenSampleSession()
    End Sub

    <Fact>
    Public Sub ValidateReportsEachRowAndCreatesNothing()
        ' Validation only checks rows, so CI:000008, the id the first created item would get, must
        ' still be absent afterwards. The report for the first data row begins 000003.
        Dim lstrLog As String = RunDataLoader(mstrCustomers & "Initech,,Active,Sales,Eve Editor,Sales/Ada Admin,Support,2026-05-01,14:00,2026-05-02 09:30,medium,north,yes,Widget,", True)
        Assert.EndsWith("> VALIDATION SUCCEEDED" & vbCrLf, lstrLog)
        Assert.Contains("000003 Initech,", lstrLog)
        Assert.Null(GetItem("CI:000008"))

        ' Both bad rows are reported even though the continue box is left unticked, so validation
        ' goes on past a failed row where a load stops. "Urgent" sits in the Priority column.
        lstrLog = RunDataLoader(mstrCustomers & "Initech,Nowhere" & vbCrLf & "Hooli,,,,,,,,,,Urgent", True)
        Assert.Contains("> Invalid data: Invalid Bucket specified 'Nowhere'", lstrLog)
        Assert.Contains("> Invalid data: Value not in list: Low,Medium,High", lstrLog)
        Assert.EndsWith("> VALIDATION FAILED" & vbCrLf, lstrLog)
        Assert.Null(GetItem("CI:000008"))

        ' A failed validation shows its report without the window's own flush.
        Dim lzBox As New TextBox
        Dim lstrPath As String = IO.Path.GetTempFileName
        IO.File.WriteAllText(lstrPath, mstrCustomers & "Initech,Nowhere")
        Dim lzLoader As New DataLoader(New Csv(lstrPath))
        ' An auto-flush count of 50 would keep these few lines buffered. The failed report
        ' reaching the box therefore shows that ValidateData flushes the log itself.
        lzLoader.ValidateData(New MessageLog(lzBox, 50), LogLevel.Info)
        Assert.EndsWith("> VALIDATION FAILED" & vbCrLf, lzBox.Text)
    End Sub

    <Fact>
    Public Sub LoadCreatesItemsWithConvertedValuesAndLinks()
        ' The first row fills every column. Its link cell carries two targets separated by a
        ' double bar, the first with a link field value. The second row names a bucket and leaves
        ' the status blank.
        Dim lstrLog As String = RunDataLoader(mstrCustomers & _
            "Initech,,Active,Sales,Eve Editor,Sales/Ada Admin,Support,2026-05-01,14:00,2026-05-02 09:30,medium,north,yes,Widget|Quantity=3||Product\Gadget,Nothing here" & vbCrLf & _
            "Umbrella,Archive,,,,,,,,,,,no,Installation,", False)
        ' A link target that can't be found is only logged: the run still ends LOAD SUCCEEDED.
        Assert.Contains("> Unable to create link to 'Nothing here' - not found", lstrLog)
        Assert.Contains("> Created CI: CI:000009 ", lstrLog)
        Assert.EndsWith("> LOAD SUCCEEDED" & vbCrLf, lstrLog)

        Dim lzCI As CIObject = GetItem("CI:000008")
        ' Each cell is converted to its stored form. The blank Bucket takes the header default
        ' BKT:MAIN, and "medium" becomes "Medium". A group/user pair becomes GRP:SALES/USR:ADMIN,
        ' a group alone becomes "GRP:SUPPORT/" with an empty user part, "14:00" becomes "14:00:00"
        ' and "yes" becomes "True".
        Assert.Equal({"Initech", "BKT:MAIN", "STA:ACTIVE", "GRP:SALES", "USR:EDITOR", "GRP:SALES/USR:ADMIN", "GRP:SUPPORT/", "2026-05-01", "14:00:00", "2026-05-02 09:30:00", "Medium", "North", "True"}, _
            {"FLD:A$CINAME", "FLD:O$CIBUCKET", "FLD:O$CISTATUS", "FLD:U$OWNER", "FLD:U$MANAGER", "FLD:U$ASSIGNED", "FLD:U$ESCALATION", "FLD:U$DUE", "FLD:U$CALLTIME", "FLD:U$REVIEW", "FLD:U$PRIORITY", "FLD:U$REGIONS", "FLD:U$ACTIVE"}.Select(Function(rstrID) lzCI.Fields(rstrID).Value))
        ' Both links come from the one link cell, in the order they were written, and the Quantity
        ' value lands on the first link only.
        Assert.Equal({"CI:000003", "CI:000004"}, lzCI.LinkSets.Select(Function(rzLink) rzLink.ToObjectID))
        Assert.Equal("3", lzCI.LinkSets(0).Fields("FLD:L$QUANTITY").Value)
        ' A blank status with no header default ends as STA:DRAFT.
        Assert.Equal("STA:DRAFT", GetItem("CI:000009").Fields("FLD:O$CISTATUS").Value)

        ' The first failed row stops the run, unless the box is ticked.
        Dim lstrRows As String = mstrCustomers & "Bad,,,,,,,,,,,,,Widget|Colour=Red" & vbCrLf & "Hooli" & vbCrLf
        ' Colour is not a field of the link, so the first row fails and the run stops before the
        ' second row.
        lstrLog = RunDataLoader(lstrRows, False)
        Assert.Contains("> Unable to create link to 'Widget|Colour=Red' - Invalid field 'Colour' specified", lstrLog)
        Assert.EndsWith("> LOAD FAILED" & vbCrLf, lstrLog)
        Assert.Null(GetItem("CI:000010"))
        ' With the box ticked the run still ends LOAD FAILED because one row failed, but later
        ' rows are loaded. The failed row takes no id, so the second row becomes CI:000010.
        Assert.EndsWith("> LOAD FAILED" & vbCrLf, RunDataLoader(lstrRows, False, rblnContinue:=True))
        Assert.Equal("Hooli", GetItem("CI:000010").Fields("FLD:A$CINAME").Value)

        ' A versionable type's items are loaded as stems.
        RunDataLoader("$$ITEM,TYP:PRODUCT" & vbCrLf & "Name,Bucket" & vbCrLf & "Doohickey,Main", False)
        ' Here the item type is named by its id rather than its display name.
        Assert.Equal(CIObject.CIObjectType.CIStem, GetItem("CI:000011").ObjType)
    End Sub

    <Fact>
    Public Sub VersionHeaderPassesAndRowsAreRefused()
        ' A version header is accepted, but every version row is refused, so the load fails.
        Dim lstrLog As String = RunDataLoader("$$VERSION,Product" & vbCrLf & "FLD:A$CIVCIID,Version" & vbCrLf & "CI:000003,2", False)
        Assert.Contains("> Can't process versions yet - sorry", lstrLog)
        Assert.EndsWith("> LOAD FAILED" & vbCrLf, lstrLog)
        ' A version header without the version name column is rejected at the header, even when
        ' only validating.
        Assert.Contains("> Invalid Header Data specified" & vbCrLf & "No field specified for the Item Stem (FLD:A$CIVERSIONNAME)", _
                        RunDataLoader("$$VERSION,Product" & vbCrLf & "FLD:A$CIVCIID" & vbCrLf, True))
    End Sub

    <Fact>
    Public Sub LoadUsersWithFlagsAndMemberships()
        ' Column 5 is the administrator flag, and columns from 9 on are memberships written
        ' role|group, with the group given by name or by id. Each of the three later rows breaks
        ' one rule, and the ticked box lets the run reach them all.
        Dim lstrLog As String = RunDataLoader("$$USER" & vbCrLf & _
            "jdoe,John,Doe,jd@example.com,True,,,secret,Member|Sales,Manager|GRP:SUPPORT" & vbCrLf & _
            "bad1,B,One,,maybe,,,," & vbCrLf & "bad2,B,Two,,,,,,Member|Nowhere" & vbCrLf & "bad3,B,Three,,,,,,Member", False, rblnContinue:=True)
        Assert.Contains("> Created User: jdoe", lstrLog)
        Assert.Contains("> Invalid value 'maybe' in column 5 (Is User Administrator?).", lstrLog)
        Assert.Contains("> Invalid Group in column 9 'Nowhere'. Expected Group name or object id", lstrLog)
        Assert.Contains("> Invalid Group Membership in column 9 'Member'. Format: role|group", lstrLog)

        Dim lzUser As User = gzSession.Cache.Users.Single(Function(rzUser) rzUser.Userid = "jdoe")
        Assert.True(lzUser.IsAdministrator)
        ' The full name is the first and last name joined with a space.
        Assert.Equal("John Doe", lzUser.FullName)
        ' Each membership column adds its group, whether it was named by display name or by id.
        Assert.Equal({"GRP:SALES", "GRP:SUPPORT"}, gzSession.GetMemberPrivileges(lzUser.ObjectID).GroupMemberships.GetGroups)
        Assert.DoesNotContain(gzSession.Cache.Users, Function(rzUser) rzUser.Userid.StartsWith("bad"))
    End Sub

    <Fact>
    Public Sub ControlAndHeaderErrorsStopTheRun()
        ' Each control error is reported under the same heading, followed by the specific reason.
        Assert.Contains("> Invalid Control Data specified" & vbCrLf & "Data type '$$THING' not recognised", RunDataLoader("$$THING" & vbCrLf & "a", False))
        Assert.Contains("> Invalid Control Data specified" & vbCrLf & "Unexpected control data: extra", RunDataLoader("$$ITEM,Customer,extra", False))
        Assert.Contains("> Invalid Control Data specified" & vbCrLf & "Invalid Item Type specified: Planet", RunDataLoader("$$ITEM,Planet", False))
        ' A header line before any control line means no control data has been seen.
        Assert.Contains("> No Control Data has been defined", RunDataLoader("Name,Bucket" & vbCrLf & "$$ITEM,Customer", False))
        Dim lstrLog As String = RunDataLoader("$$ITEM,Customer" & vbCrLf & "Name,Bucket,Colour" & vbCrLf & "Hooli,Main", False, rblnContinue:=True)
        ' The unknown column name is reported upper-cased.
        Assert.Contains("> Invalid Header Data specified" & vbCrLf & "Invalid field 'COLOUR' specified", lstrLog)
        ' The first data row's report would begin with 000003, so its absence shows a header error
        ' ends the run before any row, even with the continue box ticked.
        Assert.DoesNotContain("000003", lstrLog)
    End Sub

    <Fact>
    Public Sub ClearLogEmptiesIt()
        ' Even a control line with nothing after it writes to the log, so there is something to
        ' clear.
        Assert.NotEqual("", RunDataLoader("$$USER", True))
        Dim lzForm As Form_DataLoader = OpenForm(Of Form_DataLoader)()
        FindControl(Of Button)(lzForm, "cmdClearLog").PerformClick()
        Assert.Equal("", FindControl(Of TextBox)(lzForm, "txtMessages").Text)

        ' The base type has no life cycle, so creating one fails unexpectedly: the error dialog.
        Dim lzDialog As List(Of String) = DismissNextDialog()
        ' The dialog watcher is armed before the click, because the click doesn't return while the
        ' modal error dialog is open.
        RunDataLoader("$$ITEM,Base Item" & vbCrLf & "Name,Bucket" & vbCrLf & "Thing,BKT:MAIN", True)
        Assert.Equal("Error", lzDialog(0))
        ' The error dialog's first control holds the message, which starts with the form's name
        ' and an error code.
        Assert.StartsWith("Unexpected Error in DataLoader Form_DataLoader" & vbCrLf & "Code: 8", lzDialog(1))
    End Sub

    <Fact>
    Public Sub MessageLog_ShowsLinesAfterTheAutoFlushCountOrAFlush()
        Dim lzBox As New TextBox
        ' An auto-flush count of 2 keeps the first two lines buffered. The third line pushes out
        ' all three, and the fourth waits for Flush.
        Dim lzLog As New MessageLog(lzBox, 2)
        lzLog.WriteLine("one")
        lzLog.WriteLine("two")
        Assert.Equal("", lzBox.Text)
        lzLog.WriteLine("three")
        Assert.Equal("one" & vbCrLf & "two" & vbCrLf & "three" & vbCrLf, lzBox.Text)
        lzLog.WriteLine("four")
        lzLog.Flush()
        Assert.EndsWith("three" & vbCrLf & "four" & vbCrLf, lzBox.Text)
    End Sub

    <Fact>
    Public Sub Csv_ParsesQuotesBlankLinesAndTrailingCommasAndReportsTheLine()
        ' Unquoted values are trimmed, a quoted comma stays inside its value, and blank or
        ' whitespace-only lines are skipped. A doubled quote becomes one quote, a newline inside
        ' quotes is read back as CR LF, and a trailing comma adds an empty last value.
        Dim lzRows As List(Of CsvRow) = ParseCsv("a, b ,""c,d""" & vbLf & vbLf & "  " & vbCrLf & """say """"hi"""""",""two" & vbLf & "lines""" & vbCrLf & "x,")
        Assert.Equal({"a", "b", "c,d"}, lzRows(0).Values)
        Assert.Equal({"say ""hi""", "two" & vbCrLf & "lines"}, lzRows(1).Values)
        Assert.Equal({"x", ""}, lzRows(2).Values)
        Assert.Equal(3, lzRows.Count)

        Dim lzError As CSVParseException = Assert.Throws(Of CSVParseException)(Function() ParseCsv("a" & vbCrLf & "b""c"))
        ' The reported line is the file line, counting blank lines, and the message repeats that
        ' line's text before the reason.
        Assert.StartsWith("CSV parsing failed on line 2:" & vbCrLf & "b""c" & vbCrLf & "Quote found mid-value", lzError.Message)
        lzError = Assert.Throws(Of CSVParseException)(Function() ParseCsv("""a"" b"))
        Assert.Contains("line 1:" & vbCrLf & """a"" b" & vbCrLf & "Characters found beyond the end of a quoted value", lzError.Message)
    End Sub

    ''' <summary>
    ''' Csv reads from a path, so the text is first written to a temporary file.
    ''' </summary>
    Private Shared Function ParseCsv(ByVal rstrText As String) As List(Of CsvRow)
        Dim lstrPath As String = IO.Path.GetTempFileName
        IO.File.WriteAllText(lstrPath, rstrText)
        Return New Csv(lstrPath).Rows
    End Function

    <Fact>
    Public Sub GetFieldValue_ConvertsEachFieldTypeAndRefusesBadValues()
        Dim lzType As ItemType = gzSession.Cache.CITypes("TYP:CUSTOMER")
        Dim lzPairs As Strings = Nothing
        ' The list filled here is used by GetFieldValue to resolve group and user names.
        ItemController.GetGroupsAndUsersList(lzPairs, New ErrorInfo)
        Dim lzConvert As Func(Of String, String, String) = Function(rstrField, rstrValue) ItemController.GetFieldValue(lzType, lzType.CIFields(rstrField), rstrValue, lzPairs)
        ' Each case is a field, an input and the expected stored value. Names match regardless of
        ' case ("archive" gives BKT:ARCHIVE), a value already given as an id passes through, and
        ' times are stored as 24-hour with seconds. Regions keeps a value outside any list, while
        ' Priority's case is corrected. Exactly 255 characters are accepted, and a whitespace-only
        ' note is kept as is.
        Dim lzCases(,) As String = {{"FLD:O$CIBUCKET", "archive", "BKT:ARCHIVE"}, {"FLD:O$CIBUCKET", "BKT:ANY", "BKT:ANY"}, {"FLD:O$CISTATUS", "Retired", "STA:RETIRED"}, _
            {"FLD:U$OWNER", "support", "GRP:SUPPORT"}, {"FLD:U$MANAGER", "loader", "USR:LOADER"}, {"FLD:U$ASSIGNED", "Sales/Eve Editor", "GRP:SALES/USR:EDITOR"}, _
            {"FLD:U$ESCALATION", "Sales", "GRP:SALES/"}, {"FLD:U$DUE", "2026-02-03", "2026-02-03"}, {"FLD:U$CALLTIME", "7:05 PM", "19:05:00"}, _
            {"FLD:U$REVIEW", "2026-02-03 19:05", "2026-02-03 19:05:00"}, {"FLD:U$PRIORITY", "LOW", "Low"}, {"FLD:U$REGIONS", "Mars", "Mars"}, _
            {"FLD:U$ACTIVE", "0", "False"}, {"FLD:A$CINAME", New String("x"c, 255), New String("x"c, 255)}, {"FLD:U$NOTES", "  ", "  "}}
        For liCase As Integer = 0 To lzCases.GetUpperBound(0)
            Assert.Equal(lzCases(liCase, 2), lzConvert(lzCases(liCase, 0), lzCases(liCase, 1)))
        Next

        ' Each case is a field, a bad input and the start of the expected message. For example,
        ' the Assigned field refuses a group alone because its user part is required, and 256
        ' characters is one over the limit.
        Dim lzBad(,) As String = {{"FLD:O$CIBUCKET", "Nowhere", "Invalid Bucket specified 'Nowhere'"}, {"FLD:O$CISTATUS", "Lost", "Invalid Status specified 'Lost'"}, _
            {"FLD:U$OWNER", "Finance", "Group 'Finance' is not enabled for workflow"}, {"FLD:U$OWNER", "GRP:NONE", "Invalid Group specified 'GRP:NONE'"}, _
            {"FLD:U$MANAGER", "former", "User 'former' is disabled"}, {"FLD:U$MANAGER", "USR:NONE", "Invalid User specified 'USR:NONE'"}, _
            {"FLD:U$ASSIGNED", "Sales", "User is not optional and must be provided"}, {"FLD:U$ASSIGNED", "Support/Eve Editor", "User 'Eve Editor is not a member of group 'Support'"}, _
            {"FLD:U$DUE", "someday", "Unhandled error processing field value: "}, {"FLD:U$PRIORITY", "Urgent", "Value not in list: Low,Medium,High"}, _
            {"FLD:U$ACTIVE", "perhaps", "Boolean must be True or False"}, {"FLD:A$CINAME", New String("x"c, 256), "Alphanumeric data exceeds 255 characters"}}
        For liCase As Integer = 0 To lzBad.GetUpperBound(0)
            Dim liIndex As Integer = liCase
            ' Only the start of each message is compared, because the date failure appends further
            ' detail after its colon.
            Assert.StartsWith(lzBad(liIndex, 2), Assert.Throws(Of InvalidDataException)(Function() lzConvert(lzBad(liIndex, 0), lzBad(liIndex, 1))).Message)
        Next
    End Sub

    <Fact>
    Public Sub Header_ResolvesDefaultsAndRefusesBadColumns()
        Dim lzController As ItemController = NewItemController()
        ' A header cell may be a field id or a display name, spaces around "=" are ignored, and a
        ' blank column stays blank.
        lzController.ProcessDataRow(Row("FLD:A$CINAME", "Bucket = Archive", "", "Priority=high", "~VLK:VLD:PURCHASES:P1"))
        Assert.Equal({"FLD:A$CINAME", "FLD:O$CIBUCKET", "", "FLD:U$PRIORITY", "~VLK:VLD:PURCHASES:P1"}, lzController.Cols)
        ' Defaults go through the same conversion as cell values ("high" becomes "High"). Columns
        ' without a default, including the link column, hold "".
        Assert.Equal({"", "BKT:ARCHIVE", "", "High", ""}, lzController.DefaultValues)

        ' A field named once by display name and once by id still counts as a duplicate. Name and
        ' Bucket are both required.
        Dim lzBad(,) As String = {{"Name,Bucket,FLD:A$CINAME", "Duplicate field column: FLD:A$CINAME"}, _
            {"Name,Bucket,VLK:VLD:PURCHASES:P2", "Valid Link 'VLK:VLD:PURCHASES:P2' is not applicable for this item type"}, _
            {"Name", "Required field 'FLD:O$CIBUCKET' was not supplied"}, {"Bucket", "Required field 'FLD:A$CINAME' was not supplied"}, _
            {"Name,Bucket=Nowhere", "Invalid Bucket specified 'Nowhere'"}}
        For liCase As Integer = 0 To lzBad.GetUpperBound(0)
            Dim liIndex As Integer = liCase
            ' Header errors are compared in full, not just by their start.
            Assert.Equal(lzBad(liIndex, 1), Assert.Throws(Of HeaderDataException)(Function() NewItemController().ProcessDataRow(Row(lzBad(liIndex, 0).Split(","c)))).Message)
        Next
    End Sub

    Private Shared Function NewItemController() As ItemController
        ' The control row is passed as already split into its values.
        Return New ItemController(Row("$$ITEM", "Customer"), New MessageLog(New TextBox, 50), LogLevel.Info, True)
    End Function

    Private Shared Function Row(ByVal ParamArray rstrValues() As String) As Strings
        Dim lzRow As New Strings
        For Each lstrValue As String In rstrValues
            lzRow.Add(lstrValue)
        Next
        Return lzRow
    End Function

    <Fact>
    Public Sub UserController_NeedsEightColumns()
        Dim lzLog As New TextBox
        Dim lzMessages As New MessageLog(lzLog, 50)
        Dim lzController As New UserController(Row("$$USER"), lzMessages, LogLevel.Info, False)
        ' A row of seven values is refused, and the call returns 8 here.
        Assert.Equal(8, lzController.ProcessDataRow(Row("a", "b", "c", "d", "", "", "")))
        ' The message is still buffered under the count of 50 until this flush.
        lzMessages.Flush()
        Assert.StartsWith("> Invalid number of columns. Expected at least 8 but found 7", lzLog.Text)
    End Sub

End Class
