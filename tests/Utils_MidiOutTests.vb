Public Class Utils_MidiOutTests

    <Fact>
    Public Sub MidiOut_Start_OpensAndSelectsTheInstrument()
        MidiOut_End()
        StubLog.Clear()
        MidiOut_Start("Vibraphone")
        Assert.True(MidiOut_IsOpened())
        Assert.Equal({"B0 00 00", "C0 0B 00"}, StubLog.Lines())
    End Sub

    <Fact>
    Public Sub NotesBendAndAllSoundsOff_SendTheirBytes()
        MidiOut_Start("Marimba")
        StubLog.Clear()
        MidiOut_NoteOn(2, 60, 100)
        MidiOut_NoteOff(2, 60)
        MidiOut_Bender(1, 10240)
        ' The channel sits in the status byte's low nibble; note off goes out as note on with
        ' velocity 0, and bend 10240 splits into low 7 bits 00 and high 7 bits 50.
        Assert.Equal({"92 3C 64", "92 3C 00", "E1 00 50"}, StubLog.Lines())

        StubLog.Clear()
        MidiOut_all_sounds_off()
        ' Every channel from B0 to BF gets controller 120 (78), then 123 (7B).
        Dim expected = Enumerable.Range(0, 16).SelectMany(Function(ch) {(176 + ch).ToString("X2") & " 78 00", (176 + ch).ToString("X2") & " 7B 00"})
        Assert.Equal(expected, StubLog.Lines())
    End Sub

    <Fact>
    Public Sub HelperMidi_UpdateSound_SendsTheNoteAndTheBend()
        MidiOut_Start("Kalimba")
        StubLog.Clear()
        HelperMidi_UpdateSound(53, 100)
        ' Strength 53 gives note 61 at velocity 100 and a bend of 56 × 128 + 79 = 7247.
        Assert.Equal({"90 3D 64", "E0 4F 38"}, StubLog.Lines())
    End Sub

    <Fact>
    Public Sub MidiOut_End_ClosesTheOutputAndNothingMoreIsSent()
        MidiOut_Start("Woodblock")
        MidiOut_End()
        Assert.False(MidiOut_IsOpened())
        StubLog.Clear()
        MidiOut_NoteOn(0, 60, 100)
        Assert.Empty(StubLog.Lines())
    End Sub

    <Fact>
    Public Sub MidiOut_Start_NoAudio_ClosesTheOutput()
        MidiOut_Start("Vibraphone")
        MidiOut_Start("No_Audio")
        Assert.False(MidiOut_IsOpened())
        StubLog.Clear()
        HelperMidi_UpdateSound(53, 100)
        Assert.Empty(StubLog.Lines())
    End Sub

End Class
