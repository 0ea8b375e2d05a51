' Gathers Win32 interop declarations and small helpers for finding windows, sending them text or
' bytes through WM_COPYDATA, launching processes and reading a registry flag. SendMessageEx fills
' a COPYDATASTRUCT and copies both the payload and the structure into unmanaged memory. It sends
' the structure with SendMessage and frees both blocks once the call returns. AppKey maps
' application numbers to registry node numbers.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

Module Misc
    Public Structure COPYDATASTRUCT
        Dim dwData As IntPtr
        Dim cbData As Integer
        Dim lpData As IntPtr
    End Structure

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' The registry key is opened read-only. A missing key leaves fsf as Nothing, so GetValue
    ''' throws, and that exception, like a value that won't convert for the comparison, lands in the
    ''' Catch and gives False.
    ''' </summary>
    Public Function IsDevEnvironment() As Boolean
        Try
            Using fsf As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\EllaNo\FSForce")
                ' See if we have "1"
                Return (1 = fsf.GetValue("DevEnv"))
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each byte becomes two uppercase hex digits with the dashes removed, e.g. {&amp;H0A,
    ''' &amp;HFF} gives "0AFF".
    ''' </summary>
    Public Function BinToHex(ByVal b() As Byte) As String
        Return BitConverter.ToString(b).Replace("-", "")
    End Function

    Public Const WM_COPYDATA = 74
    Public Sub SendMessageEx(ByVal hwnd As Integer, ByVal dwData As IntPtr, ByVal msg As String)
        Dim cds As COPYDATASTRUCT
        cds = New COPYDATASTRUCT
        cds.dwData = dwData
        ' StringToHGlobalAnsi appends a null terminator, so the extra byte counts it: "abc" gives
        ' cbData 4.
        cds.cbData = msg.Length + 1
        cds.lpData = StringToHGlobalAnsi(msg)
        Dim pCds As IntPtr = AllocHGlobal(SizeOf(cds))
        StructureToPtr(cds, pCds, True)
        ' SendMessage returns only after the receiving window has handled the message, so freeing
        ' the buffers afterwards cannot pull memory out from under it. Passing Nothing makes
        ' wParam IntPtr.Zero.
        SendMessage(hwnd, WM_COPYDATA, Nothing, pCds)
        FreeHGlobal(cds.lpData)
        FreeHGlobal(pCds)
    End Sub
    ' NEW for 1.96
    Public Sub SendMessageEx(ByVal hwnd As Integer, ByVal dwData As IntPtr, ByVal msg() As Byte)
        ' Hack to support Unicode by copying char-for-char into a byte array
        Dim cds As COPYDATASTRUCT
        cds = New COPYDATASTRUCT
        cds.dwData = dwData
        cds.cbData = msg.Length + 1
        ' The buffer is one byte longer than the array so a zero terminator fits: 3 bytes give 4,
        ' with index 3 set to 0.
        cds.lpData = AllocHGlobal(cds.cbData)
        Copy(msg, 0, cds.lpData, msg.Length)
        WriteByte(cds.lpData, msg.Length, 0)
        Dim pCds As IntPtr = AllocHGlobal(SizeOf(cds))
        StructureToPtr(cds, pCds, True)
        SendMessage(hwnd, WM_COPYDATA, Nothing, pCds)
        FreeHGlobal(cds.lpData)
        FreeHGlobal(pCds)
    End Sub

    ''' <summary>
    ''' STARTF_USESHOWWINDOW makes CreateProcess honour wShowWindow, and SW_HIDE there starts the
    ''' window hidden.
    ''' </summary>
    Public Const STARTF_USESHOWWINDOW = &H1
    Public Const SW_HIDE = &H0

    Public Structure STARTUPINFO
        Dim cb As Integer
        Dim lpReserved As String
        Dim lpDesktop As String
        Dim lpTitle As String
        Dim dwX As Integer
        Dim dwY As Integer
        Dim dwXSize As Integer
        Dim dwYSize As Integer
        Dim dwXCountChars As Integer
        Dim dwYCountChars As Integer
        Dim dwFillAttribute As Integer
        Dim dwFlags As Integer
        Dim wShowWindow As Short
        Dim cbReserved2 As Short
        Dim lpReserved2 As Integer
        Dim hStdInput As Integer
        Dim hStdOutput As Integer
        Dim hStdError As Integer
    End Structure

    Public Structure PROCESS_INFORMATION
        Dim hProcess As IntPtr
        Dim hThread As IntPtr
        Dim dwProcessId As Integer
        Dim dwThreadId As Integer
    End Structure

    ''' <summary>
    ''' The tick count is milliseconds since boot, and as a UInteger it wraps after about 49.7 days.
    ''' </summary>
    Declare Function GetTickCount Lib "kernel32" () As UInteger
    ''' <summary>
    ''' The same string gives the same message number in every process, so cooperating programs can
    ''' agree on it.
    ''' </summary>
    Public Declare Function RegisterWindowMessage Lib "user32.dll" Alias "RegisterWindowMessageA" (ByVal lpString As String) As UInt32

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Function CreateProcess(ByVal lpApplicationName As String, ByVal lpCommandLine As String, ByVal lpProcessAttributes As IntPtr, ByVal lpThreadAttributes As IntPtr, ByVal bInheritHandles As Boolean, ByVal dwCreationFlags As UInt32, ByVal lpEnvironment As IntPtr, ByVal lpCurrentDirectory As String, ByRef lpStartupInfo As pmah.Misc.STARTUPINFO, ByRef lpProcessInformation As pmah.Misc.PROCESS_INFORMATION) As Integer
    End Function

    ''' <summary>
    ''' This works because the imports declare SetLastError:=True, which keeps the error code after
    ''' each call.
    ''' </summary>
    Public Function GetLastError() As Integer
        Return GetLastWin32Error()
    End Function

    ''' <summary>
    ''' lpClassName as IntPtr lets callers pass IntPtr.Zero to match on the window title alone. A
    ''' result of 0 means no window was found.
    ''' </summary>
    Public Declare Function FindWindow Lib "user32.dll" Alias "FindWindowA" (ByVal lpClassName As IntPtr, ByVal lpWindowName As String) As Integer

    ' Take a FS App Number and convert to a Registry Node key.
    Public Function AppKey(ByVal FSApp As Integer) As Integer
        ' An FSApp outside 2 to 9 matches no case and the function returns 0.
        Select Case FSApp
            Case 2, 3 ' PS3, LS3
                Return 2
            Case 4, 5, 6, 7, 8 ' PS4, LS4, ELF, FSX, P3D
                Return 3
            Case 9 ' FS9
                Return 4
        End Select
    End Function

End Module
