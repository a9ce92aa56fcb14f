' Looks up a remote machine's workstation information through netapi32 to learn its domain and
' computer name. When that lookup is refused, it first opens an authenticated connection through
' mpr.dll and then tries again. CheckNetworkCredential reads the public serverName, UserName and
' Password fields and calls NetWkstaGetInfo at level 100. On status 5 it calls EstablishSession
' and retries once. On success it copies the unmanaged WKSTA_INFO_100 buffer into DomainName and
' DCName and frees the buffer, so callers set the fields first and read those two afterwards.
Imports System.Runtime.InteropServices

Public Class NetworkCredentials

    Public Sub New()
        ' serverName starts as an empty string rather than Nothing; the other public fields stay
        ' Nothing until a caller sets them.
        serverName = ""
    End Sub
    ''' <summary>
    ''' Field order must match the Win32 NETRESOURCE layout, because the structure is marshaled by
    ''' reference into WNetAddConnection3.
    ''' </summary>
    Structure NETRESOURCE
        Dim dwScope As ResourceScope
        Dim dwType As ResourceType
        Dim dwDisplayType As ResourceDisplayType
        Dim dwUsage As ResourceUsage
        ' The most common mistake when reading the WNet* documentation
        ' is assuming a Char* is an ANSI string, when most of the
        ' the WNet APIs are declared as Unicode in both Windows
        ' 9x and Windows NT. So, define all String* fields as Unicode.
        <MarshalAs(UnmanagedType.LPTStr)> Dim lpLocalName As String
        <MarshalAs(UnmanagedType.LPTStr)> Dim lpRemoteName As String
        <MarshalAs(UnmanagedType.LPTStr)> Dim lpComment As String
        <MarshalAs(UnmanagedType.LPTStr)> Dim pProvider As String
    End Structure

    Enum ResourceDisplayType
        RESOURCEDISPLAYTYPE_GENERIC
        RESOURCEDISPLAYTYPE_DOMAIN
        RESOURCEDISPLAYTYPE_SERVER
        RESOURCEDISPLAYTYPE_SHARE
        RESOURCEDISPLAYTYPE_FILE
        RESOURCEDISPLAYTYPE_GROUP
        RESOURCEDISPLAYTYPE_NETWORK
        RESOURCEDISPLAYTYPE_ROOT
        RESOURCEDISPLAYTYPE_SHAREADMIN
        RESOURCEDISPLAYTYPE_DIRECTORY
        RESOURCEDISPLAYTYPE_TREE
        RESOURCEDISPLAYTYPE_NDSCONTAINER
    End Enum
    Enum ResourceScope
        ''' <summary>
        ''' Starting at 1 makes RESOURCE_GLOBALNET equal 2, with each later member counting up by
        ''' one from there.
        ''' </summary>
        RESOURCE_CONNECTED = 1
        RESOURCE_GLOBALNET
        RESOURCE_REMEMBERED
        RESOURCE_RECENT
        RESOURCE_CONTEXT
    End Enum
    Enum ResourceType
        RESOURCETYPE_ANY
        RESOURCETYPE_DISK
        RESOURCETYPE_PRINT
        RESOURCETYPE_RESERVED
    End Enum

    Enum ResourceUsage
        RESOURCEUSAGE_CONNECTABLE = &H1
        RESOURCEUSAGE_CONTAINER = &H2
        RESOURCEUSAGE_NOLOCALDEVICE = &H4
        RESOURCEUSAGE_SIBLING = &H8
        RESOURCEUSAGE_ATTACHED = &H10
        ''' <summary>
        ''' Combines &amp;H1, &amp;H2 and &amp;H10 into &amp;H13, so NOLOCALDEVICE and SIBLING are
        ''' not included.
        ''' </summary>
        RESOURCEUSAGE_ALL = (RESOURCEUSAGE_CONNECTABLE Or RESOURCEUSAGE_CONTAINER Or RESOURCEUSAGE_ATTACHED)
    End Enum

    ' This structure defines connection properties for the WKSTA_INFO_100 structure 
    ' and for the NetWkstaGetInfo function.
    Public Structure WKSTA_INFO_100

        ' The system platform. Two possible values are:
        ' PLATFORM_ID_DOS   #define PLATFORM_ID_DOS 300
        ' PLATFORM_ID_NT    #define PLATFORM_ID_NT 500
        Public wki100_platform_id As Integer 'internal platform code
        ' computer name
        <MarshalAs(UnmanagedType.LPWStr)> Public wki100_computername As String
        <MarshalAs(UnmanagedType.LPWStr)> Public wki100_langroup As String 'workstation domain name
        ' the major version number (4 for Windows NT 4.0, for example)
        Public wki100_ver_major As Integer
        ' the minor version number (0 for Windows NT 4.0, for example)
        Public wki100_ver_minor As Integer
    End Structure

    ''' <summary>
    ''' The API allocates the level-100 result buffer and returns its address through BufPtr; that
    ''' buffer must be released with NetApiBufferFree once it has been read.
    ''' </summary>
    <DllImport("netapi32.dll", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True)> Public Shared Function NetWkstaGetInfo(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef ServerName As String, ByVal level As Integer, ByRef BufPtr As IntPtr) As Integer
    End Function
    <DllImport("netapi32.dll", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True)> Public Shared Function NetApiBufferFree(ByRef buffer As IntPtr) As Long
    End Function
    ''' <summary>
    ''' Same export as above, but the pointer is passed by value, so the buffer address held in the
    ''' variable is what gets freed.
    ''' </summary>
    <DllImport("netapi32.dll", EntryPoint:="NetApiBufferFree", ExactSpelling:=True, SetLastError:=True)> Private Shared Function NetApiBufferFreeValue(ByVal buffer As IntPtr) As Integer
    End Function
    <DllImport("mpr.dll", CharSet:=CharSet.Auto, SetLastError:=True)> Private Shared Function WNetAddConnection3(ByVal hwndOwner As IntPtr, <MarshalAs(UnmanagedType.Struct)> ByRef lpNetResource As NETRESOURCE, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpPassword As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpUserName As String, ByVal dwFlags As Integer) As Integer
    End Function

    <DllImport("mpr.dll", CharSet:=CharSet.Auto, SetLastError:=True)> Private Shared Function WNetCancelConnection2(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpName As String, ByVal dwFlags As Integer, ByVal fForce As Boolean) As Integer
    End Function


    ''' <summary>
    ''' EstablishSession passes only CONNECT_UPDATE_PROFILE, which asks Windows to remember the
    ''' connection in the user profile.
    ''' </summary>
    Const CONNECT_INTERACTIVE As Integer = &H8
    Const CONNECT_PROMPT As Integer = &H10
    Const CONNECT_UPDATE_PROFILE As Integer = &H1
    ''' <summary>
    ''' Builds a UNC name from the server, for example "fileserver" becomes "\\fileserver", and
    ''' connects with no local device. The Win32 result comes back through lErrorCode, where 0 means
    ''' success, instead of being thrown.
    ''' </summary>
    Public Sub EstablishSession(ServerName As String, UserName As String, Passowrd As String, ByRef lErrorCode As Integer)
        Dim NetResourceStr As NetworkCredentials.NETRESOURCE
        Dim lResult As Integer
        Try
            Dim ResourceName As String = ""
            ResourceName = "\\" & ServerName
            NetResourceStr.dwScope = NetworkCredentials.ResourceScope.RESOURCE_GLOBALNET
            NetResourceStr.dwType = NetworkCredentials.ResourceType.RESOURCETYPE_ANY
            NetResourceStr.dwDisplayType = NetworkCredentials.ResourceDisplayType.RESOURCEDISPLAYTYPE_SERVER
            NetResourceStr.dwUsage = NetworkCredentials.ResourceUsage.RESOURCEUSAGE_CONNECTABLE
            'resource name
            NetResourceStr.lpLocalName = Nothing
            NetResourceStr.lpRemoteName = ResourceName
            NetResourceStr.pProvider = Nothing
            ' IntPtr.Zero gives the call no owner window.
            lResult = WNetAddConnection3(IntPtr.Zero, NetResourceStr, Passowrd, UserName, CONNECT_UPDATE_PROFILE)
        Catch excp As Exception
            ' -1 marks an exception, as opposed to a status code returned by the API.
            lResult = -1
        End Try
        lErrorCode = lResult
    End Sub
    Public serverName As String
    Public UserName As String
    Public Password As String
    Public DomainName As String
    Public DCName As String

    Public Sub CheckNetworkCredential()
        Dim returnValue As Boolean
        Try
            Dim domainNamestruct As WKSTA_INFO_100
            Dim lErrcode As Integer
            Dim lPtr As IntPtr = IntPtr.Zero
            Dim sts As Integer = NetWkstaGetInfo(serverName, 100, lPtr)
            ' Status 5 is ERROR_ACCESS_DENIED. The session result in lErrcode is ignored, so the
            ' single retry's status alone decides success.
            If sts = 5 Then
                EstablishSession(serverName, UserName, Password, lErrcode)
                sts = NetWkstaGetInfo(serverName, 100, lPtr)
            End If
            If sts <> 0 Then
                returnValue = False
            Else
                If sts = 0 Then
                    ' PtrToStructure copies the pointed-to strings into managed strings, which is
                    ' why the unmanaged buffer can be freed right afterwards.
                    domainNamestruct = DirectCast(Marshal.PtrToStructure(lPtr, GetType(WKSTA_INFO_100)), WKSTA_INFO_100)
                    DomainName = domainNamestruct.wki100_langroup
                    DCName = domainNamestruct.wki100_computername
                    ' Freed only on the success path, after every needed value has been copied
                    ' out; zeroing lPtr afterwards drops the stale address.
                    NetApiBufferFreeValue(lPtr)
                    lPtr = IntPtr.Zero
                    returnValue = True
                End If
            End If
            domainNamestruct = New WKSTA_INFO_100
        Catch excp As Exception
            ' Exceptions end the method quietly; DomainName and DCName keep whatever values they
            ' held before.
            returnValue = False
        End Try
    End Sub
    Const RESOURCE_CONNECTED As Integer = 1
End Class
