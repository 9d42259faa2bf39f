Imports System
Imports System.Runtime.InteropServices
Imports System.Net.NetworkInformation

''' <summary>
''' Changing any of the three GUIDs gives the class a new COM identity, and already registered
''' clients no longer find it.
''' </summary>
<ComClass(IfcUtilClass.ClassId, IfcUtilClass.InterfaceId, IfcUtilClass.EventsId)> _
Public Class IfcUtilClass
#Region "COM Registration Function"
    ''' <summary>
    ''' COM activation creates the object through this public parameterless constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    ' These  routines perform the additional COM registration needed by .NET.
    Public Const ClassId As String = "23D5068C-8EDF-4CC7-814E-519B5FF3662A"
    Public Const InterfaceId As String = "D07BCE21-EDD4-4C10-8C27-FC3E1270DA11"
    Public Const EventsId As String = "90C1E9D4-C80A-4701-A9F8-969CEF1B584A"
#End Region

    <ComVisible(True)> _
    Public Function GetVersion() As String
        GetVersion = Utils.GetMyVersion()
    End Function
    <ComVisible(True)> _
    Public Function GetLocalIPs() As String()
        Return Utils.GetLocalIPs()
    End Function
    <ComVisible(True)> _
    Public Function GetLocalIP(ByVal piDomainIdx As Short) As String
        Return Utils.GetLocalIP(piDomainIdx)
    End Function
End Class
