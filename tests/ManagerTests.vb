Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports ET199ComLib
Imports Microsoft.Win32
Imports NUnit.Framework
Imports USBVidPid
Imports UseManager

<TestFixture>
Public Class ManagerTests
    ''' <summary>
    ''' The registration record lives under this current-user key as the binary value "UserName",
    ''' which StoredRecord and StoreRecord read and write.
    ''' </summary>
    Const RecordPath As String = "Software\EVLENOR\EVLENOR.INI\User"
    ''' <summary>
    ''' The text the export writes before its hex bytes. Test 626 compares the whole file, so the
    ''' space after the closing bracket must stay.
    ''' </summary>
    Const RegHead As String = "Windows Registry Editor Version 5.00" & vbCrLf & vbCrLf & "[HKEY_CURRENT_USER\Software\EVLENOR\EVLENOR.INI\User] " & vbCrLf & """UserName""=hex:"
    Const WM_CLOSE As Integer = &H10
    ''' <summary>
    ''' Windows message and wParam codes that Receive hands to WndProc, as the system would send
    ''' them.
    ''' </summary>
    Const WM_DEVICECHANGE As Integer = &H219
    Const DBT_DEVICEARRIVAL As Integer = &H8000
    Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004

    Private manager As Manager
    Private folder As String

    ''' <summary>Manager as a program's window, which receives the device messages.</summary>
    Private Class DeviceWindow
        Inherits Manager

        ''' <summary>
        ''' WndProc is protected, so only a derived class can feed it a message. Reading Handle
        ''' creates the window handle if there is none yet.
        ''' </summary>
        Public Sub Receive(ByVal msg As Integer, ByVal wParam As Integer)
            Dim m As Message = Message.Create(Handle, msg, New IntPtr(wParam), IntPtr.Zero)
            WndProc(m)
        End Sub
    End Class

    <SetUp>
    Public Sub SetUp()
        ' Removes the whole record tree so no test sees another's record; False means a missing
        ' tree is not an error.
        Registry.CurrentUser.DeleteSubKeyTree("Software\EVLENOR", False)
        ' Passing Nothing takes off any program an earlier test placed. Execute then refuses until
        ' a test places 0001 (Systemknow), 0008 (SystemCheck) or 0023 (SystemChkDT).
        For Each fileId As String In {"0001", "0008", "0023"}
            ET199Class.PlaceProgram(fileId, Nothing)
        Next
        ' Plugged is shared, so an unplugged key would otherwise leak into the next test.
        USB.Plugged = True
        ' A fresh random folder holds each test's export and import files, and TearDown deletes it
        ' with its contents.
        folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        ' The Manager is built only after the key is plugged in and its programs are cleared, so
        ' its constructor finds the key present.
        manager = New Manager()
    End Sub

    <TearDown>
    Public Sub TearDown()
        manager.Dispose()
        USB.Plugged = True
        Directory.Delete(folder, True)
        Registry.CurrentUser.DeleteSubKeyTree("Software\EVLENOR", False)
    End Sub

    Private Shared Function StoredRecord() As Byte()
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(RecordPath)
        ' Gives Nothing when the key does not exist, which test 491 relies on.
        Return If(key Is Nothing, Nothing, CType(key.GetValue("UserName"), Byte()))
    End Function

    Private Shared Sub StoreRecord(ByVal record() As Byte)
        Registry.CurrentUser.CreateSubKey(RecordPath).SetValue("UserName", record, RegistryValueKind.Binary)
    End Sub

    Private Function WithCrc(ByVal data() As Byte) As Byte()
        Dim result() As Byte = Nothing
        ' CRC16 fills result with data followed by two CRC bytes.
        manager.CRC16(data, result)
        Return result
    End Function

    ''' <summary>The payload header for this machine: random, key ID, CPU, MAC and disk lengths, FF.</summary>
    Private Function MachineHeader() As Byte()
        ' The layout is the random-byte count 16, the key ID length 8, the CPU, MAC and disk ID
        ' lengths, then FF. For example, a 16-digit CPUID and a 12-digit MAC give {16, 8, 16, 12,
        ' n, FF}.
        Return New Byte() {16, 8, manager.GetCPUID(0).Length, manager.GetMAC(0).Length, manager.GetHardDriveID(0).Length, &HFF}
    End Function

    Private Function ClickButton(ByVal caption As String, ByVal file As String) As List(Of String)
        ' Show creates the buttons' handles before PerformClick.
        manager.Show()
        ' The answering timer starts before the click, and its ticks run in the modal dialog's
        ' message loop. Using stops the timer, but the returned Messages list stays filled.
        Using answer As New DialogAnswer(file)
            manager.Controls.OfType(Of Button)().Single(Function(b) b.Text = caption).PerformClick()
            Return answer.Messages
        End Using
    End Function

    <Test>
    Public Sub ConstructionOpensTheKey()
        Assert.That(manager.KeyReady, [Is].True)
        Assert.That(manager.myinfo.Ready, [Is].True)
    End Sub

    <Test>
    Public Sub ConstructionGoesOnWithoutAKey()
        ' The second Manager is built while the key is away, and its construction must not throw.
        USB.Plugged = False
        Using window As New Manager()
            Assert.That(window.KeyReady, [Is].False)
            Assert.That(window.myinfo.Ready, [Is].False)
        End Using
    End Sub

    <Test>
    Public Sub IskeyRaisesNoDevOnlyWhenTheKeyIsAway()
        Dim raised As Integer = 0
        AddHandler manager.NoDev, Sub() raised += 1
        manager.iskey()
        Assert.That(raised, [Is].EqualTo(0))
        USB.Plugged = False
        manager.iskey()
        Assert.That(raised, [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub SystemknowRegistersThisMachine()
        Dim payload() As Byte = Nothing
        ' 128 different bytes from 32 to 159, so the stored record and data catch any reordering
        ' or loss.
        Dim reply() As Byte = Enumerable.Range(32, 128).Select(Function(i) CByte(i)).ToArray()
        ET199Class.PlaceProgram("0001", Function(input)
                                            payload = input
                                            Return reply
                                        End Function)
        manager.Systemknow()
        Dim ids() As Byte = Encoding.ASCII.GetBytes(manager.GetCPUID(0) & manager.GetMAC(0) & manager.GetHardDriveID(0))
        Assert.That(payload.Take(6), [Is].EqualTo(MachineHeader()))
        ' Skip(22) passes the 6-byte header and the 16 random bytes, which the test cannot
        ' predict.
        Assert.That(payload.Skip(22), [Is].EqualTo(manager.GetKeyID().Concat(ids)))
        Assert.That(StoredRecord(), [Is].EqualTo(WithCrc(reply)))
        ' StartsWith, because data can run on past the reply's text.
        Assert.That(manager.myinfo.data, [Does].StartWith(Encoding.ASCII.GetString(reply)))
    End Sub

    <Test>
    Public Sub SystemknowLaysOutTheGivenIDs()
        Dim payload() As Byte = Nothing
        Dim reply() As Byte = Encoding.ASCII.GetBytes("registered:0001")
        ET199Class.PlaceProgram("0001", Function(input)
                                            payload = input
                                            Return reply
                                        End Function)
        Dim sysinfo As New Manager.SystemInfo With {.ramval = Enumerable.Repeat(CByte(7), 16).ToArray(), .len_ran = 16,
            .keyid = New Byte() {1, 2, 3, 4, 5, 6, 7, 8}, .cupid = "CPU", .macid = "MAC12", .hdid = "DISK"}
        Dim odata() As Byte = Encoding.ASCII.GetBytes("previous")
        manager.Systemknow(sysinfo, odata)
        ' The lengths are 3 for "CPU", 5 for "MAC12" and 4 for "DISK", followed by the FF
        ' terminator.
        Dim header() As Byte = {16, 8, 3, 5, 4, &HFF}
        Assert.That(payload, [Is].EqualTo(header.Concat(sysinfo.ramval).Concat(sysinfo.keyid).Concat(Encoding.ASCII.GetBytes("CPUMAC12DISK"))))
        ' odata is replaced by the reply plus its CRC, while myinfo.data keeps the text odata held
        ' when it was passed in.
        Assert.That(odata, [Is].EqualTo(WithCrc(reply)))
        Assert.That(manager.myinfo.data, [Is].EqualTo("previous"))
    End Sub

    <Test>
    Public Sub WithoutItsProgramsTheKeyRefusesEveryCheck()
        manager.Systemknow()
        Assert.That(StoredRecord(), [Is].Null)
        ' The record's CRC is valid, so SystemCheck reaches the key, which then refuses because it
        ' holds no program.
        StoreRecord(WithCrc(New Byte(127) {}))
        manager.SystemCheck()
        manager.SystemChkDT()
        Assert.That(manager.myinfo.regitlost, [Is].False)
        Assert.That(manager.myinfo.Enable, [Is].False)
        Assert.That(manager.myinfo.Henable, [Is].False)
    End Sub

    <Test>
    Public Sub SystemCheckWithoutARecordMarksTheRegistrationLost()
        manager.SystemCheck()
        Assert.That(manager.myinfo.regitlost, [Is].True)
    End Sub

    <Test>
    Public Sub SystemCheckSkipsTheKeyWhenTheCrcIsWrong()
        Dim asked As Boolean = False
        ET199Class.PlaceProgram("0008", Function(input)
                                            asked = True
                                            Return New Byte(127) {}
                                        End Function)
        ' 128 data bytes plus 2 CRC bytes make indexes 0 to 129. Flipping a bit of byte 129 breaks
        ' the CRC.
        Dim record() As Byte = WithCrc(New Byte(127) {})
        record(129) = record(129) Xor CByte(1)
        StoreRecord(record)
        manager.SystemCheck()
        Assert.That(asked, [Is].False)
        Assert.That(manager.myinfo.Enable, [Is].False)
        ' A wrong CRC neither asks the key nor counts as a lost registration. Only a missing
        ' record sets regitlost.
        Assert.That(manager.myinfo.regitlost, [Is].False)
    End Sub

    <Test>
    Public Sub SystemCheckEnablesWhileReplyByteZeroIsAtMost13()
        Dim data() As Byte = Enumerable.Range(0, 128).Select(Function(i) CByte(i * 3 Mod 256)).ToArray()
        Dim received() As Byte = Nothing
        Dim verdict As Byte = 13
        ET199Class.PlaceProgram("0008", Function(input)
                                            received = input
                                            Dim reply(127) As Byte
                                            reply(0) = verdict
                                            Return reply
                                        End Function)
        StoreRecord(WithCrc(data))
        manager.SystemCheck()
        ' The key receives the 128 record bytes without their CRC.
        Assert.That(received, [Is].EqualTo(data))
        Assert.That(manager.myinfo.Enable, [Is].True)
        ' The lambda reads verdict when it runs, so the next check gets 14 and must not enable.
        verdict = 14
        manager.SystemCheck()
        Assert.That(manager.myinfo.Enable, [Is].False)
    End Sub

    <Test>
    Public Sub SystemChkDTEnablesOnReplyByteFiveEqualToOne()
        Dim seconds As Integer
        Dim reply(10) As Byte
        ET199Class.PlaceProgram("0023", Function(input)
                                            ' The first four input bytes are a little-endian count
                                            ' of seconds since 1970 UTC, checked against the clock
                                            ' within 5 seconds.
                                            seconds = BitConverter.ToInt32(input, 0)
                                            Return reply
                                        End Function)
        ' An 11-byte reply whose byte 5 is 2 is refused.
        reply(5) = 2
        manager.SystemChkDT()
        Assert.That(manager.myinfo.Henable, [Is].False)
        Assert.That(seconds, [Is].EqualTo((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds).Within(5))
        ' A reply of 10 bytes or fewer counts as a refusal.
        reply = New Byte(9) {}
        reply(5) = 1
        manager.SystemChkDT()
        Assert.That(manager.myinfo.Henable, [Is].False)
        ' Grows the array to 11 bytes and keeps reply(5) = 1. The lambda reads the variable, so it
        ' returns this new array.
        ReDim Preserve reply(10)
        manager.SystemChkDT()
        Assert.That(manager.myinfo.Henable, [Is].True)
    End Sub

    <Test>
    Public Sub TheIDsComeFromTheKeyAndThisMachine()
        Dim id() As Byte = manager.GetKeyID()
        Assert.That(id.Length, [Is].EqualTo(8))
        ' GetKeyID(0) is two tabs and then the key ID bytes in reverse order as lowercase hex.
        ' Bytes {1, 2, …, 8} give tab, tab, "0807060504030201".
        Assert.That(manager.GetKeyID(0), [Is].EqualTo(vbTab & vbTab & String.Concat(id.Reverse().Select(Function(b) b.ToString("x2")))))
        Dim len As Integer
        ' The ByRef argument receives the length of the returned string.
        Dim mac As String = manager.GetMAC(len)
        Assert.That(mac, [Does].Match("^[0-9A-F]{12}$"))
        Assert.That(len, [Is].EqualTo(12))
        Dim cpu As String = manager.GetCPUID(len)
        Assert.That(cpu, [Does].Match("^[0-9A-F]{16}$"))
        Assert.That(len, [Is].EqualTo(16))
    End Sub

    <Test>
    Public Sub Crc16AppendsTheModbusCrcHighByteFirst()
        Dim data() As Byte = Encoding.ASCII.GetBytes("123456789")
        ' "123456789" is the usual CRC check input, and its Modbus CRC is 4B37, appended high byte
        ' first. Empty input leaves the initial value FFFF.
        Assert.That(WithCrc(data), [Is].EqualTo(data.Concat(New Byte() {&H4B, &H37})))
        Assert.That(WithCrc(New Byte() {}), [Is].EqualTo(New Byte() {&HFF, &HFF}))
    End Sub

    <Test>
    Public Sub TheKeyStructuresMarshalAtTheirNativeLayout()
        Dim declared As Reflection.Assembly = GetType(Manager).Assembly
        ' The structures are reached by their nested names through reflection, and their offset
        ' and size are compared with the native layout.
        Assert.That(Marshal.OffsetOf(declared.GetType("UseManager.M_ET199+ET_CONTEXT"), "dwAtrLen").ToInt32(), [Is].EqualTo(52))
        Assert.That(Marshal.SizeOf(declared.GetType("UseManager.M_ET199+ET_CREATEDIRINFO")), [Is].EqualTo(20))
    End Sub

    <Test>
    Public Sub DeviceMessagesFollowTheKey()
        Dim events As New List(Of String)
        Using window As New DeviceWindow()
            AddHandler window.DevRemove, Sub(index) events.Add("remove")
            AddHandler window.DevInser, Sub(index) events.Add("insert")
            ' Plugged changes before each message, so the handling inside WndProc sees the new
            ' state.
            USB.Plugged = False
            window.Receive(WM_DEVICECHANGE, DBT_DEVICEREMOVECOMPLETE)
            Assert.That(window.myinfo.Ready, [Is].False)
            USB.Plugged = True
            window.Receive(WM_DEVICECHANGE, DBT_DEVICEARRIVAL)
            Assert.That(window.myinfo.Ready, [Is].True)
            Assert.That(events, [Is].EqualTo({"remove", "insert"}))
            ' Closing only hides the window.
            AddHandler window.FormClosing, Sub() events.Add("closing")
            window.Show()
            ' WM_CLOSE hides the window without disposing it, and FormClosing is never raised, so
            ' events stays unchanged.
            window.Receive(WM_CLOSE, 0)
            Assert.That(window.Visible, [Is].False)
            Assert.That(window.IsDisposed, [Is].False)
            Assert.That(events, [Is].EqualTo({"remove", "insert"}))
        End Using
    End Sub

    <Test>
    Public Sub TheWindowShowsUnregisteredOnLoad()
        ' Show runs Load, which sets the window's only label.
        manager.Show()
        Assert.That(manager.Controls.OfType(Of Label)().Single().Text, [Is].EqualTo("未注册"))
    End Sub

    <Test>
    Public Sub ExportWritesTheRecordAsARegFile()
        StoreRecord(New Byte() {&HA, &H1B, &HFF})
        Dim file As String = Path.Combine(folder, "user.reg")
        ' The only message box holds the file path followed by the success text.
        Assert.That(ClickButton("导出注册", file), [Is].EqualTo({file & "导出成功"}))
        ' The record bytes follow the header as uppercase comma-separated hex with no line end
        ' after them, so {0A, 1B, FF} becomes "0A,1B,FF".
        Assert.That(IO.File.ReadAllText(file), [Is].EqualTo(RegHead & "0A,1B,FF"))
    End Sub

    <Test>
    Public Sub ImportLoadsARegFileThroughRegedit()
        Dim record() As Byte = WithCrc(Enumerable.Range(0, 128).Select(Function(i) CByte(i)).ToArray())
        Dim file As String = Path.Combine(folder, "user.reg")
        ' BitConverter gives dash-separated hex, and swapping the dashes for commas matches the
        ' export format.
        IO.File.WriteAllText(file, RegHead & BitConverter.ToString(record).Replace("-", ","))
        ' regedit.exe lies beside the tests, as beside the program.
        Environment.CurrentDirectory = TestContext.CurrentContext.TestDirectory
        Assert.That(ClickButton("导入注册", file), [Is].EqualTo({file & "注册导入成功"}))
        Assert.That(StoredRecord(), [Is].EqualTo(record))
        ' The imported record carries a valid CRC, so SystemCheck finds it and does not mark the
        ' registration lost.
        manager.SystemCheck()
        Assert.That(manager.myinfo.regitlost, [Is].False)
    End Sub

    <Test>
    Public Sub GetIDinfoSavesTheMachineIDs()
        Dim file As String = Path.Combine(folder, "machine.ids")
        Assert.That(ClickButton("获取ID信息", file), [Is].EqualTo({file & "保存成功"}))
        Dim saved() As Byte = IO.File.ReadAllBytes(file)
        Assert.That(saved.Take(6), [Is].EqualTo(MachineHeader()))
        ' The last two bytes of the saved file are the CRC of everything before them.
        Assert.That(saved, [Is].EqualTo(WithCrc(saved.Take(saved.Length - 2).ToArray())))
        ' The text box lists the IDs with the CPUID on its own line.
        Assert.That(manager.Controls.OfType(Of TextBox)().Single().Text, [Does].Contain("CPUID:" & manager.GetCPUID(0) & vbCrLf))
    End Sub
End Class
