''' <summary>
''' The library's example: a form that binds every control Display_Settings offers.
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Owns Settings, which is created with it, so the Dispose override at the end releases the
    ''' component together with the form.
    ''' </summary>
    Private components As New System.ComponentModel.Container()
    ''' <summary>
    ''' Declared WithEvents so that Settings_DebugMSG can attach to the DebugMSG event through a
    ''' Handles clause.
    ''' </summary>
    Private WithEvents Settings As New Display_Settings(components)
    Private ReadOnly PanelDisplay As New Panel With {.Location = New Point(12, 12), .Size = New Size(560, 200), .BorderStyle = BorderStyle.FixedSingle}
    Private ReadOnly DisplaySelection As New ComboBox With {.Location = New Point(12, 222), .Width = 360}
    Private ReadOnly SizeDisplay As New TrackBar With {.Location = New Point(12, 252), .Width = 200}
    Private ReadOnly SizeStringDisplay As New Label With {.Location = New Point(220, 260), .AutoSize = True}
    Private ReadOnly BPPDisplay As New ComboBox With {.Location = New Point(12, 304), .Width = 100}
    Private ReadOnly FrequencyDisplay As New ComboBox With {.Location = New Point(122, 304), .Width = 100}
    Private ReadOnly PrimaryDisplay As New CheckBox With {.Location = New Point(240, 304), .Text = "Primary", .AutoSize = True}
    Private ReadOnly AttachedDisplay As New CheckBox With {.Location = New Point(330, 304), .Text = "Attached", .AutoSize = True}
    Private WithEvents ApplyButton As New Button With {.Location = New Point(472, 302), .Text = "Apply", .Width = 100}
    Private ReadOnly Log As New ListBox With {.Location = New Point(12, 338), .Size = New Size(560, 160), .HorizontalScrollbar = True}

    <STAThread()> _
    Shared Sub Main()
        Application.Run(New MainForm)
    End Sub

    Public Sub New()
        Text = "Display Settings"
        ClientSize = New Size(584, 510)
        Controls.AddRange({PanelDisplay, DisplaySelection, SizeDisplay, SizeStringDisplay, BPPDisplay, FrequencyDisplay, PrimaryDisplay, AttachedDisplay, ApplyButton, Log})
        Settings.PanelDisplay = PanelDisplay
        Settings.DisplaySelection = DisplaySelection
        ' SizeDisplay must be assigned before SizeStringDisplay, because setting the size label
        ' while no trackbar is bound throws an exception.
        Settings.SizeDisplay = SizeDisplay
        Settings.SizeStringDisplay = SizeStringDisplay
        Settings.BPPDisplay = BPPDisplay
        Settings.FrequencyDisplay = FrequencyDisplay
        Settings.PrimaryDisplay = PrimaryDisplay
        Settings.AttachedDisplay = AttachedDisplay
    End Sub

    Private Sub Settings_DebugMSG(Message As String) Handles Settings.DebugMSG
        Log.Items.Add(Message)
    End Sub

    Private Sub ApplyButton_Click(sender As Object, e As EventArgs) Handles ApplyButton.Click
        ' Applies the staged changes first, so the loop below logs each display as read back
        ' afterwards rather than as it was edited.
        Settings.UpdateSettings()
        For Each Disp As Display In Settings.Displays
            ' For example, the line "\\.\DISPLAY2: 1920x1080, 32 bit, 60 Htz at {X=1280,Y=0}". A
            ' primary display gets ", primary" appended, and a display not attached to the desktop
            ' gets ", detached".
            Log.Items.Add(String.Format("{0}: {1}x{2}, {3} bit, {4} Htz at {5}{6}{7}", Disp.DeviceName, Disp.Size.Width, Disp.Size.Height, Disp.BitsPerPixel, Disp.Frequency, Disp.Location, If(Disp.Primary, ", primary", ""), If(Disp.Attached, "", ", detached")))
        Next
        Log.TopIndex = Log.Items.Count - 1
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only on an explicit Dispose, not during finalization.
        If disposing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
