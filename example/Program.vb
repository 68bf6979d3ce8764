' The start: a host example that does the host program's part for the plug-ins, and no more.
Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.Controls

Public Module Program

    ''' <summary>
    ''' Arguments: a Userid to log in as (by default the repository's first administrator) and a
    ''' repository file, any name ending in .xml (by default the sample beside this program).
    ''' </summary>
    <STAThread()>
    Public Sub Main(ByVal rstrArgs() As String)
        Dim lstrRepository As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "repository.xml")
        Dim lstrUserid As String = ""
        For Each lstrArg As String In rstrArgs
            If lstrArg.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then lstrRepository = lstrArg Else lstrUserid = lstrArg
        Next

        gzSession = New Session(lstrRepository)
        Dim lzUser As User = FindUser(lstrUserid)
        If lzUser Is Nothing Then
            Console.Error.WriteLine("No user '" & lstrUserid & "' in " & lstrRepository)
            Environment.Exit(2)
        End If
        Application.EnableVisualStyles()
        Application.Run(New Form_Host(lzUser))
    End Sub

    ''' <summary>
    ''' The user with this Userid, in any letter case; with none given, the first administrator.
    ''' </summary>
    Public Function FindUser(ByVal rstrUserid As String) As User
        Return gzSession.Cache.Users.FirstOrDefault(Function(rzUser) If(rstrUserid = "", rzUser.IsAdministrator, _
            String.Equals(rzUser.Userid, rstrUserid, StringComparison.OrdinalIgnoreCase)))
    End Function

End Module
