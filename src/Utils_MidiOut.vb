' Sends MIDI output through the Windows multimedia (winmm) API over one shared handle, h_MidiOut.
' MidiOut_Start opens the MIDI mapper and selects a sound from the Instruments enum on channel 0,
' or closes output for No_Audio, and MidiOut_End closes it. Note, bend and controller calls build
' short messages through MidiOut_SendShortData, which does nothing while no handle is open.
' HelperMidi_UpdateSound turns a strength value into a note plus a pitch bend on channel 0.
Option Strict On

Imports System.Runtime.InteropServices

Friend Module Utils_MidiOut

    ' ====================================================================================
    ' This module does MIDI output
    ' ====================================================================================

    ' ==================================================================================
    '  MIDI OUT
    ' ==================================================================================

    Private Const MIDIERR_BASE As Short = 64
    Private Const MAXPNAMELEN As Short = 32
    Private Const MAXERRORLENGTH As Short = 128
    Private Const MM_MIM_OPEN As Integer = 961
    Private Const MM_MIM_CLOSE As Integer = 962
    Private Const MM_MIM_DATA As Integer = 963
    Private Const MM_MIM_LONGDATA As Integer = 964
    Private Const MM_MIM_ERROR As Integer = 965
    Private Const MM_MIM_LONGERROR As Integer = 966
    Private Const MM_MOM_OPEN As Integer = 967
    Private Const MM_MOM_CLOSE As Integer = 968
    Private Const MM_MOM_DONE As Integer = 969
    Private Const MIDIERR_UNPREPARED As Integer = 64
    Private Const MIDIERR_STILLPLAYING As Integer = 65
    Private Const MIDIERR_NOMAP As Integer = 66
    Private Const MIDIERR_NOTREADY As Integer = 67
    Private Const MIDIERR_NODEVICE As Integer = 68
    Private Const MIDIERR_INVALIDSETUP As Integer = 69
    Private Const MIDIERR_LASTERROR As Integer = 69
    Private Const MIDIPATCHSIZE As Short = 128
    Private Const MIM_OPEN As Integer = 961
    Private Const MIM_CLOSE As Integer = 962
    Private Const MIM_DATA As Integer = 963
    Private Const MIM_LONGDATA As Integer = 964
    Private Const MIM_ERROR As Integer = 965
    Private Const MIM_LONGERROR As Integer = 966
    Private Const MOM_OPEN As Integer = 967
    Private Const MOM_CLOSE As Integer = 968
    Private Const MOM_DONE As Integer = 969
    ''' <summary>
    ''' Passing -1 as the device id selects the system MIDI mapper instead of a numbered device.
    ''' </summary>
    Private Const MIDIMAPPER As Short = -1
    Private Const MIDI_MAPPER As Short = -1
    Private Const MIDI_CACHE_ALL As Short = 1
    Private Const MIDI_CACHE_BESTFIT As Short = 2
    Private Const MIDI_CACHE_QUERY As Short = 3
    Private Const MIDI_UNCACHE As Short = 4
    Private Const MOD_MIDIPORT As Short = 1
    Private Const MOD_SYNTH As Short = 2
    Private Const MOD_SQSYNTH As Short = 3
    Private Const MOD_FMSYNTH As Short = 4
    Private Const MOD_MAPPER As Short = 5
    Private Const MIDICAPS_VOLUME As Integer = 1
    Private Const MIDICAPS_LRVOLUME As Integer = 2
    Private Const MIDICAPS_CACHE As Integer = 4
    Private Const MHDR_DONE As Integer = 1
    Private Const MHDR_PREPARED As Integer = 2
    Private Const MHDR_INQUEUE As Integer = 4

    Private Structure MIDIHDR
        Dim lpData As String
        Dim dwBufferLength As Integer
        Dim dwBytesRecorded As Integer
        Dim dwUser As Integer
        Dim dwFlags As Integer
        Dim lpNext As Integer
        Dim reserved As Integer
    End Structure


    ' MIDI audio sources

    Friend Enum Instruments As Short
        ''' <summary>
        ''' Values are 1-based General MIDI program numbers, because MidiOut_ProgramChange sends the
        ''' value minus 1. No_Audio (0) makes MidiOut_Start close output instead.
        ''' </summary>
        No_Audio = 0
        Electric_Grand_Piano = 3
        Vibraphone = 12
        Marimba = 13
        Kalimba = 109
        Woodblock = 116
    End Enum

    Private Declare Function midiOutGetNumDevs Lib "winmm" () As Short

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure MIDIOUTCAPS
        Public wMid As Short
        Public wPid As Short
        Public vDriverVersion As Integer
        <VBFixedString(MAXPNAMELEN), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAXPNAMELEN)> _
        Public szPname As String
        Public wTechnology As Short
        Public wVoices As Short
        Public wNotes As Short
        Public wChannelMask As Short
        Public dwSupport As Integer
    End Structure

    Private Declare Function midiOutGetDevCaps Lib "winmm.dll" Alias "midiOutGetDevCapsA" (ByVal uDeviceID As Integer, ByRef lpCaps As MIDIOUTCAPS, ByVal uSize As Integer) As Integer
    Private Declare Function midiOutGetVolume Lib "winmm.dll" (ByVal uDeviceID As Integer, ByRef lpdwVolume As Integer) As Integer
    Private Declare Function midiOutSetVolume Lib "winmm.dll" (ByVal uDeviceID As Integer, ByVal dwVolume As Integer) As Integer
    Private Declare Function midiOutGetErrorText Lib "winmm.dll" Alias "midiOutGetErrorTextA" (ByVal wError As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpText As String, ByVal uSize As Integer) As Integer
    Private Declare Function MIDIOutOpen Lib "winmm.dll" Alias "midiOutOpen" (ByRef lphMidiOut As Integer, ByVal uDeviceID As Integer, ByVal dwCallback As Integer, ByVal dwInstance As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function midiOutClose Lib "winmm.dll" (ByVal hMidiOut As Integer) As Integer
    Private Declare Function midiOutPrepareHeader Lib "winmm.dll" (ByVal hMidiOut As Integer, ByRef lpMidiOutHdr As MIDIHDR, ByVal uSize As Integer) As Integer
    Private Declare Function midiOutUnprepareHeader Lib "winmm.dll" (ByVal hMidiOut As Integer, ByRef lpMidiOutHdr As MIDIHDR, ByVal uSize As Integer) As Integer
    Private Declare Function midiOutShortMsg Lib "winmm.dll" (ByVal hMidiOut As Integer, ByVal dwMsg As Integer) As Integer
    Private Declare Function midiOutLongMsg Lib "winmm.dll" (ByVal hMidiOut As Integer, ByRef lpMidiOutHdr As MIDIHDR, ByVal uSize As Integer) As Integer

    ''' <summary>
    ''' Zero means no open device. Every send path checks it, so calls before MidiOut_Start or after
    ''' MidiOut_End do nothing.
    ''' </summary>
    Private h_MidiOut As Integer = Nothing
    Private MidiIsOpened As Boolean = False

    ''' <summary>
    ''' i1 is ignored. Callers pass (0, b3, b2, b1), which puts the status byte in the low byte, the
    ''' first data byte above it and the second in the third byte. Example: note-on on channel 0,
    ''' note 60, velocity 100 gives 100×65536 + 60×256 + 144 = 6569104.
    ''' </summary>
    Private Function packdword(ByRef i1 As Short, ByRef i2 As Short, ByRef i3 As Short, ByRef i4 As Short) As Integer
        On Error Resume Next
        Return i2 * 65536 + i3 * 256 + i4
    End Function

    ''' <summary>
    ''' Splits a 14-bit value into two 7-bit MIDI data bytes. lsb keeps bits 0–6, and masking with
    ''' 32640 then dividing by 128 gives the bits from 7 upward. Example: 10239 gives lsb 127 and
    ''' msb 79 (79×128 + 127).
    ''' </summary>
    Private Sub Nibblize(ByVal value As Short, ByRef msb As Short, ByRef lsb As Short)
        'convert a value to send to midi
        lsb = CShort(value And 127)
        value = CShort(value And 32640)
        msb = CShort(value \ 128)
    End Sub

    Private Sub control_change(ByRef ch As Short, ByRef ccnr As Short, ByVal v As Short)
        If h_MidiOut = 0 Then
            Exit Sub
        End If
        ' 176 is the control-change status for channel 0, and adding ch (0–15) selects the
        ' channel.
        MidiOut_SendShortData(CShort(176 + ch), ccnr, v)
    End Sub

    Private Sub MidiOut_close()
        Try
            If h_MidiOut <> 0 Then
                midiOutClose(h_MidiOut)
            End If
        Catch
        End Try
        ' The handle is cleared even if midiOutClose failed or threw, so later sends become
        ' no-ops.
        h_MidiOut = 0
    End Sub

    Private Sub MidiOut_open(ByVal dev_id As Short)

        Try
            ' Closes any earlier handle before opening another. midiOutOpen writes the new handle
            ' into h_MidiOut with no callback (callback, instance and flags all 0), and a nonzero
            ' result shows a message.
            MidiOut_close()
            If MIDIOutOpen(h_MidiOut, dev_id, 0, 0, 0) <> 0 Then
                MessageBox.Show("It is not possible to open the MIDI subsystem." & Chr(13) & "Please use a suitable hardware device and close all MIDI players.")
            End If
        Catch
        End Try

    End Sub

    Private Sub MidiOut_SendShortData(ByRef b1 As Short, ByRef b2 As Short, ByRef b3 As Short)
        If h_MidiOut = 0 Then
            Exit Sub
        End If
        midiOutShortMsg(h_MidiOut, packdword(0, b3, b2, b1))
    End Sub

    Private Sub MidiOut_ProgramChange(ByRef ch As Short, ByRef cc0nr As Short, ByVal pnr As Short)
        ' Sends bank select (controller 0) with cc0nr, then a program change (192 + ch) with pnr -
        ' 1. This turns the 1-based number into the 0-based MIDI data byte, so Vibraphone 12 is
        ' sent as 11.
        control_change(ch, 0, cc0nr)
        MidiOut_SendShortData(CShort(192 + ch), CShort(pnr - 1), 0)
    End Sub

    Public Sub MidiOut_Bender(ByVal ch As Short, ByVal value As Short)
        Dim MSB As Short
        Dim LSB As Short

        Nibblize(value, MSB, LSB)
        ' Pitch bend (224 + ch) carries the low 7 bits first and then the high 7 bits. 8192 is the
        ' centre position.
        MidiOut_SendShortData(CShort(224 + ch), LSB, MSB)
    End Sub

    Public Sub MidiOut_Start(ByVal instrument As String)

        ' Throws if instrument is not an Instruments name, because Enum.Parse rejects unknown
        ' names.
        Dim Patch As Short = GetEnumValue(GetType(Instruments), instrument)

        If Patch <= 0 Then
            MidiOut_close()
        Else
            MidiOut_open(MIDI_MAPPER)
            MidiOut_ProgramChange(0, 0, Patch)
        End If

    End Sub

    Public Sub MidiOut_End()
        MidiOut_close()
    End Sub

    Public Function MidiOut_IsOpened() As Boolean
        Return h_MidiOut <> 0
    End Function

    Public Sub MidiOut_NoteOff(ByRef ch As Short, ByVal note As Short)
        ' Uses the note-on status with velocity 0, which MIDI treats as a note off.
        MidiOut_SendShortData(CShort(144 + ch), note, 0)
    End Sub

    Public Sub MidiOut_NoteOn(ByRef ch As Short, ByVal note As Short, ByRef volume As Short)
        MidiOut_SendShortData(CShort(144 + ch), note, volume)
    End Sub

    Public Sub MidiOut_all_sounds_off()
        Dim ch As Short

        For ch = 0 To 15
            ' Controller 120 is All Sound Off and 123 is All Notes Off, sent on all 16 channels.
            MidiOut_SendShortData(CShort(176 + ch), 120, 0)
            MidiOut_SendShortData(CShort(176 + ch), 123, 0)
        Next
    End Sub

    ' ==================================================================================
    '  MIDI Audio Helper
    ' ==================================================================================
    Dim MidiHelperNote As Short
    Dim MidiHelperBend As Short

    Public Sub HelperMidi_UpdateSound(ByVal Strength As Single, ByVal Volume As Short)

        ' Strength maps linearly to a fractional note number: 20 at Strength 0, plus one note per
        ' 1.3. CShort rounds to the nearest note, so the remainder lies between -0.5 and 0.5, and
        ' the bend moves about ±2047 around the 8192 centre. Example: Strength 13 gives note 30
        ' with bend 8192. Strength 1 gives about 20.77, so note 21, remainder about -0.23, and
        ' bend about 8192 - 945 = 7247.
        Dim FreqMemo As Single = 20 + (Strength / 1.3F)
        MidiHelperNote = CShort(FreqMemo)
        MidiHelperBend = CShort((FreqMemo - MidiHelperNote) * 4095)

        MidiOut_NoteOn(0, MidiHelperNote, Volume)
        MidiOut_Bender(0, CShort(8192 + MidiHelperBend))
    End Sub


End Module
