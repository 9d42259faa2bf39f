Imports System.IO
Imports Xunit

Public Class WinAuthTests

    Private ReadOnly moAuth As New IfcWinAuthClass

    <Fact>
    Public Sub CurrentTokenOfRootIsAdmin()
        Assert.True(moAuth.IsCurUserAdmin(True))
    End Sub

    <Fact>
    Public Sub AdminsAreFoundInTheAccountDirectory()
        Assert.True(moAuth.IsCurUserAdmin(False))
        Assert.True(moAuth.IsUserAdmin("root"))
        Assert.True(moAuth.IsUserAdmin("SOMEDOMAIN\root"))
        Assert.False(moAuth.IsUserAdmin("nobody"))
        Assert.False(moAuth.IsUserAdmin("no-such-user"))
        Assert.False(moAuth.IsUserAdmin(""))
    End Sub

    <Fact>
    Public Sub LogonChecksTheAccountsPassword()
        Dim lsAccounts As String = Path.GetTempFileName()
        File.WriteAllLines(lsAccounts, {".\root:rootpw", "Office\Alice:secret", ".\roo:roopw"})
        Environment.SetEnvironmentVariable("ADVAPI32_ACCOUNTS", lsAccounts)
        Try
            Assert.True(moAuth.WinUserAuth("alice", "secret", "OFFICE"))
            Assert.False(moAuth.WinUserAuth("alice", "wrong", "OFFICE"))
            Assert.False(moAuth.WinUserAuth("alice", "secret", ""))
            Assert.True(moAuth.WinUserAuth("root", "rootpw", ""))

            ' WinAuth logs on with the trimmed values, and takes the domain before the password.
            Assert.True(moAuth.WinAuth(" alice ", " office ", " secret ", False))
            Assert.False(moAuth.WinAuth("alice", "office", "wrong", False))
            ' Only the current user (root) may log on when pbOnlyCurrentUser is set.
            Assert.True(moAuth.WinAuth("root", "", "rootpw", True))
            Assert.False(moAuth.WinAuth("root", "", "wrong", True))
            Assert.False(moAuth.WinAuth("alice", "office", "secret", True))
            ' A name that is only part of the current account's name is another account.
            Assert.False(moAuth.WinAuth("roo", "", "roopw", True))

            ' The token of each logon is closed again.
            Dim liHandles As Integer = Directory.GetFileSystemEntries("/proc/self/fd").Length
            For liLogon As Integer = 1 To 50
                Assert.True(moAuth.WinUserAuth("root", "rootpw", ""))
            Next
            Assert.InRange(Directory.GetFileSystemEntries("/proc/self/fd").Length, 0, liHandles + 10)
        Finally
            Environment.SetEnvironmentVariable("ADVAPI32_ACCOUNTS", Nothing)
            File.Delete(lsAccounts)
        End Try
    End Sub
End Class
