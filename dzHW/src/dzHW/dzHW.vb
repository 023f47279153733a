Imports System.Runtime.InteropServices

Namespace dzHW

''' <summary>
''' Wraps native window, process, power and device functions of coredll.dll.
''' </summary>
Public Class dzHW
    Implements IDisposable

    ''' <summary>
    ''' This constant defines the message Icon Mark
    ''' used with the MessageBeep function
    ''' </summary>
    Private Const MB_ICONASTERISK As Integer = &H40

    ''' <summary>
    ''' This constant defines the message Icon Mark
    ''' used with the MessageBeep function
    ''' </summary>
    Private Const MB_ICONEXCLAMATION As Integer = &H30

    ''' <summary>
    ''' This constant defines the message Icon Mark
    ''' used with the MessageBeep function
    ''' </summary>
    Private Const MB_ICONHAND As Integer = &H10

    ''' <summary>
    ''' This constant defines the message Icon Mark
    ''' used with the MessageBeep function
    ''' </summary>
    Private Const MB_ICONQUESTION As Integer = &H20

    ''' <summary>
    ''' This constant defines the message Icon Mark
    ''' used with the MessageBeep function
    ''' </summary>
    Private Const MB_OK As Integer = &H0

    ''' <summary>
    ''' Used with the Window function GetWindow. This
    ''' tells the function to get the First Window in the
    ''' group.
    ''' </summary>
    Private Const GW_HWNDFIRST As Integer = 0

    ''' <summary>
    ''' Used with the Window function GetWindow. This
    ''' tells the function to get the Last window in the
    ''' group.
    ''' </summary>
    Private Const GW_HWNDLAST As Integer = 1

    ''' <summary>
    ''' Used with the Window function GetWindow. This
    ''' tells the function to get the next window from
    ''' the handle that was passed.
    ''' </summary>
    Private Const GW_HWNDNEXT As Integer = 2

    ''' <summary>
    ''' Used with the Window function GetWindow. This
    ''' tells the function to get the previous window before
    ''' the handle that was passed.
    ''' </summary>
    Private Const GW_HWNDPREV As Integer = 3

    ''' <summary>
    ''' Used with the Window function GetWindow. This
    ''' tells the function to return the window that
    ''' owns the passed in handle.
    ''' </summary>
    Private Const GW_OWNER As Integer = 4

    ''' <summary>
    ''' Used with the Window function GetWindow. This
    ''' tells the function to get the first child window
    ''' from the passed in window handle.
    ''' </summary>
    Private Const GW_CHILD As Integer = 5

    ''' <summary>
    ''' Posted to a window when the application wants to tell the window to close. 
    ''' Does not terminate the application for any thread other than the thread 
    ''' that created the window.
    ''' </summary>
    Private Const WM_CLOSE As Integer = &H10

    ''' <summary>
    ''' Sets a new window long variable.
    ''' </summary>
    ''' <param name="hwnd">Window Handle</param>
    ''' <param name="nIndex">Offset of the item being changed.</param>
    ''' <param name="dwNewLong">The new value to be used for the item</param>
    ''' <returns>Returns the previous value if succesful or zero if failed</returns>
    Private Declare Function dzSetWindowLong Lib "coredll.dll" Alias "SetWindowLongW" (ByVal hwnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer

    ''' <summary>
    ''' Used to set a new window position.
    ''' </summary>
    ''' <param name="hwnd">Window Handle</param>
    ''' <param name="hWndInsertAfter">Placement of Z order</param>
    ''' <param name="x">X ordinate</param>
    ''' <param name="y">Y ordinate</param>
    ''' <param name="cx">Width</param>
    ''' <param name="cy">Height</param>
    ''' <param name="wFlags">Positioning flags</param>
    ''' <returns>Returns nonzero if successful, zero if failed.</returns>
    Private Declare Function dzSetWindowPos Lib "coredll.dll" Alias "SetWindowPos" (ByVal hwnd As IntPtr, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer

    ''' <summary>
    ''' Retrieves the long pointer at the specified offset.
    ''' </summary>
    ''' <param name="hwnd">Window Handle</param>
    ''' <param name="nIndex">Offset of the item to retrieve.</param>
    ''' <returns>Returns the value of the pointer at the specified offset. </returns>
    Private Declare Function dzGetWindowLong Lib "coredll.dll" Alias "GetWindowLongW" (ByVal hwnd As IntPtr, ByVal nIndex As Integer) As Integer

    ''' <summary>
    ''' Returns the handle to the parent of the window provided.
    ''' </summary>
    ''' <param name="hWnd">Window Handle</param>
    ''' <returns>Returns the parent window handle.</returns>
    Private Declare Function dzGetParent Lib "coredll.dll" Alias "GetParent" (ByVal hWnd As IntPtr) As IntPtr

    ''' <summary>
    ''' Determines if a window handle is valid.
    ''' </summary>
    ''' <param name="hWnd">Window Handle</param>
    ''' <returns>Returns true if valid false if not.</returns>
    Private Declare Function dzIsWindow Lib "coredll.dll" Alias "IsWindow" (ByVal hWnd As IntPtr) As Boolean

    ''' <summary>
    ''' Determines the visibility state of the window handle.
    ''' </summary>
    ''' <param name="hWnd">Window Handle</param>
    ''' <returns>Returns true if visible. Otherwise returns false.</returns>
    Private Declare Function dzIsWindowVisible Lib "coredll.dll" Alias "IsWindowVisible" (ByVal hWnd As IntPtr) As Boolean

    ''' <summary>
    ''' Returns the instance handle of the specified module.
    ''' </summary>
    ''' <param name="lpModuleName">Address of null-terminated string containing the name of the loaded module.
    '''  The file name of a module run in a process is the name of the 
    '''  executable file specified by the CreateProcess function, or the name
    '''  specified by the LoadLibrary or LoadLibraryEx function for a
    '''  DLL. This parameter can be "NULL" to get the module handle for the 
    '''  calling process. This string can not be longer than MAX_PATH TCHARs.</param>
    ''' <returns>Returns the module handle for the specified module if successful, or NULL otherwise.</returns>
    Private Declare Function dzGetModuleHandle Lib "coredll.dll" Alias "GetModuleHandle" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpModuleName As String) As IntPtr

    ''' <summary>
    ''' The GetActiveWindow function retrieves the active window associated 
    ''' with the calling thread's message queue. This window can be null.
    ''' </summary>
    ''' <returns>Returns a window handle if successful.
    '''    If the calling thread does not have an active window, 
    '''    the return value is NULL.</returns>
    Private Declare Function GetActiveWindow Lib "coredll.dll" () As IntPtr

    ''' <summary>
    ''' The ShowWindow function sets the specified window's show state.
    ''' </summary>
    ''' <param name="hwnd">Handle to the window.</param>
    ''' <param name="nCmdShow">Window show command. This parameter can be one of these values.
    '''SWML_HIDE Hides the window and activates another window. 
    '''SWML_SHOW Activates and displays the window. 
    '''SWML_MAXIMIZE Maximizes the specified window. 
    '''SWML_MINIMIZE Minimizes the specified window and activates the next top-level window in the z-order. 
    '''SWML_RESTORE Activates and displays a window. If the window is minimized or maximized, the system restores it to its original size and position. This flag should be specified when restoring a minimized window.</param>
    ''' <returns>Nonzero if successful.
    ''' Zero otherwise.</returns>
    Private Declare Function dzShowWindow Lib "coredll.dll" Alias "ShowWindow" (ByVal hwnd As IntPtr, ByVal nCmdShow As Integer) As Integer

    ''' <summary>
    ''' The PostMessage function places (posts) a message in the message 
    ''' queue associated with the thread that created the specified window
    ''' and returns without waiting for the thread to process the message.
    ''' </summary>
    ''' <param name="hWnd"> Window Handle  Handle of the window whose window 
    '''   procedure is to receive the message.  The following values have 
    '''   special meanings.
    ''' -1 Message is posted to all top-level windows in the system, 
    '''     including disabled or invisible unowned windows, overlapped 
    ''' windows, and pop-up windows. The message is not posted to child
    ''' windows.</param>
    ''' <param name="wMsg">Specifies the message to be sent.</param>
    ''' <param name="wParam">Specifies additional message-dependent information.</param>
    ''' <param name="lParam">Specifies additional message-dependent information.</param>
    ''' <returns>If the function succeeds, the return value is 
    '''   nonzero.
    '''   If the function fails, the return value is 0.</returns>
    Private Declare Function dzPostMessage Lib "coredll.dll" Alias "PostMessage" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean

    ''' <summary>
    ''' Copies the text of the specified window's title bar 
    ''' (if it has one) into a buffer. If the specified window is 
    ''' a control, the text of the control is copied. However, 
    ''' GetWindowText cannot retrieve the text of a control in another 
    ''' application.
    ''' </summary>
    ''' <param name="hwnd"> Window Handle Handle of the window or control with text.</param>
    ''' <param name="lpString">Address of the buffer to copy the retrieved text into.</param>
    ''' <param name="cch">Maximim number of characters to copy including the 
    ''' terminating null character.</param>
    ''' <returns>If the function succeeds, the return value is the length, 
    ''' in characters, of the returned string, not including the 
    ''' terminating null character. If the window has no text or if 
    ''' text cannot be found, the return value is zero.</returns>
    Private Declare Function dzGetWindowText Lib "coredll.dll" Alias "GetWindowText" (ByVal hwnd As IntPtr, ByVal lpString As System.Text.StringBuilder, ByVal cch As Integer) As Integer

    ''' <summary>
    ''' Changes the text of a specified window's title bar 
    ''' (if it has one). If the specified window is a control, the text 
    ''' of the control is changed. However, SetWindowText cannot change 
    ''' the text of a control in another application.
    ''' </summary>
    ''' <param name="hwnd">Handle of the window or control whose text is to be changed.</param>
    ''' <param name="lpString">Address of the null-terminated new window or control text.</param>
    ''' <param name="cch">Length of the new text in characters.</param>
    ''' <returns>If the function succeeds, the return value is nonzero. 
    ''' If the function fails, the return value is 0.</returns>
    Private Declare Function dzSetWindowText Lib "coredll.dll" Alias "SetWindowText" (ByVal hwnd As IntPtr, ByVal lpString As String, ByVal cch As Integer) As Integer

    ''' <summary>
    ''' Retrieves the name of a window's class.
    ''' </summary>
    ''' <param name="hwnd"> Window Handle Handle of the window to get the class name for.</param>
    ''' <param name="lpClassName">Class name of the window.</param>
    ''' <param name="nMaxCount">Maximum length of the class name to retrieve, in characters.</param>
    ''' <returns>If the function succeeds, the return value is the number of characters copied to
    ''' the class name buffer. If the window has no name, the return value is zero.</returns>
    Private Declare Function dzGetClassName Lib "coredll.dll" Alias "GetClassName" (ByVal hwnd As IntPtr, ByVal lpClassName As System.Text.StringBuilder, ByVal nMaxCount As Integer) As Integer

    ''' <summary>
    ''' The GetWindow function retrieves the handle of a window 
    '''   that has the specified relationship (Z-Order or owner) to the 
    '''   specified window.
    ''' </summary>
    ''' <param name="hwnd">Window Handle Handle of a window. The window handle retrieved is  
    ''' relative to this window, based on the value of the uCmd 
    ''' parameter.</param>
    ''' <param name="wCmd">Specifies the relationship between the specified window and  
    ''' the window whose handle is to be retrieved. This parameter 
    ''' can be one of the GW_ values.</param>
    ''' <returns>If the function succeeds, the return value is a window handle. 
    '''If no window exists with the specified relationship to the 
    '''specified window, the return value is NULL. </returns>
    Private Declare Function dzGetWindow Lib "coredll.dll" Alias "GetWindow" (ByVal hwnd As IntPtr, ByVal wCmd As Integer) As Integer

    ''' <summary>
    ''' The GetWindowRect function retrieves the dimensions of the bounding rectangle of the specified window. The dimensions are given in screen coordinates that are relative to the upper-left corner of the screen.
    ''' </summary>
    ''' <param name="hwnd">Windows Handle Handle to the window.</param>
    ''' <param name="lpRect">Pointer to a RECT structure that receives the screen 
    ''' coordinates of the upper-left and lower-right corners of the window.</param>
    ''' <returns>If the function succeeds, the return value is nonzero. 
    ''' If the function fails, the return value is 0.</returns>
    Private Declare Function dzGetWindowRect Lib "coredll.dll" Alias "GetWindowRect" (ByVal hwnd As IntPtr, ByRef lpRect As RECT) As Integer

    ''' <summary>
    ''' The GetCapture function retrieves a handle to the window (if any) that has captured the mouse.
    ''' </summary>
    ''' <returns>The return value is a handle to the capture window associated with the 
    '''current thread.
    '''If no window in the thread has captured the mouse, the return 
    '''value is NULL.</returns>
    ''' <remarks>Only one window at a time can capture the mouse; this window 
    ''' receives mouse input whether or not the cursor is within its 
    ''' borders. A window receives all mouse input while it has 
    ''' the mouse captured, regardless of whether any other application 
    ''' has a visible window under the cursor.</remarks>
    <DllImport("coredll.dll", EntryPoint:="GetCapture", SetLastError:=True)> _
    Private Shared Function GetCapture() As IntPtr
    End Function

    ''' <summary>
    ''' The KernelIoControl function allows the caller to control input 
    ''' and output in the kernel.
    ''' </summary>
    ''' <param name="dwIoControlCode">Specifies the input and output (I/O) control code for the operation.
    '''This code specifies the dwIoControlCode parameter passed to 
    '''the function call. The code determines how the functions are 
    ''' called.</param>
    ''' <param name="lpInBuf">Pointer to the buffer that contains the data required to
    ''' perform the operation.  This parameter can be NULL if the 
    ''' dwIoControlCode  parameter specifies an operation that does 
    ''' not require input data.</param>
    ''' <param name="nInBufSize">Size, in bytes, of the buffer pointed to by the lpInBuf parameter.</param>
    ''' <param name="lpOutBuf">Pointer to the buffer that receives the output data. This  
    '''parameter can be NULL if the dwIoControlCode parameter specifies 
    '''an operation that does not produce output data.</param>
    ''' <param name="nOutBufSize">Size, in bytes, of the buffer pointed to by lpOutBuf.</param>
    ''' <param name="lpBytesReturned">Pointer to a 32-bit variable that receives 
    '''the size, in bytes, of the data 
    ''' stored into the buffer pointed to by lpOutBuf. If the output 
    '''buffer is too small to receive any data, lpBytesReturned is set 
    '''to zero.</param>
    ''' <returns>If the operation completes successfully, the return value is TRUE. 
    '''If the operation fails or is not completed, the return value 
    '''is FALSE. To retrieve extended error information, call GetLastError.</returns>
    ''' <remarks>The functions invoked by this function are associated with calls 
    '''to DeviceIoControl in applications running in user mode.</remarks>
    <DllImport("coredll.dll", EntryPoint:="KernelIoControl")> _
    Private Shared Function KernelIoControl(ByVal dwIoControlCode As Integer, ByVal lpInBuf As IntPtr, ByVal nInBufSize As Integer, ByVal lpOutBuf As IntPtr, ByVal nOutBufSize As Integer, ByRef lpBytesReturned As Integer) As Integer
    End Function

    ''' <summary>
    ''' The MessageBeep function plays a waveform sound. The waveform 
    ''' sound for each sound type is identified by an entry in the 
    ''' registry.
    ''' </summary>
    ''' <param name="wType">Sound type, as specified in the registry. This parameter can 
    '''be 0xFFFFFFFF, to use the standard beep..</param>
    ''' <returns>If the function succeeds, the return value is nonzero.
    '''If the function fails, the return value is 0.</returns>
    ''' <remarks> Windows CE is capable of playing only 16-bit, 11-kHz, mono 
    ''' waveform audio.</remarks>
    Private Declare Function dzMessageBeep Lib "coredll.dll" Alias "MessageBeep" (ByVal wType As Integer) As Integer

    ''' <summary>
    ''' The GetTickCount function retrieves the number of milliseconds that have elapsed since the system was started. It is useful for testing events.
    ''' </summary>
    ''' <returns>The number of milliseconds that have elapsed since the system was 
    ''' started. This is useful for testing events.
    ''' Because the return value is stored in a DWORD value, it will wrap 
    ''' around to zero if the system is run continuously for 49.7 days. 
    ''' If you are concerned about the system being run continously, 
    ''' you  will want to implement some code to monitor for the 
    ''' return value.  It can still be useful for events under 48 days.
    ''' If you are concerned with larger more accurate tick counting 
    ''' use the QueryPerformanceCounter and QueryPerformanceFrequency 
    ''' calls instead.</returns>
    Private Declare Function dzGetTickCount Lib "coredll.dll" Alias "GetTickCount" () As Integer

    ''' <summary>
    ''' The GetSystemPowerStatus function retrieves the power status of the 
    ''' system. The System member variables indicate if the device is 
    ''' connected to an external power source, if the main or backup 
    ''' batteries are being used, the status of the batteries, and the 
    ''' remaining battery life in the event that power is lost.
    ''' </summary>
    ''' <param name="ps">Address of a SYSTEM_POWER_STATUS_EX structure that receives power 
    '''status information.</param>
    ''' <param name="fUpdate">True asks the driver for the latest information rather than
    ''' what it cached.</param>
    ''' <returns>If the function succeeds, the return value is nonzero (TRUE).
    ''' If the function fails, the return value is zero (FALSE).</returns>
    Private Declare Function GetSystemPowerStatus Lib "coredll.dll" Alias "GetSystemPowerStatusEx" (ByRef ps As SYSTEM_POWER_STATUS_EX, ByVal fUpdate As Boolean) As Boolean

    ''' <summary>
    ''' The FindWindow function retrieves a handle to the top-level window whose class name and window name match the specified strings. This function does not search child windows.
    ''' </summary>
    ''' <param name="lpClassName">Address of the class name or class atom created by previous calls to RegisterClass or RegisterClassEx. The class atom, a 16-bit value, must be in the low-order word of lpClassName; the high-order word must be zero.</param>
    ''' <param name="lpWindowName"> Address of the window name (the window's title). If this parameter is 0, all window names match.</param>
    ''' <returns>If the function succeeds, the return value is the handle to the 
    ''' window that has the specified class name and window name. If the 
    ''' function fails, the return value is NULL.</returns>
    Private Declare Function FindWindow Lib "coredll.dll" Alias "FindWindow" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpClassName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpWindowName As String) As IntPtr

    ''' <summary>
    ''' The SetForegroundWindow function puts the thread that created a window into the foreground and activates the window.
    ''' Keyboard input is directed to the window, and various visual cues are changed for the user.
    ''' </summary>
    ''' <param name="hWnd">The window handle</param>
    ''' <returns>Returns true if successful, false if not or the window handle is not valid.</returns>
    Private Declare Function SetForegroundWindow Lib "coredll.dll" Alias "SetForegroundWindow" (ByVal hWnd As IntPtr) As Boolean

    ''' <summary>
    ''' The only setup is the InputPanel created by the field initializer.
    ''' </summary>
    Public Sub New()

    End Sub

    Private Function LoadAssembly(ByVal AssemblyName As String) As Boolean
        Try
            ' Any failure while loading, such as a missing file or a bad image, returns False. The
            ' loaded assembly is not kept.
            System.Reflection.Assembly.LoadFrom(AssemblyName)
            Return (True)
        Catch ex As Exception
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Retrieves the value of the GetWindowLong function based on the parameters passed.
    ''' </summary>
    ''' <param name="hWnd">Window Handle</param>
    ''' <param name="nIndex">Offset of value to be retreived.</param>
    ''' <returns>Returns the value at the offset given.</returns>
    Public Function GetWindowLong(ByVal hWnd As Integer, ByVal nIndex As Integer) As Integer
        ' The public wrappers take handles as Integer and wrap them in IntPtr here. An IntPtr
        ' holds any 32-bit handle value unchanged.
        Dim myHwnd As New IntPtr(hWnd)
        Return (dzGetWindowLong(myHwnd, nIndex))
    End Function

    ''' <summary>
    ''' Sets the pointer at a specified offset to the value passed.
    ''' </summary> 
    ''' <param name="hWnd">Window Handle</param>
    ''' <param name="nIndex">Offset of the item to be changed</param>
    ''' <param name="dwNewLong">New value to be set at the offset</param>
    ''' <returns>Returns the original value if successful. If there is a problem 
    '''with the call the return value is zero.</returns>
    Public Function SetWindowLong(ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
        Dim myHwnd As New IntPtr(hWnd)
        Return (dzSetWindowLong(myHwnd, nIndex, dwNewLong))
    End Function

    ''' <summary>
    ''' Used to setup the ZOrder of the screen. A nonzero value for the return indicates a successful call
    ''' to the function.
    ''' </summary>
    ''' <param name="hwnd">Window Handle</param>
    ''' <param name="hWndInsertAfter">Placement of Z order.</param>
    ''' <returns>Returns nonzero if successful and zero with a call to GET_LAST_ERROR for further information. </returns>
    Public Function SetWindowPos(ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
        Dim myHWND As New IntPtr(hwnd)
        ' hWndInsertAfter goes through as a plain Integer and is not wrapped. The position, size
        ' and flags are passed unchanged.
        Return (dzSetWindowPos(myHWND, hWndInsertAfter, x, y, cx, cy, wFlags))
    End Function

    ''' <summary>
    ''' Returns the window handle for the Parent of the given window.
    ''' </summary>
    ''' <param name="hWnd">The current window handle.</param>
    ''' <returns>Returns the parent window handle. If the parent handle is not a valid
    ''' mapped window handle in the process then the value will be returned as zero. </returns>
    Public Function GetParent(ByVal hWnd As Integer) As Integer
        Dim myHwnd As New IntPtr(hWnd)
        Return (dzGetParent(myHwnd).ToInt32)
    End Function

    ''' <summary>
    ''' Determines if a window is valid or not.
    ''' </summary>
    ''' <param name="hWnd">Window Handle</param>
    ''' <returns>Returns True if the handle is a valid window handle, False if it not true.</returns>
    Public Function IsWindow(ByVal hWnd As Integer) As Boolean
        Dim myHwnd As New IntPtr(hWnd)
        Return (dzIsWindow(myHwnd))
    End Function

    ''' <summary>
    ''' Determines the visibility state of the window handle.
    ''' </summary>
    ''' <param name="hWnd">Window Handle</param>
    ''' <returns>Returns true if the window is visible. False and the window is not visible.</returns>
    Public Function IsWindowVisible(ByVal hWnd As Integer) As Boolean
        Dim myHwnd As New IntPtr(hWnd)
        Return (dzIsWindowVisible(myHwnd))
    End Function

    ''' <summary>
    ''' Returns the process Handle with the given ProcessName if it exists. The ProcessName
    ''' should be passed in upper case. Process Names passed in lower case will not be found.
    ''' </summary>
    ''' <param name="ProcessName">The Process Name if letters should be capitalized.</param>
    ''' <returns>Returns the Process Handle if the ProcessName is valid a zero value is returned.</returns>
    Public Shared Function GetProcessHandle(ByVal ProcessName As String) As Integer
        Return (Win32Processes.dzProcesses.GetProcessID(ProcessName))
    End Function

    ''' <summary>
    ''' Returns a String Array with the current executable name with an .exe extension in upper case
    ''' All processes that are running on the device.
    ''' </summary>
    Public Function GetProcesses() As String()
        Return (Win32Processes.dzProcesses.GetProcess())
    End Function

    ''' <summary>
    ''' Function to kill a running process on the Operating System.
    ''' </summary>
    ''' <param name="ProcessName">The name of a process to be terminated.</param>
    ''' <returns>Returns True if the process is successfully terminated. False if the process
    ''' could not be terminated.</returns>
    Public Function KillProcess(ByVal ProcessName As String) As Boolean
        ' The process ID is looked up by name first, so ProcessName follows the same casing rule
        ' as GetProcessHandle. The value found is passed to Kill as returned.
        Dim processID As Integer = Win32Processes.dzProcesses.GetProcessID(ProcessName)
        Return (Win32Processes.dzProcesses.Kill(processID))
    End Function

    ''' <summary>
    ''' Gets a handle to a module based on the name given. Generally speaking this is an exe or a dll
    ''' It can also be NULL if you want a handle to the current process.
    ''' </summary>
    ''' <param name="ModuleName">The module name, or NULL for the current process.</param>
    ''' <returns>Returns a handle to the module if found in the system.</returns>
    Public Function GetModuleHandle(ByVal ModuleName As String) As Integer
        Dim myModule As String
        ' "NULL" in any letter case becomes Nothing, so the native call receives a null pointer
        ' and returns the handle of the calling process. ModuleName itself must not be Nothing,
        ' because ToUpper is called on it first.
        If ModuleName.ToUpper = "NULL" Then
            myModule = Nothing
        Else
            myModule = ModuleName
        End If
        Return (dzGetModuleHandle(myModule).ToInt32)
    End Function

    ''' <summary>
    ''' This call returns the handle of the current active window. 
    ''' </summary>
    ''' <returns>Returns the Window Handle</returns>
    Public Function GetActiveWindowHandle() As Integer
        Return (GetActiveWindow.ToInt32)
    End Function

    ''' <summary>
    ''' This call will return a window handle based on the passed in class
    ''' and window names. If multiple instances of the window class 
    ''' exist there is no guarantee that the handle returned is for
    ''' the window you want. It is best to only pass in a window name
    ''' so that the handle returned is more likely to be the one you want.
    ''' </summary>
    ''' <param name="ClassName">The Windows Class Name. 
    '''If nothing matters then it should be passed in as NULL.</param>
    ''' <param name="WindowName">The Window Name. Like Start.
    '''If nothing matters then it should be passed in as NULL.</param>
    ''' <returns>Returns the Window handle.</returns>
    Public Function GetWindowHandle(ByVal ClassName As String, ByVal WindowName As String) As Integer
        Dim [myClass] As String
        Dim myWindow As String

        ' Both names follow the same rule: the text "NULL" in any case becomes Nothing, which
        ' FindWindow treats as matching any value. Neither argument may be Nothing, because
        ' ToUpper is called on each.
        If ClassName.ToUpper = "NULL" Then
            [myClass] = Nothing
        Else
            [myClass] = ClassName
        End If

        If WindowName.ToUpper = "NULL" Then
            myWindow = Nothing
        Else
            myWindow = WindowName
        End If

        ' ToInt32 narrows the handle to Integer. 0 means no window matched.
        Return (FindWindow([myClass], myWindow).ToInt32)
    End Function

    ''' <summary>
    ''' Function to retrieve the class name of the specified window.
    ''' </summary>
    ''' <param name="hWnd">The handle of the window</param>
    ''' <param name="StrLen">The maximum length required. </param>
    ''' <returns>Returns a string value with the class name of the given window.</returns>
    Public Function GetClassName(ByVal hWnd As Integer, ByVal StrLen As Integer) As String
        ' The builder capacity equals the nMaxCount passed, so the native call is limited to
        ' StrLen characters including the terminator. A name longer than StrLen - 1 comes back
        ' truncated. The copied count is ignored, so when nothing is copied the builder stays
        ' empty.
        Dim myStr As New System.Text.StringBuilder("", StrLen)
        Dim myHWND As New IntPtr(hWnd)
        dzGetClassName(myHWND, myStr, StrLen)
        Return (myStr.ToString)
    End Function

    ''' <summary>
    ''' The GetWindowText Call returns a string value of the
    ''' Windows Title associated with the passed in Window Handle.
    ''' </summary>
    ''' <param name="hWnd">The Window Handle to get the window value for.</param>
    ''' <param name="StrLen">Specifies the maximum length of the returned string
    ''' If you see the string being truncated you will want to add more to 
    ''' the length parameter.</param>
    ''' <returns>Returns a String Value</returns>
    Public Function GetWindowText(ByVal hWnd As Integer, ByVal StrLen As Integer) As String
        ' The buffer rule is the same as in GetClassName: at most StrLen - 1 characters of the
        ' title come back.
        Dim myStr As New System.Text.StringBuilder("", StrLen)
        Dim myHWND As New IntPtr(hWnd)
        dzGetWindowText(myHWND, myStr, StrLen)
        Return (myStr.ToString)
    End Function

    ''' <summary>
    ''' Used to set the title text associated with the window handle
    ''' </summary>
    ''' <param name="hWnd">The window handle</param>
    ''' <param name="WindowText">The new window text associated with the handle</param>
    ''' <returns>Returns a nonzero value if successful. Otherwise you want to call GET_LAST_ERROR 
    ''' to get the error code return.</returns>
    Public Function SetWindowText(ByVal hWnd As Integer, ByVal WindowText As String) As String
        Dim myHwnd As New IntPtr(hWnd)
        ' WindowText.Length is passed as the character count, so WindowText must not be Nothing.
        Return (dzSetWindowText(myHwnd, WindowText, WindowText.Length))
    End Function

    ''' <summary>
    ''' Returns the First Window Handle based on the hWnd passed. This 
    ''' value does not take into account the visible state of the window
    ''' handle.
    ''' </summary>
    ''' <param name="hWnd">The windows handle to search from.</param>
    ''' <returns>Returns the first window handle found.</returns>
    Public Function GetWindowFirst(ByVal hWnd As Integer) As Integer
        Dim myHwnd As New IntPtr(hWnd)
        ' dzGetWindow returns the handle as an Integer, and 0 when no window has the requested
        ' relationship. To walk windows in Z order, start from GetWindowFirst and call
        ' GetWindowNext until it returns 0.
        Return (dzGetWindow(myHwnd, GW_HWNDFIRST))
    End Function

    ''' <summary>
    ''' Returns the Next Window Handle based on the hWnd passed. This 
    ''' value does not take into account the visible state of the window
    ''' handle.
    ''' </summary>
    ''' <param name="hWnd">The windows handle to search from.</param>
    ''' <returns>Returns the next window handle found.</returns>
    Public Function GetWindowNext(ByVal hWnd As Integer) As Integer
        Dim myHwnd As New IntPtr(hWnd)
        Return (dzGetWindow(myHwnd, GW_HWNDNEXT))
    End Function

    ''' <summary>
    ''' Given the specified window handle this call will 
    ''' return the window handle for the first child window.
    ''' </summary>
    ''' <param name="hWnd">The windows handle to search from.</param>
    ''' <returns>Returns the Window Handle value.</returns>
    Public Function GetWindowChild(ByVal hWnd As Integer) As Integer
        Dim myHwnd As New IntPtr(hWnd)
        ' Returns 0 when hWnd has no child window.
        Return (dzGetWindow(myHwnd, GW_CHILD))
    End Function

    ''' <summary>
    ''' Given the specified window handle a message is posted to 
    ''' the window and the function returns. This call does not wait
    ''' for the window to process the message.
    ''' </summary>
    ''' <param name="hWnd">Windows Handle</param>
    ''' <param name="wMsg">Specifies the message to be sent.</param>
    ''' <param name="wParam">Specifies additional message-dependent information.</param>
    ''' <param name="lParam">Specifies additional message-dependent information.</param>
    ''' <returns>Returns True if successful, False if not.</returns>
    Public Function PostMessage(ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
        Dim myHwnd As New IntPtr(hWnd)
        Try
            ' An exception from the call, such as a missing entry point, returns False, the same
            ' value as a failed post.
            Return (dzPostMessage(myHwnd, wMsg, wParam, lParam))
        Catch ex As Exception
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' The ShowWindow call allows you to change the visibility state 
    ''' of a window. You can also use this to minimize or maximize the window.
    ''' </summary>
    ''' <param name="hWnd">Window Handle</param>
    ''' <param name="nCmdShow">SWML_HIDE = &amp;H0
    '''SWML_SHOW = &amp;H5
    '''SWML_MAXIMIZE = &amp;H3
    '''SWML_MINIMIZE = &amp;H6
    '''SWML_RESTORE = &amp;H9</param>
    ''' <returns>Returns nonzero if successful, zero otherwise.</returns>
    Public Function ShowWindow(ByVal hWnd As Integer, ByVal nCmdShow As Integer) As Integer
        Dim myHwnd As New IntPtr(hWnd)
        Return (dzShowWindow(myHwnd, nCmdShow))
    End Function

    ''' <summary>
    ''' This call will return an integer array of the screen coordintes for the 
    ''' specified window handle.
    ''' Top   = element 1
    ''' Left  = element 0
    ''' Bottom = element 3
    ''' Right =  element 2
    ''' </summary>
    ''' <param name="hWnd">The Window Handle</param>
    ''' <returns>Returns Integer Array (0-4), elements 0-3 hold the coordinates</returns>
    Public Function GetWindowRect(ByVal hWnd As Integer) As Integer()
        Dim myHwnd As New IntPtr(hWnd)
        ' ret(4) sets an upper bound of 4, so the array has five elements. Element 4 is never
        ' assigned and stays 0, so only elements 0 to 3 carry coordinates.
        Dim ret(4) As Integer

        Dim myRect As New RECT
        ' The result is not tested, so an array is returned even when the call fails.
        dzGetWindowRect(myHwnd, myRect)

        ret(0) = myRect.Left
        ret(1) = myRect.Top
        ret(2) = myRect.Right
        ret(3) = myRect.Bottom
        Return (ret)

    End Function

    ''' <summary>
    ''' If the window by that name is available this call 
    ''' will put it in the foreground
    ''' </summary>
    ''' <param name="WindowName">The window name to bring to the front. This must be exact</param>
    ''' <returns>Returns True if the window can be put in the foreground.</returns>
    Public Function BringWindowToFront(ByVal WindowName As String) As Boolean
        Try
            ' A null class name makes FindWindow match on the title alone, so WindowName must
            ' equal the title exactly. A zero handle returns False without calling
            ' SetForegroundWindow.
            Dim myHwnd As IntPtr = FindWindow(Nothing, WindowName)
            If myHwnd.Equals(IntPtr.Zero) Then
                Return (False)
            Else
                Return (SetForegroundWindow(myHwnd))
            End If
        Catch ex As Exception
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Brings the window to the foreground based on the passed in class name.
    ''' </summary>
    ''' <param name="ClassName">The class name to bring to the front.</param>
    ''' <returns>Returns True if successful, false if not</returns>
    Public Function BringWindowToFrontC(ByVal ClassName As String) As Boolean
        Try
            ' A null window name matches any title. When several windows share the class, only the
            ' one FindWindow returns is brought forward.
            Dim myHwnd As IntPtr = FindWindow(ClassName, Nothing)
            If myHwnd.Equals(IntPtr.Zero) Then
                Return (False)
            Else
                Return (SetForegroundWindow(myHwnd))
            End If
        Catch ex As Exception
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Instead of attempting to update a window using Invalidate and then a 
    ''' whole bunch of calls you can use this function for basically the same
    ''' thing without trying to figure out the WM numbers.
    ''' </summary>
    ''' <param name="WindowName">The Window Name to post the message to</param>
    ''' <param name="wMsg">Specifies the message to be sent.</param>
    ''' <param name="wParam">Specifies additional message-dependent information.</param>
    ''' <param name="lParam">Specifies additional message-dependent information.</param>
    ''' <returns>Returns True if successful, false if not.</returns>
    Public Function PostMessageToWindow(ByVal WindowName As String, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
        Dim myHwnd As IntPtr
        Try

            ' Finds the window by exact title only. When several windows share that title, only
            ' one receives the message. The call returns once the message is queued and does not
            ' wait for it to be handled.
            myHwnd = FindWindow(Nothing, WindowName)
            If myHwnd.Equals(IntPtr.Zero) Then
                Return (False)
            Else
                Return (dzPostMessage(myHwnd, wMsg, wParam, lParam))
            End If
        Catch ex As Exception
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Instead of attempting to update a window using Invalidate and then a 
    ''' whole bunch of calls you can use this function for basically the same
    ''' thing without trying to figure out the WM numbers.
    ''' </summary>
    ''' <param name="ClassName">The Class Name to find the window name for.</param>
    ''' <param name="wMsg">Specifies the message to be sent.</param>
    ''' <param name="wParam">Specifies additional message-dependent information.</param>
    ''' <param name="lParam">Specifies additional message-dependent information.</param>
    ''' <returns>Returns True if successful, False if not</returns>
    Public Function PostMessageToWindowC(ByVal ClassName As String, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
        Dim myHwnd As IntPtr
        Try

            ' Finds the window by class only. When several windows share the class, only the one
            ' FindWindow returns receives the message.
            myHwnd = FindWindow(ClassName, Nothing)
            If myHwnd.Equals(IntPtr.Zero) Then
                Return (False)
            Else
                Return (dzPostMessage(myHwnd, wMsg, wParam, lParam))
            End If
        Catch ex As Exception
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Each dzHW instance creates its own InputPanel when it is constructed. Dispose releases it.
    ''' </summary>
    Private mInputPanel As New Microsoft.WindowsCE.Forms.InputPanel
    Private mSipDefined As Boolean

    ''' <summary>
    ''' Get or Set the Input Panel state.  This is quite slow writing so avoid
    ''' accessing it often.  Instead, read the property and record the value
    ''' at startup and never change it unless necessary.
    ''' </summary>
    Public Property InputPanel() As Boolean
        Get
            Return mInputPanel.Enabled
        End Get
        Set(ByVal Value As Boolean)
            mInputPanel.Enabled = Value
            mSipDefined = True
        End Set
    End Property

    ' EXPERIMENTAL CODE FOLLOWS.  YOU USE AT YOUR OWN RISK.
    ' This builds the control code sent to the KernelIoControl function
    Private Function CTL_CODE(ByVal DeviceType As Integer, ByVal Func As Integer, ByVal Method As Integer, ByVal Access As Integer) As Integer
        ' Packs the fields into one control code: DeviceType in bits 16 and up, Access in bits
        ' 14-15, Func in bits 2-13 and Method in bits 0-1. Each value must fit its width or it
        ' spills into the next field. A DeviceType of &H8000 or more sets the sign bit and gives a
        ' negative Integer.
        Return CInt((DeviceType << 16) Or (Access << 14) Or (Func << 2) Or Method)
    End Function

    Private Const FILE_DEVICE_HAL As Integer = &H101
    Private Const METHOD_BUFFERED As Integer = 0
    Private Const FILE_ANY_ACCESS As Integer = 0

    ''' <summary>
    ''' Soft resets the device. Returns nonzero if successful, 0 otherwise.
    ''' </summary>
    Public Function SoftReset() As Integer
        Dim pcbReturned As Integer = 0
        ' With FILE_DEVICE_HAL = &H101, Func 15 and the other two fields 0, the code is &H01010000
        ' Or (15 << 2) = &H0101003C.
        Dim dwCode As Integer = CTL_CODE(FILE_DEVICE_HAL, 15, METHOD_BUFFERED, FILE_ANY_ACCESS)
        ' No input or output buffer is passed, so both sizes are 0 and pcbReturned only receives
        ' the byte count the kernel reports. The native BOOL comes back as an Integer: nonzero on
        ' success, 0 on failure.
        Return (KernelIoControl(dwCode, IntPtr.Zero, 0, IntPtr.Zero, 0, pcbReturned))
    End Function

    ''' <summary>
    ''' Possible wtype values include:
    ''' MB_ICONASTERISK = &amp;H40
    ''' MB_ICONEXCLAMATION = &amp;H30
    ''' MB_ICONHAND = &amp;H10
    ''' MB_ICONQUESTION = &amp;H20
    ''' MB_OK = &amp;H0
    ''' </summary>
    ''' <param name="wType">The message icon type.</param>
    ''' <returns>Returns Non Zero Value if the call is successful.</returns>
    Public Function MessageBeep(ByVal wType As Integer) As Integer
        Try
            ' An exception returns 0, the same value the native call uses for failure. The MB_
            ' constants are private, so callers pass the numeric values listed above.
            Return (dzMessageBeep(wType))
        Catch ex As Exception
            Return (0)
        End Try
    End Function

    ''' <summary>
    ''' This function call will return the time interval in milliseconds 
    ''' since the device started.
    ''' </summary>
    ''' <returns>Returns the number of milliseconds that have elapsed since the system was 
    ''' started. This is useful for testing events.
    ''' Because the return value is stored in a DWORD value, it will wrap 
    ''' around to zero if the system is run continuously for 49.7 days. 
    ''' If you are concerned about the system being run continously, 
    ''' you  will want to implement some code to monitor for the 
    ''' return value.  It can still be useful for events under 48 days.
    ''' If you are concerned with larger more accurate tick counting 
    ''' use the QueryPerformanceCounter and QueryPerformanceFrequency 
    ''' calls instead.</returns>
    Public Function GetTickCount() As Integer
        ' If the call throws, control falls through the empty Catch and the function returns 0,
        ' the Integer default.
        Try
            ' The native DWORD is declared as Integer, so the value turns negative after 2^31 ms
            ' (about 24.8 days of uptime) and returns to 0 after 2^32 ms (about 49.7 days).
            Return (dzGetTickCount)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    '''  Will return if the device is connected to an AC line or not.
    '''  0 = Battery Power
    '''  1 = AC line power
    '''  255 = Unknown status.
    ''' </summary>
    ''' <returns>Zero if on battery power. 1 if on AC line. Else 255 for unknown.</returns>
    Public Function GetACLineStatus() As Integer
        Try
            Dim ps As New SYSTEM_POWER_STATUS_EX
            ' The Boolean result is not tested. An exception, such as a missing entry point,
            ' returns 0, the same value that means battery power.
            GetSystemPowerStatus(ps, True)
            Return (ps.ACLineStatus)
        Catch ex As Exception
            Return (0)
        End Try
    End Function

    ''' <summary>
    '''Percentage remaining charge. 100% = FULL
    ''' </summary>
    ''' <returns>Percentage Remaining.</returns>
    Public Function GetBatteryLifePercent() As Integer
        Try
            Dim ps As New SYSTEM_POWER_STATUS_EX
            GetSystemPowerStatus(ps, True)
            ' An exception returns 0 here too, the same value as an empty battery.
            Return (ps.BatteryLifePercent)
        Catch ex As Exception
            Return (0)
        End Try
    End Function

    ''' <summary>
    ''' The fields must stay in Left, Top, Right, Bottom order with sequential layout, because
    ''' GetWindowRect fills them in that order by position.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure RECT

        ''' <summary>
        ''' Distance between left side of the screen and the 
        ''' left side of window
        ''' </summary>
        Public Left As Integer

        ''' <summary>
        ''' Distance between top of the screen and the 
        ''' top of window
        ''' </summary>
        Public Top As Integer

        ''' <summary>
        ''' Distance between left side of the screen and the 
        ''' right side of window
        ''' </summary>
        Public Right As Integer

        ''' <summary>
        ''' Distance between top of the screen and the 
        ''' bottom of window
        ''' </summary>
        Public Bottom As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Protected Friend Structure SYSTEM_POWER_STATUS_EX
        ''' <summary>
        ''' The order and size of these fields set the offsets the native call fills: four single
        ''' bytes, two Integers, four bytes and two Integers for the backup battery. GetACLineStatus
        ''' reads ACLineStatus and GetBatteryLifePercent reads BatteryLifePercent, so reordering or
        ''' resizing fields changes what those methods return.
        ''' </summary>
        Public ACLineStatus, BatteryFlag, BatteryLifePercent, Reserved1 As Byte
        Public BatteryLifeTime, BatteryFullLifeTime As Integer
        Public Reserved2, BackupBatteryFlag, BackupBatteryLifePercent, Reserved3 As Byte
        Public BackupBatteryLifeTime, BackupBatteryFullLifeTime As Integer
    End Structure

    ''' <summary>
    ''' The InputPanel is the only disposable object held in this class's fields.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        mInputPanel.Dispose()
    End Sub
End Class
End Namespace
