' Each test works under its own key below HKEY_CURRENT_USER\Software, removed afterwards. The shared
' LastFailed flags forbid running tests in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class mRegistryTests
    Implements IDisposable
    ''' <summary>
    ''' Each instance gets a fresh GUID-based key, so no test sees values left by another test. The
    ''' short HKCU root form is exercised throughout.
    ''' </summary>
    Private ReadOnly Key As String = "HKCU\Software\QA.Tests." & Guid.NewGuid().ToString("N")

    ''' <summary>
    ''' A shared constructor runs before the first test instance is built, so the variable is set
    ''' before these tests touch the registry.
    ''' </summary>
    Shared Sub New()
        ' Mono keeps HKEY_LOCAL_MACHINE where MONO_REGISTRY_PATH points, read once at the process's
        ' first registry use. Under sysfs even root may not write, so HKLM is denied to these tests.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", "/sys/kernel/qa")
    End Sub

    ''' <summary>
    ''' xUnit builds one instance per test and disposes it afterwards, so each key is removed with
    ''' any subkeys. Deleting an already missing key only sets LastFailed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mRegistry.DeleteKey(Key)
    End Sub

    ''' <summary>
    ''' SetValue creates the key when it is missing, so no CreateKey call is needed first.
    ''' </summary>
    Private Sub WriteTwoValues()
        mRegistry.SetValue(Key, "A", , "1")
        mRegistry.SetValue(Key, "B", , "2")
    End Sub

    <Fact>
    Public Sub CreateKey_MakesANewKeyOnly()
        ' The long root name is passed here and the short one is checked below; both must resolve
        ' to the same key.
        mRegistry.CreateKey(Key.Replace("HKCU", "HKEY_CURRENT_USER"))
        Assert.False(mRegistry.LastFailed)
        Assert.True(mRegistry.isKeyExist(Key))
        ' Creating a key that already exists counts as a failure.
        mRegistry.CreateKey(Key)
        Assert.True(mRegistry.LastFailed)
        ' HKEY_USERS is not a recognised root, since getRootKey returns Nothing for it.
        mRegistry.CreateKey("HKEY_USERS\Software\QA.Tests")
        Assert.True(mRegistry.LastFailed)
    End Sub

    <Fact>
    Public Sub DeleteKey_RemovesTheKeyWithItsSubkeys()
        mRegistry.CreateKey(Key & "\Child")
        mRegistry.DeleteKey(Key)
        Assert.False(mRegistry.LastFailed)
        Assert.False(mRegistry.isKeyExist(Key & "\Child"))
        ' A second delete of the now missing key reports failure instead of throwing.
        mRegistry.DeleteKey(Key)
        Assert.True(mRegistry.LastFailed)
    End Sub

    <Fact>
    Public Sub SetValue_WritesStringAndDWordIntoANewKey()
        mRegistry.SetValue(Key, "Colour", , "blue")
        Assert.False(mRegistry.LastFailed)
        mRegistry.SetValue(Key, "Size", RegistryValueKind.DWord, 3)
        Assert.False(mRegistry.LastFailed)
        Assert.Equal(Of Object)("blue", mRegistry.GetValue(Key, "Colour"))
        ' Assert.Equal(Of Object) compares the boxed values, so the DWord must come back as an
        ' Integer 3.
        Assert.Equal(Of Object)(3, mRegistry.GetValue(Key, "Size"))
    End Sub

    <Fact>
    Public Sub GetValue_FailsOnAMissingValueAndClearsTheFlagOnAStoredOne()
        mRegistry.SetValue(Key, "Colour", , "blue")
        Assert.Null(mRegistry.GetValue(Key, "Missing"))
        Assert.True(mRegistry.LastFailed)
        Assert.Equal(Of Object)("blue", mRegistry.GetValue(Key, "Colour"))
        ' The flag describes only the latest call, so a successful read clears it.
        Assert.False(mRegistry.LastFailed)
    End Sub

    <Fact>
    Public Sub GetValueNameList_ListsEveryNameAndFailsOnAMissingKey()
        WriteTwoValues()
        ' The names are sorted before comparing because the enumeration order is not relied on.
        Assert.Equal({"A", "B"}, mRegistry.GetValueNameList(Key).OrderBy(Function(n) n))
        Assert.Null(mRegistry.GetValueNameList(Key & "\Missing"))
        Assert.True(mRegistry.LastFailed)
    End Sub

    <Fact>
    Public Sub DeleteValue_RemovesOneValueAndFailsOnAMissingOne()
        WriteTwoValues()
        mRegistry.DeleteValue(Key, "A")
        Assert.False(mRegistry.LastFailed)
        Assert.Equal({"B"}, mRegistry.GetValueNameList(Key))
        ' LastFailedS is preset so the test can show that a missing value clears it. That failure
        ' is not an access denial.
        mRegistry.LastFailedS = True
        mRegistry.DeleteValue(Key, "A")
        Assert.True(mRegistry.LastFailed)
        Assert.False(mRegistry.LastFailedS)
    End Sub

    <Fact>
    Public Sub DeleteAllValues_EmptiesTheKeyAndKeepsIt()
        WriteTwoValues()
        mRegistry.DeleteAllValues(Key)
        Assert.False(mRegistry.LastFailed)
        Assert.Empty(mRegistry.GetValueNameList(Key))
        Assert.True(mRegistry.isKeyExist(Key))
    End Sub

    <Fact>
    Public Sub IsKeyExist_FollowsTheKey()
        mRegistry.CreateKey(Key)
        Assert.True(mRegistry.isKeyExist(Key))
        mRegistry.DeleteKey(Key)
        Assert.False(mRegistry.isKeyExist(Key))
    End Sub

    <Fact>
    Public Sub IsValueExist_IgnoresCaseUnlessAsked()
        mRegistry.SetValue(Key, "Path", , "x")
        Assert.True(mRegistry.isValueExist(Key, "PATH"))
        ' The third argument makes the name match case-sensitive, so "PATH" no longer matches
        ' "Path".
        Assert.False(mRegistry.isValueExist(Key, "PATH", True))
        Assert.True(mRegistry.isValueExist(Key, "Path", True))
    End Sub

    <Fact>
    Public Sub LastFailedS_IsSetWhenAccessIsDenied()
        mRegistry.CreateKey("HKLM\Software\QA.Tests")
        ' The sysfs path from the shared constructor makes HKLM unwritable, so this failure also
        ' sets LastFailedS.
        Assert.True(mRegistry.LastFailed)
        Assert.True(mRegistry.LastFailedS)
    End Sub

    <Fact>
    Public Sub Helper_ParsesKeyPathsAndOpensForPermissions()
        ' Root matching ignores case and accepts a bare root with no subkey.
        Assert.Same(Registry.LocalMachine, mRegistry.Helper.getRootKey("hkey_local_machine\Software"))
        Assert.Same(Registry.ClassesRoot, mRegistry.Helper.getRootKey("hkcr"))
        Assert.Same(Registry.CurrentUser, mRegistry.Helper.getRootKey("HKCU\Software"))
        Assert.Null(mRegistry.Helper.getRootKey("HKEY_USERS\Software"))
        Assert.Equal("Software\A", mRegistry.Helper.SubKeyPath("HKLM\Software\A"))
        ' SubKeyPath drops the root, while NativeKeyPath replaces HKLM with MACHINE.
        Assert.Equal("MACHINE\Software\A", mRegistry.Helper.NativeKeyPath("HKLM\Software\A"))
        mRegistry.CreateKey(Key)
        Assert.NotNull(mRegistry.Helper.getRegKeyForChangePermission(Key))
    End Sub
End Class
