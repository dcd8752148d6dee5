<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_Main
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ComboBox_Instrument = New System.Windows.Forms.ComboBox()
        Me.TrackBar_Strength = New System.Windows.Forms.TrackBar()
        Me.TrackBar_Volume = New System.Windows.Forms.TrackBar()
        Me.TextBox_Strength = New System.Windows.Forms.TextBox()
        Me.Timer_Sound = New System.Windows.Forms.Timer(Me.components)
        '
        'ComboBox_Instrument
        '
        Me.ComboBox_Instrument.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_Instrument.Location = New System.Drawing.Point(12, 12)
        Me.ComboBox_Instrument.Size = New System.Drawing.Size(260, 21)
        '
        'TrackBar_Strength
        '
        Me.TrackBar_Strength.Location = New System.Drawing.Point(12, 45)
        Me.TrackBar_Strength.Maximum = 100
        Me.TrackBar_Strength.Size = New System.Drawing.Size(260, 45)
        '
        'TrackBar_Volume
        '
        Me.TrackBar_Volume.Location = New System.Drawing.Point(12, 95)
        Me.TrackBar_Volume.Maximum = 127
        Me.TrackBar_Volume.Size = New System.Drawing.Size(260, 45)
        Me.TrackBar_Volume.Value = 100
        '
        'TextBox_Strength
        '
        Me.TextBox_Strength.Location = New System.Drawing.Point(12, 145)
        Me.TextBox_Strength.Size = New System.Drawing.Size(260, 20)
        '
        'Timer_Sound
        '
        Me.Timer_Sound.Enabled = True
        Me.Timer_Sound.Interval = 100
        '
        'Form_Main
        '
        Me.ClientSize = New System.Drawing.Size(284, 177)
        Me.Controls.Add(Me.ComboBox_Instrument)
        Me.Controls.Add(Me.TrackBar_Strength)
        Me.Controls.Add(Me.TrackBar_Volume)
        Me.Controls.Add(Me.TextBox_Strength)
        Me.Text = "QualaVio"
    End Sub

    Friend WithEvents ComboBox_Instrument As System.Windows.Forms.ComboBox
    Friend WithEvents TrackBar_Strength As System.Windows.Forms.TrackBar
    Friend WithEvents TrackBar_Volume As System.Windows.Forms.TrackBar
    Friend WithEvents TextBox_Strength As System.Windows.Forms.TextBox
    Friend WithEvents Timer_Sound As System.Windows.Forms.Timer

End Class
