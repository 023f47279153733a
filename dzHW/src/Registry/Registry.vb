' Wraps the Windows CE registry functions of coredll.dll behind methods that read, write,
' enumerate and delete keys and values under one chosen root key. RootKey stores that root in
' m_handle. Each key operation passes a subkey path to OpenSubKey, which opens it relative to the
' root, works on the returned handle and releases it through Close, rather than keeping handles
' open between calls. Values are read by GetValue in two RegQueryValueEx calls and converted by
' their registry type, and the typed getters cast its result. The class inherits
' MarshalByRefObject, so it can be used by reference across application domains.
Option Explicit On
Imports System.ComponentModel
Imports System.Text
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices.ExternalException
Imports System.Runtime.InteropServices

Namespace Registry

Public Class Registry
    Inherits MarshalByRefObject
    Implements IDisposable
    'There are other Root KEYS 
    'HKEY_CLASSES_ROOT
    'HKEY_LOCAL_MACHINE
    'HKEY_USERS
    'HKEY_CURRENT_CONFIG
    'Replace the root keys with the ones above to look at different regions 
    'of the registry
    Private Const ERROR_NO_MORE_ITEMS As Integer = 259
    ''' <summary>
    ''' Predefined root handles of the Windows registry API, meant for RootKey; no constant is
    ''' declared for HKEY_CURRENT_CONFIG.
    ''' </summary>
    Public Const rtClassesRoot As UInt32 = &H80000000UI
    Public Const rtCurrentUser As UInt32 = &H80000001UI
    Public Const rtLocalMachine As UInt32 = &H80000002UI
    Public Const rtUsers As UInt32 = &H80000003UI
    ''' <summary>
    ''' Root under which OpenSubKey opens every path; it stays 0 until RootKey is called.
    ''' </summary>
    Private m_handle As UInt32

    Public ReadOnly Property DLLVersion() As Double
        Get
            Return 2
        End Get

    End Property

    ''' <summary>
    ''' The value is not checked against the rt constants; it is passed unchanged as hKey on every
    ''' later open.
    ''' </summary>
    Public Sub RootKey(ByVal Root As UInt32)
        m_handle = Root
    End Sub

#Region "CE Statics"

    ''' <summary>
    ''' OpenSubKey passes 0 for both ulOptions and samDesired; a zero result means phkResult holds
    ''' an open key that must later go to RegCloseKey.
    ''' </summary>
    Private Declare Function RegOpenKeyEx Lib "coredll.dll" Alias "RegOpenKeyEx" _
       (ByVal hKey As UInt32, _
        ByVal lpSubKey As String, _
        ByVal ulOptions As Int32, _
        ByVal samDesired As Int32, _
        ByRef phkResult As UInt32) As Integer

    ''' <summary>
    ''' CreateSubKey passes 0 for the reserved value, the access mask and the disposition, and
    ''' receives the created or opened key in phkResult.
    ''' </summary>
    Private Declare Function RegCreateKeyEx Lib "coredll.dll" Alias "RegCreateKeyEx" _
      (ByVal hKey As UInt32, _
       ByVal lpSubKey As String, _
       ByVal lpReserved As Int32, _
       <MarshalAs(UnmanagedType.LPStr)> ByVal lpClass As String, _
       ByVal dwOptions As RegOptions, _
       ByVal samDesired As Int32, _
       ByVal lpSecurityAttributes As IntPtr, _
       ByRef phkResult As UInt32, _
       ByRef lpdwDisposition As KeyDisposition) As Integer

    ''' <summary>
    ''' iKeyNameLen goes in as the buffer size in characters and comes back as the length of the
    ''' name returned, which is why callers reset it before each index.
    ''' </summary>
    Private Declare Function RegEnumKeyEx Lib "coredll.dll" Alias "RegEnumKeyEx" _
     (ByVal hKey As UInt32, _
      ByVal iIndex As Int32, _
      <Out()> ByVal sKeyName() As Char, _
      ByRef iKeyNameLen As Int32, _
      ByVal iReservedZero As Int32, _
      ByVal sClassName() As Byte, _
      ByVal iClassNameLenZero As Int32, _
      ByVal iFiletimeZero As Int32) As Integer

    ''' <summary>
    ''' Passing 0 for the type and Nothing with a zero length for the data makes each call return
    ''' only the value name.
    ''' </summary>
    Private Declare Function RegEnumValue Lib "coredll.dll" Alias "RegEnumValue" _
     (ByVal hKey As UInt32, _
      ByVal iIndex As Int32, _
      <Out()> ByVal sValueName() As Char, _
      ByRef iValueNameLen As Int32, _
      ByVal iReservedZero As Int32, _
      ByVal iTypeZero As Int32, _
      ByVal byData() As Byte, _
      ByVal iDataLenZero As Int32) As Integer

    ''' <summary>
    ''' Fills the subkey and value counts and the longest name and data lengths; SubKeyCount and
    ''' ValueCount each keep one count and discard the rest.
    ''' </summary>
    Private Declare Function RegQueryInfoKey Lib "coredll.dll" Alias "RegQueryInfoKey" _
     (ByVal hKey As UInt32, _
      ByVal lpClass() As Char, _
      ByRef lpcbClass As Int32, _
      ByVal reservedZero As Int32, _
      <Out()> ByRef cSubkey As Int32, _
      <Out()> ByRef iMaxSubkeyLen As Int32, _
      <Out()> ByRef lpcbMaxSubkeyClassLen As Int32, _
      <Out()> ByRef cValueNames As Int32, _
      <Out()> ByRef iMaxValueNameLen As Int32, _
      <Out()> ByRef iMaxValueLen As Int32, _
      ByVal securityDescriptorZero As Int32, _
      ByVal lastWriteTimeZero As Int32) As Integer

    ''' <summary>
    ''' Called with lpData Nothing, it reports the type and puts the byte size of the data in
    ''' lpcbData; called with a buffer, it fills the buffer and sets lpcbData to the bytes written.
    ''' </summary>
    Private Declare Function RegQueryValueEx Lib "coredll.dll" Alias "RegQueryValueEx" _
        (ByVal hKey As UInt32, _
         ByVal lpValueName As String, _
         ByVal lpReserved As Int32, _
         ByRef lpType As RegistryValueKind, _
         ByVal lpData() As Byte, _
         ByRef lpcbData As Int32) As Integer

    ''' <summary>
    ''' lpcbData is the data length in bytes, including any terminators the caller has appended.
    ''' </summary>
    Private Declare Function RegSetValueEx Lib "coredll.dll" Alias "RegSetValueExW" _
      (ByVal hKey As UInt32, _
       ByVal lpValueName As String, _
       ByVal lpReserved As Int32, _
       ByVal lpType As RegistryValueKind, _
       ByVal lpData() As Byte, _
       ByVal lpcbData As Int32) As Integer

    Private Declare Function RegCloseKey Lib "coredll.dll" Alias "RegCloseKey" (ByVal hKey As UInt32) As Integer

    ''' <summary>
    ''' keyName is resolved relative to hKey, not to the root.
    ''' </summary>
    Private Declare Function RegDeleteKey Lib "coredll.dll" _
     (ByVal hKey As UInt32, _
      ByVal keyName As String) As Integer

    Private Declare Function RegDeleteValue Lib "coredll.dll" _
      (ByVal hKey As UInt32, _
       ByVal valueName As String) As Integer

    Private Declare Function RegFlushKey Lib "coredll.dll" _
    (ByVal hKey As UInt32) As Integer

#End Region

#Region "Custom Enumerations"
    ''' <summary>
    ''' Numeric type codes as the registry reports them; GetValue decodes only these, and
    ''' GetValueKind returns their member names.
    ''' </summary>
    Private Enum RegistryValueKind
        Unknown = 0
        REG_SZ = 1
        REG_EXPAND_SZ = 2
        REG_BINARY = 3
        REG_DWORD = 4
        REG_MULTI_SZ = 7
    End Enum

    Private Enum KeyDisposition
        CreatedNewKey = 1
        OpenedExistingKey = 2
    End Enum

    ''' <summary>
    ''' NonVolatile keeps a created key across restarts; CreateSubKey always requests it.
    ''' </summary>
    <Flags()> Private Enum RegOptions
        NonVolatile = &H0
        Volatile = &H1
    End Enum


#End Region
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Raises ExternalException if RegCloseKey fails, so a caller that closes before testing its
    ''' own result reports the close failure instead of its own.
    ''' </summary>
    Private Sub Close(ByVal handle As UInt32)
        Dim retVal As Integer
        retVal = RegCloseKey(handle)

        If retVal = 0 Then
            handle = 0
        Else
            Throw New ExternalException("Error closing RegistryKey")
        End If
    End Sub

    ''' <summary>
    ''' NewSubKey is created beneath SubKey, which must already exist under the root because
    ''' OpenSubKey throws otherwise; a NewSubKey that already exists is simply opened by
    ''' RegCreateKeyEx.
    ''' </summary>
    Public Sub CreateSubKey(ByVal SubKey As String, ByVal NewSubKey As String)
        Dim result As Integer
        Dim iResult As UInt32 = 0
        Dim handle As UInt32 = Me.OpenSubKey(SubKey)

        result = RegCreateKeyEx(handle, NewSubKey, 0, Nothing, RegOptions.NonVolatile, 0, IntPtr.Zero, iResult, 0)
        ' The parent is closed before the result is tested, so it is released on the error path as
        ' well.
        Close(handle)
        If result <> 0 Then
            Throw New ExternalException("An error occured creating the registry key.")
        End If
        ' The new key is needed only to create it, so it is closed at once.
        Close(iResult)
    End Sub

    ''' <summary>
    ''' Opens name relative to m_handle and returns the raw handle, which the caller owns and must
    ''' pass to Close; any nonzero result becomes an ExternalException that carries no error code.
    ''' </summary>
    Private Function OpenSubKey(ByVal name As String) As UInt32
        Dim result As Integer
        Dim iResult As UInt32 = 0
        result = RegOpenKeyEx(m_handle, name, 0, 0, iResult)
        If result = 0 Then
            Return iResult
        Else
            Throw New ExternalException("An error occured retrieving the registry key")
        End If
    End Function

    ''' <summary>
    ''' Throws when RegDeleteKey fails, after SubKey is closed. DeleteSubKey below makes the
    ''' identical call.
    ''' </summary>
    Public Sub DeleteSubKeyTree(ByVal SubKey As String, ByVal RemoveKey As String)
        ' RemoveKey is a path relative to SubKey, not to the root.
        Dim handle As UInt32 = OpenSubKey(SubKey)
        Dim result As Integer = RegDeleteKey(handle, RemoveKey)
        Close(handle)
        If result <> 0 Then
            Throw New Win32Exception(result, "Error deleting the registry key")
        End If

    End Sub

    ''' <summary>
    ''' The error code returned by RegDeleteKey is kept in the Win32Exception.
    ''' </summary>
    Public Sub DeleteSubKey(ByVal SubKey As String, ByVal RemoveKey As String)
        Dim handle As UInt32 = OpenSubKey(SubKey)
        Dim result As Integer = RegDeleteKey(handle, RemoveKey)
        Close(handle)
        If result <> 0 Then
            Throw New Win32Exception(result, "Error deleting the registry key")
        End If
    End Sub

    ''' <summary>
    ''' Walks indexes 0, 1, 2 and so on until the enumerator reports no more items, collecting each
    ''' name from one 256-character buffer, and returns the names sorted rather than in registry
    ''' order.
    ''' </summary>
    Public Function GetSubKeyNames(ByVal SubKey As String) As String()
        Dim handle As UInt32 = OpenSubKey(SubKey)
        Dim result As Integer = 0
        Dim keyList As New ArrayList()
        Dim index As Integer = 0
        Dim name() As Char = New Char(255) {}
        Dim nameLen As Integer = name.Length

        result = RegEnumKeyEx(handle, index, name, nameLen, 0, Nothing, 0, 0)

        While result <> ERROR_NO_MORE_ITEMS
            ' nameLen now holds the length of this name, so only that many characters are copied;
            ' after a name such as "Drivers" it is 7.
            keyList.Add(New String(name, 0, nameLen))
            index += 1
            ' Restored to the full buffer size, since the previous call shrank it to the last
            ' name's length and a longer next name would not fit.
            nameLen = name.Length
            result = RegEnumKeyEx(handle, index, name, nameLen, 0, Nothing, 0, 0)
        End While
        Close(handle)
        ' ArrayList.Sort uses the default comparer, so the names come out in culture-aware order,
        ' not ordinal order.
        keyList.Sort()

        Return CType(keyList.ToArray(GetType(String)), String())
    End Function

    ''' <summary>
    ''' Counts only the direct subkeys of SubKey, as reported by RegQueryInfoKey; the class-name
    ''' buffer and the other outputs are filled and discarded.
    ''' </summary>
    Public Function SubKeyCount(ByVal SubKey As String) As Integer
        Dim handle As UInt32 = OpenSubKey(SubKey)
        Dim cSubKeys As Int32
        Dim iMaxSubKeyLen As Int32
        Dim lpcbMaxSubKeyClassLen As Int32
        Dim cValueNames As Int32
        Dim iMaxValueNameLen As Int32
        Dim iMaxValueLen As Int32
        Dim name() As Char = New Char(255) {}
        Dim nameLen As Int32 = name.Length

        If RegQueryInfoKey(handle, name, nameLen, 0, cSubKeys, iMaxSubKeyLen, _
            lpcbMaxSubKeyClassLen, cValueNames, iMaxValueNameLen, _
            iMaxValueLen, 0, 0) = 0 Then
            ' The handle is closed on both branches before the method returns or throws.
            Close(handle)
            Return cSubKeys
        Else
            Close(handle)
            Throw New ExternalException("Error retrieving registry properties")
        End If
    End Function

    ''' <summary>
    ''' DirectCast needs the value to be a String already: a REG_SZ or REG_EXPAND_SZ value works, a
    ''' Nothing result stays Nothing, and any other type raises InvalidCastException.
    ''' </summary>
    Public Function GetString(ByVal SubKey As String, ByVal ValueName As String) As String
        Return DirectCast(GetValue(SubKey, ValueName), String)
    End Function

    ''' <summary>
    ''' Expects a REG_MULTI_SZ value, which GetValue turns into a String array.
    ''' </summary>
    Public Function GetStringsArray(ByVal SubKey As String, ByVal ValueName As String) As String()
        Return CType(GetValue(SubKey, ValueName), String())
    End Function

    ''' <summary>
    ''' Expects a REG_BINARY value, which GetValue returns as its raw bytes.
    ''' </summary>
    Public Function GetBytesArray(ByVal SubKey As String, ByVal ValueName As String) As Byte()
        Return CType(GetValue(SubKey, ValueName), Byte())
    End Function

    ''' <summary>
    ''' Expects a REG_DWORD value of four bytes, which GetValue returns as an Int32.
    ''' </summary>
    Public Function GetInt(ByVal SubKey As String, ByVal ValueName As String) As Int32
        Return DirectCast(GetValue(SubKey, ValueName), Int32)
    End Function

    ''' <summary>
    ''' Reads in two steps: a size query with no buffer sets valueType and dataLen, then a buffer of
    ''' exactly dataLen bytes is filled. The Select then converts by type, and any type without its
    ''' own case returns Nothing.
    ''' </summary>
    Public Function GetValue(ByVal SubKey As String, ByVal ValueName As String) As Object
        Dim valueType As RegistryValueKind = RegistryValueKind.Unknown
        Dim handle As UInt32 = OpenSubKey(SubKey)
        Dim dataLen As Integer = 0

        Dim result As Integer = RegQueryValueEx(handle, ValueName, 0, valueType, Nothing, dataLen)
        ' A result of 87 from the size query returns Nothing without reading; every other result
        ' falls through to the second call.
        If result = 87 Then
            Close(handle)
            Return Nothing
        End If
        ' Sized from the first call: a 4-byte DWORD gives bytes(3), and a dataLen of 0 gives an
        ' empty array.
        Dim bytes(dataLen - 1) As Byte

        result = RegQueryValueEx(handle, ValueName, 0, valueType, bytes, dataLen)

        ' Closed before decoding, since the conversion needs only the copied bytes.
        Close(handle)
        Select Case valueType
            Case RegistryValueKind.REG_BINARY
                Return bytes
            Case RegistryValueKind.REG_DWORD
                ' A DWORD shorter than four bytes is returned as its first byte, a Byte rather
                ' than an Int32.
                If dataLen < 4 Then Return bytes(0)
                ' BitConverter reads the four bytes in the machine's byte order, the same order
                ' SetDWordValue writes them in.
                Return BitConverter.ToInt32(bytes, 0)
            Case RegistryValueKind.REG_SZ, RegistryValueKind.REG_EXPAND_SZ
                ' String data is UTF-16 and usually includes its terminator. The text is cut at the
                ' first null, if any, so "AB" stored as 6 bytes or as 4 returns "AB".
                Dim data As String = Encoding.Unicode.GetString(bytes, 0, dataLen)
                Return data.Split(ChrW(0))(0)
            Case RegistryValueKind.REG_MULTI_SZ
                Dim data As String = Encoding.Unicode.GetString(bytes, 0, dataLen)
                ' The list ends at the first double null, searched for character by character, and is
                ' then split on single nulls: "a\0bc\0\0" gives {"a", "bc"}, and "\0" an empty list.
                data = data & ChrW(0) & ChrW(0)
                data = data.Substring(0, data.IndexOf(ChrW(0) & ChrW(0), StringComparison.Ordinal))
                Return data.Split(New Char() {ChrW(0)}, StringSplitOptions.RemoveEmptyEntries)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Returns the enum member name, such as "REG_DWORD" for type 4; a type code with no member,
    ''' such as 11, comes back as its digits, "11". Unlike GetValue, any nonzero result throws with
    ''' its code.
    ''' </summary>
    Public Function GetValueKind(ByVal SubKey As String, ByVal ValueName As String) As String
        Dim handle As UInt32 = OpenSubKey(SubKey)
        Dim valueType As RegistryValueKind = RegistryValueKind.Unknown
        Dim dataLen As Integer = 0

        Dim result As Integer = RegQueryValueEx(handle, ValueName, 0, valueType, Nothing, dataLen)
        Close(handle)
        If result <> 0 Then
            Throw New Win32Exception(result, "Error retrieving value type")
        End If

        Return valueType.ToString
    End Function


    ''' <summary>
    ''' Always writes REG_SZ as UTF-16 with a null appended, so "Hi!" becomes 8 bytes. An empty
    ''' string, or Nothing, which the concatenation treats as empty, writes 2 bytes.
    ''' </summary>
    Public Sub SetStringValue(ByVal SubKey As String, ByVal ValueName As String, ByVal Value As String)
        Dim valueType As RegistryValueKind = RegistryValueKind.REG_SZ
        Dim Data() As Byte = Encoding.Unicode.GetBytes(Value & ChrW(0))
        Dim dataLen As Int32 = Data.Length
        Dim handle As UInt32 = OpenSubKey(SubKey)
        Dim result As Integer = RegSetValueEx(handle, ValueName, 0, valueType, Data, dataLen)
        Close(handle)
        If result <> 0 Then
            Throw New Win32Exception(result, "Error writing to the RegistryKey")
        End If
    End Sub

    ''' <summary>
    ''' SubKey must already exist; the named value is created or overwritten.
    ''' </summary>
    Public Sub SetDWordValue(ByVal SubKey As String, ByVal ValueName As String, ByVal Value As Int32)
        Dim valueType As RegistryValueKind = RegistryValueKind.REG_DWORD
        ' Written as its four bytes, so a negative Value is stored as the DWORD that GetInt reads
        ' back as the same Int32.
        Dim Data() As Byte = BitConverter.GetBytes(Value)
        Dim dataLen As Int32 = Data.Length
        Dim handle As UInt32 = OpenSubKey(SubKey)
        Dim result As Integer = RegSetValueEx(handle, ValueName, 0, valueType, Data, dataLen)
        Close(handle)
        If result <> 0 Then
            Throw New Win32Exception(result, "Error writing to the RegistryKey")
        End If
    End Sub

    ''' <summary>
    ''' The array is written as it is, with no terminator; a Nothing array fails at Data.Length
    ''' before any key is opened.
    ''' </summary>
    Public Sub SetBinaryValue(ByVal SubKey As String, ByVal ValueName As String, ByVal Value() As Byte)
        Dim valueType As RegistryValueKind = RegistryValueKind.REG_BINARY
        Dim Data() As Byte = Value
        Dim dataLen As Int32 = Data.Length
        Dim handle As UInt32 = OpenSubKey(SubKey)
        Dim result As Integer = RegSetValueEx(handle, ValueName, 0, valueType, Data, dataLen)
        Close(handle)
        If result <> 0 Then
            Throw New Win32Exception(result, "Error writing to the RegistryKey")
        End If
    End Sub

    ''' <summary>
    ''' Each string gets its own null and one more null ends the list, so {"one", "two"} is written
    ''' as 9 characters, 18 bytes.
    ''' </summary>
    Public Sub SetMultiStringValue(ByVal SubKey As String, ByVal ValueName As String, ByVal Value() As String)
        Dim valueType As RegistryValueKind = RegistryValueKind.REG_MULTI_SZ
        Dim sb As New System.Text.StringBuilder()

        For Each s As String In Value
            sb.Append(s & ChrW(0))
        Next

        ' An empty array therefore writes only this null, 2 bytes. An empty element puts two nulls
        ' in a row, which GetValue reads as the end of the list, so {"a", "", "b"} reads back as
        ' {"a"}.
        sb.Append(ChrW(0))

        Dim Data() As Byte = Encoding.Unicode.GetBytes(sb.ToString)
        Dim dataLen As Int32 = Data.Length
        Dim handle As UInt32 = OpenSubKey(SubKey)
        Dim result As Integer = RegSetValueEx(handle, ValueName, 0, valueType, Data, dataLen)
        Close(handle)
        If result <> 0 Then
            Throw New Win32Exception(result, "Error writing to the RegistryKey")
        End If
    End Sub

    ''' <summary>
    ''' Only result 87 becomes an exception; every other result, success or not, returns normally.
    ''' </summary>
    Public Sub DeleteValue(ByVal SubKey As String, ByVal ValueName As String)
        Dim handle As UInt32 = OpenSubKey(SubKey)
        Dim result As Integer = RegDeleteValue(handle, ValueName)
        Close(handle)
        If result = 87 Then
            Throw New ArgumentException("name is not a valid reference to a value (and throwOnMissingValue is true) or name is null")
        End If
    End Sub

    ''' <summary>
    ''' Same walk as GetSubKeyNames, but over value names, with the same 256-character buffer,
    ''' length reset and sorted result.
    ''' </summary>
    Public Function GetValueNames(ByVal SubKey As String) As String()
        Dim handle As UInt32 = OpenSubKey(SubKey)
        Dim result As Integer = 0
        Dim keyList As New ArrayList()
        Dim index As Integer = 0
        Dim name() As Char = New Char(255) {}
        Dim nameLen As Integer = name.Length

        result = RegEnumValue(handle, index, name, nameLen, 0, 0, Nothing, 0)

        While result <> ERROR_NO_MORE_ITEMS
            keyList.Add(New String(name, 0, nameLen))
            index += 1
            nameLen = name.Length
            result = RegEnumValue(handle, index, name, nameLen, 0, 0, Nothing, 0)
        End While
        Close(handle)
        keyList.Sort()

        Return CType(keyList.ToArray(GetType(String)), String())
    End Function

    ''' <summary>
    ''' Same RegQueryInfoKey query as SubKeyCount, returning the value count instead.
    ''' </summary>
    Public Function ValueCount(ByVal SubKey As String) As Integer
        Dim handle As UInt32 = OpenSubKey(SubKey)
        Dim cSubKeys As Int32
        Dim iMaxSubKeyLen As Int32
        Dim lpcbMaxSubKeyClassLen As Int32
        Dim cValueNames As Int32
        Dim iMaxValueNameLen As Int32
        Dim iMaxValueLen As Int32
        Dim name() As Char = New Char(255) {}
        Dim nameLen As Int32 = name.Length

        If RegQueryInfoKey(handle, name, nameLen, 0, cSubKeys, iMaxSubKeyLen, _
            lpcbMaxSubKeyClassLen, cValueNames, iMaxValueNameLen, _
            iMaxValueLen, 0, 0) = 0 Then
            Close(handle)
            Return cValueNames
        Else
            Close(handle)
            Throw New ExternalException("Error retrieving registry properties")
        End If
    End Function

    ''' <summary>
    ''' The object stores no open handle, only the root value in m_handle, so there is nothing to
    ''' release here.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose

    End Sub
End Class

End Namespace
