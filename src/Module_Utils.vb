''' <summary>
''' Shared form helpers: a read-only TextBox whose caret is hidden each time it gains focus, start
''' and stop of an external helper executable held in one module-level Process, a nonlinear value
''' smoother, and ComboBox fill and select routines. StartPribevelHAL and StopPribevelHAL share
''' HalProcess. Start does nothing while a launched copy still runs, and Stop clears the field so
''' the next Start can launch again.
''' </summary>
Module Module_Utils

    ' Makes a textbox read only and removes the vertical 
    ' bar that remains blinking - even if doing ReadOnly doesn't remove it.

    Declare Sub HideCaret Lib "User32.dll" (ByVal hWnd As IntPtr) 

    Friend Sub SetReadOnlyTextBox(ByRef tbox As System.Windows.Forms.TextBox)
        tbox.ReadOnly = True
        tbox.Cursor = Windows.Forms.Cursors.Arrow
        AddHandler tbox.GotFocus, AddressOf tbox_GotFocus
    End Sub

    Private Sub tbox_GotFocus(ByVal sender As Object, _
                              ByVal e As System.EventArgs)
        Dim tbox As System.Windows.Forms.TextBox = sender
        ' The caret comes back each time the control gains focus, so hiding it once at setup would
        ' not last.
        HideCaret(tbox.Handle)
    End Sub



    ' =================================================================================
    '   Start the Pribevel_HAL
    ' =================================================================================
    Dim HalProcess As System.Diagnostics.Process = Nothing
    Friend Sub StartPribevelHAL(ByVal SyncObject As System.Windows.Forms.Form)
        If HalProcess IsNot Nothing AndAlso HalProcess.HasExited = False Then Exit Sub
        Dim HalPath As String
        HalPath = Application.StartupPath & "\Pribevel_HAL.exe"
        ' Looks first beside the program, then in a Pribevel_HAL subfolder. If neither file
        ' exists, nothing is started.
        If My.Computer.FileSystem.FileExists(HalPath) = False Then
            HalPath = Application.StartupPath & "\Pribevel_HAL\Pribevel_HAL.exe"
        End If
        If My.Computer.FileSystem.FileExists(HalPath) = False Then Exit Sub
        Dim CommandLine As New System.Diagnostics.ProcessStartInfo
        CommandLine.WorkingDirectory = System.IO.Path.GetDirectoryName(HalPath)
        CommandLine.FileName = HalPath
        HalProcess = Process.Start(CommandLine)
        HalProcess.SynchronizingObject = SyncObject
        ' Blocks the caller for up to 100 × 100 ms (about 10 s), polling until the main window
        ' title contains a period. Refresh is needed because MainWindowTitle is cached on the
        ' Process object.
        For iw = 1 To 100
            Threading.Thread.Sleep(100)
            HalProcess.Refresh()
            If HalProcess.MainWindowTitle.Contains(".") Then Exit For
        Next iw
    End Sub
    ' =================================================================================
    '   Close the Pribevel_HAL
    ' =================================================================================
    Friend Sub StopPribevelHAL()
        If HalProcess Is Nothing Then Exit Sub
        If HalProcess.HasExited Then
            HalProcess = Nothing
            Exit Sub
        End If

        ' Asks the main window to close up to 100 times, 100 ms apart. Kill is used only if the
        ' process is still running after about 10 s.
        For i = 1 To 100
            HalProcess.CloseMainWindow()
            HalProcess.Refresh()
            Threading.Thread.Sleep(100)
            If HalProcess.HasExited Then
                HalProcess = Nothing
                Exit Sub
            End If
        Next i

        HalProcess.Kill()
        HalProcess = Nothing
    End Sub


    ' ==================================================================================
    '  Smoother 
    ' ==================================================================================
    Friend Sub SmoothValue_Pow_Adaptive(ByRef value As Single, ByVal new_value As Single, ByVal speed As Single)

        If Single.IsInfinity(new_value) Then new_value = 0
        If Single.IsNaN(new_value) Then new_value = 0

        Dim delta As Single = new_value - value
        Dim sign As Single = Math.Sign(delta)
        Dim ad As Single = Math.Abs(delta)

        ' The step grows with the square of the distance and shrinks as |value| grows, so far
        ' targets are approached fast and near ones slowly. Example: value 10, target 20, speed
        ' 0.05 gives 100 × 0.05 / 10 = 0.5, so value becomes 10.5. At value 0 the division is
        ' skipped.
        Dim [step] As Single = CSng(ad ^ 2) * speed

        If value <> 0 Then [step] /= Math.Abs(value)


        ' A step that would overshoot snaps to the target. Example: value 1, target 3, speed 1
        ' gives step 4 ≥ 2, so value becomes 3.
        If [step] >= ad Then
            value = new_value
        Else
            value += sign * [step]
        End If

    End Sub


    ' ==================================================================================
    '   Combo
    ' ==================================================================================

    Friend EventsAreEnabled As Boolean

    Friend Sub Combo_InitFromEnum(ByVal combo As System.Windows.Forms.ComboBox, _
                                  ByVal enumType As Type)
        Dim names() As String = [Enum].GetNames(enumType)
        For Each Name As String In names
            combo.Items.Add(Name)
        Next Name
    End Sub
    Friend Sub Combo_SetIndex_FromString(ByVal combo As System.Windows.Forms.ComboBox, _
                                         ByVal str As String)
        ' EventsAreEnabled is False while SelectedIndex changes, so code checking it during the
        ' resulting events sees a programmatic change. The earlier state is restored afterwards,
        ' not forced to True.
        Dim SaveEn As Boolean = EventsAreEnabled
        EventsAreEnabled = False
        If str = Nothing Then str = ""
        With combo
            For i As Integer = 0 To .Items.Count - 1
                If .Items(i).ToString.Trim = str Then
                    .SelectedIndex = i
                    Exit For
                End If
            Next
        End With
        EventsAreEnabled = SaveEn
    End Sub
    Friend Sub Combo_SetIndex(ByVal combo As System.Windows.Forms.ComboBox, _
                              ByRef index As Integer)
        Dim n As Integer = combo.Items.Count
        If n = 0 Then Exit Sub

        ' Clamps into range and, because index is ByRef, writes the clamped value back. With 3
        ' items an index of 7 becomes 2 in the caller too. An empty combo returns with index
        ' untouched.
        If index < 0 Then index = 0
        If index > n - 1 Then index = n - 1

        combo.SelectedIndex = index
    End Sub

    Friend Function GetEnumValue(ByVal enumType As Type, ByVal key As String) As Short
        Return [Enum].Parse(enumType, key)
    End Function

End Module
