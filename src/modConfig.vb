' Reads configuration values from the Windows registry (directories, SMTP limits, debug switches)
' and derives feature switches and file paths from them. GetRegistryString and GetRegistryLong
' each open a key under HKEY_LOCAL_MACHINE, query one value through the ANSI advapi32 calls
' declared below and close the key again. Each Get accessor builds its key path from
' GetAppCompanyName and GetClientLibraryName, calls GetRegistryString, and returns a hard-coded
' fallback when an exception reaches its handler. UpdateKey is the write path: it creates or opens
' a key under a root the caller chooses and stores a string or DWORD. GetNodeName and
' GetLongFilename ask the operating system and the file system directly.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Friend Module modConfig
    Public gDebug As Integer
    Private Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    ''' <summary>
    ''' The three RegQueryValueExA aliases differ only in how lpData is passed. Here it is ByVal
    ''' Integer, so passing 0 sends a null data pointer and the call reports only the value's type
    ''' and its byte size in lpcbData.
    ''' </summary>
    Private Declare Function RegQueryValueExNULL Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Integer, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegQueryValueExString Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Private Declare Function RegQueryValueExLong Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer

    Private Declare Function RegCreateKeyEx Lib "Advapi32" Alias "RegCreateKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer
    Private Declare Function RegSetValueEx Lib "Advapi32" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpData As String, ByVal cbData As Integer) As Integer
    Private Declare Function RegSetValueExLong Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpValue As Integer, ByVal cbData As Integer) As Integer
    Public Declare Function RegDeleteKey Lib "advapi32.dll" Alias "RegDeleteKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String) As Integer
    Public Declare Function RegDeleteValue Lib "advapi32.dll" Alias "RegDeleteValueA" (ByVal hKey As Integer, ByVal lpValueName As String) As Integer
    ''' <summary>
    ''' The rights combine to &amp;H20000 Or &amp;H1 Or &amp;H8 Or &amp;H10 = &amp;H20019, enough to
    ''' query values, which is all the read functions need.
    ''' </summary>
    Const KEY_READ = READ_CONTROL Or KEY_QUERY_VALUE Or KEY_ENUMERATE_SUB_KEYS Or KEY_NOTIFY

    ''' <summary>
    ''' The six rights combine to &amp;H3F. This includes KEY_SET_VALUE, which DeleteRegistryValue
    ''' and UpdateKey need to change values.
    ''' </summary>
    Const KEY_ALL_ACCESS = KEY_QUERY_VALUE Or KEY_SET_VALUE Or KEY_CREATE_SUB_KEY Or KEY_ENUMERATE_SUB_KEYS Or KEY_NOTIFY Or KEY_CREATE_LINK
    ' GET VALUE RETURN TYPES
    '
    Const S_OK As Short = 0

    Const REG_DWORD As Short = 4
    ' CREATE VALUE TYPES
    '
    Public Const REG_SZ As Short = 1
    Public Const REG_EXPAND_SZ As Short = 2


    Const REG_OPTION_NON_VOLATILE As Short = 0

    Const READ_CONTROL = &H20000

    Const KEY_QUERY_VALUE = &H1

    Const KEY_SET_VALUE = &H2

    Const KEY_CREATE_SUB_KEY = &H4

    Const KEY_ENUMERATE_SUB_KEYS = &H8

    Const KEY_NOTIFY = &H10

    Const KEY_CREATE_LINK = &H20

    Const KEY_WRITE As Single = (READ_CONTROL Or KEY_SET_VALUE Or KEY_CREATE_SUB_KEY)

    '****************************************************************************

    ' Open Key Security Options

    Const KEY_EXECUTE = (READ_CONTROL Or KEY_QUERY_VALUE Or KEY_ENUMERATE_SUB_KEYS Or KEY_NOTIFY)

    '****************************************************************************

    '****************************************************************************

    ' Reserved Key Handles

    Const HKEY_CLASSES_ROOT As Integer = &H80000000

    Const HKEY_CURRENT_USER As Integer = &H80000001

    ''' <summary>
    ''' HKEY_LOCAL_MACHINE is the only root shown in use: GetRegistryString, GetRegistryLong and
    ''' DeleteRegistryValue all open keys beneath it.
    ''' </summary>
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002

    Const HKEY_USERS As Integer = &H80000003

    Const HKEY_PERFORMANCE_DATA As Integer = &H80000004
    Const ERROR_NONE As Short = 0
    '****************************************************************************
    Const ERROR_BADKEY As Short = 2
    Const ERROR_ACCESS_DENIED As Short = 8
    Const ERROR_SUCCESS As Short = 0

    ''' <summary>
    ''' These IDs are the FeatureId values that FeatureEnabled switches on. Its case numbers 0 to 3
    ''' match them directly.
    ''' </summary>
    Public Const gFeature_Any As Short = 0
    Public Const gFeature_IIS As Short = 1
    Public Const gFeature_FTP As Short = 2
    Public Const gFeature_HTMLReports As Short = 3

    ''' <summary>
    ''' These are bare file names with no directory part.
    ''' </summary>
    Public Const gMailBoxRedirFileName As String = "MAILBOX-REDIR.TAB"
    Public Const gAddressMapFileName As String = "ALIASES.TAB"
    Public Const gSMTPDomainsFileName As String = "SMTPDOMAINS.TAB"
    Public Const gSMTPAccessFileName As String = "SMTPACCESS.TAB"
    Public Const gPOPAccountsFileName As String = "POPAccounts.TAB"
    Public Const gSMTPBlockSenderFileName As String = "SMTP-BLOCK.TAB"
    Public Const gDomainRedirFileName As String = "DOMAIN-REDIR.TAB"

    Public gInDebugMode As Boolean
    Public Const gSendNewMessagesImmediately As Boolean = True

    ''' <summary>
    ''' UpdateKey passes this structure ByRef to RegCreateKeyEx.
    ''' </summary>
    Private Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Boolean
    End Structure

    Private Structure SYSTEM_INFO
        Dim dwOemID As Integer
        Dim dwPageSize As Integer
        Dim lpMinimumApplicationAddress As Integer
        Dim lpMaximumApplicationAddress As Integer
        Dim dwActiveProcessorMask As Integer
        Dim dwNumberOfProcessors As Integer
        Dim dwProcessorType As Integer
        Dim dwAllocationGranularity As Integer
        Dim dwReserved As Integer
    End Structure

    ''' <summary>
    ''' Reads a string value in two queries. The first passes a null data pointer so dwValue
    ''' receives the byte size, which counts the terminating null. The buffer is then filled with
    ''' that many Chr(0) characters, and the second query copies the text in. Left(sBuf, dwValue -
    ''' 1) drops the terminator: a value "abc" reports a size of 4 and comes back as "abc". If the
    ''' size query leaves dwValue at 0, Left receives -1 and raises. Under Resume Next, sValue then
    ''' stays Nothing, and the caller gets Nothing, which VB compares equal to "".
    ''' </summary>
    Public Function GetRegistryString(ByVal sKeyName As String, ByVal szValueName As String, Optional ByVal sHost As String = "") As String
        On Error Resume Next
        Dim dwValue, lValueType, lResult As Integer
        Dim sValue, sBuf As String
        Dim hKey As Integer


        lResult = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sKeyName, 0, KEY_READ, hKey)

        lResult = RegQueryValueExNULL(hKey, szValueName, 0, lValueType, 0, dwValue)


        ' Initialise buffer

        sBuf = New String(Nothing, dwValue)

        ' Return the registry value

        lResult = RegQueryValueExString(hKey, szValueName, 0, lValueType, sBuf, dwValue)

        sValue = VB.Left(sBuf, dwValue - 1)

        GetRegistryString = sValue

        lResult = RegCloseKey(hKey)

    End Function

    ''' <summary>
    ''' Returns the result of RegDeleteValue, which is 0 on success. The open result stored on the
    ''' line before is overwritten, so only the delete outcome reaches the caller.
    ''' </summary>
    Public Function DeleteRegistryValue(ByVal sKeyName As String, ByVal szValueName As String) As Integer
        On Error Resume Next
        Dim hKey As Integer
        DeleteRegistryValue = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sKeyName, 0, KEY_ALL_ACCESS, hKey)

        DeleteRegistryValue = RegDeleteValue(hKey, szValueName)

        Call RegCloseKey(hKey)


    End Function
    ''' <summary>
    ''' Reads a value only if its stored type is REG_DWORD. The first query, with a null data
    ''' pointer, fills lValueType and sets lBuf to the size (4 for a DWORD), and the second query
    ''' reads the number. Any other type, such as a REG_SZ "10", returns Nothing, which becomes 0
    ''' for an Integer result.
    ''' </summary>
    Public Function GetRegistryLong(ByVal sKeyName As String, ByVal szValueName As String) As Integer
        On Error Resume Next
        Dim lResult As Integer
        Dim lhKey, lBuf, lValueType As Integer


        lResult = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sKeyName, 0, KEY_READ, lhKey)

        lResult = RegQueryValueExNULL(lhKey, szValueName, 0, lValueType, 0, lBuf)



        Dim lReturnValue As Integer

        ' Return the registry value

        Select Case lValueType

            Case REG_DWORD
                lResult = RegQueryValueExLong(lhKey, szValueName, 0, lValueType, lReturnValue, lBuf)
                GetRegistryLong = lReturnValue
            Case Else
                GetRegistryLong = Nothing

        End Select

        lResult = RegCloseKey(lhKey)

    End Function

    ''' <summary>
    ''' Writes one value, creating KeyName under KeyRoot if it does not exist. Returns True only
    ''' when both the create and the set succeed. SubKeyValue is ByRef, so an empty string is
    ''' replaced in the caller's variable by a single space. For REG_DWORD, that space, or any other
    ''' non-numeric text, raises on the string-to-Integer conversion. This function has no error
    ''' handler, so that exception reaches the caller.
    ''' </summary>
    Public Function UpdateKey(ByRef KeyRoot As Integer, ByRef KeyName As String, ByRef SubKeyName As String, ByRef SubKeyValue As String, ByVal lType As Integer) As Boolean
        Dim lRetVal As Integer
        Dim hKey As Integer
        Dim tSecurity As SECURITY_ATTRIBUTES
        Dim DWSECURITY As Integer
        Dim lngValue As Integer

        tSecurity.nLength = 50
        tSecurity.lpSecurityDescriptor = 0
        tSecurity.bInheritHandle = True
        lRetVal = RegCreateKeyEx(KeyRoot, KeyName, 0, 1, REG_OPTION_NON_VOLATILE, KEY_ALL_ACCESS, tSecurity, hKey, DWSECURITY)

        If lRetVal <> ERROR_NONE Then GoTo CreateError

        If SubKeyValue = "" Then SubKeyValue = " "
        Select Case lType
            Case REG_DWORD
                lngValue = SubKeyValue
                lRetVal = RegSetValueExLong(hKey, SubKeyName, 0, lType, lngValue, 4)
            Case Else
                ' The byte count is the string length plus 1 for the terminating null the ANSI
                ' call expects: "abc" is written as 4 bytes. StrConv with VbStrConv.None returns
                ' the text unchanged.
                lRetVal = RegSetValueEx(hKey, SubKeyName, 0, lType, SubKeyValue, Len(StrConv(SubKeyValue, VbStrConv.None)) + 1)
        End Select
        If lRetVal <> ERROR_NONE Then GoTo CreateError
        lRetVal = RegCloseKey(hKey)
        UpdateKey = True
        Exit Function

' Both failure paths arrive here and still call RegCloseKey on whatever hKey holds.
CreateError:
        UpdateKey = False
        lRetVal = RegCloseKey(hKey)
    End Function

    Public Function SetRegistryString(ByVal sKeyName As String, ByVal szValueName As String, ByVal szValue As String) As Integer
    End Function

    Public Function GetClientLibraryName() As String
        Dim sName As String

        sName = "Mail Enable"

        GetClientLibraryName = sName

    End Function

    ''' <summary>
    ''' Appends \POSTOFFICES to the Data Directory value. When that value reads back as Nothing, the
    ''' result is just "\POSTOFFICES", because concatenating Nothing adds no text.
    ''' </summary>
    Public Function GetMailRoot()
        Dim sMailRoot As String
        On Error GoTo ErrorOccured
        ' The key path is SOFTWARE\ followed by GetAppCompanyName and GetClientLibraryName,
        ' separated by a backslash. Both functions return the same fixed string, so that name
        ' appears twice in the path.
        sMailRoot = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "Data Directory", "") & "\POSTOFFICES"

        GetMailRoot = sMailRoot
        Exit Function
ErrorOccured:

        Err.Clear()

        On Error Resume Next

        sMailRoot = "Default Value"

        GetMailRoot = sMailRoot
        Exit Function
    End Function


    Public Function GetOutgoingMessageQueue() As String
        Dim sOutgoingQueue As String
        On Error GoTo ErrorOccured
        sOutgoingQueue = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "SMTPOutgoingMessageQueue", "")

        GetOutgoingMessageQueue = sOutgoingQueue
        Exit Function

ErrorOccured:

        Err.Clear()
        GetOutgoingMessageQueue = "Default Value"
    End Function


    Public Function GetMailConfigDirectory() As String
        Dim sMailConfigDirectory As String
        On Error GoTo ErrorOccured
        sMailConfigDirectory = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "Configuration Directory", "")

        GetMailConfigDirectory = sMailConfigDirectory
        Exit Function
ErrorOccured:

        Err.Clear()
        GetMailConfigDirectory = "Default Value"
    End Function

    Public Function GetApplicationDirectory() As String
        Dim sApplicationDirectory As String
        On Error GoTo ErrorOccured
        sApplicationDirectory = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "Application Directory", "")

        GetApplicationDirectory = sApplicationDirectory
        Exit Function
ErrorOccured:

        Err.Clear()
        GetApplicationDirectory = "C:\Program Files\Mail Enable\Bin"
    End Function

    Public Function GetDataDirectory() As String
        Dim sApplicationDirectory As String
        On Error GoTo ErrorOccured
        sApplicationDirectory = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "Data Directory", "")

        GetDataDirectory = sApplicationDirectory
        Exit Function
ErrorOccured:

        Err.Clear()
        GetDataDirectory = "C:\Program Files\Mail Enable"
    End Function

    Public Function GetConnectorRootDirectory() As String
        Dim sDirectory As String
        On Error GoTo ErrorOccured
        ' Unlike the other accessors, this one reads from the Connectors subkey, and its fallback
        ' is an empty string.
        sDirectory = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName() & "\Connectors", "Connector Root Directory", "")

        GetConnectorRootDirectory = sDirectory
        Exit Function
ErrorOccured:

        Err.Clear()
        GetConnectorRootDirectory = ""
    End Function
    Public Function GetLocalDNSServer() As String
        Dim sDNSServer As String
        On Error GoTo ErrorOccured
        sDNSServer = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "LocalDNSServer", "")

        GetLocalDNSServer = sDNSServer
        Exit Function
ErrorOccured:

        Err.Clear()
        On Error Resume Next

        sDNSServer = "Default Value"

        GetLocalDNSServer = sDNSServer
        Exit Function
    End Function
    ''' <summary>
    ''' The registry text is converted implicitly to Integer under Option Strict Off. A missing or
    ''' non-numeric value makes that conversion throw, which jumps to the handler and returns 5.
    ''' </summary>
    Public Function GetSMTPSendCommandTimeOut() As Integer
        Dim iValue As Integer
        On Error GoTo ErrorOccured
        iValue = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "SMTPSendCommandTimeOut", "")

        GetSMTPSendCommandTimeOut = iValue
        Exit Function
ErrorOccured:

        Err.Clear()
        On Error Resume Next


        GetSMTPSendCommandTimeOut = 5
        Exit Function
    End Function
    ''' <summary>
    ''' An empty registry value does not exit early. Execution falls through into the ErrorOccured
    ''' block, so both an empty value and an exception return the fixed default log file name.
    ''' </summary>
    Public Function GetSMTPDebugLogFileName()
        On Error GoTo ErrorOccured
        GetSMTPDebugLogFileName = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "LogFileName", "")
        If Len(GetSMTPDebugLogFileName) > 0 Then Exit Function
ErrorOccured:

        Err.Clear()
        On Error Resume Next


        GetSMTPDebugLogFileName = "C:\SMTP.LOG"
        Exit Function
    End Function
    Public Function GetSMTPDomainName() As String
        Dim sDomain As String
        On Error GoTo ErrorOccured
        sDomain = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "SMTPLocalDomainName", "")

        GetSMTPDomainName = sDomain
        Exit Function
ErrorOccured:

        Err.Clear()
        On Error Resume Next


        GetSMTPDomainName = "Default Value"
        Exit Function
    End Function


    Public Function GetSMTPBadMailDirectory() As String
        Dim sDirectory As String
        On Error GoTo ErrorOccured

        sDirectory = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "SMTPBadMailDirectory", "")

        GetSMTPBadMailDirectory = sDirectory
        Exit Function
ErrorOccured:
        On Error Resume Next
        Err.Clear()
        GetSMTPBadMailDirectory = "Default Value"
        Exit Function
    End Function

    Public Function GetSMTPBadMailAccount() As String
        Dim sAccount As String
        On Error GoTo ErrorOccured
        sAccount = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "SMTPBadMailForwardAddress", "")

        GetSMTPBadMailAccount = sAccount
        Exit Function
ErrorOccured:
        On Error Resume Next
        Err.Clear()
        GetSMTPBadMailAccount = "postmaster@mail.example"
        Exit Function
    End Function
    ''' <summary>
    ''' Same conversion rule as GetSMTPSendCommandTimeOut: an empty or non-numeric value returns 5.
    ''' </summary>
    Public Function GetSMTPBadMailRetries() As Integer
        Dim iValue As Integer
        On Error GoTo ErrorOccured

        iValue = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "SMTPBadMailRetries", "")

        GetSMTPBadMailRetries = iValue
        Exit Function
ErrorOccured:
        On Error Resume Next
        Err.Clear()
        GetSMTPBadMailRetries = 5
        Exit Function
    End Function
    ''' <summary>
    ''' An empty or non-numeric value falls back to 51200000. A number beyond the Integer range also
    ''' throws on conversion and lands on the same fallback.
    ''' </summary>
    Public Function GetSMTPMaxMessageSize() As Integer
        Dim iValue As Integer
        On Error GoTo ErrorOccured
        iValue = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "SMTPMaxMessageSize", "")

        GetSMTPMaxMessageSize = iValue
        Exit Function
ErrorOccured:

        Err.Clear()
        On Error Resume Next


        GetSMTPMaxMessageSize = 51200000
        Exit Function
    End Function

    ''' <summary>
    ''' The fallback of 5 applies to empty or non-numeric text, as in the other numeric accessors.
    ''' </summary>
    Public Function GetSMTPMaxSendThreads() As Integer
        Dim iValue As Integer
        On Error GoTo ErrorOccured
        iValue = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "SMTPMaxSendThreads", "")

        GetSMTPMaxSendThreads = iValue
        Exit Function
ErrorOccured:
        Err.Clear()
        On Error Resume Next


        GetSMTPMaxSendThreads = 5
        Exit Function
    End Function
    ''' <summary>
    ''' Only the exact text True enables debug mode. The comparison is case-sensitive, so "true" or
    ''' "1" yields False. If an exception reaches the handler, the function returns True instead.
    ''' </summary>
    Public Function GetDebugMode() As Boolean
        Dim sDebug As String

        On Error GoTo ErrorOccured
        sDebug = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "DebugMode", "")

        GetDebugMode = (sDebug = "True")
        Exit Function
ErrorOccured:
        Err.Clear()

        On Error Resume Next

        GetDebugMode = True
        Exit Function

    End Function


    ''' <summary>
    ''' Buffers of 41 characters are passed with nLen as both input and output. On success,
    ''' GetComputerName overwrites nLen with the number of characters copied, excluding the null, so
    ''' Left trims the padding: a five-letter name sets nLen to 5.
    ''' </summary>
    Public Function GetNodeName() As String
        Dim sBuffer As String
        Dim rc As Integer
        Dim nLen As Integer
        'Get the buffer space

        sBuffer = Space(41)

        'get the buffer length
        nLen = Len(sBuffer)
        'get the computer name.
        rc = GetComputerName(sBuffer, nLen)
        If rc Then
            GetNodeName = Left(sBuffer, nLen)
        Else
            'No computername!  Strange if it happens...
            GetNodeName = ""
        End If
    End Function
    Public Function GetAppCompanyName()
        Dim sName As String

        sName = "Mail Enable"

        GetAppCompanyName = sName
    End Function

    ''' <summary>
    ''' Dir on each successively longer prefix returns that prefix's final component in long form.
    ''' Any prefix that Dir cannot find makes the whole function return "". The first two characters
    ''' of the input are kept as the drive, so the input must begin with a drive letter, colon and
    ''' backslash.
    ''' </summary>
    Public Function GetLongFilename(ByVal sShortName As String) As String

        ' OKAY, IT'S MY OWN HACK!

        ' FINDFIRSTFILE() WON'T RETURN A LONG FILENAME
        ' FOR A SHORT (DOS) ONE, BUT FINDFIRSTFILE DOESN'T
        ' CARE IF IS GIVEN A DOS PATHNAME INSTEAD.  SO, THIS

        ' FUNCTION "WALKS" THE SHORT NAME ONE "QUADRANT"

        ' AT A TIME (DOS MAX FILENAME IS 8 PLUS 3, AFTER ALL.

        ' THIS ISN'T OPTIMAL, BUT IT WORKS QUITE WELL INGENIOUSLY.

        Dim sLongName As String
        Dim iPos As Short

        sLongName = ""

        ' The appended backslash gives the final component a terminating separator, so the loop
        ' also resolves the last segment.
        sShortName = sShortName & "\"


        ' THIS SLIGHT HACK TELLS THE LOOP'S FIRST INSTR() TO

        ' START AT 4 SINCE WE'RE GUARANTEED A DRIVE LETTER

        ' AND A COLON AND A SLASH (C:\).

        iPos = InStr(4, sShortName, "\")

        ' Example: for "C:\PROGRA~1\X" plus the added backslash, the first separator found from
        ' position 4 is at 12. Dir then resolves "C:\PROGRA~1", the next separator is at 14, and
        ' Dir resolves "C:\PROGRA~1\X". The loop ends when InStr returns 0.
        While iPos

            Dim tmpName As String

            ' Hidden, System and Directory are included so that folders and hidden or system
            ' entries along the path are matched as well as ordinary files.
            tmpName = Dir(Left(sShortName, iPos - 1), FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Directory)

            If tmpName = "" Then
                Return ""
            End If

            sLongName = sLongName & "\" & tmpName
            iPos = InStr(iPos + 1, sShortName, "\")

        End While
        ' TACK ON THE DRIVE

        Return Left(sShortName, 2) & sLongName

    End Function

    ''' <summary>
    ''' The product code is read from the Registration subkey before the switch, even though only
    ''' FeatureId 0 uses it. IDs 1 to 3 depend solely on MEStatsIsLicensed equalling 1.
    ''' </summary>
    Public Function FeatureEnabled(ByVal FeatureId As Integer) As Boolean
        Dim lProductCode As Integer
        lProductCode = modConfig.GetRegistryLong("SOFTWARE\Mail Enable\Mail Enable\Registration", "Product Code")

        Select Case FeatureId
            Case 1

                ' IIS
                Return (MEStatsIsLicensed = 1)

            Case 2

                ' FTP Server
                Return (MEStatsIsLicensed = 1)

            Case 3

                ' Web Reports
                Return (MEStatsIsLicensed = 1)

            ' FeatureId 0 is enabled only for product codes 200 and 300. A missing or non-DWORD
            ' value reads as 0, which disables it.
            Case 0

                ' MailEnable Enterprise

                If (lProductCode = 200) Then
                    Return True
                ElseIf (lProductCode = 300) Then
                    Return True
                Else
                    Return False
                End If

            ' Any FeatureId outside 0 to 3 is reported as enabled.
            Case Else
                Return True
        End Select
    End Function

End Module
