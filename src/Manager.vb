' Uses a USB hardware key, reached through the ET199 COM library, to register this machine and
' check that registration later. On construction the key is enumerated, opened and PIN-verified,
' and Windows device-change messages then track insertion and removal. Registration packs the CPU
' ID, disk model, MAC address, key ID and 16 random bytes into a length-prefixed record, passes it
' to the key's Execute call under a four-digit file name, appends a CRC-16 and stores the result
' as the binary registry value UserName. Checks read that value back, verify its CRC, run further
' key files and record outcomes in the public myinfo structure and events. The form's button
' overrides export and import the value as a .reg file and write the packed identifiers to an .ids
' file.
Imports ET199ComLib
Imports USBVidPid
Imports System.Management
Imports Microsoft
Imports System.IO
Imports System.Environment
Imports System.Text.Encoding
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.CallType
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Public Class Manager
    Inherits BaseForm.RegitWindow
#Region "定义变量"
    '主加密狗
    Dim et As ET199
    Dim met() As ET199
    '创建USB设备对象
    Dim myusb As USB
    '与机器相关的信息
    Public Structure SystemInfo          '系统信息
        Dim ramval() As Byte                '系统随机数
        Dim keyid() As Byte                 '加密锁ID
        Dim len_ran As Integer               '随机数长度
        Dim len_keyid As Integer                '加密锁长度
        Dim len_cpu As Integer               'CPU
        Dim cupid As String                 'CPUID
        Dim len_mac As Integer              'Mac地址长度
        Dim macid As String                 'Mac地址
        Dim len_hd As Integer               '硬盘长度
        Dim hdid As String                  '硬盘ID
    End Structure

    ''' <summary>
    ''' Refilled by rng in Systemknow and GetSystemFile; SystemInfo.ramval points at this same
    ''' array, so each refill changes the bytes any earlier SystemInfo holds.
    ''' </summary>
    Private randata(15) As Byte

    ''' <summary>
    ''' Shared status: Ready comes from InitDev and WndProc, Enable and regitlost from SystemCheck,
    ''' Henable from SystemChkDT, and data holds the last key response decoded as ASCII.
    ''' </summary>
    Public myinfo As Infomation

    Dim ran As New System.Random
    Dim rng As RandomNumberGenerator = RandomNumberGenerator.Create()
    '常量
    Const WM_CLOSE As Integer = &H10
    ''' <summary>
    ''' WM_DEVICECHANGE arrives with one of the two DBT codes below in WParam; WndProc handles only
    ''' those two.
    ''' </summary>
    Const WM_DEVICECHANGE As Integer = &H219
    Const DBT_DEVICEARRIVAL As Integer = &H8000        '有设备接入   
    Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004 '有设备移除完成
    ''' <summary>
    ''' Vendor and product IDs that CompareID matches to recognise the key among connected USB
    ''' devices.
    ''' </summary>
    Const VID As Integer = &H96E
    Const PID As Integer = &H304
    '标志字段
    Dim flg As Boolean
    '异常
    Dim ENoDev As New System.Runtime.InteropServices.COMException("系统中没有KEY", 65535)
#End Region

#Region "定义事件"
    Public Structure Infomation
        Dim Ready As Boolean
        Dim Enable As Boolean
        Dim Henable As Boolean
        Dim regitlost As Boolean
        Dim data As String
    End Structure
    ''' <summary>
    ''' Raised only by iskey, when CompareID finds no matching device.
    ''' </summary>
    Public Event NoDev()
    ''' <summary>
    ''' In the shown code both events are raised from WndProc with index 0.
    ''' </summary>
    Public Event DevInser(ByVal index As Integer)
    Public Event DevRemove(ByVal index As Integer)
#End Region

#Region "构造函数"
    ''' <summary>
    ''' A failed InitDev leaves the form built but with the key unopened; no exception reaches the
    ''' caller.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        If (Not InitDev()) Then
            Exit Sub
        End If
    End Sub
#End Region

#Region "检测设备"
    '判断加密狗是不是插入
    Public Sub iskey()
        ' Checks the USB watcher only; the opened key is not touched.
        If (Not myusb.CompareID(VID, PID)) Then
            RaiseEvent NoDev()
        End If
    End Sub
    '初始化加密狗
    Private Function InitDev() As Boolean
        Dim pinlen As Integer
        Dim EnumDevNum As Integer = 0
        ' Fixed ASCII PIN bytes, sent to VerifyPin after the device is opened.
        Dim tpin As String = "12345678"
        Dim pin() As Byte
        pin = System.Text.Encoding.ASCII.GetBytes(tpin)
        Try
            ' Reuses the existing ET199 object when WndProc calls this method again on device
            ' arrival.
            If (et Is Nothing) Then
                et = New ET199Class
            End If
            EnumDevNum = et.Enum()
            If (EnumDevNum > 0) Then
                ' Opens the last enumerated index, e.g. Enum returning 2 opens index 1.
                Me.et.Open(EnumDevNum - 1)
                et.VerifyPin(pin)
            Else
                ' The prebuilt ENoDev exception is caught by the handler below, so the method
                ' returns False before the USB watcher is created.
                Throw ENoDev
            End If
            If (myusb Is Nothing) Then
                myusb = New USB(Me.Handle, 150)
            End If
            ' flg is only set here, never cleared, so an earlier True survives a failed match.
            If myusb.CompareID(VID, PID) Then
                flg = True
                myinfo.Ready = True
            Else
                myinfo.Ready = False
            End If
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            Return False
        End Try
    End Function
#End Region

#Region "运行程序"
    ''' <summary>
    ''' Returns the byte count Execute writes into Len, or 0 on COMException; every caller treats 10
    ''' or fewer bytes as failure.
    ''' </summary>
    Private Function RunKey(ByVal mfile As String, ByVal indata As Byte(), ByRef outdata As Byte(), ByRef Len As Integer) As Integer
        Try
            et.Execute(mfile, indata, indata.Length, outdata, Len)
            Return Len
        Catch ex As System.Runtime.InteropServices.COMException
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Packs this machine's identifiers, runs key file 0001 on them and saves the response plus its
    ''' CRC to the registry through WriteData.
    ''' </summary>
    Public Sub Systemknow()
        Dim len As Integer
        Dim sysinfo As New SystemInfo()
        Dim sysinstr() As Byte = New Byte() {}
        Dim sysoutdata(150) As Byte
        Dim mfile As String = "0001"
        rng.GetBytes(randata)
        sysinfo.keyid = et.ID
        sysinfo.cupid = GetCPUID(sysinfo.len_cpu)
        sysinfo.hdid = GetHardDriveID(sysinfo.len_hd)
        sysinfo.macid = GetMAC(sysinfo.len_mac)
        sysinfo.ramval = randata
        sysinfo.len_ran = 16
        ' Recomputes len_mac from the returned string, replacing the value GetMAC wrote.
        sysinfo.len_mac = Strings.Len(sysinfo.macid)
        sysinstr = DataCover(sysinfo)
        ' A 40-byte response, for example, is cut to 40 bytes and grows to 42 once CRC16 appends
        ' two bytes.
        If (RunKey(mfile, sysinstr, sysoutdata, len) > 10) Then
            ' Decodes the whole 151-byte buffer, trailing zeros included.
            myinfo.data = System.Text.Encoding.ASCII.GetString(sysoutdata)
            Dim odata(len - 1) As Byte
            ' Starts empty; CRC16 ReDims it to the response length plus two.
            Dim ndata(-1) As Byte
            System.Array.Copy(sysoutdata, odata, len)
            CRC16(odata, ndata)
            WriteData(ndata)
        Else
            myinfo.data = System.Text.Encoding.ASCII.GetString(sysoutdata)
        End If
    End Sub
    ''' <summary>
    ''' Same key round trip, but the caller supplies the packed fields; odata is replaced by the
    ''' response plus CRC, and myinfo.data is decoded from odata as passed in.
    ''' </summary>
    Public Sub Systemknow(ByRef sysinfo As SystemInfo, ByRef odata() As Byte)
        Dim sysinstr() As Byte = New Byte() {}
        Dim len As Integer
        Dim sysoutdata(150) As Byte
        Dim mfile As String = "0001"
        sysinstr = DataCover(sysinfo)
        If (RunKey(mfile, sysinstr, sysoutdata, len) > 10) Then
            myinfo.data = System.Text.Encoding.ASCII.GetString(odata)
            Dim ndata(len - 1) As Byte
            System.Array.Copy(sysoutdata, ndata, len)
            CRC16(ndata, odata)
        Else
            myinfo.data = System.Text.Encoding.ASCII.GetString(odata)
        End If
    End Sub
    ''' <summary>
    ''' Validates the stored registration and asks key file 0008 whether it is enabled.
    ''' </summary>
    Public Sub SystemCheck()
        Dim instr() As Byte
        Dim outdata() As Byte
        Dim len As Integer
        Dim path As String = "Software\EVLENOR\EVLENOR.INI\User"
        Dim data As Byte()
        Dim cr1 As Byte
        Dim cr2 As Byte
        instr = New Byte() {}
        outdata = New Byte(127) {}
        Dim mfile As String = "0008"
        data = ReadData(path)
        ' 130 bytes is a 128-byte payload plus the two CRC bytes CRC16 appends.
        If data.Length = 130 Then
            cr1 = data(128)
            cr2 = data(129)
            System.Array.Copy(data, outdata, 128)
            ' instr becomes 130 bytes here and is later reused as the response buffer.
            CRC16(outdata, instr)
            ' On a CRC mismatch no flag in myinfo changes.
            If cr1 = instr(128) And cr2 = instr(129) Then
                Array.Clear(instr, 0, instr.Length)
                If (RunKey(mfile, outdata, instr, len) > 10) Then
                    myinfo.data = System.Text.Encoding.ASCII.GetString(instr)
                    ' The first response byte sets the result: 13 gives Enable True, 14 gives
                    ' False.
                    If instr(0) > 13 Then
                        myinfo.Enable = False
                    Else
                        myinfo.Enable = True
                    End If
                Else
                    myinfo.data = System.Text.Encoding.ASCII.GetString(instr)
                End If
            End If
        Else
            ' Any length other than 130 counts as lost, including the empty array ReadData returns
            ' when the value is missing.
            myinfo.regitlost = True
        End If
    End Sub
    ''' <summary>
    ''' Sends the current time to key file 0023 and sets Henable from the response.
    ''' </summary>
    Public Sub SystemChkDT()
        Dim instr() As Byte
        Dim len As Integer
        Dim mfile As String = "0023"
        Dim indata() As Byte
        indata = New Byte(150) {}
        Dim nowTime As DateTime = DateTime.UtcNow
        Dim indate As Integer
        Dim dtStart As New DateTime(1970, 1, 1, 0, 0, 0)
        ' Whole seconds since 1970-01-01 UTC; converting the Double to Integer rounds it and
        ' throws OverflowException past Integer.MaxValue.
        indate = (nowTime - dtStart).TotalSeconds
        ' Four bytes in the machine's byte order.
        instr = BitConverter.GetBytes(indate)
        If (RunKey(mfile, instr, indata, len) > 10) Then
            myinfo.data = System.Text.Encoding.ASCII.GetString(indata)
            ' Henable is only ever set True here, never cleared.
            If indata(5) = 1 Then
                myinfo.Henable = True
            End If
        Else
            myinfo.data = System.Text.Encoding.ASCII.GetString(indata)
        End If
    End Sub
#End Region

#Region "属性"
    ''' <summary>
    ''' Follows flg: set when InitDev or a device arrival matches the key, cleared on device
    ''' removal.
    ''' </summary>
    Public ReadOnly Property KeyReady() As Boolean
        Get
            Return flg
        End Get
    End Property
#End Region

#Region "读写注册表"
    ''' <summary>
    ''' CreateSubKey opens existing subkeys, so repeated calls overwrite UserName at the same path
    ''' ReadData and SystemCheck read.
    ''' </summary>
    Private Sub WriteData(ByRef s() As Byte)
        Dim rKey1 As Microsoft.Win32.RegistryKey
        Dim rKey2 As Microsoft.Win32.RegistryKey
        Dim rKey3 As Microsoft.Win32.RegistryKey
        Dim rKey4 As Microsoft.Win32.RegistryKey
        rKey1 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software", True)
        rKey2 = rKey1.CreateSubKey("EVLENOR")
        rKey3 = rKey2.CreateSubKey("EVLENOR.INI")
        rKey4 = rKey3.CreateSubKey("User")
        rKey4.SetValue("UserName", s, Microsoft.Win32.RegistryValueKind.Binary)
    End Sub
    ''' <summary>
    ''' Writes the bytes as a .reg file that recreates the UserName value when imported.
    ''' </summary>
    Private Sub WriteFile(ByVal data() As Byte)
        Dim save As New SaveFileDialog()
        '得到保存的路径
        Dim path As String = ""
        If path = "" Then
            save.Filter = ".reg|*.reg"
            If save.ShowDialog() = DialogResult.OK Then
                path = System.Environment.GetFolderPath(Environment.SpecialFolder.MyComputer) & save.FileName
            Else
                Exit Sub
            End If
        End If
        ' E.g. bytes 1A 2B become "1A-2B" and then "1A,2B", the comma list the hex: form expects.
        Dim src As String = BitConverter.ToString(data)
        Dim desc As String = src.Replace("-", ",")
        Dim head As String = "Windows Registry Editor Version 5.00" & vbCrLf & vbCrLf & "[HKEY_CURRENT_USER\Software\EVLENOR\EVLENOR.INI\User] " & vbCrLf & """UserName""=hex:"
        src = head + desc
        Try
            ' File number 1 is also used by ReadFile and GetSystemFile; each closes it after a
            ' successful write or read.
            FileOpen(1, path, OpenMode.Binary, OpenAccess.Default, OpenShare.Default, 4096)
            FilePut(1, src)
            FileClose(1)
            MsgBox(path & "导出成功", MsgBoxStyle.OkOnly, "提示")
        Catch
            MsgBox(path & "导出失败", MsgBoxStyle.OkOnly, "提示")
        End Try
    End Sub
    ''' <summary>
    ''' Lets the user pick a .reg file and imports it with regedit.
    ''' </summary>
    Private Sub ReadFile()
        Dim open As New OpenFileDialog()
        '得到保存的路径
        Dim path As String = ""
        If path = "" Then
            open.Filter = ".reg|*.reg"
            If open.ShowDialog() = DialogResult.OK Then
                path = System.Environment.GetFolderPath(Environment.SpecialFolder.MyComputer) & open.FileName
            Else
                Exit Sub
            End If
        End If
        Dim data() As Byte
        FileOpen(1, path, OpenMode.Binary, OpenAccess.Read)
        ReDim data(200)
        FileGet(1, data)
        FileClose(1)
        ' The path is quoted so spaces survive, and WaitForExit delays the message until regedit
        ' closes.
        Process.Start("regedit.exe", """" & path & """").WaitForExit()
        MsgBox(path & "注册导入成功", MsgBoxStyle.OkOnly, "提示")
    End Sub
    ''' <summary>
    ''' Collects the same identifiers as Systemknow without a key round trip, shows them in the text
    ''' box and saves the packed record plus CRC to an .ids file.
    ''' </summary>
    Private Sub GetSystemFile()
        Dim save As New SaveFileDialog()
        '得到保存的路径
        Dim path As String = ""
        Dim data() As Byte
        Dim sysinfo As New SystemInfo()
        If path = "" Then
            save.Filter = ".ids|*.ids"
            If save.ShowDialog() = DialogResult.OK Then
                path = System.Environment.GetFolderPath(Environment.SpecialFolder.MyComputer) + save.FileName
            Else
                Exit Sub
            End If
        End If
        rng.GetBytes(randata)
        sysinfo.keyid = et.ID
        sysinfo.cupid = GetCPUID(sysinfo.len_cpu)
        sysinfo.hdid = GetHardDriveID(sysinfo.len_hd)
        sysinfo.macid = GetMAC(sysinfo.len_mac)
        sysinfo.ramval = randata
        sysinfo.len_ran = 16
        sysinfo.len_mac = Len(sysinfo.macid)
        ' Set only in this method; DataCover takes the array length itself.
        sysinfo.len_keyid = sysinfo.keyid.Length
        TextBoxInput = "KeyID:" & BitConverter.ToString(sysinfo.keyid) & vbCrLf
        TextBoxInput &= "CPUID:" & sysinfo.cupid & vbCrLf
        TextBoxInput &= "HDID:" & sysinfo.hdid & vbCrLf
        TextBoxInput &= "MAC:" & sysinfo.macid & vbCrLf
        data = New Byte() {}
        Dim sd() As Byte
        sd = New Byte() {}
        data = DataCover(sysinfo)
        ' sd is the packed record followed by its two CRC bytes.
        CRC16(data, sd)
        Try
            FileOpen(1, path, OpenMode.Binary, OpenAccess.Default, OpenShare.Default, 4096)
            FilePut(1, sd)
            FileClose(1)
            MsgBox(path & "保存成功", MsgBoxStyle.OkOnly, "提示")
        Catch
            MsgBox(path & "保存失败", MsgBoxStyle.OkOnly, "提示")
        End Try
    End Sub
    ''' <summary>
    ''' Always returns an array, empty when the key or value is missing.
    ''' </summary>
    Private Function ReadData(ByVal path As String) As Byte()
        Dim s() As Byte = Nothing
        Dim rKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(path)
        If rKey IsNot Nothing Then
            ' The second argument is only the default returned for a missing value; TryCast turns
            ' it, or any non-byte value, into Nothing.
            s = TryCast(rKey.GetValue("UserName", Microsoft.Win32.RegistryValueKind.Binary), Byte())
        End If
        If s Is Nothing Then s = New Byte() {}
        Return s
    End Function
#End Region

#Region "CRC 校验"
    ''' <summary>
    ''' Reflected CRC-16 with polynomial 0xA001 and start value 0xFFFF (the Modbus CRC); d2 holds
    ''' the high byte and d1 the low byte.
    ''' </summary>
    Public Sub CRC16(ByVal indata() As Byte, ByRef outdata() As Byte)
        Dim a, b, c As Byte
        Dim i, j As Integer
        Dim t1, t2 As Byte
        Dim d1, d2 As Byte
        d1 = &HFF
        d2 = &HFF
        a = 1
        b = &HA0
        ' Empty input has UBound -1, so the loop is skipped and the output is FF FF.
        For i = 0 To UBound(indata)
            d1 = d1 Xor indata(i)
            For j = 0 To 7
                t1 = d2
                t2 = d1
                ' These two halvings plus the carry into bit 7 of d1 shift the 16-bit value d2:d1
                ' right by one.
                d2 = d2 \ 2
                d1 = d1 \ 2
                If t1 Mod 2 = 1 Then d1 = d1 Or 128
                ' When the bit shifted out was 1, XORs with 0xA001: b into the high byte, a into
                ' the low byte.
                If t2 Mod 2 = 1 Then
                    d2 = d2 Xor b
                    d1 = d1 Xor a
                End If
            Next
        Next
        ' Upper bound Length+1 gives room for the input plus two CRC bytes.
        ReDim outdata(indata.Length + 1)
        System.Array.Copy(indata, outdata, indata.Length)
        ' The high byte is written before the low byte.
        outdata(indata.Length + 0) = d2
        outdata(indata.Length + 1) = d1
    End Sub
    ''' <summary>
    ''' Layout: six header bytes (random length, key ID, CPU, MAC and disk lengths, then FF), then
    ''' random bytes, key ID, CPU, MAC and disk strings; e.g. lengths 16, 8, 16, 12 and 20 give 78
    ''' bytes.
    ''' </summary>
    Private Function DataCover(ByVal instru As SystemInfo) As Byte()
        Dim bytedata(0) As Byte
        Dim bkeyid() As Byte = instru.keyid
        Dim bcupid() As Byte = System.Text.Encoding.ASCII.GetBytes(instru.cupid)
        Dim bmacid() As Byte = System.Text.Encoding.ASCII.GetBytes(instru.macid)
        Dim bhdid() As Byte = System.Text.Encoding.ASCII.GetBytes(instru.hdid)
        Dim thdr(5) As Byte
        ' Converting to Byte throws OverflowException for lengths above 255.
        thdr(0) = CType(instru.len_ran, Byte)
        thdr(1) = CType(bkeyid.Length, Byte)
        thdr(2) = CType(bcupid.Length, Byte)
        thdr(3) = CType(bmacid.Length, Byte)
        thdr(4) = CType(bhdid.Length, Byte)
        thdr(5) = &HFF
        ReDim bytedata(bkeyid.Length + bcupid.Length + bmacid.Length + bhdid.Length + instru.ramval.Length + thdr.Length - 1)
        System.Array.Copy(thdr, 0, bytedata, 0, thdr.Length)
        System.Array.Copy(instru.ramval, 0, bytedata, thdr.Length, instru.ramval.Length)
        System.Array.Copy(bkeyid, 0, bytedata, thdr.Length + instru.ramval.Length, bkeyid.Length)
        System.Array.Copy(bcupid, 0, bytedata, thdr.Length + instru.ramval.Length + bkeyid.Length, bcupid.Length)
        System.Array.Copy(bmacid, 0, bytedata, thdr.Length + instru.ramval.Length + bkeyid.Length + bcupid.Length, bmacid.Length)
        System.Array.Copy(bhdid, 0, bytedata, thdr.Length + instru.ramval.Length + bkeyid.Length + bcupid.Length + bmacid.Length, bhdid.Length)
        Return bytedata
    End Function
#End Region

#Region "读取 ID"
    ''' <summary>
    ''' Returns the Model of the first Win32_DiskDrive entry, or an empty string when there is none
    ''' or its Model is null; len is set only on success.
    ''' </summary>
    Public Function GetHardDriveID(ByRef len As Integer) As String
        Dim strDriveID As String = ""
        '设置查询
        Dim objSelect As New SelectQuery("Win32_DiskDrive")
        '创建对象
        Dim objSearch As New ManagementObjectSearcher(objSelect)
        '查询获取结果
        Dim objMgt As ManagementBaseObject
        ' The loop always exits after the first instance, whatever it holds.
        For Each objMgt In objSearch.Get
            If objMgt("Model") IsNot Nothing Then
                len = Strings.Len(objMgt("Model").ToString())
                strDriveID = objMgt("Model").ToString()
                Exit For
            Else
                strDriveID = ""
                Exit For
            End If
        Next
        Return strDriveID
    End Function
    ''' <summary>
    ''' Same first-instance rule, applied to Win32_Processor's ProcessorId.
    ''' </summary>
    Public Function GetCPUID(ByRef len As Integer) As String
        Dim strCPUID As String = ""
        Dim objSelect As New SelectQuery("Win32_Processor")
        Dim objSearch As New ManagementObjectSearcher(objSelect)
        Dim objMgt As ManagementBaseObject
        For Each objMgt In objSearch.Get
            If objMgt("ProcessorId") IsNot Nothing Then
                len = Strings.Len(objMgt("ProcessorId").ToString)
                strCPUID = CStr(objMgt("ProcessorId"))
                Exit For
            Else
                strCPUID = ""
                Exit For
            End If
        Next
        Return strCPUID
    End Function
    ''' <summary>
    ''' Same first-instance rule on Win32_NetworkAdapter, so an adapter without a MAC address yields
    ''' an empty string.
    ''' </summary>
    Function GetMAC(ByRef len As Integer) As String
        Dim strMac As String = ""
        Dim objSelect As New SelectQuery("Win32_NetworkAdapter")
        Dim objSearch As New ManagementObjectSearcher(objSelect)
        Dim objMgt As ManagementBaseObject
        For Each objMgt In objSearch.Get
            If objMgt("MacAddress") IsNot Nothing Then
                ' Colons are removed, so 00:1A:2B:3C:4D:5E becomes 001A2B3C4D5E with len 12.
                len = Strings.Len(Replace(objMgt("MacAddress").ToString(), ":", ""))
                strMac = Replace(objMgt("MacAddress").ToString(), ":", "")
                Exit For
            Else
                strMac = ""
                Exit For
            End If
        Next
        Return strMac
    End Function
    ''' <summary>
    ''' Returns the first eight ID bytes as lowercase hex, last byte first, after two tabs; len is
    ''' not touched.
    ''' </summary>
    Function GetKeyID(ByRef len As Integer) As String
        If et IsNot Nothing Then
            Dim dataid() As Byte = CType(et.ID, Byte())
            Dim format As String = vbTab & vbTab & "{0:x02}{1:x02}{2:x02}{3:x02}{4:x02}{5:x02}{6:x02}{7:x02}"
            ' Bytes 01 02 … 08 give "0807060504030201".
            Dim id As String = String.Format(format, dataid(7), dataid(6), dataid(5), dataid(4), dataid(3), dataid(2), dataid(1), dataid(0))
            Return id
        End If
        Return ""
    End Function
    Function GetKeyID() As Byte()
        Dim obid() As Byte = CType(et.ID, Byte())
        Return obid
    End Function

#End Region

#Region "重写事件"
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            Case WM_DEVICECHANGE
                Select Case m.WParam
                    Case DBT_DEVICEARRIVAL
                        If myusb.CompareID(VID, PID) Then
                            ' The flg guard stops repeated arrival messages from opening the key
                            ' again; flg stays True even if InitDev fails, so later arrivals do
                            ' not retry until a removal clears it.
                            If (Not flg) Then
                                flg = True
                                If InitDev() Then
                                    RaiseEvent DevInser(0)
                                End If
                            End If
                        End If
                    Case DBT_DEVICEREMOVECOMPLETE
                        ' Any removal-complete message clears the state; which device left is not
                        ' checked.
                        If (flg) Then
                            flg = False
                            myinfo.Ready = False
                            RaiseEvent DevRemove(0)
                        End If
                    Case Else
                End Select
            ' Closing only hides the form, and the base handler is skipped, so the window stays
            ' alive.
            Case WM_CLOSE
                MyBase.Hide()
                Exit Sub
            Case Else
        End Select
        MyBase.WndProc(m)
    End Sub
#End Region

    ''' <summary>
    ''' Drops the references to the key, USB watcher and buffers once the form is disposed.
    ''' </summary>
    Private Sub Manager_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Me.Close()
        et = Nothing
        met = Nothing
        myusb = Nothing
        randata = Nothing
        ran = Nothing
        myinfo = Nothing
        ENoDev = Nothing
    End Sub

#Region "GUI事件"
    ''' <summary>
    ''' Exports the stored registry value to a user-chosen .reg file.
    ''' </summary>
    Protected Overrides Sub onSaveAsFlie_Click(ByVal e As System.EventArgs)
        Dim str As String = "Software\EVLENOR\EVLENOR.INI\User"
        Dim byts As Byte() = ReadData(str)
        WriteFile(byts)
        MyBase.onSaveAsFlie_Click(e)
    End Sub
    ''' <summary>
    ''' Imports a .reg file, restoring the registration value.
    ''' </summary>
    Protected Overrides Sub onRegit_Click(ByVal e As System.EventArgs)
        ReadFile()
        MyBase.onRegit_Click(e)
    End Sub
    ''' <summary>
    ''' Writes this machine's packed identifier file.
    ''' </summary>
    Protected Overrides Sub onGetIDinfo_Click(ByVal e As System.EventArgs)
        GetSystemFile()
        MyBase.onGetIDinfo_Click(e)
    End Sub
#End Region

    ''' <summary>
    ''' The label starts as "unregistered"; nothing in the shown code updates it.
    ''' </summary>
    Private Sub Manager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LableInput = "未注册"
    End Sub

End Class
