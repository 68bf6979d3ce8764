' Describes the data loader plug-in, opens its form when it runs, and decides per user whether it
' is offered: administrators always qualify, and other users qualify only through membership in
' one cached group.
Option Explicit On
Option Strict On

Imports ZalvaRen.Cimera
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Controls

Public Class DataLoaderPlugIn
    Inherits ZalvaRen.Cimera.Controls.CimeraPlugInStandard

    Public Overrides Function GetDescription() As String
        Return "Data Loader"
    End Function

    Public Overrides Function ToolTipText() As String
        Return "Loads items into Cimera"
    End Function

    Public Overrides ReadOnly Property Category() As String
        Get
            Return "Data Management"
        End Get
    End Property

    Public Overrides Function Execute() As Integer
        Form_DataLoader.Display()
        Execute = 0
    End Function

    Public Overrides Function IsSupporting(ByVal rzUser As User, ByVal rzPrivileges As MemberPrivileges) As Boolean
        If rzUser.IsAdministrator = False Then
            IsSupporting = False

            ' The group name is upper-cased before comparing, so "#dataloader" also matches; the
            ' first match found in the user's memberships ends the search.
            For Each rzGroup As Common.Group In CimeraGlobal.gzSession.Cache.Groups
                If rzGroup.Name.ToUpper = "#DATALOADER" Then
                    If rzPrivileges.GroupMemberships.GetGroups.Contains(rzGroup.ObjectID) Then IsSupporting = True : Exit For
                End If
            Next

            ' Leaving here keeps False; non-administrator members fall through, as administrators
            ' do, and reach the True below.
            If IsSupporting = False Then Exit Function
        End If

        IsSupporting = True
    End Function
End Class
