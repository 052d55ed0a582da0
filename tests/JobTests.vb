Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports Firmware_Download
Imports Xunit

''' <summary>
''' One test a job of the program, and the error paths they rest on: frmMain is shown as the
''' program shows it, its buttons are clicked, and the unit's stand-in (stubs/UnitStandIn.vb) is
''' on the other end of the serial line. A WinForms timer answers the modal boxes and dialogs.
''' Run under xvfb-run with stubs' modemlines.so preloaded (see README.md).
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Tick records each box's text in Shown, and the tests compare Shown with these texts exactly.
    ''' The default Answer replies No only to RepeatQuestion, so each download ends at that question
    ''' instead of starting again.
    ''' </summary>
    Private Const RepeatQuestion As String = "Download this file again?"
    Private Const NoResponse As String = "No response received from the unit. Download stopped."
    Private Const NotFinished As String = "Download did not finish successfully!"

    ''' <summary>An extended linear address record (08000000), two data records and the end.</summary>
    Private Shared ReadOnly HexLines As String() = {":020000040800F2", ":100100000102030405060708090A0B0C0D0E0F1067", ":04011000AABBCCDDDD", ":00000001FF"}

    ''' <summary>
    ''' UnitStandIn.exe and FirmwareDownload.exe are started from the folder the test assembly runs
    ''' in.
    ''' </summary>
    Private ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' The folder is created when the class is built, and all tests share it. CreateDirectory does
    ''' not fail when the folder already exists.
    ''' </summary>
    Private ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "FirmwareDownload.Tests")).FullName
    ''' <summary>
    ''' StartUnit fills Units and Ports together, so Dispose can kill each unit process and delete
    ''' each port link it made.
    ''' </summary>
    Private ReadOnly Units As New List(Of Process)
    Private ReadOnly Ports As New List(Of String)
    ''' <summary>
    ''' This is a WinForms timer, so it ticks on the UI thread while a modal box's message loop
    ''' runs. That is how the boxes shown during PerformClick get answered.
    ''' </summary>
    Private ReadOnly Ticker As New Timer With {.Interval = 100}
    Private ReadOnly Shown As New List(Of String)
    ''' <summary>
    ''' The deadline is fixed when the class is built. After 30 s Tick clicks Stop, so a download
    ''' that hangs can't block PerformClick forever.
    ''' </summary>
    Private ReadOnly Deadline As DateTime = Now.AddSeconds(30)   ' a download still going then is stopped
    ''' <summary>
    ''' A test may replace this. By default it answers No to the repeat question and OK to every
    ''' other box.
    ''' </summary>
    Private Answer As Func(Of String, DialogResult) = Function(text) If(text = RepeatQuestion, DialogResult.No, DialogResult.OK)
    ''' <summary>
    ''' OnTick runs on every tick after the boxes are answered, for tests that must act in the
    ''' middle of a download.
    ''' </summary>
    Private OnTick As Action
    ''' <summary>
    ''' When Chosen is Nothing, Tick cancels the open-file dialog; otherwise it accepts the dialog.
    ''' </summary>
    Private Chosen As String
    Private MainForm As frmMain

    ''' <summary>
    ''' The received file is named after the last part of the port. For example, "/dev/ttyACM0"
    ''' gives "ttyACM0.received" in Work. It is deleted first, so a file left by an earlier test
    ''' can't satisfy the file checks.
    ''' </summary>
    Private Function StartUnit(ByVal port As String, Optional ByVal silent As Boolean = False) As String
        Dim Received As String = Path.Combine(Work, Path.GetFileName(port) & ".received")
        File.Delete(Received)
        ' The arguments follow UnitStandIn's usage: quoted exe path, port, quoted output path,
        ' then " --silent" if asked for.
        Dim Unit As Process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""{3}", Path.Combine(Here, "UnitStandIn.exe"), port, Received, If(silent, " --silent", ""))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Units.Add(Unit)
        Ports.Add(port)
        ' UnitStandIn prints its first line only after the symlink exists. Waiting for that line
        ' keeps frmMain from listing the ports before the new port is there.
        Unit.StandardOutput.ReadLine()   ' the stand-in names its line once the port is linked
        Return Received
    End Function

    ''' <summary>
    ''' Tick reads MainForm, so the form is created before the timer starts.
    ''' </summary>
    Private Sub ShowForm()
        MainForm = New frmMain
        MainForm.Show()
        AddHandler Ticker.Tick, AddressOf Tick
        Ticker.Start()
    End Sub

    ''' <summary>Answers each message box (Mono's are forms) and the open-file dialog.</summary>
    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' The open forms are copied to an array first, because answering a box closes it and
        ' changes OpenForms during the loop.
        For Each Open As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            ' Message boxes in Mono are forms that keep their text in the private field
            ' msgbox_text. For other forms the field is missing, and ?. leaves Text Nothing.
            Dim Text As Object = Open.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(Open)
            If Text IsNot Nothing Then
                ' Only boxes still at None are answered. Otherwise a box would be recorded again
                ' on each tick until it has closed.
                If Open.DialogResult = DialogResult.None Then
                    Shown.Add(CStr(Text))
                    Open.DialogResult = Answer(CStr(Text))
                End If
            ElseIf Open IsNot MainForm AndAlso Open.Visible Then
                ' Any other visible form is taken to be the open-file dialog. Its Cancel or Accept
                ' button is clicked depending on Chosen.
                If Chosen Is Nothing Then Open.CancelButton.PerformClick() Else Open.AcceptButton.PerformClick()
            End If
        Next
        ' Stop is clicked only while its button is visible, which the tests treat as a download in
        ' progress.
        If Now > Deadline AndAlso MainForm.btnStopDownload.Visible Then MainForm.btnStopDownload.PerformClick()
        OnTick?.Invoke()
    End Sub

    Private Sub Browse(ByVal file As String)
        Chosen = file
        ' The name is set before the click, so the accepted dialog returns it. Nothing becomes an
        ' empty name, and Tick then cancels the dialog.
        MainForm.OpenFileDialog1.FileName = If(file, "")
        MainForm.btnBrowse.PerformClick()
    End Sub

    ''' <summary>
    ''' Lines are joined with CRLF and end with one, and the full path is returned for Browse.
    ''' </summary>
    Private Function WriteHex(ByVal name As String, ByVal ParamArray lines As String()) As String
        Dim FilePath As String = Path.Combine(Work, name)
        File.WriteAllText(FilePath, String.Join(vbCrLf, lines) & vbCrLf)
        Return FilePath
    End Function

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it afterwards. The port is closed
    ''' before the form is disposed, and the unit processes are killed, because their read loops
    ''' never end by themselves.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
        If MainForm IsNot Nothing Then
            MainForm.COM_Port?.Close()
            MainForm.Dispose()
        End If
        For Each Unit As Process In Units
            Unit.Kill()
            Unit.WaitForExit()
        Next
        Ports.ForEach(AddressOf File.Delete)
    End Sub

    <Fact>
    Public Sub StartListsThePortsSortedAndOpensTheFirst()
        StartUnit("/dev/ttyACM0")
        ShowForm()

        Dim Listed As String() = MainForm.cbPorts.Items.Cast(Of String)().ToArray()
        ' The expected list is the system's port names sorted by the current culture.
        Assert.Equal(IO.Ports.SerialPort.GetPortNames().OrderBy(Function(p) p, StringComparer.CurrentCulture), Listed)
        Assert.Equal("/dev/ttyACM0", MainForm.cbPorts.Text)
        Assert.Equal("/dev/ttyACM0", MainForm.COM_Port.PortName)
        Assert.True(MainForm.COM_Port.IsOpen)
        Assert.Equal(115200, MainForm.COM_Port.BaudRate)
        Assert.Equal("0000", MainForm.lblAddress.Text)
        Assert.False(MainForm.btnDownload.Enabled)
        Assert.Empty(Shown)
    End Sub

    <Fact>
    Public Sub BrowseShowsTheFileAndEnablesDownload()
        StartUnit("/dev/ttyACM0")
        ShowForm()

        Browse(WriteHex("browse.hex", HexLines))

        Assert.Equal(Path.Combine(Work, "browse.hex"), MainForm.lblFileName.Text)
        Assert.True(MainForm.btnDownload.Enabled)
    End Sub

    <Fact>
    Public Sub DownloadSendsEveryRecordAndEndsDone()
        Dim Received As String = StartUnit("/dev/ttyACM0")
        ShowForm()
        Browse(WriteHex("download.hex", HexLines))

        ' The asserts follow the click directly, so the whole download must run inside the click,
        ' with Tick answering its boxes.
        MainForm.btnDownload.PerformClick()

        Assert.Equal(HexLines, File.ReadAllLines(Received))
        Assert.True(MainForm.lblDone.Visible)
        Assert.Equal(100, MainForm.ProgressBar1.Value)
        ' Worked example: the type 4 record's data 0800 becomes the upper address 08000000, and
        ' the last record's address 0110 gives 08000110. It is shown in hex without leading zeros.
        Assert.Equal("8000110", MainForm.lblAddress.Text)   ' 08000000 from the type 4 record plus 0110
        Assert.Equal({RepeatQuestion}, Shown)
        Assert.True(MainForm.btnDownload.Visible AndAlso MainForm.btnDownload.Enabled)
    End Sub

    <Fact>
    Public Sub YesToRepeatDownloadsTheFileAgain()
        Dim Received As String = StartUnit("/dev/ttyACM0")
        ShowForm()
        Browse(WriteHex("repeat.hex", HexLines))
        ' Tick adds the text to Shown before calling Answer, so the first question sees Count 1
        ' and gets Yes, and the second sees 2 and gets No. The received file exists at the end
        ' only if the second download wrote it.
        Answer = Function(text)
                     If Shown.Count > 1 Then Return DialogResult.No
                     File.Delete(Received)   ' so that only the second download can write it again
                     Return DialogResult.Yes
                 End Function

        MainForm.btnDownload.PerformClick()

        Assert.Equal({RepeatQuestion, RepeatQuestion}, Shown)
        Assert.Equal(HexLines, File.ReadAllLines(Received))
        Assert.True(MainForm.lblDone.Visible)
    End Sub

    <Fact>
    Public Sub StopEndsTheWaitForASilentUnit()
        ' A silent unit never sends "Ready to load", so the wait lasts until OnTick clicks Stop
        ' after 2 s.
        StartUnit("/dev/ttyACM0", silent:=True)
        ShowForm()
        Browse(WriteHex("stop.hex", HexLines))
        Dim Clicked As DateTime = Now.AddSeconds(2)
        OnTick = Sub()
                     If Now > Clicked AndAlso MainForm.btnStopDownload.Visible Then MainForm.btnStopDownload.PerformClick()
                 End Sub

        MainForm.btnDownload.PerformClick()

        Assert.True(Now > Clicked)
        Assert.Equal({NoResponse, RepeatQuestion}, Shown)
        Assert.True(MainForm.btnDownload.Visible AndAlso MainForm.btnDownload.Enabled)
        Assert.False(MainForm.btnStopDownload.Visible)
        Assert.False(MainForm.lblDone.Visible)
    End Sub

    <Fact>
    Public Sub PickingAnotherPortReopensTheLineOnIt()
        Dim First As String = StartUnit("/dev/ttyACM0")
        Dim Second As String = StartUnit("/dev/ttyACM1")
        ShowForm()
        ' The old SerialPort object is kept so the test can check that it was closed after the
        ' switch.
        Dim Before As IO.Ports.SerialPort = MainForm.COM_Port

        MainForm.cbPorts.SelectedItem = "/dev/ttyACM1"

        Assert.False(Before.IsOpen)
        Assert.Equal("/dev/ttyACM1", MainForm.COM_Port.PortName)
        Assert.True(MainForm.COM_Port.IsOpen)
        Browse(WriteHex("pick.hex", HexLines))
        MainForm.btnDownload.PerformClick()
        Assert.Equal(HexLines, File.ReadAllLines(Second))
        ' Only the second unit receives the download. StartUnit deleted the first unit's file, so
        ' it must still be missing.
        Assert.False(File.Exists(First))
    End Sub

    <Fact>
    Public Sub QuitEndsTheProgram()
        StartUnit("/dev/ttyACM0")
        ' The program runs as a separate process, because Quit ending it would otherwise end the
        ' test run.
        Dim Program As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Here, "FirmwareDownload.exe") & """") With {.UseShellExecute = False})
        Try
            ' The --sync option waits until the window is visible, and the first window id printed
            ' is used.
            Dim Window As String = Run("search --sync --onlyvisible --name ""Firmware Download""").Split(CChar(vbLf))(0)
            Dim Size As String() = Run("getwindowgeometry " & Window).Split({"Geometry: "}, StringSplitOptions.None)(1).Trim().Split("x"c)
            ' This form is only measured. The centre of Quit is scaled from client size to window
            ' size. For example, with Left 300, Width 80, client width 400 and window width 800, x
            ' = (300+40)*800/400 = 680.
            Dim Layout As New frmMain   ' where Quit stands in the client area, scaled to the window
            Dim Quit As Rectangle = Layout.btnQuit.Bounds
            Run(String.Format("mousemove --window {0} {1} {2} click 1", Window,
                              CInt((Quit.Left + Quit.Width \ 2) * CInt(Size(0)) / Layout.ClientSize.Width),
                              CInt((Quit.Top + Quit.Height \ 2) * CInt(Size(1)) / Layout.ClientSize.Height)))

            ' If the program has not exited, the Finally block kills it so it does not outlive a
            ' failed test.
            Assert.True(Program.WaitForExit(10000))
        Finally
            If Not Program.HasExited Then Program.Kill()
        End Try
    End Sub

    Private Shared Function Run(ByVal xdotoolArgs As String) As String
        Dim Tool As Process = Process.Start(New ProcessStartInfo("xdotool", xdotoolArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The output is read to the end before waiting, so a full pipe can't hold xdotool back.
        Dim Output As String = Tool.StandardOutput.ReadToEnd()
        Tool.WaitForExit()
        Return Output
    End Function

    <Fact>
    Public Sub DownloadErrorsEndTheDownloadWithTheirMessages()
        Dim Received As String = StartUnit("/dev/ttyACM0")
        ShowForm()

        ' The unit refuses a record whose checksum is wrong, and the download stops there.
        Browse(WriteHex("bad.hex", HexLines(0), ":100100000102030405060708090A0B0C0D0E0F1068", HexLines(3)))
        ' The bad record's checksum is 68 instead of 67, so its bytes sum to 1 modulo 256 and the
        ' unit replies NAK. The end record is never accepted, so no output file is written.
        MainForm.btnDownload.PerformClick()
        Assert.Equal({NoResponse, NotFinished, RepeatQuestion}, Shown)
        Assert.False(MainForm.lblDone.Visible)
        Assert.False(File.Exists(Received))

        ' Browse cancelled leaves no file name, which can't be opened.
        Shown.Clear()
        ' Browse with Nothing cancels the dialog, so Download runs with an empty file name.
        Browse(Nothing)
        MainForm.btnDownload.PerformClick()
        Assert.Equal(2, Shown.Count)
        Assert.Contains("occurred trying to open the input file", Shown(0))
        Assert.Equal(RepeatQuestion, Shown(1))
        Assert.True(MainForm.btnDownload.Visible)

        ' The unit refuses the image it can't program (its stand-in can't write the output file).
        Shown.Clear()
        ' A directory at the received path makes File.WriteAllLines throw, so the unit replies NAK
        ' after the end record. It is removed straight after the click, because File.Delete in a
        ' later StartUnit would throw on a directory.
        Directory.CreateDirectory(Received)
        Browse(WriteHex("refused.hex", HexLines))
        MainForm.btnDownload.PerformClick()
        Directory.Delete(Received)
        Assert.Equal({NotFinished, RepeatQuestion}, Shown)
        Assert.False(MainForm.lblDone.Visible)
    End Sub
End Class
