' Stands in for the host program's API (ZalvaRen.Cimera.Controls and ZalvaRen.Cimera.UI): the session global, the plug-in base classes and the host's forms.
Imports ZalvaRen.Cimera.Common

Namespace ZalvaRen.Cimera.UI

    ''' <summary>
    ''' Result codes of the host's actions; codes up to Err still count as done.
    ''' </summary>
    Public Enum Action
        Err = 4
    End Enum

End Namespace

Namespace ZalvaRen.Cimera.Controls

    Public Module CimeraGlobal
        ''' <summary>
        ''' The session that the host opened; the host sets it before any plug-in runs.
        ''' </summary>
        Public gzSession As Session
    End Module

    ''' <summary>
    ''' A plug-in that the host offers in the menu named by its Category.
    ''' </summary>
    Public MustInherit Class CimeraPlugInStandard
        Public MustOverride Function GetDescription() As String
        Public MustOverride Function ToolTipText() As String
        Public MustOverride ReadOnly Property Category() As String
        Public MustOverride Function Execute() As Integer
        Public MustOverride Function IsSupporting(ByVal rzUser As User, ByVal rzPrivileges As MemberPrivileges) As Boolean
    End Class

    ''' <summary>
    ''' A plug-in that the host offers for a selection of items.
    ''' </summary>
    Public MustInherit Class CimeraPlugInObjectAction
        Public MustOverride Function Execute(ByVal rzCimeraObjects As CimeraObjects) As Integer
        Public MustOverride Function GetDescription() As String
        Public MustOverride Function IsSupporting(ByVal rzUser As User, ByVal rzPrivileges As MemberPrivileges, ByVal rzCimeraObjects As CimeraObjects) As Boolean
    End Class

    ''' <summary>
    ''' The items selected in the host, 1-based.
    ''' </summary>
    Public Class CimeraObjects
        Inherits CimeraCollection(Of CIObject)

        Public Overloads Sub Add(ByVal rzCI As CIObject)
            MyBase.Add(rzCI.ObjectID, rzCI)
        End Sub
    End Class

    ''' <summary>
    ''' The host's form base. A form keeps its location and size when it closes, and a form of the
    ''' same Name opened later in the run puts them back.
    ''' </summary>
    Public Class CimeraForm
        Inherits Form

        Private Shared mzKeptBounds As New Dictionary(Of String, Rectangle)

        Protected Sub LoadLocationAndSize()
            If mzKeptBounds.ContainsKey(Name) Then
                StartPosition = FormStartPosition.Manual
                Bounds = mzKeptBounds(Name)
            End If
        End Sub

        Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
            If WindowState = FormWindowState.Normal Then mzKeptBounds(Name) = Bounds
            MyBase.OnFormClosed(e)
        End Sub
    End Class

    Public Class CimeraPlugInError
        ''' <summary>
        ''' An error raised by a plug-in, for the error dialog.
        ''' </summary>
        Public Shared Function CIP001(ByVal rstrMessage As String, ByVal rstrDetail As String, ByVal rintCode As Integer, ByVal rintSubCode As Integer) As ErrorInfo
            Return New ErrorInfo With {.Message = rstrMessage, .Detail = rstrDetail, .RC = rintCode, .SubCode = rintSubCode}
        End Function
    End Class

    ''' <summary>
    ''' The host's error dialog: the error's message, code and detail, until OK is pressed.
    ''' </summary>
    Public Class Form_ErrorDisplay
        Inherits Form

        Public Shared Sub Display(ByVal rzErrorInfo As ErrorInfo)
            Using lzForm As New Form_ErrorDisplay
                Dim lzText As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, _
                    .Text = rzErrorInfo.Message & vbCrLf & "Code: " & rzErrorInfo.RC & "." & rzErrorInfo.SubCode & vbCrLf & vbCrLf & rzErrorInfo.Detail}
                Dim lzOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
                lzForm.Text = "Error"
                lzForm.Size = New Size(520, 320)
                lzForm.Controls.Add(lzText)
                lzForm.Controls.Add(lzOK)
                lzForm.AcceptButton = lzOK
                lzForm.ActiveControl = lzOK
                lzForm.ShowDialog()
            End Using
        End Sub
    End Class

End Namespace
