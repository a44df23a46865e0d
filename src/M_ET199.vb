Imports System.Runtime.InteropServices

Module M_ET199
    '\ ################################################################
    '\ ###                                                          ###
    '\ ###            ET199 Win32 API Declare Module                ###
    '\ ###                                                          ###
    '\ ###            Version:             V4.0                     ###
    '\ ###                                                          ###
    '\ ################################################################
    '//////////////////////////////////////////////////////////////////////////////
    '// ET error codes (dword)
    '//
    Public Const ET_S_SUCCESS As Short = 0                                       '//      Success (this is not an error)
    ''' <summary>
    ''' VB reads these eight-digit hex literals as Integer bit patterns, so each code is negative
    ''' (this one is -268435455) and compares directly with the Integer the ET functions return.
    ''' </summary>
    Public Const ET_E_KEY_REMOVED = &HF0000001      '//      One or more requested ET device(s) is/are not present
    Public Const ET_E_INVALID_PARAMETER = &HF0000002      '//      Invalid parameter was passed to functions
    Public Const ET_E_COMM_ERROR = &HF0000003      '//      Communication error
    Public Const ET_E_INSUFFICIENT_BUFFER = &HF0000004      '//      Insufficient buffer
    Public Const ET_E_NO_LIST = &HF0000005      '//      No ET device list was obtained
    Public Const ET_E_DEVPIN_NOT_CHECK = &HF0000006      '//      Device Pin was not verified before an operation that requires such authentication
    Public Const ET_E_USERPIN_NOT_CHECK = &HF0000007      '//      User Pin was not verified before an operation that requires such authentication
    Public Const ET_E_RSA_FILE_FORMAT_ERROR = &HF0000008      '//      RSA file format is not correct
    Public Const ET_E_DIR_NOT_FOUND = &HF0000009      '//      Subdirectory was not found
    Public Const ET_E_ACCESS_DENIED = &HF000000A      '//      Permission denied
    Public Const ET_E_ALREADY_INITIALIZED = &HF000000B      '//      ET device has been initialized already
    ''' <summary>
    ''' This value breaks the consecutive numbering of the codes around it, so errors cannot be told
    ''' apart by range checks over these constants.
    ''' </summary>
    Public Const ET_E_INCORRECT_PIN = &HF0000C00      '//      Pin verification failed (incorrect Pin was presented)
    Public Const ET_E_DF_SIZE = &HF000000D      '//      Error while creating DF; check available space in ET device
    Public Const ET_E_FILE_EXIST = &HF000000E      '//      Error while creating a file since the file-id already exists
    Public Const ET_E_UNSUPPORTED = &HF000000F      '//      Operation unsupported
    Public Const ET_E_FILE_NOT_FOUND = &HF0000010      '//      File was not found
    Public Const ET_E_ALREADY_OPENED = &HF0000011      '//      ET device was opened more than once
    Public Const ET_E_DIRECTORY_EXIST = &HF0000012      '//      Directory already existed while trying to create one
    Public Const ET_E_CODE_RANGE = &HF0000013      '//      Code range violation
    Public Const ET_E_INVALID_POINTER = &HF0000014      '//      Invalid pointer, accessing invalid memory
    Public Const ET_E_GENERAL_FILESYSTEM = &HF0000015      '//      General file system error
    Public Const ET_E_OFFSET_BEYOND = &HF0000016      '//      The offset is too big
    Public Const ET_E_FILE_TYPE_MISMATCH = &HF0000017      '//      The subfile's type mismatch
    Public Const ET_E_PIN_BLOCKED = &HF0000018      '//      The pin is blocked now
    Public Const ET_E_INVALID_CONTEXT = &HF0000019      '//      Invalid PET context, the PET CONTEXT will be disabled after the key was removed.
    ''' <summary>
    ''' As an Integer this has the same bit pattern as &amp;HFFFFFFFF.
    ''' </summary>
    Public Const ET_E_ERROR_UNKNOWN = -1      '//      Unkown error
    '//
    '//////////////////////////////////////////////////////////////////////////////
    Public Const MAX_ATR_LEN As Short = 16
    Public Const MAX_ID_LEN As Short = 8
    Public Const ET_USER_PIN As Short = &H0                                       '//      User PIN (for non-root directory)
    Public Const ET_DEV_PIN As Short = &H1                                       '//      Device PIN (for ROOT_DIR)
    Public Const ET_CREATE_NEW As Short = &H0
    Public Const ET_UPDATE_FILE As Short = &H1
    Public Const ET_CREATE_ROOT_DIR As Short = &H0
    Public Const ET_CREATE_SUB_DIR As Short = &H1
    '//
    '//////////////////////////////////////////////////////////////////////////////
    '// definitions for LED control
    '//
    Public Const ET_LED_UP As Short = &H1
    Public Const ET_LED_DOWN As Short = &H2
    Public Const ET_LED_WINK As Short = &H3
    '//
    '//////////////////////////////////////////////////////////////////////////////
    '//
    '// definitions for Device And FS management functions ( through ETControl )
    '//
    Public Const ET_GET_DEVICE_TYPE As Short = 17
    Public Const ET_GET_SERIAL_NUMBER As Short = 18
    Public Const ET_GET_DEVICE_USABLE_SPACE As Short = 19
    Public Const ET_GET_DEVICE_ATR As Short = 20
    Public Const ET_GET_CUSTOMER_NAME As Short = 21
    Public Const ET_GET_MANUFACTURE_DATE As Short = 22
    Public Const ET_GET_DF_AVAILABLE_SPACE As Short = 23
    Public Const ET_GET_EF_INFO As Short = 24
    Public Const ET_GET_COS_VERSION As Short = 25
    Public Const ET_GET_CURRENT_TIME As Short = 32
    Public Const ET_GET_PRODUCT_NAMEID As Short = 50
    Public Const ET_SET_DEVICE_ATR As Short = 33
    Public Const ET_SET_TOKEN_TYPE As Short = 34
    Public Const ET_SET_SHELL_KEY As Short = 35
    Public Const ET_RESET_DEVICE As Short = 49
    Public Const ET_TOKEN_TYPE_PKI As Short = 1
    Public Const ET_TOKEN_TYPE_DONGLE As Short = 2
    Public Const ET_TOKEN_TYPE_EMPTY As Short = 4
    Public Const ET_DEFAULT_TRY As Short = &HFF
    Public Const ET_DEFAULT_DEV_PIN = "123456781234567812345678"
    Public Const ET_DEFAULT_USER_PIN = "12345678"
    ''' <summary>
    ''' Matches the 24 characters of ET_DEFAULT_DEV_PIN, as ET_USER_PIN_LEN matches the 8 of
    ''' ET_DEFAULT_USER_PIN; pass these as the length when using those PINs.
    ''' </summary>
    Public Const ET_DEV_PIN_LEN As Short = 24
    Public Const ET_USER_PIN_LEN As Short = 8
    '//
    '//////////////////////////////////////////////////////////////////////////////
    '// Device open mode
    '//
    Public Const ET_EXCLUSIZE_MODE As Short = &H0
    Public Const ET_SHARE_MODE As Short = &H1
    '// Options of ETCreateFile
    Public Const FILE_TYPE_EXE As Short = 0
    Public Const FILE_TYPE_DATA As Short = 1
    Public Const FILE_TYPE_RSA_PUBLIC As Short = 2
    Public Const FILE_TYPE_RSA_PRIVATE As Short = 3
    Public Const FILE_TYPE_INTERNAL_EXE As Short = 4

    ''' <summary>
    ''' Windows sends this message with one of the DBT_ codes below in wParam. In VB.NET &amp;H8000
    ''' and &amp;HFFFF are positive Integers, 32768 and 65535, not negative Shorts.
    ''' </summary>
    Public Const WM_DEVICECHANGE = &H219     '   // device change event
    Public Const DBT_DEVICEARRIVAL = &H8000   '        // system detected a new device
    Public Const DBT_CONFIGCHANGECANCELED = &H19  '      // request to change current configuration was cancelled
    Public Const DBT_CONFIGCHANGED = &H18    '     // current configuration has changed
    Public Const DBT_CUSTOMEVENT = &H8006   '        // a custom event has occured
    Public Const DBT_DEVICEQUERYREMOVE = &H8001  '     // request to remove a device, can be cancelled
    Public Const DBT_DEVICEQUERYREMOVEFAILED = &H8002   '   // request to remove a device has been cancelled
    Public Const DBT_DEVICEREMOVECOMPLETE = &H8004   '      // device has been removed
    Public Const DBT_DEVICEREMOVEPENDING = &H8003  '      // device is about to be removed(cannot be cancelled)
    Public Const DBT_DEVICETYPESPECIFIC = &H8005   '        // device-specific event
    Public Const DBT_DEVNODES_CHANGED = &H7
    Public Const DBT_QUERYCHANGECONFIG = &H17   ' // request to change current configuration(docking or undocking)
    Public Const DBT_USERDEFINED = &HFFFF   '      // the meaning of this message is user-defined
    '***************************************************************
    '\ ###                                                          ###
    '\ ###            ET199 Win32 API Data Structure definitions    ###
    '\ ###                                                          ###
    '\ ###            Version:             V4.0                     ###
    '\ ###                                                          ###
    '\ ################################################################
    '//This structure stores a record for an ET device
    Public Structure ET_CONTEXT
        Dim dwIndex As Integer                '//      Index of the found device
        Dim dwVersion As Integer          '//      Version of the device
        Dim hLock As Integer                  '//      Reserved
        <VBFixedArray(11), MarshalAs(UnmanagedType.ByValArray, SizeConst:=12)> Dim reserve() As Byte    '//      Reserved
        Dim dwCustomer As Integer             '//      Customer code
        <VBFixedArray(15), MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Dim bAtr() As Byte                    '//      ATR of the found device
        <VBFixedArray(7), MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Dim bID() As Byte                    '//      Reserved
        Dim dwAtrLen As Integer
        ''' <summary>
        ''' Structures cannot size array fields where they are declared, so the three arrays stay
        ''' Nothing until this runs; call it on each new ET_CONTEXT before passing it to the native
        ''' functions. ReDim bounds are inclusive: 11, 15 and 7 give 12, 16 and 8 bytes, the last
        ''' two matching MAX_ATR_LEN and MAX_ID_LEN.
        ''' </summary>
        Public Sub Initialize()
            ReDim reserve(11)
            ReDim bAtr(15)
            ReDim bID(7)
        End Sub
    End Structure
    '//This structure controls how to create a directory ( or file )
    '// Actually, a directory in a ET device is a special "file". You can open
    '// this file like opening any other data files.
    Public Structure ET_CREATEDIRINFO
        Dim dwETCreateDirInfoSize As Integer
        <VBFixedArray(15), MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Dim szAtr() As Byte
        ''' <summary>
        ''' As with ET_CONTEXT.Initialize, szAtr is Nothing until this sizes it to 16 bytes.
        ''' </summary>
        Public Sub Initialize()
            ReDim szAtr(15)
        End Sub
    End Structure
    '//This structure is used to get the time from a device
    Public Structure ET_DONGLE_TIME
        ''' <summary>
        ''' Nine 4-byte fields in the order of the C runtime's struct tm; add 1900 to tm_year and 1
        ''' to tm_mon for the calendar year and month.
        ''' </summary>
        Dim tm_sec As Integer     '//      seconds after the minute - [0,59]
        Dim tm_min As Integer     '//      minutes after the hour - [0,59]
        Dim tm_hour As Integer '//      hours since midnight - [0,23]
        Dim tm_mday As Integer '//      day of the month - [1,31]
        Dim tm_mon As Integer  '//      months since January - [0,11]
        Dim tm_year As Integer        '//      years since 1900
        Dim tm_wday As Integer      '//      days since Sunday - [0,6]
        Dim tm_yday As Integer        '//      days since January 1 - [0,365]
        Dim tm_isdst As Integer       '//      daylight savings time flag
    End Structure
    '//This structure is used to get the manufacture date from a device
    Public Structure ET_MANUFACTURE_DATE
        ''' <summary>
        ''' VB structures default to sequential layout, so these six single-byte fields are read in
        ''' declaration order; reordering them changes what each one receives.
        ''' </summary>
        Dim byYear As Byte    '//      year after 2000
        Dim byMonth As Byte
        Dim byDay As Byte
        Dim byHour As Byte
        Dim byMinute As Byte
        Dim bySecond As Byte
    End Structure
    '4.0   Struct to support Mult-client,SDK;
    Public Structure ET_OPENINFO
        ''' <summary>
        ''' Two 4-byte Integer fields in sequential order make this structure 8 bytes.
        ''' </summary>
        Dim dwETOpenInfoSize As Integer
        Dim dwShareMode As Integer
    End Structure


    ''' <summary>
    ''' "ET199_32" is resolved to ET199_32.dll by the Windows DLL search when an ET function is
    ''' first called, not when the module loads; a missing DLL shows up at that call as
    ''' DllNotFoundException.
    ''' </summary>
    Public Declare Function ETEnum Lib "ET199_32" (ByRef pETContextList As ET_CONTEXT, ByRef pdwDeviceCount As Integer) As Integer

    Public Declare Function ETOpen Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT) As Integer

    Public Declare Function ETOpenEx Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByRef pETOpenInfo As ET_OPENINFO) As Integer

    Public Declare Function ETClose Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT) As Integer

    Public Declare Function ETControl Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByVal dwCtlCode As Integer, ByRef pInBuffer As Integer, ByVal dwInBufferLen As Integer, ByRef pOutBuffer As Integer, ByVal dwOutBufferLen As Integer, ByRef pdwBytesReturned As Integer) As Integer

    ''' <summary>
    ''' A Declare without Ansi or Unicode marshals String arguments as ANSI, so directory, file and
    ''' path IDs reach the library as single-byte, null-terminated text.
    ''' </summary>
    Public Declare Function ETCreateDir Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByVal lpszDirID As String, ByVal dwDirSize As Integer, ByVal dwFlags As Integer) As Integer

    Public Declare Function ETChangeDir Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByVal lpszPath As String) As Integer

    Public Declare Function ETEraseDir Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByVal szDirID As String) As Integer

    ''' <summary>
    ''' pbPin is the first byte of the PIN buffer, passed by reference, with its length in dwPinLen;
    ''' dwPinType takes ET_USER_PIN or ET_DEV_PIN.
    ''' </summary>
    Public Declare Function ETVerifyPin Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByRef pbPin As Byte, ByVal dwPinLen As Integer, ByVal dwPinType As Integer) As Integer

    ''' <summary>
    ''' byPinTryCount is a Byte, so ET_DEFAULT_TRY (255) is the largest count it can carry.
    ''' </summary>
    Public Declare Function ETChangePin Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByRef pbOldPin As Byte, ByVal dwOldPinLen As Integer, ByRef pbNewPin As Byte, ByVal dwNewPinLen As Integer, ByVal dwPinType As Integer, ByVal byPinTryCount As Byte) As Integer

    Public Declare Function ETWriteFile Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByVal lpszFileID As String, ByVal dwOffset As Integer, ByRef pBuffer As Integer, ByVal dwBufferSize As Integer) As Integer
    Public Declare Function ETWriteFileEx Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByVal lpszFileID As String, ByVal dwOffset As Integer, ByVal pBuffer As Integer, ByVal dwBufferSize As Integer, ByVal dwFileSize As Integer, ByRef pdwBytesWritten As Integer, ByVal dwFlags As Integer, ByVal bFileType As Byte) As Integer

    Public Declare Function ETExecute Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByVal lpszFileID As String, ByRef pInBuffer As Integer, ByVal dwInbufferSize As Integer, ByRef pOutBuffer As Integer, ByVal dwOutBufferSize As Integer, ByRef pdwBytesReturned As Integer) As Integer

    Public Declare Function ETCreateDirEx Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByVal lpszDirID As String, ByVal dwDirSize As Integer, ByVal dwFlags As Integer, ByRef pCreateDirInfo As ET_CREATEDIRINFO) As Integer

    Public Declare Function ETCreateFile Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByVal lpszFileID As String, ByVal dwFileSize As Integer, ByVal bFileType As Byte) As Integer

    Public Declare Function PETWriteFile Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByVal lpszFileID As String, ByVal lpszPCFilePath As String, ByRef pdwFileSize As Integer, ByVal dwFlags As Integer, ByVal dwFileType As Byte, ByRef pdwBytesWritten As Integer) As Integer

    Public Declare Function ETGenRsaKey Lib "ET199_32" (ByRef pETCtx As ET_CONTEXT, ByVal wKeySize As Short, ByVal dwE As Integer, ByVal lpszPubFileID As String, ByVal lpszPriFileID As String, ByRef pbPubKeyData As Integer, ByRef dwPubKeyDataSize As Integer, ByRef pbPriKeyData As Integer, ByRef dwPriKeyDataSize As Integer) As Integer

    Public Declare Function ETFormatErrorMessage Lib "ET199_32" (ByVal dwCode As Integer, ByRef lpszMessage As Integer, ByVal dwMsgBufLen As Integer) As Integer

    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Integer) As Integer

    Public Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Public Declare Function DestroyWindow Lib "user32" (ByVal hwnd As Integer) As Integer

    ''' <summary>
    ''' RtlMoveMemory copies Length bytes and allows Source and Destination to overlap; passing
    ''' Integers ByRef hands it their addresses.
    ''' </summary>
    Public Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef Destination As Integer, ByRef Source As Integer, ByVal Length As Integer)
    ''' <summary>
    ''' Pass a String already holding at least nBufferLength characters; the return is the count
    ''' written, or the size needed when the buffer is too small.
    ''' </summary>
    Public Declare Function GetCurrentDirectory Lib "kernel32" Alias "GetCurrentDirectoryA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer

End Module
