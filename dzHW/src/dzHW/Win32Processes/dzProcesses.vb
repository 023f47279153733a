' Enumerates running processes through the native toolhelp snapshot functions and ends a process
' by its ID. Each lookup takes a process snapshot without heap data. It passes a 564-byte buffer
' whose first four bytes hold its own size to Process32First and then Process32Next. Each filled
' buffer is parsed into a dzPROCESSENTRY32 to read the executable name and process ID. The
' snapshot is released in a Finally block whether the walk ends normally, returns early or throws.
' All members are shared and the constructor is private, so no instance can be created from
' outside.
Namespace dzHW.Win32Processes

    Public Class dzProcesses

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Managed layout used only by OLD_GetProcessByName through the ByRef overloads; the other
        ''' lookups use the byte-array overloads with dzPROCESSENTRY32.
        ''' </summary>
        Private Structure PROCESSENTRY32
            Public dwSize As Integer
            Public cntUsage As Integer
            Public th32ProcessID As Integer
            Public th32DefaultHeapID As IntPtr
            Public th32ModuleID As Integer
            Public cntThreads As Integer
            Public th32ParentProcessID As Integer
            Public pcPriClassBase As Integer
            Public dwFlags As Integer
            Public szExeFile As String
        End Structure

        ''' <summary>
        ''' Both flags are combined with Or at every snapshot call to request the process list
        ''' without heap data.
        ''' </summary>
        Private Const TH32CS_SNAPPROCESS As Integer = 2
        Private Const TH32CS_SNAPNOHEAPS As Integer = &H40000000
        Public Const PROCESS_KILLRIGHTS As Integer = 1

        <System.Runtime.InteropServices.DllImport("toolhelp.dll")> Private Shared Function Process32First(ByVal hSnapshot As IntPtr, ByRef lppe As PROCESSENTRY32) As Integer
        End Function

        <System.Runtime.InteropServices.DllImport("toolhelp.dll")> Private Shared Function Process32Next(ByVal hSnapshot As IntPtr, ByRef lppe As PROCESSENTRY32) As Integer
        End Function

        ''' <summary>
        ''' The byte-array overloads let the native side fill a raw buffer, which dzPROCESSENTRY32
        ''' then decodes by fixed offsets.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("toolhelp.dll")> Private Shared Function Process32First(ByVal hSnapshot As IntPtr, ByVal pe As Byte()) As Integer
        End Function

        <System.Runtime.InteropServices.DllImport("toolhelp.dll")> Private Shared Function Process32Next(ByVal hSnapshot As IntPtr, ByVal pe As Byte()) As Integer
        End Function

        <System.Runtime.InteropServices.DllImport("toolhelp.dll", SetLastError:=True)> Private Shared Function CreateToolhelp32Snapshot(ByVal dwFlags As Integer, ByVal th32ProcessID As Integer) As IntPtr
        End Function

        <System.Runtime.InteropServices.DllImport("toolhelp.dll")> Public Shared Function CloseToolhelp32Snapshot(ByVal handle As IntPtr) As Integer
        End Function

        <System.Runtime.InteropServices.DllImport("coredll.dll", SetLastError:=True)> Public Shared Function CloseHandle(ByVal hSnapshot As IntPtr) As Boolean
        End Function

        <System.Runtime.InteropServices.DllImport("coredll.dll")> Private Shared Function GetCurrentProcessId() As Integer
        End Function

        <System.Runtime.InteropServices.DllImport("coredll.dll", SetLastError:=True)> Private Shared Function TerminateProcess(ByVal hProcess As IntPtr, ByVal uExitCode As Integer) As Boolean
        End Function

        <System.Runtime.InteropServices.DllImport("coredll.dll")> Public Shared Function OpenProcess(ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Boolean, ByVal dwProcessId As Integer) As IntPtr
        End Function

        Private Shared Function KillProcess(ByVal ProcessHandler As IntPtr) As Boolean
            ' Exit code 0 is passed, and the Boolean result of TerminateProcess is returned
            ' unchanged.
            Return dzProcesses.TerminateProcess(ProcessHandler, 0)
        End Function


        ''' <summary>
        ''' Killiert einen beliebigen Prozess über die Prozess-ID
        ''' </summary>
        ''' <param name="uiProcessId">Die Process-ID</param>
        ''' <returns> 
        '''     <code>True</code> wenn erfolgreich, <code>False</code> falls nicht!
        ''' </returns>
        Protected Friend Shared Function Kill(ByVal uiProcessId As Integer) As Boolean
            ' PROCESS_KILLRIGHTS is passed as the desired access with no handle inheritance. The
            ' handle is closed after the attempt whether or not it succeeded, and the result of
            ' the attempt becomes the return value.
            Dim Handle As IntPtr = dzProcesses.OpenProcess(PROCESS_KILLRIGHTS, False, uiProcessId)
            Kill = dzProcesses.KillProcess(Handle)
            dzProcesses.CloseHandle(Handle)
        End Function

        Private Shared Function OLD_GetProcessByName(ByVal applicationName As String) As String()
            Dim sReturn As String()

            ' The search name is cut to its first 15 characters, like each process name below, and
            ' is compared as given, so it has to be passed without an extension to match.
            If applicationName.Length > 15 Then

                applicationName = applicationName.Substring(0, 15)

            End If

            Dim hSnapShot As IntPtr = IntPtr.Zero
            Dim pe As PROCESSENTRY32
            Try

                hSnapShot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS Or TH32CS_SNAPNOHEAPS, 0)

                pe = New PROCESSENTRY32

                ' Toolhelp needs dwSize to hold the structure size before Process32First fills it.
                pe.dwSize = System.Runtime.InteropServices.Marshal.SizeOf(GetType(PROCESSENTRY32))

                Dim retval As Integer = Process32First(hSnapShot, pe)

                ' When the first entry cannot be read, or on any exception below, the result is a
                ' one-element array holding "0"; when nothing matches it stays Nothing.
                If retval = 0 Then

                    ReDim Preserve sReturn(0)
                    sReturn(0) = 0
                    Return sReturn

                End If

                Dim counter As Integer = 0

                Do

                    Dim processName As String = System.IO.Path.GetFileNameWithoutExtension(pe.szExeFile)

                    If processName.Length > 15 Then

                        processName = processName.Substring(0, 15)

                    End If

                    If String.Compare(processName, applicationName, True) = 0 Then

                        ReDim Preserve sReturn(counter)
                        ' The Integer ID is converted to its decimal string when stored.
                        sReturn(counter) = pe.th32ProcessID
                        counter = counter + 1

                    End If

                    retval = Process32Next(hSnapShot, pe)

                Loop While retval <> 0
            Catch
                ReDim Preserve sReturn(0)
                sReturn(0) = 0
                Return sReturn

            Finally

                ' Runs in every outcome, including the early returns from inside the Try.
                CloseHandle(hSnapShot)
                hSnapShot = System.IntPtr.Zero

            End Try

            Return sReturn

        End Function

        Private Shared Function GetProcessByName(ByVal applicationName As String) As Integer()

            ' Dropping the extension lets "app.exe" and "app" match the same processes, since
            ' process names are also compared without theirs.
            applicationName = System.IO.Path.GetFileNameWithoutExtension(applicationName)
            Dim hSnapShot As IntPtr = IntPtr.Zero

            Try

                hSnapShot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS Or TH32CS_SNAPNOHEAPS, 0)

                Dim pe As New dzPROCESSENTRY32
                ' One buffer serves the whole walk: each Process32Next overwrites it, and a fresh
                ' dzPROCESSENTRY32 is decoded from it on every pass.
                Dim pData As Byte() = pe.ToByteArray

                Dim nReturn As Integer = Process32First(hSnapShot, pData)

                If nReturn = 0 Then

                    ' A failed first read returns Nothing, the same result as finding no match.
                    Return Nothing

                End If

                Dim counter As Integer = 0

                Dim retval As Integer

                Do

                    pe = New dzPROCESSENTRY32(pData)

                    Dim processName As String = System.IO.Path.GetFileNameWithoutExtension(pe.Name)

                    ' Comparison ignores case. The array grows only for a match, so no match
                    ' returns Nothing.
                    If 0 = String.Compare(processName, applicationName, True) Then
                        'Process gefunden
                        ReDim Preserve GetProcessByName(counter)
                        GetProcessByName.SetValue(pe.th32ProcessID, counter)

                        counter += 1
                    End If

                    retval = Process32Next(hSnapShot, pData)

                Loop While retval <> 0

            Catch
                ' Exceptions propagate unchanged once the Finally block has released the snapshot.
                Throw
            Finally

                CloseToolhelp32Snapshot(hSnapShot)
                hSnapShot = System.IntPtr.Zero

            End Try

        End Function


        Protected Friend Shared Function GetProcess() As String()

            Dim hSnapShot As IntPtr = IntPtr.Zero
            Dim pe As dzPROCESSENTRY32
            Dim pData As Byte()

            Try

                hSnapShot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS Or TH32CS_SNAPNOHEAPS, 0)
                pe = New dzPROCESSENTRY32
                pData = pe.ToByteArray()

                Dim retval As Integer = Process32First(hSnapShot, pData)

                ' A failed first read yields a one-element array holding "0" rather than an empty
                ' array.
                If retval = 0 Then

                    ReDim Preserve GetProcess(0)
                    GetProcess.SetValue(CStr(0), 0)
                    Return GetProcess

                End If

                Dim counter As Integer = 0

                Do

                    ' The array grows by one for each entry, so it ends with one name per process
                    ' in snapshot order.
                    ReDim Preserve GetProcess(counter)
                    pe = New dzPROCESSENTRY32(pData)

                    ' The name is the executable name, with its extension, up to its first null
                    ' character.
                    GetProcess.SetValue(pe.Name, counter)

                    counter = counter + 1

                    retval = Process32Next(hSnapShot, pData)

                Loop While retval <> 0

            Catch
                Throw

            Finally
                CloseToolhelp32Snapshot(hSnapShot)
                hSnapShot = System.IntPtr.Zero
            End Try

        End Function

        Protected Friend Shared Function GetProcessID(ByVal applicationName As String) As Integer
            applicationName = System.IO.Path.GetFileNameWithoutExtension(applicationName)
            Dim hSnapShot As IntPtr = IntPtr.Zero

            Try

                hSnapShot = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS Or TH32CS_SNAPNOHEAPS, 0)
                Dim pe As New dzPROCESSENTRY32
                Dim pData As Byte() = pe.ToByteArray()

                Dim retval As Integer = Process32First(hSnapShot, pData)

                ' Returns 0 when the first entry cannot be read.
                If retval = 0 Then

                    Return 0

                End If

                Do

                    pe = New dzPROCESSENTRY32(pData)
                    Dim processName As String = System.IO.Path.GetFileNameWithoutExtension(pe.Name)

                    ' The first case-insensitive match wins; later processes with the same name
                    ' are not examined.
                    If String.Compare(processName, applicationName, True) = 0 Then

                        'Process gefunden
                        Return pe.th32ProcessID

                    End If

                    retval = Process32Next(hSnapShot, pData)

                Loop While retval <> 0

            Catch
                Throw

            Finally
                CloseToolhelp32Snapshot(hSnapShot)
                hSnapShot = System.IntPtr.Zero
            End Try
            ' Nothing converts to 0 for Integer, so no match also yields 0.
            Return Nothing
        End Function

        Private Class dzPROCESSENTRY32

            ''' <summary>
            ''' Fields sit four bytes apart up to ExeFileOffset. The name then takes MAX_PATH UTF-16
            ''' characters, 36 + 260 * 2 = 556, and the two trailing Int32 fields end at 564, the
            ''' buffer Size.
            ''' </summary>
            Private Const SizeOffset As Integer = 0
            Private Const UsageOffset As Integer = 4
            Private Const ProcessIDOffset As Integer = 8
            Private Const DefaultHeapIDOffset As Integer = 12
            Private Const ModuleIDOffset As Integer = 16
            Private Const ThreadsOffset As Integer = 20
            Private Const ParentProcessIDOffset As Integer = 24
            Private Const PriClassBaseOffset As Integer = 28
            Private Const dwFlagsOffset As Integer = 32
            Private Const ExeFileOffset As Integer = 36
            Private Const MemoryBaseOffset As Integer = 556
            Private Const AccessKeyOffset As Integer = 560
            Private Const Size As Integer = 564

            Private Const MAX_PATH As Integer = 260

            ' Die ganzen Eigenschaften!
            Public dwSize As Integer
            ''' <summary>
            ''' Filled only by the byte-array constructor; the parameterless constructor leaves them
            ''' zero or Nothing.
            ''' </summary>
            Public cntUsage As Integer
            Public th32ProcessID As Integer
            Public th32DefaultHeapID As Integer
            Public th32ModuleID As Integer
            Public cntThreads As Integer
            Public th32ParentProcessID As Integer
            Public pcPriClassBase As Long
            Public dwFlags As Integer
            Public szExeFile As String
            Public th32MemoryBase As Integer
            Public th32AccessKey As Integer

            Protected Friend Sub New()
                MyBase.New()
            End Sub

            Protected Friend Sub New(ByVal aData As Byte())
                Me.dwSize = GetUInt(aData, SizeOffset)
                Me.cntUsage = GetUInt(aData, UsageOffset)
                Me.th32ProcessID = GetUInt(aData, ProcessIDOffset)
                Me.th32DefaultHeapID = GetUInt(aData, DefaultHeapIDOffset)
                Me.th32ModuleID = GetUInt(aData, ModuleIDOffset)
                Me.cntThreads = GetUInt(aData, ThreadsOffset)
                Me.th32ParentProcessID = GetUInt(aData, ParentProcessIDOffset)
                ' Only four bytes are read into this Long, so it holds a signed 32-bit value.
                Me.pcPriClassBase = GetUInt(aData, PriClassBaseOffset)
                Me.dwFlags = GetUInt(aData, dwFlagsOffset)
                ' Decodes MAX_PATH bytes, which is the first 130 UTF-16 characters of the name
                ' field.
                Me.szExeFile = GetString(aData, ExeFileOffset, MAX_PATH)
                Me.th32MemoryBase = GetUInt(aData, MemoryBaseOffset)
                Me.th32AccessKey = GetUInt(aData, AccessKeyOffset)
            End Sub

            Private Shared Function GetUInt(ByVal aData As Byte(), ByVal Offset As Integer) As Integer
                ' Reads four bytes in machine byte order as a signed Int32.
                Return System.BitConverter.ToInt32(aData, Offset)

            End Function

            Private Shared Sub SetUInt(ByVal aData As Byte(), ByVal Offset As Integer, ByVal Value As Integer)
                Dim aValue As Byte() = System.BitConverter.GetBytes(Value)
                System.Buffer.BlockCopy(aValue, 0, aData, Offset, aValue.Length)
            End Sub

            Private Shared Function GetUShort(ByVal aData As Byte(), ByVal Offset As Integer) As Integer
                Return System.BitConverter.ToInt16(aData, Offset)
            End Function

            Private Shared Sub SetUShort(ByVal aData As Byte(), ByVal Offset As Integer, ByVal Value As Integer)
                ' Fix leaves an Integer unchanged; the conversion to Short throws
                ' OverflowException outside -32768 to 32767.
                Dim aValue As Byte() = System.BitConverter.GetBytes(CType(Fix(Value), Short))
                System.Buffer.BlockCopy(aValue, 0, aData, Offset, aValue.Length)
            End Sub

            Private Shared Function GetString(ByVal aData As Byte(), ByVal Offset As Integer, ByVal Length As Integer) As String
                GetString = System.Text.Encoding.Unicode.GetString(aData, Offset, Length)
            End Function

            Private Shared Sub SetString(ByVal aData As Byte(), ByVal Offset As Integer, ByVal Value As String)
                ' Writes one ASCII byte per character with no terminator.
                Dim aValue As Byte() = System.Text.Encoding.ASCII.GetBytes(Value)
                System.Buffer.BlockCopy(aValue, 0, aData, Offset, aValue.Length)
            End Sub

            Protected Friend Function ToByteArray() As Byte()

                ' Zero-filled buffer of the full 564 bytes. Only dwSize is set, to Size, which the
                ' native call reads before filling the rest.
                ToByteArray = New Byte(Size - 1) {}

                SetUInt(ToByteArray, SizeOffset, Size)


            End Function

            Protected Friend ReadOnly Property Name() As String
                Get
                    ' Cuts at the first null character; if the decoded span holds none, IndexOf
                    ' returns -1 and Substring throws ArgumentOutOfRangeException.
                    Return szExeFile.Substring(0, szExeFile.IndexOf(ControlChars.NullChar))
                End Get
            End Property

            Protected Friend ReadOnly Property PID() As Integer
                Get
                    Return th32ProcessID
                End Get
            End Property

            ''' <summary>
            ''' Widened from the Int32 field, so a negative field value stays negative.
            ''' </summary>
            Protected Friend ReadOnly Property BaseAddress() As Long
                Get
                    Return th32MemoryBase
                End Get
            End Property

            Protected Friend ReadOnly Property ThreadCount() As Long
                Get
                    Return cntThreads
                End Get
            End Property

        End Class


    End Class
End Namespace
