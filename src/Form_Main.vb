''' <summary>
''' Turns a track bar's strength setting into MIDI sound on a chosen instrument. Loading starts the
''' helper, lists the Instruments names with No_Audio selected, and only then enables events, so the
''' setup does not start output but a later pick does. Each timer tick smooths Strength toward the
''' track bar and sends it with the volume. Closing silences all sound, ends output and stops the
''' helper.
''' </summary>
Public Class Form_Main

    Dim Strength As Single

    Private Sub Form_Main_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        StartPribevelHAL(Me)
        Combo_InitFromEnum(ComboBox_Instrument, GetType(Utils_MidiOut.Instruments))
        Combo_SetIndex_FromString(ComboBox_Instrument, "No_Audio")
        SetReadOnlyTextBox(TextBox_Strength)
        EventsAreEnabled = True
    End Sub

    Private Sub Form_Main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        MidiOut_all_sounds_off()
        MidiOut_End()
        StopPribevelHAL()
    End Sub

    Private Sub ComboBox_Instrument_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox_Instrument.SelectedIndexChanged
        If Not EventsAreEnabled Then Exit Sub
        MidiOut_Start(ComboBox_Instrument.Text)
    End Sub

    Private Sub Timer_Sound_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer_Sound.Tick
        ' Strength keeps its value between ticks, so each tick moves it one step from where the
        ' last tick left it toward the track bar.
        SmoothValue_Pow_Adaptive(Strength, TrackBar_Strength.Value, 0.5)
        TextBox_Strength.Text = Strength.ToString("0.0")
        HelperMidi_UpdateSound(Strength, TrackBar_Volume.Value)
    End Sub

End Class
