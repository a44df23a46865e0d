' Stand-in for USBVidPid.USB, which watches the USB devices attached to the machine for a
' window. There is no USB bus here: the one attached device is the stand-in ET199 key,
' VID 096E and PID 0304.
Public Class USB
    Const KeyVid As Integer = &H96E
    Const KeyPid As Integer = &H304

    ''' <summary>
    ''' True while the stand-in key is attached. Only a test sets it False to unplug the key.
    ''' </summary>
    Public Shared Plugged As Boolean = True

    Public Sub New(ByVal handle As IntPtr, ByVal n As Integer)
    End Sub

    ''' <summary>True when a device with this VID and PID is attached.</summary>
    Public Function CompareID(ByVal vid As Integer, ByVal pid As Integer) As Boolean
        Return Plugged AndAlso vid = KeyVid AndAlso pid = KeyPid
    End Function
End Class
