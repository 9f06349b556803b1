''' <summary>
''' CreateBootableUsb with copype.cmd and MakeWinPEMedia.cmd found first on PATH, and a folder of
''' the test's own standing for the key. The WinPE folder lies beside the program, which under the
''' test runner is the runner's folder: it is made only inside a test and removed after.
''' </summary>
Public Class BootableUsbTests
    Private form As Form1
    Private key, winPe As String

    <SetUp>
    Public Sub OpenWindowAndKey()
        winPe = Path.Combine(Application.StartupPath, "WinPE")
        Assume.That(Directory.Exists(winPe), [Is].False, "a WinPE folder is already beside the runner")
        form = OpenForm1()
        key = Path.Combine(Path.GetTempPath(), "cle-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(key, "ancien dossier"))
        File.WriteAllText(Path.Combine(key, "ancien.txt"), "ancien")
    End Sub

    <TearDown>
    Public Sub CloseWindowAndKey()
        form?.Dispose()
        If Directory.Exists(winPe) Then Directory.Delete(winPe, True)
        If Directory.Exists(key) Then Directory.Delete(key, True)
    End Sub

    <Test>
    Public Sub CreateBootableUsb_GeneratesWinPEAndWritesItOntoTheEmptiedKey()
        RunAsync(form, "CreateBootableUsb", key & "\")
        Assert.IsTrue(File.Exists(Path.Combine(winPe, "media", "sources", "boot.wim")))
        Assert.IsTrue(File.Exists(Path.Combine(key, "sources", "boot.wim")))
        Assert.IsTrue(Directory.Exists(Path.Combine(key, "EFI", "Boot")))
        Assert.IsFalse(File.Exists(Path.Combine(key, "ancien.txt")))
        Assert.IsFalse(Directory.Exists(Path.Combine(key, "ancien dossier")))
    End Sub

    <Test>
    Public Sub CreateBootableUsb_ThrowsWhenTheKeyIsMissing()
        Directory.Delete(key, True)
        Dim failure = Assert.Throws(Of Exception)(Sub() RunAsync(form, "CreateBootableUsb", key & "\"))
        StringAssert.Contains("MakeWinPEMedia.cmd", failure.Message)
    End Sub
End Class
