' Exposes Windows account checks to COM clients: whether the current user or a named user is an
' administrator, and whether a user name, domain and password are accepted. Each method forwards
' its arguments to the IfcWinAuth member of the same name and returns the result unchanged. No
' state is kept between calls.
Imports System
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Security.Permissions
Imports System.DirectoryServices
Imports System.DateTime
Imports System.DirectoryServices.AccountManagement


''' <summary>
''' All three GUIDs must stay unchanged for clients that are already registered.
''' </summary>
<ComClass(IfcWinAuthClass.ClassId, IfcWinAuthClass.InterfaceId, IfcWinAuthClass.EventsId)> _
Public Class IfcWinAuthClass
#Region "COM Registration Function"
    Public Sub New()
        MyBase.New()
    End Sub
    ' These  routines perform the additional COM registration needed by .NET.
    Public Const ClassId As String = "F98EADCC-DB2E-4578-9473-A90C44747594"
    Public Const InterfaceId As String = "01B98CFB-ACF2-44F6-B79C-251B624AC3CD"
    Public Const EventsId As String = "670A2B54-C01B-4E87-8152-1D429A1F5AE9"

#End Region

    <ComVisible(True)> _
    Public Function GetVersion() As String
        GetVersion = Utils.GetMyVersion()
    End Function
    <ComVisible(True)> _
    Public Function IsCurUserAdmin(Optional ByVal pbRunAsAdmin As Boolean = False) As Boolean
        ' pbRunAsAdmin defaults to False when a COM client omits it and is forwarded as it stands.
        Return IfcWinAuth.IsCurUserAdmin(pbRunAsAdmin)
    End Function
    <ComVisible(True)> _
    Public Function IsUserAdmin(ByVal psUserName As String) As Boolean
        Return IfcWinAuth.IsUserAdmin(psUserName)
    End Function
    <ComVisible(True)> _
    Public Function WinAuth(ByVal psUser As String, ByVal psDomain As String, ByVal psPwd As String _
                            , ByVal pbOnlyCurrentUser As Boolean) As Boolean
        ' WinAuth takes the user, the domain and then the password, while WinUserAuth takes the
        ' user, the password and then the domain. All three are strings, so swapped positions
        ' compile and silently pass the password as the domain.
        Return IfcWinAuth.WinAuth(psUser, psDomain, psPwd, pbOnlyCurrentUser)
    End Function
    <ComVisible(True)> _
    Public Function WinUserAuth(ByVal psUserName As String, ByVal psPwd As String, ByVal psDomain As String) As Boolean
        Return IfcWinAuth.WinUserAuth(psUserName, psPwd, psDomain)
    End Function
End Class
