' Runs the parsed CSV rows through controllers, either loading them or only validating them. Both
' public entry points wrap the shared private LoadData with start and outcome markers in the
' message log and then flush it. LoadData walks the rows in order: a row whose first value starts
' with "$$" is a control row that replaces the current controller, and every other row goes to
' that controller's ProcessDataRow. Results are integers where larger means worse, and anything
' above cpiError counts as a failure.
Imports ZalvaRen.Cimera.Common

Public Class DataLoader
    Private mzCsv As Csv

    Public Sub New(ByVal rzCsv As Csv)
        MyBase.New()

        mzCsv = rzCsv
    End Sub

    Public Sub LoadData(ByVal rzMessageLog As MessageLog, ByVal rblnContinueAfterFailure As Boolean, ByVal rzLogLevel As LogLevel)
        rzMessageLog.WriteLine("> LOADING")
        Dim intResult As Integer = LoadData(rzMessageLog, rblnContinueAfterFailure, False, rzLogLevel)
        If intResult > CimeraPlugInResults.cpiError Then
            rzMessageLog.WriteLine("> LOAD FAILED")
        Else
            rzMessageLog.WriteLine("> LOAD SUCCEEDED")
        End If
        rzMessageLog.Flush()
    End Sub

    Public Sub ValidateData(ByVal rzMessageLog As MessageLog, ByVal rzLogLevel As LogLevel)
        rzMessageLog.WriteLine("> VALIDATING")
        ' Validation always continues past failing rows so that every row gets checked.
        Dim intResult As Integer = LoadData(rzMessageLog, True, True, rzLogLevel)
        If intResult > CimeraPlugInResults.cpiError Then
            rzMessageLog.WriteLine("> VALIDATION FAILED")
        Else
            rzMessageLog.WriteLine("> VALIDATION SUCCEEDED")
        End If
        rzMessageLog.Flush()
    End Sub

    Private Function LoadData(ByVal rzMessageLog As MessageLog, _
                                ByVal rblnContinueAfterFailure As Boolean, _
                                ByVal rblnValidate As Boolean, _
                                ByVal rzLogLevel As LogLevel) As Integer
        Dim zController As Controller = Nothing
        Dim intOverallResult As Integer = CimeraPlugInResults.cpiOK

        For intRow As Integer = 0 To mzCsv.Rows.Count - 1
            Dim zRow As CsvRow = mzCsv.Rows(intRow)
            ' Each row is echoed with a 1-based six-digit number before it is handled; for
            ' example, row index 41 logs as "000042".
            rzMessageLog.WriteLine(CStr(intRow + 1).PadLeft(6, "0"c) & " " & zRow.Values.ToString)
            If zRow.Values.Item(0).StartsWith("$$") Then
                Try
                    zController = Controller.CreateController(zRow.Values, rzMessageLog, rzLogLevel, rblnValidate)
                Catch ex As ControlDataException
                    rzMessageLog.WriteLine("> Invalid Control Data specified" & vbNewLine & ex.Message)
                    Return CimeraPlugInResults.cpiDataMissing
                End Try
            ElseIf zController Is Nothing Then
                ' A data row before any control row aborts the run with cpiDataMissing.
                rzMessageLog.WriteLine("> No Control Data has been defined")
                Return CimeraPlugInResults.cpiDataMissing
            Else
                Try
                    Dim intResult As Integer = zController.ProcessDataRow(zRow.Values)
                    ' When failures are allowed to continue, the worst result seen so far is kept
                    ' and returned at the end.
                    If intResult > CimeraPlugInResults.cpiError Then
                        ' Something failed
                        If rblnContinueAfterFailure = False Then
                            ' Get outta here
                            Return intResult
                        End If
                    End If
                    If intResult > intOverallResult Then intOverallResult = intResult
                Catch ex As HeaderDataException
                    ' A HeaderDataException from a controller always ends the run, whatever the
                    ' continue-after-failure flag says.
                    rzMessageLog.WriteLine("> Invalid Header Data specified" & vbNewLine & ex.Message)
                    Return CimeraPlugInResults.cpiDataMissing
                End Try
            End If
        Next

        Return intOverallResult
    End Function

End Class
