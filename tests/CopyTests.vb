''' <summary>
''' The copies of panels 3, 4 and 5, run through the form's own methods, with folders of the test's
''' own standing for the drives. Folders go through robocopy.exe, found first on PATH.
''' </summary>
Public Class CopyTests
    Private form As Form1
    ''' <summary>
    ''' Source and destination both sit under root, so the teardown's one recursive delete removes
    ''' everything a test created.
    ''' </summary>
    Private root, source, destination As String

    <SetUp>
    Public Sub OpenWindowAndDrives()
        form = OpenForm1()
        ' A new GUID per test gives each run its own folder under the temp path, so tests never
        ' see each other's files.
        root = Path.Combine(Path.GetTempPath(), "sauvegarde-" & Guid.NewGuid().ToString("N"))
        source = Path.Combine(root, "D")
        destination = Path.Combine(root, "E")
        Directory.CreateDirectory(Path.Combine(source, "photos", "2024"))
        ' The empty folder vide checks that copies carry empty directories across, since
        ' AssertCopied requires it at the destination.
        Directory.CreateDirectory(Path.Combine(source, "photos", "vide"))
        Directory.CreateDirectory(destination)
        File.WriteAllText(Path.Combine(source, "notes.txt"), "notes")
        File.WriteAllText(Path.Combine(source, "photos", "2024", "plage.jpg"), "plage")
    End Sub

    <TearDown>
    Public Sub CloseWindowAndDrives()
        form.Dispose()
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' The entries are read at call time, so a file a test adds first, such as disque.img, is among
    ''' the top-level entries handed to the copy.
    ''' </summary>
    Private Function Entries() As List(Of String)
        Return Directory.GetFileSystemEntries(source).ToList()
    End Function

    ''' <summary>
    ''' The suffix names numbered copies: with " (1)" it expects notes (1).txt and photos (1), the
    ''' suffix going before a file's extension.
    ''' </summary>
    Private Sub AssertCopied(Optional suffix As String = "")
        Assert.AreEqual("notes", File.ReadAllText(Path.Combine(destination, $"notes{suffix}.txt")))
        Assert.AreEqual("plage", File.ReadAllText(Path.Combine(destination, $"photos{suffix}", "2024", "plage.jpg")))
        Assert.IsTrue(Directory.Exists(Path.Combine(destination, $"photos{suffix}", "vide")))
    End Sub

    <Test>
    Public Sub Panel3_CopiesEveryTopLevelEntryOfTheSourceDrive()
        RunAsync(form, "CopySelectedItemsToDestination3", Entries(), destination, CancellationToken.None)
        AssertCopied()
        Assert.AreEqual("100 %", GetMember(Of Label)(form, "lblPercent3").Text)
    End Sub

    <Test>
    Public Sub Panel4_CopiesLargeFilesInChunksAndFoldersWhole()
        ' A VB array bound is the last index, so this holds 3 * 1024 * 1024 + 18 = 3145746 bytes,
        ' more than 3 MiB and not a whole number of mebibytes; seed 4 gives the same bytes on
        ' every run.
        Dim large(3 * 1024 * 1024 + 17) As Byte
        Call New Random(4).NextBytes(large)
        File.WriteAllBytes(Path.Combine(source, "disque.img"), large)
        SetMember(form, "cancellationTokenSource4", New CancellationTokenSource())
        RunAsync(form, "CopySelectedItemsToDestination4", Entries(), destination, CancellationToken.None)
        AssertCopied()
        CollectionAssert.AreEqual(large, File.ReadAllBytes(Path.Combine(destination, "disque.img")))
        Assert.AreEqual("100 %", GetMember(Of Label)(form, "lblPercent4").Text)
    End Sub

    <Test>
    Public Sub Panel5_CopiesChosenFilesAndFoldersAndNumbersThemOnASecondCopy()
        Dim chosen = {Path.Combine(source, "notes.txt"), Path.Combine(source, "photos")}.ToList()
        RunAsync(form, "CopySelectedItemsToDestination5", chosen, destination, CancellationToken.None)
        AssertCopied()
        Assert.AreEqual("100 %", GetMember(Of Label)(form, "lblPercent5").Text)

        ' Running the same list into a destination that already holds the items must keep the
        ' first copies and add numbered ones beside them.
        RunAsync(form, "CopySelectedItemsToDestination5", chosen, destination, CancellationToken.None)
        AssertCopied(" (1)")
    End Sub

    <Test>
    Public Sub StopFlag_EndsTheCopyBetweenItemsWithout100Percent()
        File.WriteAllText(Path.Combine(source, "z-dernier.txt"), "z")
        Dim items = {Path.Combine(source, "notes.txt"), Path.Combine(source, "photos"), Path.Combine(source, "z-dernier.txt")}.ToList()
        ' The first item is being copied when the call returns; Annuler sets the flag then.
        Dim copy = DirectCast(CallMethod(form, "CopySelectedItemsToDestination3", items, destination, CancellationToken.None), Task)
        ' The flag is set before WaitFor pumps any messages, so the copy meets it after its first
        ' item; photos and z-dernier.txt must then be skipped, and the label must stop short of
        ' 100 %.
        SetMember(form, "forceStopCopy3", True)
        WaitFor(copy, "CopySelectedItemsToDestination3")

        Assert.IsTrue(File.Exists(Path.Combine(destination, "notes.txt")))
        Assert.IsFalse(Directory.Exists(Path.Combine(destination, "photos")))
        Assert.IsFalse(File.Exists(Path.Combine(destination, "z-dernier.txt")))
        Assert.AreNotEqual("100 %", GetMember(Of Label)(form, "lblPercent3").Text)
    End Sub

    <Test>
    Public Sub RobocopyFailure_IsRaisedAsAnErrorOnEveryPanel()
        Dim missing = Path.Combine(root, "absent")
        ' A missing source makes robocopy exit with code 16, its fatal-error code, and each
        ' panel's wrapper must turn that into an exception that names the code.
        For Each copyMethod In {"CopyWithRobocopy3", "CopyWithRobocopy4", "CopyWithRobocopy5"}
            Dim failure = Assert.Throws(Of Exception)(Sub() RunAsync(form, copyMethod, missing, Path.Combine(destination, "absent"), True), copyMethod)
            StringAssert.Contains("code 16", failure.Message)
        Next
    End Sub

    <Test>
    Public Sub CancelledToken_StopsTheChunkedCopy()
        Dim cancelled As New CancellationTokenSource()
        ' The token is cancelled before the call and CallMethod waits on nothing, so the
        ' OperationCanceledException must come out of the call itself, unwrapped from
        ' TargetInvocationException by CallMethod.
        cancelled.Cancel()
        Assert.Throws(Of OperationCanceledException)(
            Sub() CallMethod(form, "CopyFileInChunks4", Path.Combine(source, "notes.txt"), Path.Combine(destination, "notes.txt"), cancelled.Token))
    End Sub
End Class
