''' <summary>
''' The rules the copy panels rest on: the progress bars' clamping and stepping, and the sizes
''' shown in the drive dialogs and the key's space check.
''' </summary>
Public Class ProgressAndSizeTests
    <Test>
    Public Sub ProgressTimers_ClampTheTargetAndStepTowardIt()
        Using form = OpenForm1()
            Dim bar = GetMember(Of RoundedProgressBar)(form, "progress3")
            CallMethod(form, "SetTargetProgress3", 130)
            Assert.AreEqual(100, GetMember(Of Integer)(form, "targetPercent3"))

            ' Two points a tick while more than 10 below the target, then one, never past it;
            ' going down, one point a tick.
            For Each stepCase In {"40:55:42", "52:55:53", "55:55:55", "60:55:59"}
                Dim values = stepCase.Split(":"c).Select(AddressOf Integer.Parse).ToArray()
                bar.Value = values(0)
                SetMember(form, "targetPercent3", values(1))
                CallMethod(form, "progressTimer3_Tick", Nothing, EventArgs.Empty)
                Assert.AreEqual(values(2), bar.Value, stepCase)
            Next
            Assert.AreEqual("59 %", GetMember(Of Label)(form, "lblPercent3").Text)

            ' Panel 6's bar only climbs, one point a tick.
            Dim keyBar = GetMember(Of RoundedProgressBar)(form, "progress")
            keyBar.Value = 40
            SetMember(form, "targetPercent", 55)
            CallMethod(form, "progressTimer_Tick", Nothing, EventArgs.Empty)
            Assert.AreEqual(41, keyBar.Value)

            bar.Value = 150
            Assert.AreEqual(100, bar.Value)
        End Using
    End Sub

    <Test>
    Public Sub Sizes_AreSummedAndShownInBinaryUnits()
        Dim folder = Path.Combine(Path.GetTempPath(), "tailles-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "sous"))
        Try
            File.WriteAllBytes(Path.Combine(folder, "a.bin"), New Byte(999) {})
            File.WriteAllBytes(Path.Combine(folder, "sous", "b.bin"), New Byte(23) {})
            Using form As New Form1(), dialog As New DriveSelectionForm()
                Assert.AreEqual(1024L, CallMethod(form, "GetDirectorySize", folder))
                Assert.AreEqual(1.5, CallMethod(form, "BytesToGB", 1610612736L))
                Assert.AreEqual($"{465.76:N2} GB", CallMethod(dialog, "FormatBytes", 500107862016L))
                Assert.AreEqual("0 B", CallMethod(dialog, "FormatBytes", 0L))
            End Using
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
