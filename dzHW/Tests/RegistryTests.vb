''' <summary>
''' Runs the Registry wrapper against a store file named by COREDLL_REGISTRY, which the constructor
''' sets and Dispose clears along with the file. xUnit builds a new instance for each test, so each
''' test starts with an empty store. Calls take a parent path and a name under the chosen root. The
''' tests cover each value kind, listing and counting, persistence across instances, and the
''' exceptions for missing values, keys and roots.
''' </summary>
Public Class RegistryTests
    Implements IDisposable
    Private ReadOnly file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".reg")
    Private ReadOnly reg As New Registry.Registry()

    Public Sub New()
        Environment.SetEnvironmentVariable("COREDLL_REGISTRY", file)
        ' RootKey has to be called before use; an instance without it has root 0 and throws, as
        ' shown further down.
        reg.RootKey(Registry.Registry.rtCurrentUser)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("COREDLL_REGISTRY", Nothing)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub KeysAndValuesOfEveryKind()
        ' An empty parent path creates the nested path directly under the root.
        reg.CreateSubKey("", "Software\Test")
        reg.CreateSubKey("Software\Test", "Child")
        reg.SetStringValue("Software\Test", "Name", "Ünïcode")
        reg.SetDWordValue("Software\Test", "Count", 10000)
        reg.SetBinaryValue("Software\Test", "Blob", New Byte() {1, 2, 255})
        reg.SetMultiStringValue("Software\Test", "List", New String() {"a", "bc"})
        Assert.Equal("Ünïcode", reg.GetString("Software\Test", "Name"))
        Assert.Equal(10000, reg.GetInt("Software\Test", "Count"))
        Assert.Equal(New Byte() {1, 2, 255}, reg.GetBytesArray("Software\Test", "Blob"))
        Assert.Equal(New String() {"a", "bc"}, reg.GetStringsArray("Software\Test", "List"))
        Assert.Equal("REG_DWORD", reg.GetValueKind("Software\Test", "Count"))
        Assert.Equal(New String() {"Test"}, reg.GetSubKeyNames("Software"))
        ' Value names come back in alphabetical order, not in the order they were set.
        Assert.Equal(New String() {"Blob", "Count", "List", "Name"}, reg.GetValueNames("Software\Test"))
        Assert.Equal(1, reg.SubKeyCount("Software\Test"))
        Assert.Equal(4, reg.ValueCount("Software\Test"))
        reg.DeleteValue("Software\Test", "Blob")
        Assert.Equal(3, reg.ValueCount("Software\Test"))
        ' Values persist in the file: a new instance reads them back.
        Dim again As New Registry.Registry()
        again.RootKey(Registry.Registry.rtCurrentUser)
        Assert.Equal("Ünïcode", again.GetString("Software\Test", "Name"))
        ' Deleting Test leaves Software with no subkeys.
        reg.DeleteSubKey("", "Software\Test")
        Assert.Empty(reg.GetSubKeyNames("Software"))
    End Sub

    <Fact>
    Public Sub MissingValuesKeysAndRoots()
        reg.CreateSubKey("", "Software\Test")
        Assert.Null(reg.GetValue("Software\Test", "none"))
        Assert.Null(reg.GetString("Software\Test", "none"))
        ' A missing value gives Nothing from GetValue and GetString, but GetValueKind and
        ' DeleteValue throw.
        Assert.Throws(Of ComponentModel.Win32Exception)(Function() reg.GetValueKind("Software\Test", "none"))
        Assert.Throws(Of ArgumentException)(Sub() reg.DeleteValue("Software\Test", "none"))
        ' A missing key throws ExternalException, even when it is used as the parent for a create.
        Assert.Throws(Of Runtime.InteropServices.ExternalException)(Function() reg.GetValue("Software\Nope", "x"))
        Assert.Throws(Of Runtime.InteropServices.ExternalException)(Sub() reg.CreateSubKey("Software\Nope", "x"))
        ' Deleting a key takes what is under it.
        reg.CreateSubKey("Software\Test", "A\B")
        reg.SetStringValue("Software\Test\A\B", "v", "1")
        reg.DeleteSubKeyTree("Software", "Test")
        Assert.Throws(Of Runtime.InteropServices.ExternalException)(Function() reg.GetValue("Software\Test\A\B", "v"))
        ' Other roots are separate; the default root handle 0 is none.
        Dim other As New Registry.Registry()
        other.RootKey(Registry.Registry.rtLocalMachine)
        ' The LocalMachine root starts empty and is separate from CurrentUser.
        Assert.Empty(other.GetSubKeyNames(""))
        Assert.Throws(Of Runtime.InteropServices.ExternalException)(Function() New Registry.Registry().GetSubKeyNames(""))
        ' A short DWORD comes back as a single byte; a string without its null keeps its text.
        reg.SetBinaryValue("Software", "b", New Byte() {7})
        ' A one-byte binary value cannot be read as a string.
        Assert.Throws(Of InvalidCastException)(Function() reg.GetString("Software", "b"))
        ' A string another program stored without its null, and an empty list.
        IO.File.AppendAllText(file, "V" & vbTab & "80000001\Software" & vbTab & "plain" & vbTab & "1" & vbTab & "41004200" & vbLf)
        Assert.Equal("AB", reg.GetString("Software", "plain"))
        reg.SetMultiStringValue("Software", "none", New String() {})
        ' An empty string list is stored and reads back as an empty array.
        Assert.Empty(reg.GetStringsArray("Software", "none"))
    End Sub
End Class
