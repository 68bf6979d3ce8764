''' <summary>
''' Base for handlers of data rows. CreateController reads a control row's first value and builds
''' the matching subclass, and that subclass then receives each following data row through
''' ProcessDataRow. The message log, log level and validate-only flag are fixed at construction and
''' exposed read-only for subclasses.
''' </summary>
Public MustInherit Class Controller

    Private mzMessageLog As MessageLog
    Private mzLogLevel As LogLevel
    Private mblnValidateOnly As Boolean

    Public MustOverride Function ProcessDataRow(ByVal rzValues As ZalvaRen.Cimera.Common.Strings) As Integer

    Protected Sub New(ByVal rzMessageLog As MessageLog, ByVal rzLogLevel As LogLevel, ByVal rblnIsValidate As Boolean)
        MyBase.New()

        mzMessageLog = rzMessageLog
        mzLogLevel = rzLogLevel
        mblnValidateOnly = rblnIsValidate
    End Sub

    Public Shared Function CreateController(ByVal rzControlData As ZalvaRen.Cimera.Common.Strings, _
                                                ByVal rzMessageLog As MessageLog, _
                                                ByVal rzLogLevel As LogLevel, _
                                                ByVal rblnValidate As Boolean) As Controller
        ' The match is case-insensitive, so "$$item" and "$$Item" both give an ItemController, and
        ' the whole control row is passed on to the subclass constructor.
        Select Case rzControlData.Item(0).ToUpper
            Case "$$ITEM", "$$VERSION"
                Return New ItemController(rzControlData, rzMessageLog, rzLogLevel, rblnValidate)
            Case "$$USER"
                Return New UserController(rzControlData, rzMessageLog, rzLogLevel, rblnValidate)
            Case Else
                ' An unknown type surfaces as ControlDataException, which DataLoader turns into a
                ' cpiDataMissing result.
                Throw New ControlDataException("Data type '" & rzControlData.Item(0) & "' not recognised")
        End Select
    End Function

    Public ReadOnly Property MessageLog() As MessageLog
        Get
            Return mzMessageLog
        End Get
    End Property

    Public ReadOnly Property IsValidate() As Boolean
        Get
            Return mblnValidateOnly
        End Get
    End Property

    Public ReadOnly Property LogLevel() As LogLevel
        Get
            Return mzLogLevel
        End Get
    End Property
End Class
