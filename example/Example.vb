' Arguments: window title, text, app number, command line.
Module Example
    ''' <summary>
    ''' Main reads args(0) to args(3), so it throws IndexOutOfRangeException when fewer than four
    ''' arguments are given.
    ''' </summary>
    Sub Main(ByVal args() As String)
        ' The tick count is printed here and again at the end, so the two values bracket the whole
        ' run.
        Console.WriteLine("Ticks: " & GetTickCount())
        Console.WriteLine("Development machine: " & IsDevEnvironment())
        Console.WriteLine("Registry node: " & AppKey(args(2)))
        Dim bytes = Text.Encoding.UTF8.GetBytes(args(1))
        Console.WriteLine("Hex: " & BinToHex(bytes))
        ' A zero class pointer means only the title is matched, and a zero handle means no window
        ' has that title.
        Dim hwnd = FindWindow(IntPtr.Zero, args(0))
        If hwnd = 0 Then
            Console.WriteLine("No window has that title")
        Else
            ' Every process that registers the same name gets the same message id.
            Dim id As New IntPtr(RegisterWindowMessage("pmah"))
            SendMessageEx(hwnd, id, args(1))
            ' The text goes out twice, first as a string and then as its UTF-8 bytes.
            SendMessageEx(hwnd, id, bytes)
            Console.WriteLine("Sent it with id " & id.ToString())
        End If
        Dim si As New STARTUPINFO With {.dwFlags = STARTF_USESHOWWINDOW, .wShowWindow = SW_HIDE}
        ' cb has to hold the structure's size, so it is set after the initializer has built si.
        si.cb = Runtime.InteropServices.Marshal.SizeOf(si)
        Dim pi As PROCESS_INFORMATION
        ' A zero result means failure, and GetLastError then gives the reason.
        If CreateProcess(Nothing, args(3), IntPtr.Zero, IntPtr.Zero, False, 0, IntPtr.Zero, Nothing, si, pi) <> 0 Then
            Console.WriteLine("Started process " & pi.dwProcessId)
        Else
            Console.WriteLine("Could not start it: error " & GetLastError())
        End If
        Console.WriteLine("Ticks: " & GetTickCount())
    End Sub
End Module
