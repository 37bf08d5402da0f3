' Wraps the wininet FTP functions behind a small client class that reports every failure as an
' FtpException with a bracketed code such as "[FTP05]". Open builds the handle chain: InternetOpen
' gives a session handle, then InternetConnect gives a passive-mode connection handle on port 21.
' Both handles live in fields and are shared by every later call. Each file and directory
' operation first checks the connected flag, then passes the connection handle to one wininet call
' and throws if that call returns False or 0. Close releases the connection handle before the
' session handle.
Imports System.Text
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices


''' <summary>
''' Exception type for every error this client raises; the message starts with a bracketed code
''' naming the failing step, such as "[FTP03]" when an operation runs before Open.
''' </summary>
Public Class FtpException
    Inherits System.ApplicationException

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

End Class

Public Class clFtpClient

    ''' <summary>
    ''' Chooses whether DownloadFile and UploadFile pass FTP_TRANSFER_TYPE_ASCII or
    ''' FTP_TRANSFER_TYPE_BINARY to wininet; the default set on TransferType is Ascii.
    ''' </summary>
    Public Enum eTransferType
        Ascii
        Binary
    End Enum
    Public Enum eConnectionMode
        Passive
        ActiveIsNotSupported
    End Enum

    Private Const INTERNET_DEFAULT_FTP_PORT = 21
    Private Const INTERNET_SERVICE_FTP = 1
    Private Const INTERNET_SERVICE_GOPHER = 2
    Private Const INTERNET_SERVICE_HTTP = 3

    ''' <summary>
    ''' RELOAD and NO_CACHE_WRITE are combined in ListDirectory so the listing is fetched from the
    ''' server rather than from the wininet cache; PASSIVE is the only flag Open passes to
    ''' InternetConnect.
    ''' </summary>
    Private Const INTERNET_FLAG_RELOAD = &H80000000
    Private Const INTERNET_FLAG_NO_CACHE_WRITE = &H4000000
    Private Const INTERNET_FLAG_NEED_FILE = &H10
    Private Const INTERNET_FLAG_RESYNCHRONIZE = &H800
    Private Const INTERNET_FLAG_HYPERLINK = &H400
    Private Const INTERNET_FLAG_PASSIVE = &H8000000
    Private Const FILE_ATTRIBUTE_NORMAL = 128

    Private Const FTP_TRANSFER_TYPE_ASCII = 1
    Private Const FTP_TRANSFER_TYPE_BINARY = 2

    Private Const INTERNET_OPEN_TYPE_PRECONFIG = 0
    Private Const INTERNET_OPEN_TYPE_DIRECT = 1
    Private Const INTERNET_OPEN_TYPE_PROXY = 3
    Private Const INTERNET_OPEN_TYPE_PRECONFIG_WITH_NO_AUTOPROXY = 4

    Private Const MAX_PATH = 260

    <StructLayout(LayoutKind.Sequential)> _
       Private Structure FILETIME
        Public dwLowDateTime As Integer
        Public dwHighDateTime As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure WIN32_FIND_DATA
        Public dwFileAttributes As Integer
        Public ftCreationTime As FILETIME
        Public ftLastAccessTime As FILETIME
        Public ftLastWriteTime As FILETIME
        Public nFileSizeHigh As Integer
        Public nFileSizeLow As Integer
        Public dwReserved0 As Integer
        Public dwReserved1 As Integer
        <VBFixedString(259)> Public FileName As String
        <VBFixedString(13)> Public cAlternateFileName As String
    End Structure

    'Change some fields to strings, for ease of use in VB
    '(No need for dealing with StrPtr conversion)
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Private Class Win32FindData
        Public fileAttributes As Integer = 0
        Public creationTime_lowDateTime As Integer = 0
        Public creationTime_highDateTime As Integer = 0
        Public lastAccessTime_lowDateTime As Integer = 0
        Public lastAccessTime_highDateTime As Integer = 0
        Public lastWriteTime_lowDateTime As Integer = 0
        Public lastWriteTime_highDateTime As Integer = 0
        Public nFileSizeHigh As Integer = 0
        Public nFileSizeLow As Integer = 0
        Public dwReserved0 As Integer = 0
        Public dwReserved1 As Integer = 0
        ''' <summary>
        ''' Marshalled as a fixed MAX_PATH character buffer inside the record, so wininet writes the
        ''' entry name in place and it comes back as an ordinary String.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=MAX_PATH)> Public fileName As String = Nothing
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=14)> Public alternateFileName As String = Nothing
    End Class

    ''' <summary>
    ''' Returns the session handle as an Integer, where 0 means failure; every other wininet call
    ''' here depends on this handle through hftp.
    ''' </summary>
    Private Declare Auto Function InternetOpen Lib _
        "wininet.dll" (ByVal lpAgent As String, _
        ByVal dwAccessType As Integer, _
        ByVal lpProxyName As String, _
        ByVal lpProxyBypass As String, _
        ByVal dwFlags As Integer) As Integer

    ' =-=-=-=-=-=-=-=-= Open Connection =-=-=-=-=-=-=-=-=-=-=-=-=-=
    Private Declare Auto Function InternetCloseHandle Lib _
        "wininet.dll" (ByVal h As Integer) As Boolean

    ''' <summary>
    ''' Returns the FTP connection handle, or 0 on failure; the user name and password are sent to
    ''' the server given here.
    ''' </summary>
    Private Declare Auto Function InternetConnect Lib _
         "wininet.dll" (ByVal hInternet As Integer, _
          ByVal lpServerName As String, _
          ByVal nServerPort As Integer, _
          ByVal lpUserName As String, _
          ByVal lpPassword As String, _
          ByVal dwService As Integer, _
          ByVal dwFlags As Integer, _
          ByRef dwContext As Integer _
        ) As Integer

    ' =-=-=-=-=-=-=-=-= Ftp Commands =-=-=-=-=-=-=-=-=-=-=-=-=-=-=
    Private Declare Auto Function FtpCommand Lib "wininet.dll" (ByVal hConnect As Integer, ByVal ExpectResponse As Boolean, ByVal dwFlags As Integer, _
                                                             ByVal Command As String, ByRef dwContext As Integer, ByRef phFtpCommand As Integer) As Boolean

    Private Declare Auto Function FtpPutFile Lib "wininet.dll" (ByVal hConnect As Integer, _
                                                               ByVal lpLocalFile As String, _
                                                               ByVal lpNewRemoteFile As String, _
                                                               ByVal dwFlags As Integer, _
                                                               ByRef dwContext As Integer) As Boolean

    Private Declare Auto Function FtpGetFile Lib "wininet.dll" (ByVal hConnect As Integer, _
                                                               ByVal lpRemoteFile As String, _
                                                               ByVal lpNewLocalFile As String, _
                                                               ByVal fFailIfExists As Boolean, _
                                                             ByVal dwFlagsAndAttributes As Integer, _
                                                             ByVal dwFlags As Integer, _
                                                             ByRef dwContext As Integer) As Boolean

    ''' <summary>
    ''' The search pattern is passed by reference, and findData is declared In/Out so the first
    ''' matching entry is written into the managed object; the returned find handle is needed for
    ''' InternetFindNextFile and must be closed afterwards.
    ''' </summary>
    Private Declare Auto Function FtpFindFirstFile Lib "wininet.dll" (ByVal hConnect As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpSearchFile As String, <[In](), Out()> ByVal pFindData As Win32FindData, ByVal dwFlags As Integer, ByRef dwContext As Integer) As Integer

    Private Declare Auto Function InternetFindNextFile Lib _
        "wininet.dll" (ByVal hFind As Integer, <[In](), Out()> ByVal pFindData As Win32FindData _
            ) As Boolean
    Private Declare Auto Function FtpDeleteFile Lib "wininet.dll" (ByVal hConnect As Integer, ByVal lpFileName As String) As Boolean
    Private Declare Auto Function FtpRenameFile Lib "wininet.dll" (ByVal hConnect As Integer, ByVal NameExisting As String, ByVal NewName As String) As Boolean
    Private Declare Auto Function FtpSetCurrentDirectory Lib "wininet.dll" (ByVal hConnect As Integer, ByVal lpDirectory As String) As Boolean
    Private Declare Auto Function FtpCreateDirectory Lib "wininet.dll" (ByVal hConnect As Integer, ByVal lpDirectory As String) As Boolean
    Private Declare Auto Function FtpRemoveDirectory Lib "wininet.dll" (ByVal hConnect As Integer, ByVal lpDirectory As String) As Boolean

    ''' <summary>
    ''' The length argument is in/out: it passes the buffer capacity in, and wininet can write back
    ''' the length it needs or used.
    ''' </summary>
    Private Declare Auto Function FtpGetCurrentDirectory Lib "wininet.dll" (ByVal hConnect As Integer, ByVal CurrentDir As System.Text.StringBuilder, ByRef BuflenCurrentDirectory As Integer) As Boolean
    Private Declare Auto Function InternetGetLastResponseInfo Lib "wininet.dll" (ByRef dwErrorCode As Integer, ByVal ErrMsg As System.Text.StringBuilder, ByRef Buflen As Integer) As Boolean

    ''' <summary>
    ''' Context value passed by reference to each wininet call that takes one; no code here assigns
    ''' it, so it starts at 0.
    ''' </summary>
    Private dwmycontext As Integer
    Public TransferType As eTransferType = eTransferType.Ascii

    ''' <summary>
    ''' hinet is the session handle from InternetOpen and hftp is the connection handle from
    ''' InternetConnect; both are 0 until Open succeeds, and Close does not reset them.
    ''' </summary>
    Private hinet As Integer
    Private hftp As Integer

    ''' <summary>
    ''' Guards every operation: it is True only after both handles in Open were obtained, and False
    ''' again from the start of Close.
    ''' </summary>
    Private mIsConnected As Boolean = False

    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return mIsConnected
        End Get
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A second Open without Close throws FTP12 before any handle is touched. If the connect step
    ''' fails, the session handle is closed before throwing, so a failed Open leaves no open handle
    ''' and the flag stays False.
    ''' </summary>
    Public Function Open(ByVal server As String, ByVal user As String, ByVal password As String)
        If mIsConnected Then
            Throw New FtpException("[FTP12] is already open")
        End If

        mIsConnected = False
        hinet = Me.InternetOpen("IXRARIX FTP client" & Chr(0), INTERNET_OPEN_TYPE_DIRECT, 0, 0, 0)
        If hinet = 0 Then
            Throw New FtpException("[FTP01] open failed")
        End If

        hftp = Me.InternetConnect(hinet, server & Chr(0), _
                                  INTERNET_DEFAULT_FTP_PORT, user & Chr(0), _
                                  password & Chr(0), INTERNET_SERVICE_FTP, _
                                  INTERNET_FLAG_PASSIVE, dwmycontext)
        If hftp = 0 Then
            Me.InternetCloseHandle(hinet)
            Throw New FtpException("[FTP02] connect failed")
        End If

        mIsConnected = True
    End Function

    ''' <summary>
    ''' Closes the handles in reverse order of creation. The flag is not checked, so calling Close
    ''' without a successful Open passes whatever values the handle fields hold.
    ''' </summary>
    Public Function Close() As Boolean
        mIsConnected = False
        Me.InternetCloseHandle(hftp)
        Me.InternetCloseHandle(hinet)
        Return True
    End Function

    Public Function RenameFile(ByVal oldfilename As String, ByVal newfilename As String)
        If Not mIsConnected Then Throw New FtpException("[FTP03] not connected")
        If Not FtpRenameFile(Me.hftp, oldfilename & Chr(0), newfilename & Chr(0)) Then
            Throw New FtpException("[FTP11] rename file error")
        End If
    End Function

    Public Function DeleteFile(ByVal filename As String)
        If Not mIsConnected Then Throw New FtpException("[FTP03] not connected")
        If Not FtpDeleteFile(hftp, filename & Chr(0)) Then
            Throw New FtpException("[FTP09] delete file error")
        End If
    End Function

    ''' <summary>
    ''' The 512-character StringBuilder is the output buffer, and its capacity is passed as the
    ''' buffer length; the directory text wininet writes into it is returned.
    ''' </summary>
    Public Function GetCurrentDirectory() As String
        Dim psb As New StringBuilder(512)
        If Not mIsConnected Then Throw New FtpException("[FTP03] not connected")

        If Not FtpGetCurrentDirectory(Me.hftp, psb, psb.Capacity) Then
            Throw New FtpException("[FTP10] get directory error")
        End If
        Return psb.ToString()
    End Function

    Public Function ChangeDirectory(ByVal path As String)
        If Not mIsConnected Then Throw New FtpException("[FTP03] not connected")
        If Not FtpSetCurrentDirectory(hftp, path & Chr(0)) Then
            Throw New FtpException("[FTP06] set directory error")
        End If
    End Function

    Public Function MakeDirectory(ByVal path As String)
        If Not mIsConnected Then Throw New FtpException("[FTP03] not connected")
        If Not FtpCreateDirectory(Me.hftp, path & Chr(0)) Then
            ' Err.LastDllError holds the Win32 error code from the failed wininet call, which is
            ' appended to the message to help tell causes apart.
            Throw New FtpException("[FTP07] create directory error, " & Err.LastDllError.ToString)
        End If
    End Function

    Public Function RemoveDirectory(ByVal path As String)
        If Not mIsConnected Then Throw New FtpException("[FTP03] not connected")
        If Not FtpRemoveDirectory(hftp, path & Chr(0)) Then
            Throw New FtpException("[FTP08] remove directory error")
        End If
    End Function

    ''' <summary>
    ''' Fills the ByRef array with every entry name in the current remote directory. The first name
    ''' comes from the FtpFindFirstFile call and each later name from InternetFindNextFile, with the
    ''' array grown by one through ReDim Preserve each time. For example, three entries give I = 1,
    ''' then 2, then 3; the fourth next-call returns False, and the array ends with three names. A
    ''' zero find handle throws instead of returning an array.
    ''' </summary>
    Public Function ListDirectory(ByRef filenames() As String)
        Dim I As Integer
        Dim findData As New Win32FindData
        Dim ftpfind As Integer

        If Not mIsConnected Then Throw New FtpException("[FTP03] not connected")

        ' The search string is an empty name followed by a terminator, so no pattern narrows the
        ' listing.
        ftpfind = FtpFindFirstFile(hftp, "" & Chr(0), findData, INTERNET_FLAG_RELOAD Or INTERNET_FLAG_NO_CACHE_WRITE, dwmycontext)
        If ftpfind = 0 Then
            Throw New FtpException("[FTP07] find first failed, " & Err.LastDllError.ToString)
        End If

        I = 1
        ReDim filenames(0 To I - 1)
        filenames(I - 1) = findData.fileName

        'Get the complete directory listing
        While InternetFindNextFile(ftpfind, findData)
            I = I + 1
            ReDim Preserve filenames(0 To I - 1)
            filenames(I - 1) = findData.fileName
        End While

        ' Releases the find handle once the loop ends; the connection handle stays open for later
        ' calls.
        InternetCloseHandle(ftpfind)
    End Function

    ''' <summary>
    ''' Both branches make the same call and differ only in the transfer-type flag taken from
    ''' TransferType; FILE_ATTRIBUTE_NORMAL is the attribute given to the new local file.
    ''' </summary>
    Public Function DownloadFile(ByVal remotefilename As String, ByVal localfilename As String)
        If Not mIsConnected Then Throw New FtpException("[FTP03] not connected")
        If TransferType = eTransferType.Ascii Then
            ' False for fFailIfExists means an existing local file is overwritten.
            If Not FtpGetFile(Me.hftp, remotefilename & Chr(0), localfilename & Chr(0), False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_ASCII, dwmycontext) Then
                Throw New FtpException("[FTP05] GET file failed")
            End If
        Else
            If Not FtpGetFile(Me.hftp, remotefilename & Chr(0), localfilename & Chr(0), False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_BINARY, dwmycontext) Then
                Throw New FtpException("[FTP05] GET file failed")
            End If
        End If
    End Function

    ''' <summary>
    ''' Sends the local file under the remote name, choosing ASCII or binary mode from TransferType
    ''' in the same way as DownloadFile; any False result throws FTP04.
    ''' </summary>
    Public Function UploadFile(ByVal localfilename As String, ByVal remotefilename As String)
        If Not mIsConnected Then Throw New FtpException("[FTP03] not connected")
        If TransferType = eTransferType.Ascii Then
            If Not FtpPutFile(hftp, localfilename & Chr(0), remotefilename & Chr(0), FTP_TRANSFER_TYPE_ASCII, dwmycontext) Then
                Throw New FtpException("[FTP04] PUT file failed")
            End If
        Else
            If Not FtpPutFile(hftp, localfilename & Chr(0), remotefilename & Chr(0), FTP_TRANSFER_TYPE_BINARY, dwmycontext) Then
                Throw New FtpException("[FTP04] PUT file failed")
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the text of the last server response that wininet recorded, for example after an
    ''' FtpException, and formats it as "[code] text". No connection check is made, and the call's
    ''' own return value is ignored, so an empty message comes back if no text is available.
    ''' </summary>
    Public Function GetLastResponseInfo() As String
        Dim dwError As Integer
        Dim psb As New StringBuilder(1024)
        InternetGetLastResponseInfo(dwError, psb, psb.Capacity)
        Return "[" & dwError.ToString & "] " & psb.ToString()
    End Function


End Class
