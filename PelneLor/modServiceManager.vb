Imports System.Runtime.InteropServices

''' <summary>
''' The Windows service manager calls that ProjectInstaller uses to delete the service on
''' uninstall (Windows only).
''' </summary>
Public Module modServiceManager

    ''' <summary>
    ''' Flags lets rights be combined with Or when one handle needs several.
    ''' </summary>
    <Flags>
    Public Enum ServiceManagerRights As Integer
        Connect = &H1
    End Enum

    <Flags>
    Public Enum ServiceRights As Integer
        QueryStatus = &H4
        [Stop] = &H20
        ''' <summary>
        ''' StandardRightsRequired includes the standard delete right that DeleteService needs on
        ''' the service handle.
        ''' </summary>
        StandardRightsRequired = &HF0000
    End Enum

    ''' <summary>
    ''' The W entry points take Unicode strings. SetLastError keeps the Windows error code for
    ''' Marshal.GetLastWin32Error when a call returns a zero handle.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="OpenSCManagerW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function OpenSCManager(ByVal lpMachineName As String, ByVal lpDatabaseName As String, ByVal dwDesiredAccess As ServiceManagerRights) As IntPtr
    End Function

    <DllImport("advapi32.dll", EntryPoint:="OpenServiceW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function OpenService(ByVal hSCManager As IntPtr, ByVal lpServiceName As String, ByVal dwDesiredAccess As ServiceRights) As IntPtr
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Function DeleteService(ByVal hService As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Every handle from OpenSCManager or OpenService is closed with this. DeleteService only marks
    ''' a service for deletion, which finishes once its handles are closed.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True)>
    Public Function CloseServiceHandle(ByVal hSCObject As IntPtr) As Boolean
    End Function

End Module
