Option Explicit

Imports System.Runtime.InteropServices
Imports System
Imports System.Security.Principal
Imports System.Runtime.InteropServices.Marshal

''' <summary>
''' Wraps Win32 calls that sign in as another user for impersonation and list the shares of a
''' server.
''' </summary>
Public Class clsNetwork


    Private Declare Auto Function LogonUser Lib "advapi32.dll" (ByVal lpszUsername As String, _
                                                                 ByVal lpszDomain As String, _
                                                                 ByVal lpszPassword As String, _
                                                                 ByVal dwLogonType As Integer, _
                                                                 ByVal dwLogonProvider As Integer, _
                                                                 ByRef phToken As IntPtr) As Boolean

    Private Declare Auto Function DuplicateToken Lib "advapi32.dll" (ByVal ExistingTokenHandle As IntPtr, _
                                                         ByVal SECURITY_IMPERSONATION_LEVEL As Integer, _
                                                         ByRef DuplicateTokenHandle As IntPtr) As Boolean

    ' Declare that NetShareEnum API call of Netapi.dll.  
    Declare Unicode Function NetShareEnum Lib "netapi32.dll" ( _
                                ByVal ServerName As IntPtr, _
                                ByVal level As Integer, _
                                ByRef BufPtr As IntPtr, _
                                ByVal prefmaxbufferlen As Integer, _
                                ByRef entriesread As Integer, _
                                ByRef totalentries As Integer, _
                                ByRef resume_handle As Integer) As Integer

    ' Declare that NetApiBufferFree Api call  
    Private Declare Auto Function NetAPIBufferFree Lib "netapi32.DLL" Alias "NetApiBufferFree" (ByVal buffer As IntPtr) As Integer

    ''' <summary>
    ''' LogonUser arguments used by ImpersonateOn: an interactive logon through the default
    ''' provider.
    ''' </summary>
    Public Const LOGON32_LOGON_INTERACTIVE As Integer = 2
    Public Const LOGON32_PROVIDER_DEFAULT As Integer = 0


    Public Shared impersonationContext As WindowsImpersonationContext

    ' Constant MAX_PREFERRED_LENGTH designates that API should return all data 
    Const MAX_PREFERRED_LENGTH As Long = -1

    ' Constant NERR_Success designates that API was successfull 
    Const NERR_SUCCESS As Long = 0
    Const ERROR_MORE_DATA As Long = 234
    Const ERROR_SUCCESS As Long = 0


    ''' <summary>
    ''' Values of the SHARE_INFO_1 type field. STYPE_SPECIAL is a flag bit that is combined with one
    ''' of the other values.
    ''' </summary>
    Const STYPE_DISKTREE As Long = 0
    Const STYPE_PRINTQ As Long = 1
    Const STYPE_DEVICE As Long = 2
    Const STYPE_IPC As Long = 3
    Const STYPE_SPECIAL As Long = &H80000000

    Private Declare Function lstrlenW Lib "kernel32" (ByVal lpString As Integer) As Integer


    ' Create wrapper for the information of SHARE_INFO_1 structure returned 
    ' as pointer for NetShareEnum API Call. 

    Private Structure SHARE_INFO_1
        ' Share name, for shi1_netname
        Public shi1_netname As IntPtr   ' is of type LPWSTR 
        ' Resource type, for shi1_type
        Public shi1_type As IntPtr      ' is of type DWORD, that is System.UInt32
        ' Share Comment, for shi1_remark
        Public shi1_remark As IntPtr    ' is of type LPWSTR 
    End Structure


    ''' <summary>
    ''' Returns True only when logon, token duplication and impersonation all succeed. The context
    ''' lives in one shared field, so the process holds one impersonation at a time.
    ''' </summary>
    Public Shared Function ImpersonateOn(ByVal userName As String, ByVal domain As String, ByVal password As String) As Boolean
        Dim tokenHandle As New IntPtr(0)
        Dim dupeTokenHandle As New IntPtr(0)

        Dim logonSuccessfull As Boolean = LogonUser(userName, domain, password, LOGON32_LOGON_INTERACTIVE, LOGON32_PROVIDER_DEFAULT, tokenHandle)

        If logonSuccessfull Then
            ' Level 2 is SecurityImpersonation. The logon token is duplicated into an
            ' impersonation token, which is what WindowsIdentity.Impersonate is given here.
            Dim dupeSuccessfull As Boolean = DuplicateToken(tokenHandle, 2, dupeTokenHandle)
            If dupeSuccessfull Then
                ' this duplicated token can impersonalize a user
                Dim newId = New WindowsIdentity(dupeTokenHandle)
                ' Kept so that ImpersonateOff can revert to the caller's identity.
                impersonationContext = newId.Impersonate()
                If impersonationContext Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False

            End If
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Call this only after ImpersonateOn has returned True, because the shared context is set only
    ''' on that path.
    ''' </summary>
    Public Shared Sub ImpersonateOff()
        impersonationContext.Undo()
    End Sub

    ''' <summary>
    ''' Returns one string per share, as "Share Name: ... Type: ... Remark: ...". When the call does
    ''' not succeed, the result is an empty array.
    ''' </summary>
    Public Shared Function sGet_Shares(ByVal server As String) As String()

        Dim iEntrySize As Integer
        Dim dwEntriesread, dwTotalentries, dwResumehandle, dwIndex As Integer
        Dim bufPtr As IntPtr
        Dim pBuf As IntPtr
        Dim pServer As IntPtr
        Dim shi1 As SHARE_INFO_1

        ' String to beused for Resource Type to display from enumeration 
        Dim shi1_type As String
        Dim shi1_text_remark As String
        Dim shi1_text_netname As String

        Dim lRet As Integer

        Dim sRet() As String = New String() {}

        ' A bare host name gets the UNC prefix, so "srv1" becomes "\\srv1". A name that already
        ' holds a backslash is passed unchanged.
        If server.Length <> 0 And server.IndexOf("\") = -1 Then
            server = "\\" & server
        End If

        ' Unmanaged Unicode copy of the name for the API. It is freed at the end.
        pServer = StringToHGlobalUni(server)
        ' MAX_PREFERRED_LENGTH (-1) asks for every entry in one buffer. The API allocates that
        ' buffer and NetApiBufferFree releases it.
        lRet = NetShareEnum(pServer, 1, pBuf, MAX_PREFERRED_LENGTH, dwEntriesread, dwTotalentries, dwResumehandle)
        If lRet = NERR_SUCCESS And Not lRet = ERROR_MORE_DATA Then
            ' The entries are contiguous, so entry i starts at pBuf + i * SizeOf(SHARE_INFO_1).
            ' With 4-byte pointers the structure is 12 bytes, so entry 2 starts at offset 24.
            iEntrySize = SizeOf(shi1)
            ReDim sRet(0 To dwEntriesread - 1)

            ' Parse data received in bufPtr. bufPtr points to an array   
            ' of structures of SHARE_INFO_1   
            For dwIndex = 0 To dwEntriesread - 1
                bufPtr = New IntPtr(pBuf.ToInt64 + (iEntrySize * dwIndex))
                shi1 = DirectCast(PtrToStructure(bufPtr, GetType(SHARE_INFO_1)), SHARE_INFO_1)

                shi1_text_netname = PtrToStringUni(shi1.shi1_netname)
                shi1_type = GetConnectionType(shi1.shi1_type.ToInt32())
                shi1_text_remark = PtrToStringUni(shi1.shi1_remark)

                sRet(dwIndex) = "Share Name: " & shi1_text_netname & " Type: " & shi1_type & " Remark: " & shi1_text_remark
            Next
        End If
        ' Free the allocated memory.
        NetAPIBufferFree(pBuf)
        FreeHGlobal(pServer)
        Return sRet
    End Function

    ' Retrieve Connection Type. dwConnectType holds the hexadecimal  
    ' value 0x80000000 for administrative type resources.  
    Private Shared Function GetConnectionType(ByVal dwConnectType As Integer) As String
        ' Exact type values are matched first. Otherwise the special bit is toggled, so an
        ' administrative IPC share of type 0x80000003 reports "ipc". A plain 0x80000000 is
        ' reported as "administrative".
        Select Case (dwConnectType)
            Case STYPE_DISKTREE
                GetConnectionType = "disk drive"
            Case STYPE_PRINTQ
                GetConnectionType = "print queue"
            Case STYPE_DEVICE
                GetConnectionType = "communication device"
            Case STYPE_IPC
                GetConnectionType = "ipc"
            Case STYPE_SPECIAL
                GetConnectionType = "administrative"
            Case Else
                ' This example does not cover all possible  
                ' bit values for dwConnectType. 
                ' Defualt handler for bit values
                Select Case (dwConnectType Xor STYPE_SPECIAL)
                    Case STYPE_IPC
                        GetConnectionType = "ipc"
                    Case Else
                        GetConnectionType = "undefined"
                End Select
        End Select
    End Function

End Class
