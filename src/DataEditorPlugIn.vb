' Plug-in action that opens the data editor form for a set of selected objects. IsSupporting
' decides whether the action is offered: non-administrators need membership of the #DATAEDITOR
' group, and the objects must all be NonVersionableCI, CIStem or CIVersion sharing one ObjType and
' one CIType. Execute then initialises the form with those objects and shows it only if
' initialisation did not fail.
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Controls

Public Class DataEditorPlugIn
    Inherits CimeraPlugInObjectAction

#Region " Implementation "
    Public Overrides Function Execute(ByVal rzCimeraObjects As CimeraObjects) As Integer
        Dim zForm As New Form_DataEditor
        Dim intRes As Integer = zForm.Initialise(rzCimeraObjects)
        ' Results above cpiError count as failures, so the form is not shown and the failing code
        ' is returned.
        If intRes > CimeraPlugInResults.cpiError Then
            Return intRes
        End If
        zForm.Show()
        Return CimeraPlugInResults.cpiOK
    End Function

    Public Overrides Function GetDescription() As String
        Return "Data Editor"
    End Function

    Public Overrides Function IsSupporting(ByVal rzUser As ZalvaRen.Cimera.Common.User, ByVal rzPrivileges As ZalvaRen.Cimera.Common.MemberPrivileges, ByVal rzCimeraObjects As CimeraObjects) As Boolean
        If rzUser.IsAdministrator = False Then
            Dim blnIsAuth As Boolean = False
            ' Group names are compared upper-cased, so "#dataeditor" matches too, and membership
            ' is checked by the group's ObjectID.
            For Each zGroup As Group In gzSession.Cache.Groups
                If zGroup.Name.ToUpper = "#DATAEDITOR" Then
                    If rzPrivileges.GroupMemberships.GetGroups.Contains(zGroup.ObjectID) Then
                        blnIsAuth = True
                        Exit For
                    End If
                End If
            Next
            If blnIsAuth = False Then Return False
        End If

        Dim strReqdType = ""
        Dim zReqdCIType As CIObject.CIObjectType
        ' Items are indexed from 1; with no objects the loop is skipped and the action is offered.
        For intPos = 1 To rzCimeraObjects.Count
            Select Case True
                Case TypeOf rzCimeraObjects.Item(intPos) Is NonVersionableCI

                Case TypeOf rzCimeraObjects.Item(intPos) Is CIStem

                Case TypeOf rzCimeraObjects.Item(intPos) Is CIVersion

                Case Else
                    Return False
            End Select

            ' The first object sets the required types, and any later object differing in ObjType
            ' or CIType disqualifies the whole selection.
            If strReqdType = "" Then
                strReqdType = CType(rzCimeraObjects.Item(intPos), CIObject).CIType
                zReqdCIType = CType(rzCimeraObjects.Item(intPos), CIObject).ObjType
            Else
                If zReqdCIType <> CType(rzCimeraObjects.Item(intPos), CIObject).ObjType Then Return False
                If strReqdType <> CType(rzCimeraObjects.Item(intPos), CIObject).CIType Then Return False
            End If

        Next
        Return True
    End Function
#End Region

End Class
