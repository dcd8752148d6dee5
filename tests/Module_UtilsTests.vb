''' <summary>
''' Exercises the shared helpers: the read-only text box, starting and stopping the helper process,
''' filling and selecting combo entries, the adaptive smoothing step and enum lookup. Helper
''' processes are found by reading each process's command line under /proc, so those tests need a
''' Linux-style /proc file system.
''' </summary>
Public Class Module_UtilsTests

    Private Enum Colours
        Red
        Green
        Blue
    End Enum

    <Fact>
    Public Sub SetReadOnlyTextBox_MakesItReadOnlyAndHidesTheCaretOnFocus()
        Using form As New Form
            Dim other As New Button
            Dim tbox As New TextBox
            form.Controls.AddRange(New Control() {other, tbox})
            form.Show()
            other.Focus()
            SetReadOnlyTextBox(tbox)
            StubLog.Clear()
            tbox.Focus()
            ' Pumps pending window messages so the focus handling runs before the log is read.
            Application.DoEvents()
            Assert.True(tbox.ReadOnly)
            Assert.Equal(Cursors.Arrow, tbox.Cursor)
            ' A single HideCaret call is expected, naming this box's window handle.
            Assert.Equal({"HideCaret " & tbox.Handle.ToInt64()}, StubLog.Lines())
        End Using
    End Sub

    ' Mono names a managed program started from a backslash path "mono-sgen": its command line tells the helper apart.
    Private Function HalProcesses() As Process()
        ' A process whose command line cannot be read yields an empty string and so never matches.
        Return Process.GetProcesses().Where(Function(p) CommandLine(p.Id).Contains("Pribevel_HAL.exe")).ToArray()
    End Function

    Private Function CommandLine(ByVal id As Integer) As String
        Try
            ' The cmdline file holds the arguments separated by NUL bytes, so Contains still finds
            ' the program path inside it.
            Return IO.File.ReadAllText("/proc/" & id & "/cmdline")
        Catch ex As IO.IOException
            ' FileNotFoundException and DirectoryNotFoundException derive from IOException, so a
            ' process that ended after being listed counts as no match.
            Return ""
        End Try
    End Function

    <Fact>
    Public Sub StartPribevelHAL_StartsOneHelper_StopPribevelHAL_EndsIt()
        Using form As New Form
            StartPribevelHAL(form)
            ' A second start follows, and the single-process assertion below shows it does not
            ' launch another helper.
            StartPribevelHAL(form)
            Dim started = HalProcesses()
            Assert.Single(started)
            Assert.False(started(0).HasExited)

            StopPribevelHAL()
            ' The helper must exit within five seconds of the stop.
            Assert.True(started(0).WaitForExit(5000))
        End Using
    End Sub

    <Fact>
    Public Sub StartPribevelHAL_WithoutTheHelper_StartsNothing()
        Dim folder = IO.Path.Combine(Application.StartupPath, "Pribevel_HAL")
        ' Renaming the folder hides the helper from StartPribevelHAL, and the Finally block
        ' restores it so later tests still find it.
        IO.Directory.Move(folder, folder & ".away")
        Try
            StartPribevelHAL(New Form)
            Assert.Empty(HalProcesses())
            ' Stopping when nothing was started must not throw.
            StopPribevelHAL()
        Finally
            IO.Directory.Move(folder & ".away", folder)
        End Try
    End Sub

    <Fact>
    Public Sub Combo_InitFromEnum_FillsTheNamesInOrder()
        Dim combo As New ComboBox
        Combo_InitFromEnum(combo, GetType(Colours))
        Assert.Equal(New Object() {"Red", "Green", "Blue"}, combo.Items.Cast(Of Object).ToArray())
    End Sub

    <Fact>
    Public Sub Combo_SetIndex_FromString_SelectsTrimmedMatchWithEventsDisabled()
        Dim combo As New ComboBox
        combo.Items.AddRange(New Object() {" Red ", "Green", "Blue "})
        Dim seen As New List(Of Boolean)
        AddHandler combo.SelectedIndexChanged, Sub() seen.Add(EventsAreEnabled)
        EventsAreEnabled = True

        ' Matching ignores surrounding spaces, so "Blue" finds the item "Blue " at index 2.
        Combo_SetIndex_FromString(combo, "Blue")
        Assert.Equal(2, combo.SelectedIndex)
        ' The handler ran once and saw events disabled, so the selection does not reach handlers
        ' that check EventsAreEnabled.
        Assert.Equal(New Boolean() {False}, seen.ToArray())
        Assert.True(EventsAreEnabled)

        ' An unknown name and Nothing both leave the selection at 2 rather than clearing it.
        Combo_SetIndex_FromString(combo, "Purple")
        Combo_SetIndex_FromString(combo, Nothing)
        Assert.Equal(2, combo.SelectedIndex)
    End Sub

    <Fact>
    Public Sub Combo_SetIndex_ClampsAndWritesBack()
        Dim combo As New ComboBox
        Dim index As Integer = 7
        ' With no items nothing is selected and the index stays 7.
        Combo_SetIndex(combo, index)
        Assert.Equal(7, index)
        Assert.Equal(-1, combo.SelectedIndex)

        combo.Items.AddRange(New Object() {"a", "b", "c"})
        ' With three items, 7 is clamped to the last index 2 and written back through the ByRef
        ' argument; below, -4 clamps to 0.
        Combo_SetIndex(combo, index)
        Assert.Equal(2, index)
        Assert.Equal(2, combo.SelectedIndex)
        index = -4
        Combo_SetIndex(combo, index)
        Assert.Equal(0, index)
        Assert.Equal(0, combo.SelectedIndex)
    End Sub

    <Fact>
    Public Sub SmoothValue_Pow_Adaptive_StepsSnapsAndTakesBadSamplesAsZero()
        Dim value As Single = 10
        ' The step is (12 − 10)² × 0.5 / 10 = 0.2, giving 10.2.
        SmoothValue_Pow_Adaptive(value, 12, 0.5)
        Assert.Equal(10.2F, value, 4)

        ' A step of 3² × 1 / 1 = 9 would pass the target 4: it snaps there.
        value = 1
        SmoothValue_Pow_Adaptive(value, 4, 1)
        Assert.Equal(4.0F, value)

        ' From 0 the step 2² × 0.1 = 0.4 is not divided.
        value = 0
        SmoothValue_Pow_Adaptive(value, 2, 0.1)
        Assert.Equal(0.4F, value, 4)

        value = 10
        ' A NaN or infinite target counts as 0: the step (0 − 10)² × 0.5 / 10 = 5 brings 10 down
        ' to 5.
        SmoothValue_Pow_Adaptive(value, Single.NaN, 0.5)
        Assert.Equal(5.0F, value, 4)
        value = 10
        SmoothValue_Pow_Adaptive(value, Single.PositiveInfinity, 0.5)
        Assert.Equal(5.0F, value, 4)
    End Sub

    <Fact>
    Public Sub GetEnumValue_GivesTheValueAndThrowsOnUnknownNames()
        ' Marimba gives 13, and an unknown name such as Banjo throws ArgumentException rather than
        ' returning a default.
        Assert.Equal(13S, GetEnumValue(GetType(Utils_MidiOut.Instruments), "Marimba"))
        Assert.Throws(Of ArgumentException)(Function() GetEnumValue(GetType(Utils_MidiOut.Instruments), "Banjo"))
    End Sub

End Class
