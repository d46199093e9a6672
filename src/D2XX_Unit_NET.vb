''' <summary>
''' FTDI D2XX ドライバ (ftd2xx.dll) の宣言
''' </summary>
Public Module D2XX_Unit_NET

    ''' <summary>
    ''' Every FT_ function returns a status code: FT_OK (0) means success, and any other value is an
    ''' error.
    ''' </summary>
    Public Const FT_OK As Integer = 0

    ''' <summary>
    ''' These are values for FT_SetDataCharacteristics: 8 data bits, one stop bit (coded 0) and no
    ''' parity, the usual 8N1 framing.
    ''' </summary>
    Public Const FT_BITS_8 As Byte = 8
    Public Const FT_STOP_BITS_1 As Byte = 0
    Public Const FT_PARITY_NONE As Byte = 0

    ''' <summary>
    ''' Being module-level, the status, handle and the two device strings describe one device at a
    ''' time for the whole program, and each call overwrites what an earlier one left.
    ''' </summary>
    Public FT_Status As Integer
    ''' <summary>
    ''' FT_HANDLE is pointer-sized.
    ''' </summary>
    Public FT_Handle As IntPtr
    Public FT_Serial_Number As String
    Public FT_Description As String

    ' FT_ListDevices: 接続数 (FT_LIST_NUMBER_ONLY)
    Public Declare Function FT_GetNumberOfDevices Lib "ftd2xx.dll" Alias "FT_ListDevices" (ByRef lngNumberOfDevices As Integer, ByVal pArg2 As String, ByVal lngFlags As Integer) As Integer
    ' FT_ListDevices: インデックス指定でシリアル番号・説明 (FT_LIST_BY_INDEX Or FT_OPEN_BY_...)
    Public Declare Function FT_GetDeviceString Lib "ftd2xx.dll" Alias "FT_ListDevices" (ByVal lngDeviceIndex As Integer, ByVal lpszDeviceString As String, ByVal lngFlags As Integer) As Integer
    ''' <summary>
    ''' FT_Open takes a zero-based index into the devices FT_ListDevices counts and writes the
    ''' handle into lngHandle; every call below takes that handle, and FT_Close releases it.
    ''' </summary>
    Public Declare Function FT_OpenByIndex Lib "ftd2xx.dll" Alias "FT_Open" (ByVal intDeviceNumber As Integer, ByRef lngHandle As IntPtr) As Integer
    Public Declare Function FT_Close Lib "ftd2xx.dll" (ByVal lngHandle As IntPtr) As Integer
    Public Declare Function FT_GetComPortNumber Lib "ftd2xx.dll" (ByVal lngHandle As IntPtr, ByRef lngComPortNumber As Integer) As Integer
    Public Declare Function FT_SetBaudRate Lib "ftd2xx.dll" (ByVal lngHandle As IntPtr, ByVal lngBaudRate As Integer) As Integer
    Public Declare Function FT_SetDataCharacteristics Lib "ftd2xx.dll" (ByVal lngHandle As IntPtr, ByVal byWordLength As Byte, ByVal byStopBits As Byte, ByVal byParity As Byte) As Integer
    Public Declare Function FT_SetBitMode Lib "ftd2xx.dll" (ByVal lngHandle As IntPtr, ByVal byMask As Byte, ByVal byEnable As Byte) As Integer
    Public Declare Function FT_SetTimeouts Lib "ftd2xx.dll" (ByVal lngHandle As IntPtr, ByVal lngReadTimeout As Integer, ByVal lngWriteTimeout As Integer) As Integer
    ''' <summary>
    ''' The read buffer is a String, so it must be at least lngBufferSize long; the number of bytes
    ''' actually read comes back in lngBytesReturned.
    ''' </summary>
    Public Declare Function FT_Read_String Lib "ftd2xx.dll" Alias "FT_Read" (ByVal lngHandle As IntPtr, ByVal lpvBuffer As String, ByVal lngBufferSize As Integer, ByRef lngBytesReturned As Integer) As Integer
    ''' <summary>
    ''' Passing ByRef the first element of a byte array gives the native side that element's
    ''' address, from which it reads lngBufferSize bytes.
    ''' </summary>
    Public Declare Function FT_Write_Bytes Lib "ftd2xx.dll" Alias "FT_Write" (ByVal lngHandle As IntPtr, ByRef lpvBuffer As Byte, ByVal lngBufferSize As Integer, ByRef lngBytesWritten As Integer) As Integer

    ''' <summary>
    ''' This blocks the calling thread, so on the UI thread no window messages are handled
    ''' meanwhile.
    ''' </summary>
    Public Sub Sleep(ByVal ms As Integer)
        Threading.Thread.Sleep(ms)
    End Sub

End Module
