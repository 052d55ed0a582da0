' Stand-in for the unit, a device that is not on these machines. It links a pseudo-terminal at the
' given port name, so the program opens it as its serial port, and answers as the unit: it sleeps
' until the wake-up byte (0x17) starts its loader, which announces "Ready to load" about once a
' second while idle (not with --silent). The loader answers each line that starts with ':' with
' ACK when it is a good Intel HEX record and NAK when it is not. After the end-of-file record it
' writes the records it accepted to the output file, answers with one more ACK (NAK when the file
' can't be written) and sleeps again. A download with no line for a few seconds is dropped.
' Usage: mono UnitStandIn.exe PORT OUTPUT-FILE [--silent]
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Module UnitStandIn
    Private Const O_RDWR As Integer = 2
    Private Const O_NOCTTY As Integer = &H100
    Private Const O_NONBLOCK As Integer = &H800
    Private Const ACK As Byte = 6
    Private Const NAK As Byte = 21
    Private Const WakeUp As Byte = 23
    Private Const DownloadTimeoutSeconds As Integer = 5

    Private Declare Function posix_openpt Lib "libc" (ByVal flags As Integer) As Integer
    Private Declare Function grantpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function unlockpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function ptsname Lib "libc" (ByVal fd As Integer) As IntPtr
    Private Declare Function open Lib "libc" (ByVal path As String, ByVal flags As Integer) As Integer
    Private Declare Function read Lib "libc" (ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
    Private Declare Function readlink Lib "libc" (ByVal path As String, ByVal buffer As Byte(), ByVal size As IntPtr) As IntPtr
    Private Declare Function unlink Lib "libc" (ByVal path As String) As Integer
    Private Declare Function symlink Lib "libc" (ByVal target As String, ByVal linkPath As String) As Integer

    Private Master As Integer
    Private Downloading As Boolean
    Private Awake As Boolean
    Private ReadOnly Accepted As New List(Of String)

    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: mono UnitStandIn.exe PORT OUTPUT-FILE [--silent]")
            Return 2
        End If
        Dim Silent As Boolean = args.Length > 2 AndAlso args(2) = "--silent"

        Master = posix_openpt(O_RDWR Or O_NOCTTY Or O_NONBLOCK)
        If Master < 0 OrElse grantpt(Master) <> 0 OrElse unlockpt(Master) <> 0 Then
            Console.Error.WriteLine("No pseudo-terminal could be opened.")
            Return 1
        End If
        Dim SlaveName As String = Marshal.PtrToStringAnsi(ptsname(Master))
        ' The slave side is held open here so that the line lives while the program closes and
        ' reopens the port.
        Dim Slave As Integer = open(SlaveName, O_RDWR Or O_NOCTTY)
        If readlink(args(0), New Byte(0) {}, New IntPtr(1)).ToInt64() >= 0 Then unlink(args(0))
        If Slave < 0 OrElse symlink(SlaveName, args(0)) <> 0 Then
            Console.Error.WriteLine("Cannot link " & args(0) & " to " & SlaveName & ".")
            Return 1
        End If
        Console.WriteLine(args(0) & " -> " & SlaveName)

        Dim Line As New StringBuilder
        Dim Buffer(255) As Byte
        Dim LastAnnounced, LastLine As DateTime
        Do
            Dim Count As Integer = CInt(read(Master, Buffer, New IntPtr(Buffer.Length)))
            For i As Integer = 0 To Count - 1
                If Buffer(i) = WakeUp Then
                    Awake = True
                    Downloading = False
                    Accepted.Clear()
                    LastAnnounced = Nothing
                ElseIf Buffer(i) = 13 Then
                    Answer(Line.ToString(), args(1))
                    Line.Clear()
                    LastLine = Now
                ElseIf Buffer(i) >= 32 Then
                    Line.Append(ChrW(Buffer(i)))
                End If
            Next
            If Downloading AndAlso (Now - LastLine).TotalSeconds > DownloadTimeoutSeconds Then
                Downloading = False
                Accepted.Clear()
            End If
            If Awake AndAlso Not Downloading AndAlso Not Silent AndAlso (Now - LastAnnounced).TotalSeconds >= 1 Then
                Send(Encoding.ASCII.GetBytes("Ready to load" & vbCrLf))
                LastAnnounced = Now
            End If
            If Count <= 0 Then Thread.Sleep(10)
        Loop
    End Function

    Private Sub Answer(ByVal record As String, ByVal outputFile As String)
        If Not record.StartsWith(":") Then Return
        Downloading = True
        If Not IsGoodRecord(record) Then
            Send({NAK})
            Return
        End If
        Accepted.Add(record)
        Send({ACK})
        If record.Substring(7, 2) = "01" Then
            ' End of file: the image is programmed, so the records are written and one more ACK
            ' tells the program so, or a NAK that they could not be.
            Try
                File.WriteAllLines(outputFile, Accepted)
                Send({ACK})
            Catch
                Send({NAK})
            End Try
            Accepted.Clear()
            Downloading = False
            Awake = False
        End If
    End Sub

    ''' <summary>
    ''' ":LLAAAATT data CC": LL data bytes after the address and type, and all bytes, checksum
    ''' included, sum to 0 modulo 256.
    ''' </summary>
    Private Function IsGoodRecord(ByVal record As String) As Boolean
        If record.Length < 11 OrElse record.Length Mod 2 = 0 Then Return False
        Dim Bytes((record.Length - 1) \ 2 - 1) As Integer
        For i As Integer = 0 To Bytes.Length - 1
            If Not Integer.TryParse(record.Substring(1 + 2 * i, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, Bytes(i)) Then Return False
        Next
        Dim Sum As Integer = 0
        For Each b As Integer In Bytes
            Sum += b
        Next
        Return Bytes.Length = Bytes(0) + 5 AndAlso Sum Mod 256 = 0
    End Function

    Private Sub Send(ByVal bytes As Byte())
        write(Master, bytes, New IntPtr(bytes.Length))
    End Sub
End Module
