''' <summary>
''' One test for each thing the component does for a form, then the rules it rests on. Each test
''' gets the stand-in of stubs/user32 fresh on its own copy of layout.txt, and a form's controls
''' bound as a form binds them.
''' </summary>
Public Class DisplaySettingsTests
    ''' <summary>
    ''' Set by Bind. Tests that build their own Display_Settings leave it unused.
    ''' </summary>
    Private Settings As Display_Settings
    Private ReadOnly Panel As New Panel With {.Size = New Size(400, 300)}
    Private ReadOnly DisplayCombo As New ComboBox
    Private ReadOnly SizeBar As New TrackBar
    Private ReadOnly SizeLabel As New Label
    Private ReadOnly BppCombo As New ComboBox
    Private ReadOnly FrequencyCombo As New ComboBox
    Private ReadOnly PrimaryBox As New CheckBox
    Private ReadOnly AttachedBox As New CheckBox
    Private ReadOnly Messages As New List(Of String)

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own copy of layout.txt in
    ''' a temp file, named through USER32_LAYOUT. Changes one test writes to its copy don't reach
    ''' another test or the shipped file.
    ''' </summary>
    Public Sub New()
        Dim Layout As String = IO.Path.GetTempFileName()
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "layout.txt"), Layout, True)
        Environment.SetEnvironmentVariable("USER32_LAYOUT", Layout)
    End Sub

    ''' <summary>
    ''' Binds the controls in the same order as MainForm, with the trackbar before the size label,
    ''' which must not come first.
    ''' </summary>
    Private Function Bind() As Display_Settings
        Settings = New Display_Settings(New ComponentModel.Container)
        AddHandler Settings.DebugMSG, Sub(Message) Messages.Add(Message)
        Settings.PanelDisplay = Panel
        Settings.DisplaySelection = DisplayCombo
        Settings.SizeDisplay = SizeBar
        Settings.SizeStringDisplay = SizeLabel
        Settings.BPPDisplay = BppCombo
        Settings.FrequencyDisplay = FrequencyCombo
        Settings.PrimaryDisplay = PrimaryBox
        Settings.AttachedDisplay = AttachedBox
        Return Settings
    End Function

    ''' <summary>
    ''' Panel children are expected in display order, so index 0 is display 0's box.
    ''' </summary>
    Private Function Box(Index As Integer) As ctrlDisp
        Return DirectCast(Panel.Controls(Index), ctrlDisp)
    End Function

    Private Shared Function Items(Combo As ComboBox) As String()
        Return Combo.Items.Cast(Of String).ToArray
    End Function

    ''' <summary>
    ''' IndexOf returns -1 for text that is not listed, which clears the selection instead of
    ''' choosing an item.
    ''' </summary>
    Private Shared Sub Choose(Combo As ComboBox, Text As String)
        Combo.SelectedIndex = Combo.Items.IndexOf(Text)
    End Sub

    <Fact>
    Public Sub ReadsEveryAdapterButMirrorAndVirtual()
        Dim Container As New ComponentModel.Container
        Dim S As New Display_Settings(Container)
        ' Creating the component with a container adds it to that container.
        Assert.Same(S, Container.Components(0))
        ' Only three adapters are expected; the mirroring and virtual adapters are left out.
        Assert.Equal({"\\.\DISPLAY1", "\\.\DISPLAY2", "\\.\DISPLAY3"}, S.Displays.Select(Function(D) D.DeviceName))
        Dim B As Display = S.Displays(1)
        Assert.Equal({"Adapter B", "Monitor B"}, {B.AdapterName, B.MonitorName})
        Assert.Equal(New Size(1920, 1080), B.Size)
        Assert.Equal({32, 144}, {B.BitsPerPixel, B.Modes(1).Frequency})
        Assert.Equal(New Point(1280, 0), B.Location)
        Assert.Equal(3, B.Modes.Length)
        Assert.Equal({True, False, False}, S.Displays.Select(Function(D) D.Primary))
        Assert.Equal({True, True, False}, S.Displays.Select(Function(D) D.Attached))
        'A detached display takes its first mode
        Assert.Equal(New Size(800, 600), S.Displays(2).Size)
        Assert.Equal({0, 0}, {S.PrimaryDisplayID, S.PrimaryDisplayRegistryID})

        ' InitializeDisplays reads everything again, so the unapplied change to 1024x768 is lost
        ' and the display reads 1280x1024 again.
        S.Displays(0).Size = New Size(1024, 768)
        S.InitializeDisplays()
        Assert.Equal(New Size(1280, 1024), S.Displays(0).Size)
    End Sub

    <Fact>
    Public Sub ModeListsFollowSizeAndDepth()
        Dim S As New Display_Settings()
        Dim Raised As Integer = 0
        AddHandler S.DisplayCapacitiesChanged, Sub() Raised += 1
        ' The lists are for selected display 0. Sizes and depths come in the order the modes first
        ' offer them.
        Assert.Equal({New Size(1024, 768), New Size(1280, 1024)}, S.Sizes)
        Assert.Equal({32, 16}, S.BPPS)
        Assert.Equal({60, 75}, S.Frequencies)

        ' Rates are filtered by both the size and the depth: at 1280x1024 and 16 bit, only 60 Hz
        ' is offered.
        S.Displays(0).BitsPerPixel = 16
        Assert.Equal({60}, S.Frequencies)
        S.Displays(0).Size = New Size(1024, 768)
        ' At 1024x768, the depths come in that size's mode order, so 16 now comes before 32.
        Assert.Equal({16, 32}, S.BPPS)
        S.SelectedIndex = 1
        Assert.Equal({New Size(1920, 1080), New Size(1600, 900)}, S.Sizes)
        Assert.Equal({60, 144}, S.Frequencies)
        ' The event fires once for each of the three changes above: the depth, the size and the
        ' selected display.
        Assert.Equal(3, Raised)
    End Sub

    <Fact>
    Public Sub ChoosingADisplaySelectsItEverywhere()
        Bind()
        Dim Raised As Integer = 0
        AddHandler Settings.SelectedIndexChanged, Sub() Raised += 1
        Assert.Equal({"1: Monitor A on Adapter A", "2: Monitor B on Adapter B", "3: Monitor C on Adapter C"}, Items(DisplayCombo))

        ' Choosing display 2 in the combo moves the selection everywhere. The trackbar reads 0
        ' because 1920x1080 is first in that display's size list.
        DisplayCombo.SelectedIndex = 1
        Assert.Equal(1, Settings.SelectedIndex)
        Assert.Equal({False, True, False}, {Box(0).Selected, Box(1).Selected, Box(2).Selected})
        Assert.Equal(0, SizeBar.Value)
        Assert.Equal("1920 by 1080 pixles", SizeLabel.Text)
        Assert.Equal({"32 bit"}, Items(BppCombo))
        Assert.Equal({"60 Htz", "144 Htz"}, Items(FrequencyCombo))
        Assert.Equal({"32 bit", "60 Htz"}, {BppCombo.Text, FrequencyCombo.Text})
        Assert.Equal({False, True}, {PrimaryBox.Checked, AttachedBox.Checked})
        ' Choosing a rate in the combo writes it straight to the selected display.
        Choose(FrequencyCombo, "144 Htz")
        Assert.Equal(144, Settings.Displays(1).Frequency)

        ' OnClick is protected, so it is invoked through reflection to act as a click on the third
        ' box.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Box(2), {EventArgs.Empty})
        Assert.Equal({2, 2}, {Settings.SelectedIndex, DisplayCombo.SelectedIndex})
        Assert.True(Box(2).Selected)
        Assert.Equal("800 by 600 pixles", SizeLabel.Text)
        Assert.Equal({"16 bit"}, Items(BppCombo))
        Assert.False(AttachedBox.Checked)
        ' The event fires at least once for the combo change and once for the box click.
        Assert.True(Raised >= 2)
    End Sub

    <Fact>
    Public Sub PanelDrawsTheLayout()
        Bind()
        Assert.Equal(3, Panel.Controls.Count)
        'Display 0's right edge sits at the panel's centre, the tallest display centred in height
        Assert.Equal(New Rectangle(120, 116, 80, 64), Box(0).Bounds)
        Assert.Equal(New Rectangle(200, 116, 120, 68), Box(1).Bounds)
        Assert.True(Box(0).Selected)
        Assert.False(Box(2).Attached)

        ' Widening the panel to 432 moves the centre to 216, so box 0's left edge goes to 216 - 80
        ' = 136.
        Panel.Width = 432
        Assert.Equal(136, Box(0).Left)
        ' Halving the divider to 8 doubles the boxes: 1280 / 8 = 160 and 1024 / 8 = 128.
        Settings.DisplayDivider = 8
        Assert.Equal(New Size(160, 128), Box(0).Size)
        ' Moving 80 pixels down at divider 8 moves the box 80 / 8 = 10 pixels down.
        Settings.Displays(1).Location = New Point(1280, 80)
        Assert.Equal(Box(0).Top + 10, Box(1).Top)
    End Sub

    <Fact>
    Public Sub TrackbarSetsTheResolution()
        Bind()
        Dim Raised As Boolean = False
        AddHandler Settings.Display_SizeChanged, Sub() Raised = True
        ' Trackbar position 0 is 1024x768. Display 1 moves to x = 1024 to stay next to display 0's
        ' new right edge.
        SizeBar.Value = 0
        Assert.Equal(New Size(1024, 768), Settings.Displays(0).Size)
        Assert.Equal("1024 by 768 pixles", SizeLabel.Text)
        Assert.Equal(New Point(1024, 0), Settings.Displays(1).Location)
        Assert.Equal({"16 bit", "32 bit"}, Items(BppCombo))
        Assert.Equal("32 bit", BppCombo.Text)
        'The depth stays, the rate combo is refilled for the new size
        Assert.Equal({"60 Htz"}, Items(FrequencyCombo))
        Assert.True(Raised)
    End Sub

    <Fact>
    Public Sub DepthComboSetsDepthAndRefillsRates()
        Bind()
        ' 75 Hz is chosen first, so the later depth change has to replace a rate that 16 bit
        ' doesn't offer.
        Choose(FrequencyCombo, "75 Htz")
        Dim Raised As Boolean = False
        AddHandler Settings.Display_BitPerPixelChanged, Sub() Raised = True
        Choose(BppCombo, "16 bit")
        Assert.Equal(16, Settings.Displays(0).BitsPerPixel)
        Assert.Equal({"60 Htz"}, Items(FrequencyCombo))
        '75 Hz is not offered at 16 bit: the first rate is taken
        Assert.Equal(60, Settings.Displays(0).Frequency)
        Assert.True(Raised)
    End Sub

    <Fact>
    Public Sub RateComboSetsTheRefreshRate()
        Bind()
        Dim Raised As Boolean = False
        AddHandler Settings.Display_FrequencyChanged, Sub() Raised = True
        Choose(FrequencyCombo, "75 Htz")
        Assert.Equal(75, Settings.Displays(0).Frequency)
        Assert.True(Raised)
    End Sub

    <Fact>
    Public Sub PrimaryBoxMakesTheOnlyPrimary()
        Bind()
        Dim Raised As Boolean = False
        AddHandler Settings.Display_PrimaryChanged, Sub() Raised = True
        DisplayCombo.SelectedIndex = 1
        ' Display 1 becomes the only primary and is moved to the origin, and display 0 shifts left
        ' by its 1280-pixel width.
        PrimaryBox.Checked = True
        Assert.Equal({False, True, False}, Settings.Displays.Select(Function(D) D.Primary))
        Assert.Equal({-1280, 0, 1920}, Settings.Displays.Select(Function(D) D.Location.X))
        Assert.True(Raised)
        Assert.Equal(1, Settings.PrimaryDisplayID)
    End Sub

    <Fact>
    Public Sub AttachedBoxAttachesAndDetaches()
        Bind()
        Dim Raised As New List(Of String)
        AddHandler Settings.Display_AttachedChanged, Sub() Raised.Add("attached")
        AddHandler Settings.Display_StateFlagsChanged, Sub() Raised.Add("flags")
        DisplayCombo.SelectedIndex = 2
        ' Once attached, the display may be made primary, so its primary box is enabled.
        AttachedBox.Checked = True
        Assert.True(Settings.Displays(2).Attached)
        Assert.True(Box(2).Attached)
        Assert.True(PrimaryBox.Enabled)
        AttachedBox.Checked = False
        Assert.False(Box(2).Attached)
        ' Each toggle raises the flags event before the attached one, in the order of
        ' Display.Attached's setter.
        Assert.Equal({"flags", "attached", "flags", "attached"}, Raised)
    End Sub

    <Fact>
    Public Sub UpdateSettingsAppliesAndReadsBack()
        Bind()
        ' Stages 1600x900 on display 1 and attaches display 3, then applies both at once.
        DisplayCombo.SelectedIndex = 1
        SizeBar.Value = 1
        DisplayCombo.SelectedIndex = 2
        AttachedBox.Checked = True
        Settings.UpdateSettings()

        Assert.Contains(" -UpdateSettings \ Attached \ Device= \\.\DISPLAY2 DISP_CHANGE_SUCCESSFUL", Messages)
        Assert.Contains(" -UpdateSettings \ Applied all staged changes", Messages)
        Assert.Contains(" -UpdateSettings \ CDS_RESET \ Device= \\.\DISPLAY3 DISP_CHANGE_SUCCESSFUL", Messages)
        Dim B As Display = Settings.Displays(1)
        ' These are the values read back after applying: the system reports 24 bit and 50 Hz, not
        ' the depth and rate that were staged.
        Assert.Equal({1600, 900, 24, 50}, {B.Size.Width, B.Size.Height, B.BitsPerPixel, B.Frequency})
        Assert.True(Settings.Displays(2).Attached)
        ' Display 3 lands at 1280 + 1600 = 2880, to the right of display 2's new width.
        Assert.Equal(New Point(2880, 0), Settings.Displays(2).Location)
        ' After the read-back, the selection is display 1 again, and its depth is shown.
        Assert.Equal({"1: Monitor A on Adapter A", "32 bit"}, {DisplayCombo.Text, BppCombo.Text})
    End Sub

    <Fact>
    Public Sub SetPrimaryDisplaySwapsThePrimary()
        Dim S As New Display_Settings()
        ' Swapping the primary to display 2 leaves display 2 at the origin and display 1 to its
        ' right at 1920, once the settings are read again.
        S.SetPrimaryDisplay("\\.\DISPLAY1", "\\.\DISPLAY2")
        S.InitializeDisplays()
        Assert.Equal(1, S.PrimaryDisplayRegistryID)
        Assert.Equal({New Point(1920, 0), New Point(0, 0)}, {S.Displays(0).Location, S.Displays(1).Location})
    End Sub

    <Fact>
    Public Sub ToolboxBitmapIsInTheAssembly()
        ' The toolbox image is looked up as a 16 x 16 resource named DualDisplay, next to
        ' Display_Settings.
        Dim Image As Image = New ToolboxBitmapAttribute(GetType(Display_Settings), "DualDisplay").GetImage(GetType(Display_Settings))
        Assert.Equal(New Size(16, 16), Image.Size)
    End Sub

    <Fact>
    Public Sub SizeTextBeforeTrackbarIsRefused()
        Dim S As New Display_Settings()
        ' Binding the size label with no trackbar throws a plain Exception that carries this
        ' message.
        Dim Ex As Exception = Assert.Throws(Of Exception)(Sub() S.SizeStringDisplay = SizeLabel)
        Assert.Equal("You can not use the SizeStringDisplay without a Size Trackbar Selected.", Ex.Message)
    End Sub

    <Fact>
    Public Sub CheckBoxesKeepPrimaryAndAttachedRules()
        Bind()
        'The primary: its primary box can't be unchecked, it can't be detached
        Assert.Equal({True, False, False}, {PrimaryBox.Checked, PrimaryBox.Enabled, AttachedBox.Enabled})
        'A detached display can't be made primary
        DisplayCombo.SelectedIndex = 2
        Assert.Equal({False, True}, {PrimaryBox.Enabled, AttachedBox.Enabled})
        DisplayCombo.SelectedIndex = 1
        Assert.Equal({True, True}, {PrimaryBox.Enabled, AttachedBox.Enabled})
    End Sub

    <Fact>
    Public Sub ModeNotOfferedIsRefusedAndLeavesTheDisplay()
        Dim S As New Display_Settings()
        AddHandler S.DebugMSG, Sub(Message) Messages.Add(Message)
        ' 1600x900 at the current 32 bit is not offered. Applying it is refused with
        ' DISP_CHANGE_BADMODE, and the display reads 1920x1080 again.
        S.Displays(1).Size = New Size(1600, 900)
        S.UpdateSettings()
        Assert.Contains(" -UpdateSettings \ Attached \ Device= \\.\DISPLAY2 DISP_CHANGE_BADMODE", Messages)
        Assert.Equal(New Size(1920, 1080), S.Displays(1).Size)
    End Sub

    <Fact>
    Public Sub NewPrimaryIsAppliedThroughSetPrimaryDisplay()
        Dim S As New Display_Settings()
        AddHandler S.DebugMSG, Sub(Message) Messages.Add(Message)
        ' Marking display 1 as primary is applied through SetPrimaryDisplay, which logs the old
        ' primary's new position of 1920,0.
        S.Displays(1).SetPrimary()
        S.UpdateSettings()
        Assert.Contains(" -SetPrimaryDisplayDM1(1920 ,0) DISP_CHANGE_SUCCESSFUL", Messages)
        Assert.Equal({1, 1}, {S.PrimaryDisplayID, S.PrimaryDisplayRegistryID})
        Assert.Equal({-1280, 0}, {S.Displays(0).Location.X, S.Displays(1).Location.X})
    End Sub
End Class
