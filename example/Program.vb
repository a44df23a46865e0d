' Plays the part of the library's user: creates Manager, runs its checks, prints what they
' found, then shows the registration window until it is closed.
Imports UseManager

Module Program
    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive NoDev, DevInser and DevRemove from the
    ''' Manager assigned in Main.
    ''' </summary>
    WithEvents manager As Manager

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment for ShowDialog and the file dialogs that the
    ''' window's buttons open.
    ''' </summary>
    <STAThread()>
    Sub Main()
        manager = New Manager()
        ' The checks run before any value is printed, because the printed myinfo flags are set by
        ' these calls.
        manager.iskey()
        manager.Systemknow()
        manager.SystemCheck()
        manager.SystemChkDT()
        Console.WriteLine("KeyReady:  " & manager.KeyReady)
        Console.WriteLine("Ready:     " & manager.myinfo.Ready)
        Console.WriteLine("Enable:    " & manager.myinfo.Enable)
        Console.WriteLine("Henable:   " & manager.myinfo.Henable)
        Console.WriteLine("regitlost: " & manager.myinfo.regitlost)
        ' data can carry NUL characters after its text, so TrimEnd drops them before printing.
        Console.WriteLine("data:      " & manager.myinfo.data.TrimEnd(ChrW(0)))
        ' GetKeyID(0) starts its hex text with two tabs, which Trim removes.
        Console.WriteLine("KeyID:     " & manager.GetKeyID(0).Trim())
        Console.WriteLine("CPUID:     " & manager.GetCPUID(0))
        Console.WriteLine("HDID:      " & manager.GetHardDriveID(0))
        Console.WriteLine("MAC:       " & manager.GetMAC(0))
        ' ShowDialog blocks until the window is closed, and only then is the Manager disposed.
        manager.ShowDialog()
        manager.Dispose()
    End Sub

    Sub manager_NoDev() Handles manager.NoDev
        Console.WriteLine("NoDev: the key is not attached")
    End Sub

    Sub manager_DevInser(ByVal index As Integer) Handles manager.DevInser
        Console.WriteLine("DevInser: key " & index & " attached")
    End Sub

    Sub manager_DevRemove(ByVal index As Integer) Handles manager.DevRemove
        Console.WriteLine("DevRemove: key " & index & " removed")
    End Sub
End Module
