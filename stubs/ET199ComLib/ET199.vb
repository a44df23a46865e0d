' Stand-in for the ET199 USB key and its COM library (ET199ComLib). There is no key and no
' COM here: one stand-in key is plugged in while USBVidPid.USB sees it attached. The key's
' programs hold the licence logic and are not rebuilt: the stand-in key holds none, so
' Execute refuses with the key's file-not-found code unless a test places a program on it.
' Errors are COMExceptions, as they come through COM.
Imports System.Runtime.InteropServices
Imports USBVidPid

Public Interface ET199
    Function [Enum]() As Integer
    Sub Open(ByVal index As Integer)
    Sub VerifyPin(ByVal pin() As Byte)
    ReadOnly Property ID() As Object
    Sub Execute(ByVal fileId As String, ByVal inData() As Byte, ByVal inLen As Integer, ByRef outData() As Byte, ByRef outLen As Integer)
End Interface

Public Class ET199Class
    Implements ET199

    Const ET_E_KEY_REMOVED As Integer = &HF0000001
    Const ET_E_INCORRECT_PIN As Integer = &HF0000C00
    Const ET_E_FILE_NOT_FOUND As Integer = &HF0000010
    Private Shared ReadOnly UserPin() As Byte = System.Text.Encoding.ASCII.GetBytes("12345678")
    Private Shared ReadOnly KeyId() As Byte = {&H31, &H9, &H19, &H20, &H0, &H7, &H5E, &HC1}
    Private Shared ReadOnly Programs As New Dictionary(Of String, Func(Of Byte(), Byte()))

    ''' <summary>
    ''' Places a program on the stand-in key under fileId: a function from the input bytes to
    ''' the reply; passing Nothing takes it off again. For tests only.
    ''' </summary>
    Public Shared Sub PlaceProgram(ByVal fileId As String, ByVal program As Func(Of Byte(), Byte()))
        If program Is Nothing Then
            Programs.Remove(fileId)
        Else
            Programs(fileId) = program
        End If
    End Sub

    ''' <summary>The number of keys plugged in: the stand-in key while it is attached.</summary>
    Public Function [Enum]() As Integer Implements ET199.Enum
        Return If(USB.Plugged, 1, 0)
    End Function

    Public Sub Open(ByVal index As Integer) Implements ET199.Open
        If index < 0 OrElse index >= [Enum]() Then
            Throw New COMException("One or more requested ET device(s) is/are not present", ET_E_KEY_REMOVED)
        End If
    End Sub

    Public Sub VerifyPin(ByVal pin() As Byte) Implements ET199.VerifyPin
        If Not pin.SequenceEqual(UserPin) Then
            Throw New COMException("Pin verification failed", ET_E_INCORRECT_PIN)
        End If
    End Sub

    Public ReadOnly Property ID() As Object Implements ET199.ID
        Get
            Return KeyId.Clone()
        End Get
    End Property

    ''' <summary>Runs the program fileId on inData and copies its reply into outData.</summary>
    Public Sub Execute(ByVal fileId As String, ByVal inData() As Byte, ByVal inLen As Integer, ByRef outData() As Byte, ByRef outLen As Integer) Implements ET199.Execute
        Dim program As Func(Of Byte(), Byte()) = Nothing
        If Not Programs.TryGetValue(fileId, program) Then
            Throw New COMException("File was not found", ET_E_FILE_NOT_FOUND)
        End If
        Dim reply() As Byte = program(inData.Take(inLen).ToArray())
        Array.Copy(reply, outData, reply.Length)
        outLen = reply.Length
    End Sub
End Class
