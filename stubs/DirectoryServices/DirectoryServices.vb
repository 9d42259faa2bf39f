' Stand-in for the Windows account directory (System.DirectoryServices and
' System.DirectoryServices.AccountManagement), which Mono lacks. This machine is in no domain, and
' its accounts and groups are read from /etc/passwd and /etc/group. The group with gid 0 and the
' group sudo stand for BUILTIN\Administrators (S-1-5-32-544); every other group is S-1-22-2-<gid>.
Imports System.IO
Imports System.Security.Principal

Namespace System.DirectoryServices.ActiveDirectory

    Public Class ActiveDirectoryObjectNotFoundException
        Inherits Exception

        Public Sub New(psMessage As String)
            MyBase.New(psMessage)
        End Sub
    End Class

    Public Class Domain
        Public Shared Function GetComputerDomain() As Domain
            Throw New ActiveDirectoryObjectNotFoundException("The computer is not joined to a domain.")
        End Function
    End Class
End Namespace

Namespace System.DirectoryServices.AccountManagement

    Public Enum ContextType
        Machine = 0
        Domain = 1
    End Enum

    Public Class PrincipalServerDownException
        Inherits Exception
    End Class

    Public Class PrincipalContext
        Public Sub New(piContextType As ContextType)
        End Sub
    End Class

    Public Class Principal
        Public ReadOnly Property Sid As SecurityIdentifier

        Friend Sub New(poSid As SecurityIdentifier)
            Sid = poSid
        End Sub
    End Class

    Public Class PrincipalSearchResult(Of T)
        Inherits List(Of T)
    End Class

    Public Class UserPrincipal
        Private ReadOnly msName As String
        Private ReadOnly msGid As String

        Private Sub New(psName As String, psGid As String)
            msName = psName
            msGid = psGid
        End Sub

        ''' <summary>
        ''' The local account of that name, a leading "DOMAIN\" ignored; Nothing where there is none.
        ''' </summary>
        Public Shared Function FindByIdentity(poContext As PrincipalContext, psIdentity As String) As UserPrincipal
            Dim lsName As String = psIdentity.Substring(psIdentity.IndexOf("\"c) + 1)
            For Each lsLine As String In File.ReadAllLines("/etc/passwd")
                Dim laField As String() = lsLine.Split(":"c)
                If laField.Length > 3 AndAlso laField(0) = lsName AndAlso lsName <> "" Then
                    Return New UserPrincipal(lsName, laField(3))
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The primary group and the groups in /etc/group that list the account.
        ''' </summary>
        Public Function GetAuthorizationGroups() As PrincipalSearchResult(Of Principal)
            Dim loGroups As New PrincipalSearchResult(Of Principal)
            For Each lsLine As String In File.ReadAllLines("/etc/group")
                Dim laField As String() = lsLine.Split(":"c)
                If laField.Length > 3 AndAlso (laField(2) = msGid OrElse laField(3).Split(","c).Contains(msName)) Then
                    If laField(2) = "0" OrElse laField(0) = "sudo" Then
                        loGroups.Add(New Principal(New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing)))
                    Else
                        loGroups.Add(New Principal(New SecurityIdentifier("S-1-22-2-" & laField(2))))
                    End If
                End If
            Next
            Return loGroups
        End Function
    End Class
End Namespace
