' Sends a HEX-ASCII firmware file, one text record at a time, over a serial port to a device's
' loader, and shows progress on this form. The port list is filled on load, and choosing a port
' (re)creates the single shared COM_Port at 115200 8N1 with XOn/XOff. A download first wakes the
' loader with ConnectToProductLoader. Then each ":" record passes through ShowAddress, to update
' the address label, and Download1Line, which waits for the device's reply. At the end the code
' waits for a final ACK and offers to repeat. The Stop button only sets DownloadStopped, which the
' read loops notice because they call DoEvents.
Imports System.IO
Imports System.IO.Ports

Public Class frmMain

#Region " Constants "
    ''' <summary>
    ''' When True, Download1Line and ConnectToProductLoader report success at once without touching
    ''' the serial port.
    ''' </summary>
    Private Const DEBUG_WITHOUT_COMM As Boolean = False
    ''' <summary>
    ''' Combines two hex byte values into one 16-bit value (high * 256 + low); MULTIPLIER_2BYTE
    ''' shifts a 16-bit value up by 16 bits.
    ''' </summary>
    Private Const MULTIPLIER_1BYTE As Integer = 256
    Private Const MULTIPLIER_2BYTE As Integer = 65536
    ''' <summary>
    ''' Reply byte that accepts a line, the wake-up and the whole file; Download1Line also accepts
    ''' the value 65.
    ''' </summary>
    Private Const ACK As Integer = 6
    Private Const NAK As Integer = 21
    Private Const LoaderWakeupChar As Byte = 23  '0x17: Ctrl/W:  Causes C-spy to bring us out of Sleep status, and startup Loader
    ''' <summary>
    ''' Upper bound on ReadChar attempts in ConnectToProductLoader; every read counts, and each one
    ''' that times out costs about 200 ms.
    ''' </summary>
    Private Const WakeupRetryCount As Integer = 100000

#End Region

#Region " Public Variables "
    ''' <summary>
    ''' Name last applied by InitSerialPort, compared with cbPorts.Text to decide whether the port
    ''' must be recreated.
    ''' </summary>
    Public sSerialPortName As String
    ''' <summary>
    ''' Created lazily by InitSerialPort, shared by both transfer functions, and closed and disposed
    ''' by Quit.
    ''' </summary>
    Public COM_Port As SerialPort

#End Region

#Region " Private Variables "

    ''' <summary>
    ''' True only while btnDownload_Click is between its start and cleanup, so the Stop button has
    ''' an effect only then.
    ''' </summary>
    Private DownloadStarted As Boolean
    Private DownloadStopped As Boolean
    ''' <summary>
    ''' Holds the base already shifted into place by the last extended or segment record; it
    ''' persists across data records and is reset at each download pass.
    ''' </summary>
    Private AddrUpper2Bytes As Integer
    Private AddrLower2Bytes As Integer
    Private AddrAsNumber As Integer
    Private AddrAsHexString As String

    Private HEX_File As String

#End Region

#Region " Form Event Handlers "

    ''' <summary>
    ''' End terminates the application straight after the port is released, so no further form code
    ''' runs.
    ''' </summary>
    Private Sub btnQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQuit.Click
        If COM_Port IsNot Nothing Then
            COM_Port.Close()
            COM_Port.Dispose()
        End If
        End
    End Sub

    ''' <summary>
    ''' The label is cleared and repainted before the modal dialog opens; the chosen file arrives
    ''' through the FileOk handler.
    ''' </summary>
    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        lblFileName.Text = ""
        My.Application.DoEvents()

        OpenFileDialog1.DefaultExt = "hex"
        OpenFileDialog1.Multiselect = False
        OpenFileDialog1.Filter = "HEX-ASCII Files|*.hex"

        Call OpenFileDialog1.ShowDialog()

    End Sub

    ''' <summary>
    ''' FileOk is raised only when the user confirms a file, so cancelling leaves the label empty.
    ''' </summary>
    Private Sub OpenFileDialog1_FileOk(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        lblFileName.Text = OpenFileDialog1.FileName

        If (Not String.IsNullOrEmpty(lblFileName.Text)) Then
            btnDownload.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole download inside one handler and keeps the form responsive with DoEvents.
    ''' Unstructured handlers change as the steps proceed: PathError covers the open and connect
    ''' steps, FileReadError covers the send loop, and TimedOut covers the final wait. Every path
    ''' ends at EndOfRoutine, which can jump back to DOAGAIN for another pass.
    ''' </summary>
    Private Sub btnDownload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDownload.Click
        Dim ErrNbr As Integer
        Dim FileName As String
        Dim FileSize As Integer
        Dim fi As System.IO.FileInfo
        Dim bDownloadOk As Boolean
        Dim sFileData As String
        Dim NbrBytes As Integer = 0
        Dim ReplyChar As Integer
        Dim PercentDone As Integer
        Dim FileRdr As StreamReader
        Dim sFuncName As String = "btnDownload_Click"
        Dim ResponseFromMsgBox As DialogResult
        Dim DoOver As Boolean

        LogFile.LogMessage(sFuncName, "BEGIN: HEX file = " & HEX_File)

' Each repeat pass restarts here, so all UI and address state is reset again before the file is
' reopened.
DOAGAIN:

        DownloadStarted = True
        DownloadStopped = False
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True
        lblAddress.Text = "0000"
        btnDownload.Enabled = False
        btnDownload.Visible = False
        btnStopDownload.Enabled = True
        btnStopDownload.Visible = True
        bDownloadOk = True
        ' Clears any extended base left from a previous pass; otherwise the first data records
        ' would show the old upper address.
        AddrUpper2Bytes = 0
        lblDone.Visible = False
        My.Application.DoEvents()

        ' Errors in getting the file size, opening the reader or connecting go to PathError.
        On Error GoTo PathError
        ErrNbr = 0
        Err.Number = 0
        ' ******************************************************************************
        ' The download process reads the file one line at a time, and if the line starts
        '  with a colon (:) then it is sent to the unit.
        ' ******************************************************************************

        NbrBytes = 0

        FileName = lblFileName.Text

        LogFile.LogMessage(sFuncName, "BEGIN: FileName = " & FileName)
        ' The file's byte length is the denominator for the progress percentage.
        fi = My.Computer.FileSystem.GetFileInfo(FileName)

        FileSize = CInt(fi.Length)

        LogFile.LogMessage(sFuncName, "BEGIN: FileSize = " & FileSize.ToString)
        ' The reader is opened before connecting so that EndOfRoutine can close it on both the
        ' success and connect-failure paths.
        FileRdr = My.Computer.FileSystem.OpenTextFileReader(FileName)

        ' A failed or stopped connection skips the transfer, but cleanup still runs and the repeat
        ' question is still asked.
        If Not ConnectToProductLoader() Then
            GoTo EndOfRoutine
        End If

        ' From here on, a failing statement sets a positive ErrNbr and execution resumes at the
        ' following statement, which ends the loop.
        On Error GoTo FileReadError
        ' ******************************************************************************
        ' Read the firmware file line by line, starting at the beginning of the file.
        ' ******************************************************************************

        sFileData = FileRdr.ReadLine()

        ' Stops at end of file (ErrNbr -1), on a read error (positive ErrNbr), when a line is not
        ' acknowledged, or when Stop is clicked.
        While (ErrNbr = 0) And bDownloadOk And (DownloadStopped = False)

            ' Only records starting with ":" are sent and counted; blank lines and other text are
            ' read but skipped.
            If (sFileData.Length > 0 AndAlso sFileData.Substring(0, 1) = ":") Then
                ' Called before sending, so the label shows the address of the record being sent.
                ShowAddress(sFileData)
                bDownloadOk = Download1Line(sFileData)
                ' Example: a 43-character record adds 44 to NbrBytes; with a 4400-byte file the
                ' bar then moves by 1 percent.
                NbrBytes = NbrBytes + sFileData.Length + 1    'the 1 extra byte is for the Cr at the end of the line
                ' The multiplication happens before the division, so small files still give whole
                ' percentages; CInt rounds the result, e.g. 2200 of 4400 gives 50.
                PercentDone = CInt((100 * NbrBytes) / FileSize)
                ProgressBar1.Value = PercentDone
            End If

            ' ******************************************************************************
            ' Check to see if we have read all lines from the file yet.
            ' ******************************************************************************
            If FileRdr.EndOfStream Then
                ' The negative value ends the loop without counting as an error, because the final
                ' check accepts ErrNbr <= 0.
                ErrNbr = -1
            Else
                sFileData = FileRdr.ReadLine()
            End If
            ' Lets a Stop click and the progress bar repaint get processed between records.
            My.Application.DoEvents()
        End While

        ' ******************************************************************************
        ' We have completed sending the firmware, now wait for a 0x06 (ACK) byte from
        '  the unit, or a timeout error trap.
        ' ******************************************************************************

        On Error GoTo TimedOut

        COM_Port.ReadTimeout = 1000
        ' ErrNbr is normally -1 here after end of file, or 0 when the loop above ended for another
        ' reason. Either way this skips other characters until an ACK arrives. A wait of over 1 s
        ' jumps to TimedOut, which stores the positive error number that ends this loop and fails
        ' the check below.
        Do
            ReplyChar = COM_Port.ReadChar()
        Loop Until ((ReplyChar = ACK) Or (ErrNbr > 0))

        If bDownloadOk And (Not DownloadStopped) And (ErrNbr <= 0) Then    'The "<= 0" is correct
            lblDone.Visible = True
            ' Forces the bar to 100, because the byte count leaves out end-of-line bytes not
            ' counted per record and may stay below it.
            ProgressBar1.Value = 100
        Else
            ' One message covers a stop, a refused line, a read error and a missing final ACK.
            DisplayErrorMessage("Download did not finish successfully!")
            LogFile.LogMessage(sFuncName, "No response received from the unit. Download stopped.")
        End If

' Resume Next here means a failing cleanup step, such as closing a reader that was never opened,
' is skipped instead of raising.
EndOfRoutine:
        On Error Resume Next
        LogFile.LogMessage(sFuncName, "END: iErrNbr=" & ErrNbr.ToString + "    bDownloadOk=" & bDownloadOk.ToString + "    DownloadStopped=" & DownloadStopped.ToString)

        FileRdr.Close()

        ' Clearing the flags makes a later Stop click do nothing until the next download starts.
        DownloadStarted = False
        DownloadStopped = False

        btnDownload.Enabled = True
        btnDownload.Visible = True
        btnStopDownload.Enabled = False
        btnStopDownload.Visible = False

        My.Application.DoEvents()

        ' Yes restarts from DOAGAIN, which reads the file name from the label again, reopens it
        ' and reconnects to the loader.
        ResponseFromMsgBox = MessageBox.Show("Download this file again?", "Repeat", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        DoOver = (ResponseFromMsgBox = DialogResult.Yes)

        If DoOver Then
            GoTo DOAGAIN
        End If

        ' Keeps execution from falling into the error handlers below.
        Exit Sub

' A stop during the open or connect steps is cleaned up silently; other errors are shown and
' logged before cleanup.
PathError:
        If DownloadStopped Then
            Resume EndOfRoutine
        End If
        ErrNbr = Err.Number
        DisplayErrorMessage("Error #" & ErrNbr & " occurred trying to open the input file. " & Err.Description)

        LogFile.LogMessage(sFuncName, "File open error -- #" + Err.Number.ToString + " -- " + Err.Description)

        Resume EndOfRoutine

' Storing the positive error number makes the send loop end at its next test, because Resume Next
' returns into the loop body.
FileReadError:
        If DownloadStopped Then
            Resume Next
        End If
        ErrNbr = Err.Number
        DisplayErrorMessage("Error #" & ErrNbr & " occurred trying to read a line from the input file. " & Err.Description)

        LogFile.LogMessage(sFuncName, "File open error -- #" + Err.Number.ToString + " -- " + Err.Description)

        Resume Next

' The stored number is positive for a read timeout, so the ACK loop ends and the final check
' reports failure.
TimedOut:
        ErrNbr = Err.Number
        Resume Next

    End Sub

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Sends one record followed by a carriage return, then reads characters until the value ACK or
    ''' 65 arrives or a read times out. It returns True only on one of those replies. It requires a
    ''' selected port, and it creates or reopens COM_Port when needed, so it can run before any
    ''' explicit connection.
    ''' </summary>
    Public Function Download1Line(ByVal aLine As String) As Boolean
        Dim x, ErrNbr As Integer
        Dim bRetVal As Boolean
        Dim SaveCursor As Cursor
        Dim sFuncName As String = "Download1Line"

        ' No port selected: the message differs depending on whether the computer has any ports at
        ' all.
        If Me.cbPorts.SelectedIndex < 0 Then

            If Me.cbPorts.Items.Count > 0 Then

                DisplayErrorMessage("You must first pick a COM port to communicate through.")
            Else
                DisplayErrorMessage("Remember, no there are no COM ports on this computer through which to control the unit.")
            End If

            Return False

        End If

        bRetVal = False

        LogFile.LogMessage(sFuncName, "BEGIN: String to send = " & aLine)

        ' The wait cursor is restored at EndOfFunction on every path past this point.
        SaveCursor = Cursor.Current
        Cursor.Current = Cursors.WaitCursor

        LogFile.LogMessage(sFuncName, "Me.cbPorts.SelectedIndex = " & Me.cbPorts.SelectedIndex.ToString)
        LogFile.LogMessage(sFuncName, "Port Name = " & Me.sSerialPortName)

        If DEBUG_WITHOUT_COMM Then
            bRetVal = True
            GoTo EndOfFunction
        End If

        ' ******************************************************************************
        '  We have checks to assure the com port instance has been created.
        ' ******************************************************************************

        If IsNothing(Me.COM_Port) Then
            Me.InitSerialPort()
        End If

        ' ******************************************************************************
        '  Open the com port to the microcomputer for communication.
        ' ******************************************************************************

        If Not Me.COM_Port.IsOpen Then
            ' InitSerialPort already leaves a new port open; this covers a port that exists but
            ' has been closed.
            Me.COM_Port.Open()
        End If

        ' Leftover replies are discarded so that a late ACK from an earlier exchange cannot be
        ' taken as this line's reply.
        Me.COM_Port.DiscardInBuffer()
        Me.COM_Port.DiscardOutBuffer()
        Me.COM_Port.WriteTimeout = 1000

        Err.Number = 0
        ErrNbr = 0

        ' A write or read failure stores the error number, sets x to 0 and resumes, so the checks
        ' below see the failure.
        On Error GoTo SendError

        ' Each record ends with a carriage return only, matching the one extra byte per line
        ' counted in btnDownload_Click.
        COM_Port.Write(aLine)
        COM_Port.Write(vbCr)

        If ErrNbr = 0 Then
            COM_Port.ReadTimeout = 2000
            ' Any other characters are skipped; each read may wait up to 2 s, and a timeout ends
            ' the loop through SendError.
            Do
                x = COM_Port.ReadChar
            Loop Until ((x = ACK) Or (x = 65) Or (ErrNbr <> 0))

            If ((x = ACK) Or (x = 65)) And (ErrNbr = 0) Then
                bRetVal = True
            Else
                DisplayErrorMessage("No response received from the unit. Download stopped.")
                LogFile.LogMessage(sFuncName, "No response received from the unit. Download stopped.")
            End If
        Else
            DisplayErrorMessage("Unable to transmit line (" & aLine & ") on COM port. Download stopped.")
            LogFile.LogMessage(sFuncName, "Transmit error no. " & ErrNbr.ToString)
        End If

EndOfFunction:

        LogFile.LogMessage(sFuncName, "End, return value = " & bRetVal.ToString)

        Cursor.Current = SaveCursor

        Return bRetVal

SendError:
        ErrNbr = Err.Number
        LogFile.LogMessage(sFuncName, "Error trap, err no. = " & Err.Number.ToString)
        x = 0
        Resume Next

    End Function

    ''' <summary>
    ''' Sends the wake-up byte once, then reads up to WakeupRetryCount characters. It collects
    ''' printable text until the device sends ACK or text containing "ready to load", or the user
    ''' stops. It returns True only in the first two cases, and it opens the port the same way
    ''' Download1Line does.
    ''' </summary>
    Public Function ConnectToProductLoader() As Boolean
        Dim x, ErrNbr As Integer
        Dim bRetVal As Boolean
        Dim SaveCursor As Cursor
        Dim sFuncName As String = "ConnectToProductLoader"
        Dim sFromDevice As String
        Dim RetryCount As Integer

        ' ******************************************************************************

        If Me.cbPorts.SelectedIndex < 0 Then

            If Me.cbPorts.Items.Count > 0 Then

                DisplayErrorMessage("You must first pick a COM port to communicate through.")
            Else
                DisplayErrorMessage("Remember, no there are no COM ports on this computer through which to control the unit.")
            End If

            Return False

        End If

        ' ******************************************************************************

        bRetVal = False

        LogFile.LogMessage(sFuncName, "Begin")

        SaveCursor = Cursor.Current
        Cursor.Current = Cursors.WaitCursor

        LogFile.LogMessage(sFuncName, "Me.cbPorts.SelectedIndex = " & Me.cbPorts.SelectedIndex.ToString)
        LogFile.LogMessage(sFuncName, "Port Name = " & Me.sSerialPortName)

        If DEBUG_WITHOUT_COMM Then
            bRetVal = True
            GoTo EndOfFunction
        End If

        ' ******************************************************************************
        '  We have checks to assure the com port instance has been created.
        ' ******************************************************************************

        If IsNothing(Me.COM_Port) Then
            Me.InitSerialPort()
        End If

        ' ******************************************************************************
        '  Open the com port to the microcomputer for communication.
        ' ******************************************************************************

        If Not Me.COM_Port.IsOpen Then
            Me.COM_Port.Open()
        End If

        Me.COM_Port.DiscardInBuffer()
        Me.COM_Port.DiscardOutBuffer()
        Me.COM_Port.WriteTimeout = 1000

        ' Collects the device's printable output so the ready text can be matched and logged.
        sFromDevice = ""

        Err.Number = 0
        ErrNbr = 0
        On Error GoTo CommError
        RetryCount = WakeupRetryCount
        ' ******************************************************************************
        '  Wake the unit's loader, then read characters from the unit until it reports
        '   that it is ready to load (or sends an ACK), up to a total number of tries.
        ' ******************************************************************************
        COM_Port.WriteTimeout = 500
        ' The byte-array overload sends the raw byte, independent of the port's text Encoding.
        COM_Port.Write({LoaderWakeupChar}, 0, 1)
        ' A silent device makes each read time out after 200 ms; CommError sets x to 0 and the
        ' loop keeps trying until the retry count runs out.
        COM_Port.ReadTimeout = 200
        Do
            x = COM_Port.ReadChar()
            ' Keeps only characters from space to "z", so line breaks and control bytes do not
            ' interrupt the phrase being matched.
            If (x >= 32) And (x <= 122) Then
                sFromDevice = sFromDevice & Chr(x)
            End If

            ' The match is case-insensitive and may sit anywhere in the text, e.g. "Loader Ready
            ' To Load" succeeds; x is set to ACK only to end the loop.
            If sFromDevice.ToLower.IndexOf("ready to load") >= 0 Then
                x = ACK
            End If
            ' Successful reads also use up tries, so a device that keeps talking without the
            ' phrase still ends the loop.
            RetryCount = RetryCount - 1
            My.Application.DoEvents()
        Loop Until (x = ACK) Or (RetryCount <= 0) Or (Me.DownloadStopped = True)

        LogFile.LogMessage(sFuncName, "String from Device = " & sFromDevice)

        ' A stop or exhausted retries without ACK both take the failure message.
        If (x = ACK) Then
            bRetVal = True
        Else
            DisplayErrorMessage("No response received from the unit. Download stopped.")
            LogFile.LogMessage(sFuncName, "No response received from the unit. Download stopped.")
        End If

EndOfFunction:

        LogFile.LogMessage(sFuncName, "End, return value = " & bRetVal.ToString)

        Cursor.Current = SaveCursor

        Return bRetVal

CommError:
        ErrNbr = Err.Number
        LogFile.LogMessage(sFuncName, "Error #" & Err.Number.ToString & " -- " & Err.Description)
        x = 0
        Resume Next

    End Function

    ''' <summary>
    ''' Reads a record laid out as ":LLAAAATT" plus data (Intel HEX), from the type at positions
    ''' 7-8. A data record (type 0) takes its 16-bit address field as the low part. Types 2 and 4
    ''' replace the stored base from the first data word. Types 3 and 5 take a 32-bit value from the
    ''' data. Type 1 leaves both parts unchanged. The sum is shown in hex.
    ''' </summary>
    Private Sub ShowAddress(ByVal aLine As String)
        Dim RecordType As Integer

        ' A ":" line shorter than nine characters throws here; in btnDownload_Click that error
        ' goes to FileReadError.
        RecordType = HexAscToNumber(aLine.Substring(7, 2))
        Select Case RecordType

            Case 0
                AddrLower2Bytes = MULTIPLIER_1BYTE * Me.HexAscToNumber(aLine.Substring(3, 2)) + Me.HexAscToNumber(aLine.Substring(5, 2))

            Case 1

            Case 2, 4
                AddrLower2Bytes = MULTIPLIER_1BYTE * Me.HexAscToNumber(aLine.Substring(3, 2)) + Me.HexAscToNumber(aLine.Substring(5, 2))
                ' Example: ":020000040800F2" gives AddrUpper2Bytes = &H0800 * 65536 = &H08000000,
                ' and a following ":10010000..." data record then shows 8000100. A type 2 segment
                ' moves up 4 bits instead: ":020000021000EC" gives &H1000 * 16 = &H10000.
                AddrUpper2Bytes = MULTIPLIER_1BYTE * Me.HexAscToNumber(aLine.Substring(9, 2)) + Me.HexAscToNumber(aLine.Substring(11, 2))
                AddrUpper2Bytes = If(RecordType = 2, 16, MULTIPLIER_2BYTE) * AddrUpper2Bytes

            Case 3, 5
                AddrLower2Bytes = MULTIPLIER_1BYTE * Me.HexAscToNumber(aLine.Substring(13, 2)) + Me.HexAscToNumber(aLine.Substring(15, 2))
                AddrUpper2Bytes = MULTIPLIER_1BYTE * Me.HexAscToNumber(aLine.Substring(9, 2)) + Me.HexAscToNumber(aLine.Substring(11, 2))
                ' Example: data "08000131" gives upper &H0800 * 65536 = &H08000000 and lower
                ' &H0131, shown as 8000131.
                AddrUpper2Bytes = MULTIPLIER_2BYTE * AddrUpper2Bytes
        End Select

        AddrAsNumber = AddrUpper2Bytes + AddrLower2Bytes
        AddrAsHexString = NumberToHexString(AddrAsNumber)
        Me.lblAddress.Text = AddrAsHexString

    End Sub

    ''' <summary>
    ''' Pads with leading zeros to at least desired_length and never truncates: 255 gives "00FF",
    ''' and &amp;H08000100 keeps all seven digits.
    ''' </summary>
    Private Function NumberToHexString(ByVal nbr As Integer, Optional ByVal desired_length As Integer = 4) As String
        Dim sHex As String

        sHex = Format(nbr, "X")

        While sHex.Length < desired_length
            sHex = "0" & sHex
        End While

        Return sHex
    End Function

    ''' <summary>
    ''' Converts hex text digit by digit with no validation: "F2" gives 15 * 16 + 2 = 242, and a
    ''' non-hex character yields a wrong digit value rather than an error.
    ''' </summary>
    Private Function HexAscToNumber(ByRef hex As String) As Integer
        Dim nbr As Integer = 0
        Dim ascCode As Integer
        Dim digit As Char
        For Each digit In hex
            ascCode = Asc(digit)
            If ascCode <= Asc("9"c) Then
                ascCode -= Asc("0"c)
            ElseIf ascCode >= Asc("a"c) Then
                ' Lower-case letters map from "a" = 10, e.g. "c" (99) becomes 99 - 87 = 12.
                ascCode -= Asc("a"c) - 10
            Else
                ascCode -= Asc("A"c) - 10
            End If
            nbr = nbr * 16 + ascCode
        Next
        Return nbr
    End Function

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sFuncName As String = "frmMain_Load"

        LogFile.bTraceIsOn = False

        LogFile.LogMessage(sFuncName, "Version = " & My.Application.Info.Version.ToString)
        LogFile.LogMessage(sFuncName, "App Directory = " & My.Application.Info.DirectoryPath)

        AddrAsHexString = NumberToHexString(0, 4)
        Me.lblAddress.Text = NumberToHexString(0, 4)
        lblDone.Visible = False
        btnDownload.Enabled = False
        btnDownload.Visible = True

        btnStopDownload.Enabled = False
        btnStopDownload.Visible = False

        ' The Stop button is placed exactly over the Download button, and the two swap visibility
        ' during a transfer.
        btnStopDownload.Left = btnDownload.Left
        btnStopDownload.Top = btnDownload.Top

        ProgressBar1.Value = 0

        DownloadStarted = False
        DownloadStopped = False

        ' Selecting the first port changes cbPorts.Text, which raises TextChanged and so opens
        ' that port through InitSerialPort.
        Me.InitPortList()

    End Sub

    ''' <summary>
    ''' Takes the port name from cbPorts.Text. It creates a port only when none exists or the name
    ''' has changed, disposing the old one first. A newly created port is configured and left open
    ''' with empty buffers, while an unchanged name leaves the existing port exactly as it is.
    ''' </summary>
    Public Sub InitSerialPort()
        Dim bComPortIsNew As Boolean
        Dim sOldName As String
        Dim sFuncName As String = "InitSerialPort"

        LogFile.LogMessage(sFuncName, "Begin")

        bComPortIsNew = False
        sOldName = Me.sSerialPortName
        Me.sSerialPortName = Me.cbPorts.Text

        LogFile.LogMessage(sFuncName, "Old Port Name = |" & sOldName & "|")
        LogFile.LogMessage(sFuncName, "New Port Name = |" & Me.sSerialPortName & "|")

        If IsNothing(Me.COM_Port) Then
            ' OpenSerialPort returns a port that is already open, which is why the new port is
            ' closed again before being configured.
            Me.COM_Port = My.Computer.Ports.OpenSerialPort(Me.sSerialPortName)
            sOldName = Me.sSerialPortName
            bComPortIsNew = True
        Else
            If sOldName <> Me.sSerialPortName Then
                Me.COM_Port.Close()
                Me.COM_Port.Dispose()
                Me.COM_Port = My.Computer.Ports.OpenSerialPort(Me.sSerialPortName)
                sOldName = Me.sSerialPortName
                bComPortIsNew = True
            Else
                bComPortIsNew = False
            End If
        End If

        ' ******************************************************************************
        '  If we have created a new com port instance, set some defaults.
        ' ******************************************************************************

        If bComPortIsNew Then

            ' ReadBufferSize cannot be changed while the port is open, so the port is closed first
            ' and reopened after configuration.
            Me.COM_Port.Close()

            Me.COM_Port.ReadBufferSize = 1024
            Me.COM_Port.Handshake = Handshake.XOnXOff
            ' Type.GetType("Mono.Runtime") returns an object only under Mono, so DiscardNull is
            ' set only on other runtimes.
            If Type.GetType("Mono.Runtime") Is Nothing Then Me.COM_Port.DiscardNull = True
            Me.COM_Port.BaudRate = 115200
            Me.COM_Port.DataBits = 8
            Me.COM_Port.Parity = Parity.None
            Me.COM_Port.StopBits = StopBits.One
            Me.COM_Port.Encoding = System.Text.Encoding.ASCII

            Me.COM_Port.Open()
            Me.COM_Port.DiscardInBuffer()
            Me.COM_Port.DiscardOutBuffer()

        End If

EndOfFunction:
        LogFile.LogMessage(sFuncName, "bComPortIsNew = " & bComPortIsNew.ToString)
        LogFile.LogMessage(sFuncName, "End")

    End Sub

    ''' <summary>
    ''' The dialog is modal, so a message raised during a download pauses the transfer until it is
    ''' dismissed.
    ''' </summary>
    Public Sub DisplayErrorMessage(ByVal msg As String)

        MessageBox.Show(msg, "Oops!", MessageBoxButtons.OK, MessageBoxIcon.Error)

    End Sub

    Public Sub DisplayInfoMessage(ByVal title As String, ByVal msg As String)

        MessageBox.Show(msg, title, MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    ''' <summary>
    ''' Fires on every selection or typed change, but InitSerialPort recreates the port only when
    ''' the name really differs.
    ''' </summary>
    Private Sub cbPorts_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbPorts.TextChanged
        Me.InitSerialPort()
    End Sub

    ''' <summary>
    ''' Rebuilds the drop-down from the computer's serial port names, briefly opening and closing
    ''' each port as it is listed, then selects the first one.
    ''' </summary>
    Private Sub InitPortList()
        Dim x As Integer
        Dim s As String
        Dim TempPort As SerialPort
        Dim sFuncName As String = "InitPortList"

        LogFile.LogMessage(sFuncName, "Begin")

        ' ******************************************************************************
        ' Start by clearing the combobox containing the list of available com ports.
        ' ******************************************************************************

        Me.cbPorts.Items.Clear()
        ' Starts at -1 so the first logged port index is 0.
        x = -1

        ' ******************************************************************************
        '  Iterate though the ports on this computer, opening each one and then adding
        '  each one to the serial port drop-down box.
        ' ******************************************************************************

        For Each s In My.Computer.Ports.SerialPortNames
            x = x + 1
            TempPort = My.Computer.Ports.OpenSerialPort(s)
            LogFile.LogMessage(sFuncName, " " & x.ToString & "  " & s)
            TempPort.Close()
            Me.cbPorts.Items.Add(s)
        Next
        ' ******************************************************************************
        '  Select the first serial port item if any ports were found
        ' ******************************************************************************

        If Me.cbPorts.Items.Count > 0 Then
            ' This assignment raises TextChanged, which makes InitSerialPort open the selected
            ' port.
            Me.cbPorts.SelectedIndex = 0
        Else
            DisplayErrorMessage("No serial ports available on this computer. No product control will be performed.")
            LogFile.LogMessage(sFuncName, "No serial ports available on this computer.")
        End If

EndOfFunction:
        LogFile.LogMessage(sFuncName, "End")
    End Sub

    ''' <summary>
    ''' A click while no download runs is ignored; during a download the polling loops see the flag
    ''' after their next DoEvents.
    ''' </summary>
    Private Sub btnStopDownload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStopDownload.Click
        If DownloadStarted Then
            DownloadStopped = True
        End If
    End Sub

#End Region


End Class
