''' <summary>
''' Stand-in for System.IO.Ports.SerialPort, compiled only off Windows, where Mono's own never
''' raises DataReceived. It has one port, COM3 (the COM number stubs/ftd2xx.c reports), and behind
''' it the boot loader of one BLUE module with a fixed serial number: it answers the frames that
''' modComPort's Talk sends (length, type, data, XOR; the reply type is the request type + 1, then
''' a status byte), gives no reply to a command it does not know, and keeps what is written to its
''' flash while the program runs.
''' </summary>
Public Class SerialPort
    Implements IDisposable

    Public Event DataReceived(ByVal sender As Object, ByVal e As IO.Ports.SerialDataReceivedEventArgs)

    Private Const PORT_NAME As String = "COM3"
    Private Const CHIP_ID As Integer = &H10408686
    Private Const SERIAL_ADDRESS As Integer = &H1001570
    Private Shared ReadOnly abySerial() As Byte = {&H0, &H1B, &HC5, &H1, &H21, &H23, &H45, &H67}
    Private Const FLASH_MANUFACTURER As Byte = &HCC
    Private Const FLASH_TYPE As Byte = &HEE
    Private Const STATUS_OK As Byte = 0
    Private Const STATUS_ERROR As Byte = &HFF

    Private Shared abyFlash(1280 * 128 - 1) As Byte

    Private iBaudRate As Integer = 9600
    Private bOpen As Boolean = False
    Private lstRequest As New List(Of Byte)
    Private queReply As New Queue(Of Byte)
    Private lstOnLine As New List(Of Byte)                  ' 回線上でまだ届いていない応答
    Private evDataReceived As New Threading.AutoResetEvent(False)

    ''' <summary>
    ''' This returns one fixed name instead of asking the system which ports exist.
    ''' </summary>
    Public Shared Function GetPortNames() As String()
        Return New String() {PORT_NAME}
    End Function

    Public Property PortName As String = "COM1"

    Public Property BaudRate As Integer
        Get
            Return iBaudRate
        End Get
        Set(value As Integer)
            If value <= 0 Then Throw New ArgumentOutOfRangeException("BaudRate")
            iBaudRate = value
        End Set
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return bOpen
        End Get
    End Property

    ''' <summary>
    ''' System.IO.Ports throws InvalidOperationException when Open is called on an already open
    ''' port; this stub sets the flag again and starts one more event thread.
    ''' </summary>
    Public Sub Open()
        If PortName <> PORT_NAME Then Throw New IO.IOException("The port '" & PortName & "' does not exist.")
        bOpen = True
        Dim thEvent As New Threading.Thread(AddressOf EventLoop)
        thEvent.IsBackground = True
        thEvent.Start()
    End Sub

    Public Sub Close()
        bOpen = False
        evDataReceived.Set()
    End Sub

    ' 応答は USB アダプタの遅延（16 ms）と回線を通る時間（10 ビット/バイト）の後に読めるようになり、
    ' DataReceived はポート専用のスレッドで発生させる
    Private Sub EventLoop()
        While bOpen
            evDataReceived.WaitOne()
            Dim abyLine() As Byte
            SyncLock queReply
                abyLine = lstOnLine.ToArray()
                lstOnLine.Clear()
            End SyncLock
            Threading.Thread.Sleep(16 + abyLine.Length * 10000 \ iBaudRate)
            SyncLock queReply
                For Each b As Byte In abyLine
                    queReply.Enqueue(b)
                Next
            End SyncLock
            ' The real port passes SerialDataReceivedEventArgs saying Chars or Eof; this stub
            ' passes Nothing.
            If bOpen Then RaiseEvent DataReceived(Me, Nothing)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    ''' <summary>
    ''' System.IO.Ports throws InvalidOperationException here while the port is closed; this stub
    ''' still returns the queued count.
    ''' </summary>
    Public ReadOnly Property BytesToRead As Integer
        Get
            SyncLock queReply
                Return queReply.Count
            End SyncLock
        End Get
    End Property

    Public Function ReadByte() As Integer
        SyncLock queReply
            ' The real ReadByte waits for data until ReadTimeout, which is infinite by default;
            ' this stub throws TimeoutException at once when the queue is empty.
            If queReply.Count = 0 Then Throw New TimeoutException()
            Return queReply.Dequeue()
        End SyncLock
    End Function

    ' 受け取った伝文ごとにブートローダーが応答する
    Public Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        ' Unlike System.IO.Ports, nothing checks buffer, offset or count against each other.
        If Not bOpen Then Throw New InvalidOperationException("The port is closed.")
        For i As Integer = offset To offset + count - 1
            lstRequest.Add(buffer(i))
        Next
        While lstRequest.Count > 0 AndAlso lstRequest.Count > lstRequest(0)
            Dim abyFrame() As Byte = lstRequest.GetRange(0, lstRequest(0) + 1).ToArray()
            lstRequest.RemoveRange(0, abyFrame.Length)
            Answer(abyFrame)
        End While
        If lstOnLine.Count > 0 Then evDataReceived.Set()
    End Sub

    Private Sub Answer(ByVal abyFrame() As Byte)
        Dim iLen As Integer = abyFrame(0)
        Dim xs As Byte = 0
        For i As Integer = 0 To iLen - 1
            xs = xs Xor abyFrame(i)
        Next
        If iLen < 2 OrElse xs <> abyFrame(iLen) Then Exit Sub

        Dim abyData() As Byte = New Byte(iLen - 3) {}
        Array.Copy(abyFrame, 2, abyData, 0, abyData.Length)
        Dim lstAns As New List(Of Byte)
        Dim byStatus As Byte = STATUS_OK

        Select Case abyFrame(1)
            Case &H27, &H2C                                 ' ボーレート変更, フラッシュ選択
            Case &H32                                       ' チップID (上位バイトから)
                Dim abyId() As Byte = BitConverter.GetBytes(CHIP_ID)
                Array.Reverse(abyId)
                lstAns.AddRange(abyId)
            Case &H1F                                       ' メモリ読み出し
                Dim iAddr As Integer = BitConverter.ToInt32(abyData, 0)
                For i As Integer = 0 To abyData(4) - 1
                    Dim iOff As Integer = iAddr + i - SERIAL_ADDRESS
                    lstAns.Add(If(iOff >= 0 And iOff < abySerial.Length, abySerial(iOff), CByte(0)))
                Next
            Case &H25                                       ' フラッシュ識別
                lstAns.Add(FLASH_MANUFACTURER)
                lstAns.Add(FLASH_TYPE)
            Case &H7                                        ' 消去
                For i As Integer = 0 To abyFlash.Length - 1
                    abyFlash(i) = &HFF
                Next
            Case &H9                                        ' 書き込み
                Dim iAddr As Integer = BitConverter.ToInt32(abyData, 0)
                If iAddr >= 0 And iAddr + abyData.Length - 4 <= abyFlash.Length Then
                    Array.Copy(abyData, 4, abyFlash, iAddr, abyData.Length - 4)
                Else
                    byStatus = STATUS_ERROR
                End If
            Case &HB                                        ' フラッシュ読み出し
                Dim iAddr As Integer = BitConverter.ToInt32(abyData, 0)
                If iAddr >= 0 And iAddr + abyData(4) <= abyFlash.Length Then
                    lstAns.AddRange(abyFlash.Skip(iAddr).Take(abyData(4)))
                Else
                    byStatus = STATUS_ERROR
                End If
            Case Else                                       ' 知らないコマンドには応答しない
                Exit Sub
        End Select

        lstAns.InsertRange(0, New Byte() {CByte(abyFrame(1) + 1), byStatus})
        xs = CByte(lstAns.Count + 1)
        Dim abyReply As New List(Of Byte)
        abyReply.Add(xs)
        For Each b As Byte In lstAns
            abyReply.Add(b)
            xs = xs Xor b
        Next
        abyReply.Add(xs)
        SyncLock queReply
            lstOnLine.AddRange(abyReply)
        End SyncLock
    End Sub

End Class
