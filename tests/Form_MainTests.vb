''' <summary>
''' Checks Form_Main after closing any MIDI output: loading lists every Instruments name and selects
''' No_Audio without opening output, and picking Vibraphone opens it.
''' </summary>
Public Class Form_MainTests

    <Fact>
    Public Sub Form_Main_ListsTheInstruments_PickingOneStartsTheMidiOutput()
        MidiOut_End()
        Using form As New Form_Main
            form.Show()
            Assert.Equal([Enum].GetNames(GetType(Utils_MidiOut.Instruments)), form.ComboBox_Instrument.Items.Cast(Of String))
            Assert.Equal("No_Audio", form.ComboBox_Instrument.Text)
            Assert.False(MidiOut_IsOpened())

            StubLog.Clear()
            form.ComboBox_Instrument.SelectedItem = "Vibraphone"
            Assert.True(MidiOut_IsOpened())
            ' The first two messages are a control change and a program change, both on channel 0.
            Assert.Equal({"B0 00 00", "C0 0B 00"}, StubLog.Lines().Take(2))
            form.Close()
        End Using
    End Sub

End Class
