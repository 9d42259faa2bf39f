' Answers two questions about Windows accounts: whether an account belongs to an administrator
' group, and whether a user name, domain and password can log on. IsCurUserAdmin either checks the
' current process token's role or passes the account name to IsUserAdmin, which looks up group
' membership in the domain or on the local machine. WinAuth normalises its inputs and, when
' limited to the current user, checks the supplied name against the running account before handing
' off to WinUserAuth, which calls LogonUser. The functions share no state.
Imports System
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.DirectoryServices.AccountManagement
Imports System.ServiceModel
Imports System.Security.Authentication


Module IfcWinAuth
    ''' <summary>
    ''' Win32 LogonUser; on success it writes a token handle into phToken, which the caller must
    ''' close.
    ''' </summary>
    Private Declare Function LogonUser Lib "advapi32.dll" Alias "LogonUser" _
       (ByVal userName As String, ByVal domainName As String, ByVal password As String, ByVal LogonType As Integer, ByVal LogonProvider As Integer, ByRef phToken As IntPtr) As Boolean
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Boolean

    Public Function IsCurUserAdmin(Optional ByVal pbRunAsAdmin As Boolean = False) As Boolean

        Dim lbAdmin As Boolean = False
        Using loIdentity As WindowsIdentity = WindowsIdentity.GetCurrent
            ' The token role check follows the current process token, so under UAC a non-elevated
            ' process is not in the Administrators role. The name lookup instead reflects group
            ' membership whatever the elevation.
            If pbRunAsAdmin Then
                Dim loPr As New WindowsPrincipal(loIdentity)
                lbAdmin = loPr.IsInRole(WindowsBuiltInRole.Administrator)
            Else
                lbAdmin = IsUserAdmin(loIdentity.Name)
            End If
        End Using

        Return lbAdmin
    End Function


    Public Function IsUserAdmin(ByVal psUserName As String) As Boolean

        Dim lbAdmin As Boolean = False

        Dim loCtx As PrincipalContext
        If IsNothing(psUserName) Then psUserName = ""

        'test if on the domain
        Try
            ' GetComputerDomain throws when the machine is not joined to a domain. That case, an
            ' authentication failure, and an unreachable domain server each fall back to the local
            ' machine context, while other exceptions propagate.
            ActiveDirectory.Domain.GetComputerDomain()

            Try
                'This control will thrown a 'There is no such Global Catalog could be contacted for the domain if the current user is a local user
                loCtx = New PrincipalContext(ContextType.Domain)
            Catch oEx As PrincipalServerDownException
                loCtx = New PrincipalContext(ContextType.Machine)

            End Try
        Catch oEx As ActiveDirectory.ActiveDirectoryObjectNotFoundException
            loCtx = New PrincipalContext(ContextType.Machine)
        Catch oEx As AuthenticationException
            loCtx = New PrincipalContext(ContextType.Machine)
        End Try

        ' FindByIdentity returns Nothing for an unknown name, and the function then returns False.
        Dim loUserPr As UserPrincipal = UserPrincipal.FindByIdentity(loCtx, psUserName)

        If Not IsNothing(loUserPr) Then
            ' GetAuthorizationGroups returns the security groups the account belongs to, including
            ' groups reached through nesting.
            Dim loCollPrinc As PrincipalSearchResult(Of Principal) = loUserPr.GetAuthorizationGroups

            For Each loGruppo As Principal In loCollPrinc
                ' Membership in any one of the four well-known administrator SIDs is enough, and
                ' the loop stops at the first match.
                If loGruppo.Sid.IsWellKnown(WellKnownSidType.BuiltinAdministratorsSid) _
                        OrElse loGruppo.Sid.IsWellKnown(WellKnownSidType.AccountDomainAdminsSid) _
                        OrElse loGruppo.Sid.IsWellKnown(WellKnownSidType.AccountAdministratorSid) _
                        OrElse loGruppo.Sid.IsWellKnown(WellKnownSidType.AccountEnterpriseAdminsSid) Then

                    lbAdmin = True
                    Exit For
                End If
            Next
        End If

        Return lbAdmin
    End Function


    Public Function WinAuth(psUser As String, psDomain As String, psPwd As String, pbOnlyCurrentUser As Boolean) As Boolean
        Dim lbAuth As Boolean = False

        If IsNothing(psUser) Then psUser = ""
        If IsNothing(psDomain) Then psDomain = ""
        If IsNothing(psPwd) Then psPwd = ""

        Dim lsUser As String = psUser.Trim
        If pbOnlyCurrentUser Then lsUser = WindowsIdentity.GetCurrent().Name

        If Not pbOnlyCurrentUser Then
            lbAuth = WinUserAuth(lsUser, psPwd.Trim, psDomain.Trim)
        Else
            If lsUser.Substring(lsUser.LastIndexOf("\") + 1).ToLowerInvariant = psUser.Trim.ToLowerInvariant _
                AndAlso (psDomain.Trim = "" OrElse lsUser.ToLowerInvariant.StartsWith(psDomain.Trim.ToLowerInvariant & "\")) Then
                'seelct just the current user and provided domain to prevent any bridging
                lsUser = WindowsIdentity.GetCurrent().Name
                ' The logon uses the supplied user, not the current identity name; the match above
                ' accepts only the current account's own name and, if given, its domain.
                lbAuth = WinUserAuth(psUser.Trim, psPwd.Trim, psDomain.Trim)
            End If
        End If

        Return lbAuth
    End Function

    Public Function WinUserAuth(psUserName As String, psPwd As String, psDomain As String) As Boolean

        Dim lPtr As IntPtr = IntPtr.Zero
        Dim lbAUth As Boolean

        ' Null arguments become empty strings, so LogonUser never receives Nothing.
        If IsNothing(psUserName) Then psUserName = ""
        If IsNothing(psDomain) Then psDomain = ""
        If IsNothing(psPwd) Then psPwd = ""

        ' The result is only LogonUser's success flag; the token it hands back is closed at once.
        lbAUth = LogonUser(psUserName, psDomain, psPwd, 2, 0, lPtr)
        If lbAUth Then CloseHandle(lPtr)

        Return lbAUth
    End Function
End Module
