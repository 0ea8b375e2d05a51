' One class, so that the tests that set STUB_WINDOWS and MONO_REGISTRY_PATH take turns.
Public Class MiscTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh temp folder, which Dispose deletes when the test ends.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    <Fact>
    Public Sub IsDevEnvironmentNeedsDevEnvOne()
        ' With the registry pointed at an empty folder, there is no DevEnv value yet, so
        ' IsDevEnvironment starts out False.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Folder)
        Assert.False(IsDevEnvironment())
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\EllaNo\FSForce")
            key.SetValue("DevEnv", 1)
            Assert.True(IsDevEnvironment())
            key.SetValue("DevEnv", 0)
            Assert.False(IsDevEnvironment())
        End Using
    End Sub

    <Fact>
    Public Sub BinToHexGivesUpperCaseHexWithoutDashes()
        ' Bytes 0, 10 and 255 become 00, 0A and FF, always two upper-case digits per byte.
        Assert.Equal("000AFF", BinToHex(New Byte() {0, 10, 255}))
        Assert.Throws(Of ArgumentNullException)(Function() BinToHex(Nothing))
    End Sub

    <Fact>
    Public Sub AppKeyMapsAppNumbersToNodes()
        ' nodes(app) is the expected node for each app: for example, apps 4 to 8 give 3, and app
        ' 10 gives 0.
        Dim nodes = {0, 0, 2, 2, 3, 3, 3, 3, 3, 4, 0}
        For app = 0 To 10
            Assert.Equal(nodes(app), AppKey(app))
        Next
    End Sub

    <Fact>
    Public Sub SendMessageExWritesBothFormsToTheWindow()
        ' Each file in this folder stands for a window titled with the file's name, so "Receiver"
        ' is found and "Nobody" is not.
        Environment.SetEnvironmentVariable("STUB_WINDOWS", Folder)
        Dim window = Path.Combine(Folder, "Receiver")
        File.WriteAllText(window, "")
        Dim hwnd = FindWindow(IntPtr.Zero, "Receiver")
        SendMessageEx(hwnd, New IntPtr(49152), "hi")
        SendMessageEx(hwnd, New IntPtr(7), New Byte() {104, 0, 105, 0})
        ' Each send appends one line to the window's file, and a zero byte follows each payload:
        ' "hi" becomes 686900 with length 3, and the four bytes become 6800690000 with length 5.
        Assert.Equal({"74 49152 3 686900", "74 7 5 6800690000"}, File.ReadAllLines(window))
        Assert.Equal(0, FindWindow(IntPtr.Zero, "Nobody"))
    End Sub

    <Fact>
    Public Sub CreateProcessStartsTheCommandLineOrTellsWhyNot()
        Dim si As New STARTUPINFO With {.dwFlags = STARTF_USESHOWWINDOW, .wShowWindow = SW_HIDE}
        si.cb = Runtime.InteropServices.Marshal.SizeOf(si)
        Dim pi As PROCESS_INFORMATION
        ' Running in Folder makes the shell write its own process id to mark, which is then
        ' compared with pi.dwProcessId for up to 5000 ms.
        Assert.NotEqual(0, CreateProcess(Nothing, "sh -c ""echo $$ > mark""", IntPtr.Zero, IntPtr.Zero, False, 0, IntPtr.Zero, Folder, si, pi))
        Dim mark = Path.Combine(Folder, "mark")
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(mark) AndAlso File.ReadAllText(mark) = pi.dwProcessId & vbLf, 5000))
        Assert.Equal(0, CreateProcess(Nothing, "no-such-program", IntPtr.Zero, IntPtr.Zero, False, 0, IntPtr.Zero, Nothing, si, pi))
        ' A missing program gives error 2.
        Assert.Equal(2, GetLastError())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
