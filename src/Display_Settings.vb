' Binds WinForms controls to the machine's display adapters so a user can pick a display and
' change its resolution, colour depth, refresh rate, attachment and primary status.
' InitializeDisplays enumerates adapters into Display objects and selects index 0. SelectedIndex
' is the hub: each change recomputes the size, depth and frequency lists from the selected
' display's modes and refreshes every bound control. Control events write values into the selected
' Display, and Display events flow back to re-list modes, reposition the preview and re-raise
' public events. UpdateSettings pushes the model to the OS by staging each display in the
' registry, applying the staged changes and then enumerating the displays again.
Imports System.Runtime.InteropServices

''' <summary>
''' Deriving from Component lets the designer place this on a form's component tray, where the
''' container passed to the other constructor disposes it along with the form.
''' </summary>
<ToolboxBitmap(GetType(Display_Settings), "DualDisplay")> _
Public Class Display_Settings
    Inherits System.ComponentModel.Component

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' Runs the parameterless constructor first, so the displays are already enumerated before
        ' this instance is registered with the container.
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
        ' Enumerates displays and, through m_DisplaySet, sets SelectedIndex to 0, which fills
        ' Sizes, BPPS and Frequencies; no controls are bound yet, so the refresh steps in that
        ' setter do nothing.
        InitializeDisplays()
    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#Region "CTRLs"
    ''' <summary>
    ''' Preview host control; it gets one ctrlDisp child per display, stored in ctrl_Displays in the
    ''' same order as m_Displays.
    ''' </summary>
    Private ctrl_Panel As Control
    Public Property PanelDisplay As Control
        Get
            Return ctrl_Panel
        End Get
        Set(value As Control)
            'Clear The Panel First
            If ctrl_Panel IsNot Nothing Then
                RemoveHandler ctrl_Panel.SizeChanged, AddressOf ctrl_panel_SizeChanged

                ctrl_Panel.Controls.Clear()
                ' The loop bound is m_Displays.Length, so the handler removal depends on
                ' ctrl_Displays still holding one entry per current display.
                For MScreenI As Integer = 0 To m_Displays.Length - 1
                    RemoveHandler ctrl_Displays(MScreenI).Click, AddressOf ctrl_Panel_Clicked
                Next
                ctrl_Displays.Clear()
            End If

            ctrl_Panel = value

            If ctrl_Panel IsNot Nothing Then
                AddHandler ctrl_Panel.SizeChanged, AddressOf ctrl_panel_SizeChanged

                For MScreenI As Integer = 0 To m_Displays.Length - 1
                    ' Each preview is built with its display's index, which ctrl_Panel_Clicked
                    ' reads back as ScreenNumber to select that display.
                    Dim Adisp As New ctrlDisp(MScreenI, m_Displays(MScreenI).Attached)
                    ctrl_Displays.Add(Adisp)
                    ctrl_Panel.Controls.Add(Adisp)
                    Adisp.Visible = True

                    AddHandler Adisp.Click, AddressOf ctrl_Panel_Clicked
                Next
                'Add the Ctrl Set
                SetPanelDisplayPositions()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Display picker; every item index equals the index of its display in m_Displays, so the two
    ''' can be used interchangeably.
    ''' </summary>
    Private ctrl_DisplaySelect As ComboBox
    Public Property DisplaySelection As ComboBox
        Get
            Return ctrl_DisplaySelect
        End Get
        Set(value As ComboBox)
            'Clear the old ctrl
            If ctrl_DisplaySelect IsNot Nothing Then
                ctrl_DisplaySelect.Items.Clear()
                RemoveHandler ctrl_DisplaySelect.SelectedIndexChanged, AddressOf ctrl_DisplaySelect_SelectedIndexChanged
            End If

            'Set this NAME
            ctrl_DisplaySelect = value

            If ctrl_DisplaySelect IsNot Nothing Then
                AddHandler ctrl_DisplaySelect.SelectedIndexChanged, AddressOf ctrl_DisplaySelect_SelectedIndexChanged

                ctrl_DisplaySelect.DropDownStyle = ComboBoxStyle.DropDownList

                'Set items $Number: $Monitor Name on $Adapter Name
                ctrl_DisplaySelect.Items.Clear()
                For MScreenI As Integer = 0 To m_Displays.Length - 1
                    ' The argument order puts the 1-based number first, so the second display on
                    ' an adapter reads as "2: <monitor> on <adapter>".
                    ctrl_DisplaySelect.Items.Add(String.Format("{2}: {0} on {1}", m_Displays(MScreenI).MonitorName, m_Displays(MScreenI).AdapterName, MScreenI + 1))
                Next

                'Set Selected Index
                ctrl_DisplaySelect.SelectedIndex = SelectedIndex
            End If
        End Set
    End Property

    ''' <summary>
    ''' Resolution slider whose positions are indexes into Sizes, so its Maximum must follow the
    ''' Sizes list of the selected display.
    ''' </summary>
    Private ctrl_Size As TrackBar
    Public Property SizeDisplay As TrackBar
        Get
            Return ctrl_Size
        End Get
        Set(value As TrackBar)
            'Clear the old ctrl
            If ctrl_Size IsNot Nothing Then
                RemoveHandler ctrl_Size.ValueChanged, AddressOf ctrl_Size_ValueChanged
            End If
            'Set This value
            ctrl_Size = value
            If ctrl_Size IsNot Nothing Then
                AddHandler ctrl_Size.ValueChanged, AddressOf ctrl_Size_ValueChanged

                'set current values
                ctrl_Size.Maximum = Sizes.Length - 1
                ' Relies on the display's current size being in Sizes, because Array.IndexOf gives
                ' -1 for a size that no listed mode has.
                ctrl_Size.Value = Array.IndexOf(Sizes, m_Displays(SelectedIndex).Size)
            Else
                ' Dropping the slider also drops the size label, since the label's text is always
                ' read from the slider's Value.
                If ctrl_SizeString IsNot Nothing Then
                    ctrl_SizeString = Nothing
                End If
            End If
        End Set
    End Property
    Private ctrl_SizeString As Control
    Public Property SizeStringDisplay As Control
        Get
            Return ctrl_SizeString
        End Get
        Set(value As Control)
            ' The slider has to be assigned before this label, because the label's text comes from
            ' Sizes(ctrl_Size.Value).
            If value IsNot Nothing Then
                If ctrl_Size Is Nothing Then
                    Throw New Exception("You can not use the SizeStringDisplay without a Size Trackbar Selected.")
                End If
            End If
            'SetAntoher string
            ctrl_SizeString = value
            'Set the string
            If ctrl_SizeString IsNot Nothing Then
                Dim sz As Size = Sizes(ctrl_Size.Value)
                ctrl_SizeString.Text = String.Format("{0} by {1} pixles", sz.Width, sz.Height)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Colour depth picker; item i shows m_BPPS(i), so SelectedIndex maps straight back into that
    ''' list.
    ''' </summary>
    Private ctrl_bpp As ComboBox
    Public Property BPPDisplay As ComboBox
        Get
            Return ctrl_bpp
        End Get
        Set(value As ComboBox)
            If ctrl_bpp IsNot Nothing Then
                ctrl_bpp.Items.Clear()
                RemoveHandler ctrl_bpp.SelectedIndexChanged, AddressOf ctrl_bpp_SelectedIndexChanged
            End If

            ctrl_bpp = value

            If ctrl_bpp IsNot Nothing Then
                AddHandler ctrl_bpp.SelectedIndexChanged, AddressOf ctrl_bpp_SelectedIndexChanged

                ctrl_bpp.DropDownStyle = ComboBoxStyle.DropDownList
                ctrl_bpp.Items.Clear()
                For Each bpp As Integer In m_BPPS
                    ctrl_bpp.Items.Add(String.Format("{0} bit", bpp))
                Next

                ' The handler is attached before this selection, so it raises
                ' ctrl_bpp_SelectedIndexChanged, which writes the chosen depth back to the
                ' selected display.
                ctrl_bpp.SelectedIndex = m_BPPS.IndexOf(m_Displays(SelectedIndex).BitsPerPixel)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Refresh-rate picker; item i shows m_Frequencies(i), and the list holds only rates offered at
    ''' the display's current size and depth.
    ''' </summary>
    Private ctrl_Frequency As ComboBox
    Public Property FrequencyDisplay As ComboBox
        Get
            Return ctrl_Frequency
        End Get
        Set(value As ComboBox)
            If ctrl_Frequency IsNot Nothing Then
                ctrl_Frequency.Items.Clear()
                RemoveHandler ctrl_Frequency.SelectedIndexChanged, AddressOf ctrl_Frequency_SelectedIndexChanged
            End If

            ctrl_Frequency = value

            If ctrl_Frequency IsNot Nothing Then
                AddHandler ctrl_Frequency.SelectedIndexChanged, AddressOf ctrl_Frequency_SelectedIndexChanged

                ctrl_Frequency.DropDownStyle = ComboBoxStyle.DropDownList
                ctrl_Frequency.Items.Clear()
                For Each Frequency As Integer In m_Frequencies
                    ctrl_Frequency.Items.Add(String.Format("{0} Htz", Frequency))
                Next

                ' As with the depth picker, this selection runs with the handler attached and
                ' writes the rate back to the display.
                ctrl_Frequency.SelectedIndex = m_Frequencies.IndexOf(m_Displays(SelectedIndex).Frequency)
            End If
        End Set
    End Property

    Private ctrl_Primary As CheckBox
    Public Property PrimaryDisplay As CheckBox
        Get
            Return ctrl_Primary
        End Get
        Set(value As CheckBox)
            If ctrl_Primary IsNot Nothing Then
                RemoveHandler ctrl_Primary.CheckedChanged, AddressOf ctrl_Primary_CheckedChanged
            End If

            ctrl_Primary = value

            If ctrl_Primary IsNot Nothing Then
                AddHandler ctrl_Primary.CheckedChanged, AddressOf ctrl_Primary_CheckedChanged

                ' Assigning Checked inside SetCheckBoxes can raise the handler just attached; it
                ' acts only when the box ends up checked.
                SetCheckBoxes()
            End If
        End Set
    End Property
    Private ctrl_Attached As CheckBox
    Public Property AttachedDisplay As CheckBox
        Get
            Return ctrl_Attached
        End Get
        Set(value As CheckBox)
            If ctrl_Attached IsNot Nothing Then
                RemoveHandler ctrl_Attached.CheckedChanged, AddressOf ctrl_Attach_CheckedChanged
            End If

            ctrl_Attached = value

            If ctrl_Attached IsNot Nothing Then
                AddHandler ctrl_Attached.CheckedChanged, AddressOf ctrl_Attach_CheckedChanged

                ' Assigning Checked here can raise ctrl_Attach_CheckedChanged, which writes the
                ' same Attached value back to the display.
                SetCheckBoxes()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The primary box is disabled when the display is already primary or is detached, so it can
    ''' only promote an attached non-primary display; the attach box is disabled on the primary, so
    ''' the primary cannot be detached.
    ''' </summary>
    Private Sub SetCheckBoxes()
        Dim Disp As Display = m_Displays(SelectedIndex)
        If ctrl_Primary IsNot Nothing Then
            ctrl_Primary.Checked = Disp.Primary
            ctrl_Primary.Enabled = Not Disp.Primary
            If Disp.Attached = False Then ctrl_Primary.Enabled = False
        End If
        If ctrl_Attached IsNot Nothing Then
            ctrl_Attached.Checked = Disp.Attached
            ctrl_Attached.Enabled = Not Disp.Primary
        End If
        Disp = Nothing
    End Sub
#End Region

#Region "Controls"
    Public Event DebugMSG(Message As String)

    ''' <summary>
    ''' Reads the primary as the OS currently reports it, while PrimaryDisplayID reads the in-memory
    ''' model; UpdateSettings compares the two to decide whether the primary must move.
    ''' </summary>
    ReadOnly Property PrimaryDisplayRegistryID As Integer
        Get
            Dim DispDev As New WinAPI.DISPLAY_DEVICE
            DispDev.cb = Marshal.SizeOf(DispDev)

            Dim IDevNum As Integer = 0

            ' A null device name enumerates adapters; EnumDisplayDevices returns 0 once IDevNum
            ' passes the last one, which ends the loop.
            While WinAPI.EnumDisplayDevices(vbNullString, IDevNum, DispDev, 0) <> 0
                ' The StateFlags value equals itself ORed with the primary bit only when that bit
                ' is already set. The primary's index in Displays is returned, as devices that
                ' InitializeDisplays skips are not in it; 0 when none is primary.
                If DispDev.StateFlags = (DispDev.StateFlags Or WinAPI.Display_Device_Stateflags.DISPLAY_DEVICE_PRIMARY_DEVICE) Then
                    ' FindIndex gives -1 when the primary adapter is not among the displays kept
                    ' by InitializeDisplays.
                    Return Array.FindIndex(m_Displays, Function(D) D.DeviceName = DispDev.DeviceName)
                End If

                IDevNum += 1
                ' A fresh structure with cb set to its size is needed on each call, because the
                ' API reads cb to know which structure layout it has been given.
                DispDev = New WinAPI.DISPLAY_DEVICE
                DispDev.cb = Marshal.SizeOf(DispDev)
            End While
        End Get
    End Property

    Private m_Displays() As Display
    ''' <summary>
    ''' Replacing the list always resets the selection to 0, which refreshes the mode lists and
    ''' every bound control for the new set.
    ''' </summary>
    Private WriteOnly Property m_DisplaySet As Display()
        Set(value As Display())
            m_Displays = value
            SelectedIndex = 0
        End Set
    End Property
    ReadOnly Property Displays As Display()
        Get
            Return m_Displays
        End Get
    End Property

    ''' <summary>
    ''' Returns the first display flagged Primary; when none is, the getter ends without a Return
    ''' and yields Integer's default of 0.
    ''' </summary>
    ReadOnly Property PrimaryDisplayID As Integer
        Get
            For I As Integer = 0 To m_Displays.Length - 1
                If m_Displays(I).Primary = True Then Return I
            Next
        End Get
    End Property
    Private m_SelectedIndex As Integer = 0
    Public Property SelectedIndex() As Integer
        Get
            Return m_SelectedIndex
        End Get
        Set(value As Integer)
            ' UpdateModes must run before the controls below are refreshed, since they index into
            ' Sizes, BPPS and Frequencies for the newly selected display.
            m_SelectedIndex = value
            UpdateModes()

            'Select Items
            If ctrl_Panel IsNot Nothing Then
                For i As Integer = 0 To ctrl_Displays.Count - 1
                    If value = i Then
                        ctrl_Displays(i).Selected = True
                    Else
                        ctrl_Displays(i).Selected = False
                    End If
                Next
            End If

            'Select this ID On the combo
            If ctrl_DisplaySelect IsNot Nothing Then
                ' When the combo box itself caused this change it already holds this index, so no
                ' second SelectedIndexChanged is raised and the setter does not run again.
                ctrl_DisplaySelect.SelectedIndex = m_SelectedIndex
            End If

            'Update the Size Data
            If ctrl_Size IsNot Nothing Then
                ctrl_Size.Maximum = Sizes.Length - 1
                ' A different slider value raises ctrl_Size_ValueChanged, which assigns Sizes at
                ' that value to the selected display.
                ctrl_Size.Value = Array.IndexOf(Sizes, m_Displays(SelectedIndex).Size)

                If ctrl_SizeString IsNot Nothing Then
                    Dim sz As Size = Sizes(ctrl_Size.Value)
                    ctrl_SizeString.Text = String.Format("{0} by {1} pixles", sz.Width, sz.Height)
                End If
                Console.WriteLine(ctrl_Size.Value)
            End If

            SetCheckBoxes()

            'Refill the depth and rate lists for this display
            BPPDisplay = ctrl_bpp
            ' Assigning each picker to itself runs its setter again, which clears, refills and
            ' reselects it from the lists UpdateModes just built.
            FrequencyDisplay = ctrl_Frequency

            'Update Positions
            SetPanelDisplayPositions()

            RaiseEvent SelectedIndexChanged(Me, New EventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Scale between real pixels and preview pixels: 16 draws a 1920 px wide display as 120 px.
    ''' Positions and sizes are divided by it.
    ''' </summary>
    Private m_DisplayDivider As Integer = 16
    Public Property DisplayDivider As Integer
        Get
            Return m_DisplayDivider
        End Get
        Set(value As Integer)
            m_DisplayDivider = value

            'Update the positions
            SetPanelDisplayPositions()
        End Set
    End Property

    Public Event Display_SizeChanged(sender As Object, e As EventArgs)
    Public Event Display_BitPerPixelChanged(sender As Object, e As EventArgs)
    Public Event Display_FrequencyChanged(sender As Object, e As EventArgs)
    Public Event Display_LocationChanged(sender As Object, e As EventArgs)
    Public Event Display_AttachedChanged(sender As Object, e As EventArgs)
    Public Event Display_PrimaryChanged(sender As Object, e As EventArgs)
    Public Event Display_StateFlagsChanged(sender As Object, e As EventArgs)
    Public Event SelectedIndexChanged(sender As Object, e As EventArgs)

    ' -Functions
    Sub InitializeDisplays()
        ' Builds one Display per adapter that passes the filter below and hooks its change events
        ' to this component. The new array then replaces the old one through m_DisplaySet, which
        ' selects index 0.
        Dim Displs As New List(Of Display)

        'Set all the Displays
        Dim Adapter As New WinAPI.DISPLAY_DEVICE
        Dim Index As Integer = 0
        Adapter.cb = Marshal.SizeOf(Adapter)

        'Make sure we do not get all of them
        While WinAPI.EnumDisplayDevices(vbNullString, Index, Adapter, 0) <> 0
            ' An adapter is skipped when its StateFlags equal exactly the mirroring-driver value,
            ' or when its name contains DISPLAYV in any letter case.
            If (Adapter.StateFlags = WinAPI.Display_Device_Stateflags.DISPLAY_DEVICE_MIRRORING_DRIVER) = False And Adapter.DeviceName.ToUpper.Contains("DISPLAYV") = False Then
                Dim Monitor As New WinAPI.DISPLAY_DEVICE
                Monitor.cb = Marshal.SizeOf(Monitor)
                ' Passing the adapter name with index 0 asks for the first monitor on that
                ' adapter; the return value is not checked, so Monitor can remain as created.
                WinAPI.EnumDisplayDevices(Adapter.DeviceName, 0, Monitor, 0)

                Dim Disp As New Display(Adapter, Monitor)
                Displs.Add(Disp)

                AddHandler Disp.AttachedChanged, AddressOf Disp_AttachedChanged
                AddHandler Disp.BitPerPixelChanged, AddressOf Disp_BitPerPixelChanged
                AddHandler Disp.FrequencyChanged, AddressOf Disp_FrequencyChanged
                AddHandler Disp.LocationChanged, AddressOf Disp_LocationChanged
                AddHandler Disp.PrimaryChanged, AddressOf Disp_PrimaryChanged
                AddHandler Disp.SizeChanged, AddressOf Disp_SizeChanged
                AddHandler Disp.StateFlagsChanged, AddressOf Disp_StateFlagsChanged
            End If

            Index += 1
        End While

        'Set New Displays
        m_DisplaySet = Displs.ToArray()
    End Sub
    ''' <summary>
    ''' Lays displays out left to right, touching only X and keeping each Y, with the primary at X =
    ''' 0. With widths 1280, 1920 and 1024 and the primary at index 1, display 0 goes to -1280,
    ''' display 1 to 0 and display 2 to 1920.
    ''' </summary>
    Private Sub PositionDisplays()
        'Set left side
        Dim LastWidth As Integer = 0
        ' Walks leftward from the display just before the primary, subtracting each width before
        ' placing it, so each display's right edge meets the next display's left edge.
        For I As Integer = PrimaryDisplayID - 1 To 0 Step -1
            LastWidth -= m_Displays(I).Size.Width
            m_Displays(I).Location = New Point(LastWidth, m_Displays(I).Location.Y)
        Next

        'SEt for the primary and the right
        LastWidth = 0
        For I As Integer = PrimaryDisplayID To m_Displays.Length - 1

            m_Displays(I).Location = New Point(LastWidth, m_Displays(I).Location.Y)
            LastWidth += m_Displays(I).Size.Width
        Next
    End Sub

    ''' <summary>
    ''' A new resolution changes which depths and rates exist. The layout is rebuilt first, then the
    ''' lists, so the pickers only offer modes the new size supports.
    ''' </summary>
    Private Sub Disp_SizeChanged(sender As Object, e As EventArgs)
        PositionDisplays()
        UpdateModes()
        If ctrl_bpp IsNot Nothing Then

            ctrl_bpp.SuspendLayout()
            ctrl_bpp.Items.Clear()
            For Each Bpp As Integer In m_BPPS
                ctrl_bpp.Items.Add(String.Format("{0} bit", Bpp))
            Next

            ctrl_bpp.SelectedIndex = m_BPPS.IndexOf(m_Displays(SelectedIndex).BitsPerPixel)
            ' If the old depth is not offered at the new size, the first listed depth is chosen
            ' instead; with the handler attached, that choice is written back to the display.
            If ctrl_bpp.SelectedIndex = -1 AndAlso ctrl_bpp.Items.Count > 0 Then ctrl_bpp.SelectedIndex = 0
            ctrl_bpp.ResumeLayout()
        End If
        'Refill the rate list for the new size
        FrequencyDisplay = ctrl_Frequency
        SetPanelDisplayPositions()
        RaiseEvent Display_SizeChanged(sender, e)
    End Sub
    ''' <summary>
    ''' The depth picker is first resynced to the display, then the rate list is rebuilt for the new
    ''' size and depth combination, with the same fall-back to the first rate.
    ''' </summary>
    Private Sub Disp_BitPerPixelChanged(sender As Object, e As EventArgs)
        If ctrl_bpp IsNot Nothing Then ctrl_bpp.SelectedIndex = m_BPPS.IndexOf(m_Displays(SelectedIndex).BitsPerPixel)
        UpdateModes()
        If ctrl_Frequency IsNot Nothing Then
            ctrl_Frequency.SuspendLayout()
            ctrl_Frequency.Items.Clear()
            For Each Frequency As Integer In m_Frequencies
                ctrl_Frequency.Items.Add(String.Format("{0} Htz", Frequency))
            Next

            ctrl_Frequency.SelectedIndex = m_Frequencies.IndexOf(m_Displays(SelectedIndex).Frequency)
            If ctrl_Frequency.SelectedIndex = -1 AndAlso ctrl_Frequency.Items.Count > 0 Then ctrl_Frequency.SelectedIndex = 0
            ctrl_Frequency.ResumeLayout()
        End If
        RaiseEvent Display_BitPerPixelChanged(sender, e)
    End Sub
    ''' <summary>
    ''' Only resyncs the picker, because the size and depth lists do not depend on the refresh rate.
    ''' </summary>
    Private Sub Disp_FrequencyChanged(sender As Object, e As EventArgs)
        If ctrl_Frequency IsNot Nothing Then ctrl_Frequency.SelectedIndex = m_Frequencies.IndexOf(m_Displays(SelectedIndex).Frequency)
        RaiseEvent Display_FrequencyChanged(sender, e)
    End Sub
    Private Sub Disp_LocationChanged(sender As Object, e As EventArgs)
        SetPanelDisplayPositions()
        RaiseEvent Display_LocationChanged(sender, e)
    End Sub
    ''' <summary>
    ''' Attaching or detaching shifts the side-by-side layout and changes which checkboxes are
    ''' enabled.
    ''' </summary>
    Private Sub Disp_AttachedChanged(sender As Object, e As EventArgs)
        PositionDisplays()
        SetCheckBoxes()
        RaiseEvent Display_AttachedChanged(sender, e)
    End Sub
    ''' <summary>
    ''' Keeps at most one display primary: every display except the sender has m_Primary cleared,
    ''' then the layout is rebuilt around the new primary.
    ''' </summary>
    Private Sub Disp_PrimaryChanged(sender As Object, e As EventArgs)
        'Make sure no other displays are primary
        Dim Disp As Integer = Array.IndexOf(m_Displays, DirectCast(sender, Display))
        For I As Integer = 0 To m_Displays.Length - 1
            If I <> Disp Then m_Displays(I).m_Primary = False
        Next
        PositionDisplays()
        SetCheckBoxes()
        RaiseEvent Display_PrimaryChanged(sender, e)
    End Sub
    Private Sub Disp_StateFlagsChanged(sender As Object, e As EventArgs)
        RaiseEvent Display_StateFlagsChanged(sender, e)
    End Sub

#End Region

#Region "CTRLS"
    ' DDL changed
    Public Sub ctrl_Panel_Clicked(sender As Object, e As EventArgs)
        ' Clicking a preview selects its display, because ScreenNumber carries the index the
        ' preview was built with.
        SelectedIndex = DirectCast(sender, ctrlDisp).ScreenNumber
    End Sub
    Public Sub ctrl_DisplaySelect_SelectedIndexChanged(sender As Object, e As EventArgs)
        SelectedIndex = DirectCast(sender, ComboBox).SelectedIndex
    End Sub
    Public Sub ctrl_Size_ValueChanged(sender As Object, e As EventArgs)
        ' Applies the slider position to the selected display; a size change can then run
        ' Disp_SizeChanged, which rebuilds the depth and rate lists.
        m_Displays(SelectedIndex).Size = Sizes(ctrl_Size.Value)
        If ctrl_SizeString IsNot Nothing Then
            Dim sz As Size = Sizes(ctrl_Size.Value)
            ctrl_SizeString.Text = String.Format("{0} by {1} pixles", sz.Width, sz.Height)
        End If
    End Sub
    Public Sub ctrl_bpp_SelectedIndexChanged(sender As Object, e As EventArgs)
        m_Displays(SelectedIndex).BitsPerPixel = m_BPPS(ctrl_bpp.SelectedIndex)
    End Sub
    Public Sub ctrl_Frequency_SelectedIndexChanged(sender As Object, e As EventArgs)
        m_Displays(SelectedIndex).Frequency = m_Frequencies(ctrl_Frequency.SelectedIndex)
    End Sub
    Public Sub ctrl_Primary_CheckedChanged(sender As Object, e As EventArgs)
        ' Acts only on checking, because SetCheckBoxes disables the box on the primary so it
        ' cannot be unchecked there.
        If ctrl_Primary.Checked Then Displays(SelectedIndex).SetPrimary()
    End Sub
    Public Sub ctrl_Attach_CheckedChanged(sender As Object, e As EventArgs)
        m_Displays(SelectedIndex).Attached = ctrl_Attached.Checked
        SetPanelDisplayPositions()
    End Sub
    ' Panel Size Changed
    Public Sub ctrl_panel_SizeChanged(sender As Object, e As EventArgs)
        SetPanelDisplayPositions()
    End Sub
#End Region

#Region "Size"
    ''' <summary>
    ''' Mode lists for the selected display only; UpdateModes rebuilds them, and each property
    ''' returns a new array copy on every read.
    ''' </summary>
    Private m_Sizes As New List(Of Size)
    ReadOnly Property Sizes As Size()
        Get
            Return m_Sizes.ToArray
        End Get
    End Property
    Private m_BPPS As New List(Of Integer)
    ReadOnly Property BPPS As Integer()
        Get
            Return m_BPPS.ToArray
        End Get
    End Property
    Private m_Frequencies As New List(Of Integer)
    ReadOnly Property Frequencies As Integer()
        Get
            Return m_Frequencies.ToArray
        End Get
    End Property

    Public Event DisplayCapacitiesChanged(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Builds three nested lists from the selected display's modes: every distinct size; the depths
    ''' offered at the current size; and the rates offered at the current size and depth. With modes
    ''' (1920x1080,32,60), (1920x1080,32,75), (1920x1080,16,60) and (1280x1024,32,60) and a current
    ''' 1920x1080 at 32 bit, the lists are sizes [1920x1080, 1280x1024], depths [32, 16] and rates
    ''' [60, 75].
    ''' </summary>
    Private Sub UpdateModes()
        'Set the capactities
        Dim Dis As Display = m_Displays(SelectedIndex)
        'Clear previous adds
        m_Sizes.Clear()
        'Add all diffrent sizes
        For Each amode As Mode In Dis.Modes
            If m_Sizes.Contains(amode.Size) = False Then m_Sizes.Add(amode.Size)
        Next

        'Clear the stored Info
        m_BPPS.Clear()
        For Each amode As Mode In Dis.Modes
            'Add all the BPPs in the bounds
            If amode.Size.Equals(Dis.Size) AndAlso m_BPPS.Contains(amode.BitsPerPixel) = False Then m_BPPS.Add(amode.BitsPerPixel)
        Next

        m_Frequencies.Clear()
        For Each amode As Mode In Dis.Modes
            'Add all the frequencies in the bounds
            If amode.Size.Equals(Dis.Size) AndAlso amode.BitsPerPixel.Equals(Dis.BitsPerPixel) AndAlso m_Frequencies.Contains(amode.Frequency) = False Then m_Frequencies.Add(amode.Frequency)
        Next
        RaiseEvent DisplayCapacitiesChanged(Me, New EventArgs)
    End Sub
#End Region

#Region "Shared Ctrls"

    ''' <summary>
    ''' Scales the desktop layout into the panel so that display 0's right edge sits at the panel's
    ''' horizontal centre and the tallest display is centred vertically. For a 200x100 panel with
    ''' divider 16, display 0 at X 0 sized 1920x1080, and display 1 at X 1920 sized 1280x1024, the
    ''' offset is (1600-1920, 800-540) = (-320, 260). The previews then land at (-20, 16) sized
    ''' 120x68 and at (100, 16) sized 80x64.
    ''' </summary>
    Public Sub SetPanelDisplayPositions()
        If ctrl_Panel IsNot Nothing Then


            'Grab values
            Dim CtrlDisplayRect As New Rectangle(New Point(0, 0), ctrl_Panel.Size)
            'Find the drawing area
            Dim Offset As New Size(-m_Displays(0).Location.X, 0)
            ' The panel width is scaled up into desktop pixels, halved, and display 0's width is
            ' subtracted, so display 0 ends exactly at the centre.
            Offset.Width += (CtrlDisplayRect.Width * m_DisplayDivider / 2) - m_Displays(0).Size.Width

            'Find the highest size
            Dim highest As Integer = 0
            For Each Display As Display In m_Displays
                If Display.Size.Height > highest Then highest = Display.Size.Height
            Next
            Offset.Height += (CtrlDisplayRect.Height * m_DisplayDivider / 2) - (highest / 2)

            'Set displays
            For MScreenI As Integer = 0 To m_Displays.Length - 1
                'Set Monitor
                Dim ACtrlDisp As ctrlDisp = ctrl_Displays(MScreenI)
                ' Pairs ctrl_Displays(i) with m_Displays(i) by index. Each Double quotient is
                ' rounded to Integer, and a failure on one display is caught so the remaining
                ' displays are still placed.
                Try
                    ACtrlDisp.Attached = m_Displays(MScreenI).Attached
                    ACtrlDisp.Location = New Point((m_Displays(MScreenI).Location.X + Offset.Width) / m_DisplayDivider, (m_Displays(MScreenI).Location.Y + Offset.Height) / m_DisplayDivider)
                    ACtrlDisp.Size = New Size((m_Displays(MScreenI).Size.Width / m_DisplayDivider), (m_Displays(MScreenI).Size.Height / m_DisplayDivider))
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Preview controls kept in the same order as m_Displays; the PanelDisplay setter fills and
    ''' clears this list.
    ''' </summary>
    Private ctrl_Displays As New List(Of ctrlDisp)
#End Region

#Region "Update"
    'Updates a list of Displays
    Public Function UpdateSettings() As WinAPI.DisplaySetting_Results
        Return UpdateSettings(m_Displays)
    End Function
    ''' <summary>
    ''' Moves the primary first when the model's primary differs from the OS's, then stages each
    ''' display's mode in the registry, applies the staged changes, resets each attached display,
    ''' and re-enumerates, which resets SelectedIndex to 0. The primary move always uses m_Displays,
    ''' even when another array is passed.
    ''' </summary>
    Public Function UpdateSettings(Displays As Display()) As WinAPI.DisplaySetting_Results
        'Set New Primary
        If PrimaryDisplayID <> PrimaryDisplayRegistryID Then SetPrimaryDisplay(m_Displays(PrimaryDisplayRegistryID).DeviceName, m_Displays(PrimaryDisplayID).DeviceName)

        For Each Monitor As Display In Displays
            Dim Dm As WinAPI.DEVMODE = NewDevMode()
            ' -1 is the current-settings mode index, so fields not listed in dmFields keep the
            ' display's live values.
            WinAPI.EnumDisplaySettings(Monitor.DeviceName, -1, Dm)
            ' A detached display is staged with zero width, height and position, with only those
            ' fields marked.
            If Monitor.Attached = False Then
                Dm.dmFields = WinAPI.DEVMODE_Flags.DM_PELSWIDTH Or WinAPI.DEVMODE_Flags.DM_PELSHEIGHT Or WinAPI.DEVMODE_Flags.DM_POSITION
                Dm.dmPelsWidth = 0
                Dm.dmPelsHeight = 0
                Dm.dmPosition.x = 0
                Dm.dmPosition.y = 0
                Dim Result As WinAPI.DisplaySetting_Results = WinAPI.ChangeDisplaySettingsEx(Monitor.DeviceName, Dm, 0, WinAPI.DeviceFlags.CDS_UPDATEREGISTRY Or WinAPI.DeviceFlags.CDS_NORESET, 0)
                RaiseEvent DebugMSG(" -UpdateSettings \ NotAttached \ Device= " & Monitor.DeviceName & " " & Result.ToString)
            Else
                Dm.dmFields = WinAPI.DEVMODE_Flags.DM_PELSWIDTH Or WinAPI.DEVMODE_Flags.DM_PELSHEIGHT Or WinAPI.DEVMODE_Flags.DM_POSITION Or WinAPI.DEVMODE_Flags.DM_BITSPERPEL Or WinAPI.DEVMODE_Flags.DM_DISPLAYFREQUENCY Or WinAPI.DEVMODE_Flags.DM_DISPLAYFLAGS

                Dm.dmPelsWidth = Monitor.Size.Width
                Dm.dmPelsHeight = Monitor.Size.Height
                Dm.dmPosition.x = Monitor.Location.X
                Dm.dmPosition.y = Monitor.Location.Y
                Dm.dmBitsPerPel = Monitor.BitsPerPixel
                Dm.dmDisplayFrequency = Monitor.Frequency

                ' CDS_NORESET stages the mode in the registry without applying it, so every
                ' display is written before the single apply below.
                Dim Flags As WinAPI.DeviceFlags = WinAPI.DeviceFlags.CDS_UPDATEREGISTRY Or WinAPI.DeviceFlags.CDS_NORESET
                If Monitor.Primary Then Flags = Flags Or WinAPI.DeviceFlags.CDS_SET_PRIMARY
                Dim Result As WinAPI.DisplaySetting_Results = WinAPI.ChangeDisplaySettingsEx(Monitor.DeviceName, Dm, 0, Flags, 0)
                RaiseEvent DebugMSG(" -UpdateSettings \ Attached \ Device= " & Monitor.DeviceName & " " & Result.ToString)
            End If
        Next

        System.Threading.Thread.Sleep(500)
        ' The call with no device and no mode is the one the next message reports as applying
        ' every staged change at once; the pauses before and after give the system time to settle
        ' around it.
        WinAPI.ApplyDisplaySettings(Nothing, IntPtr.Zero, IntPtr.Zero, 0, IntPtr.Zero)
        RaiseEvent DebugMSG(" -UpdateSettings \ Applied all staged changes")
        System.Threading.Thread.Sleep(500)
        ' A second pass re-sends each attached display's full mode with CDS_RESET, so the mode is
        ' applied even if the system sees it as unchanged.
        For Each Monitor As Display In Displays
            If Monitor.Attached Then
                Dim Dm As WinAPI.DEVMODE = NewDevMode()
                WinAPI.EnumDisplaySettings(Monitor.DeviceName, -1, Dm)
                Dm.dmFields = WinAPI.DEVMODE_Flags.DM_BITSPERPEL Or WinAPI.DEVMODE_Flags.DM_PELSWIDTH Or WinAPI.DEVMODE_Flags.DM_PELSHEIGHT Or WinAPI.DEVMODE_Flags.DM_POSITION Or WinAPI.DEVMODE_Flags.DM_DISPLAYFREQUENCY

                Dm.dmPelsWidth = Monitor.Size.Width
                Dm.dmPelsHeight = Monitor.Size.Height
                Dm.dmBitsPerPel = Monitor.BitsPerPixel
                Dm.dmDisplayFrequency = Monitor.Frequency

                Dm.dmPosition.x = Monitor.Location.X
                Dm.dmPosition.y = Monitor.Location.Y

                Dim mResult As WinAPI.DisplaySetting_Results = WinAPI.ChangeDisplaySettingsEx(Monitor.DeviceName, Dm, 0, WinAPI.DeviceFlags.CDS_RESET, 0)
                RaiseEvent DebugMSG(" -UpdateSettings \ CDS_RESET \ Device= " & Monitor.DeviceName & " " & mResult.ToString)
            End If
        Next
        'Lastly if it has changed set all displays
        InitializeDisplays()
    End Function

    ''' <summary>
    ''' Swaps the primary in four calls. The first two only stage: the old primary moves to (new
    ''' primary width, 0), and the new primary moves to the origin with CDS_SET_PRIMARY. The last
    ''' two pass empty modes without CDS_NORESET.
    ''' </summary>
    Public Sub SetPrimaryDisplay(ByVal OldPrimary As String, ByVal NewPrimary As String)
        'Step 1
        Dim Result As WinAPI.DisplaySetting_Results = WinAPI.DisplaySetting_Results.DISP_CHANGE_SUCCESSFUL
        Dim NewPrimaryMode = NewDevMode()
        WinAPI.EnumDisplaySettings(NewPrimary, WinAPI.EnumDisplaySettingsConst.ENUM_REGISTRY_SETTINGS, NewPrimaryMode)
        Dim OldPrimaryPosition = NewDevMode()
        OldPrimaryPosition.dmFields = WinAPI.DEVMODE_Flags.DM_POSITION
        ' Uses the new primary's registry width, so with a 1920 wide new primary the old one is
        ' staged at (1920, 0), just right of the origin.
        OldPrimaryPosition.dmPosition.x = NewPrimaryMode.dmPelsWidth
        OldPrimaryPosition.dmPosition.y = 0
        Result = WinAPI.ChangeDisplaySettingsEx(OldPrimary, OldPrimaryPosition, 0, WinAPI.DeviceFlags.CDS_NORESET Or WinAPI.DeviceFlags.CDS_UPDATEREGISTRY, 0)
        Console.WriteLine(Result.ToString)
        RaiseEvent DebugMSG(" -SetPrimaryDisplayDM1(" & NewPrimaryMode.dmPelsWidth.ToString & " ,0) " & Result.ToString)
        'Then second
        Dim NewPrimaryPosition = NewDevMode()
        NewPrimaryPosition.dmFields = WinAPI.DEVMODE_Flags.DM_POSITION
        NewPrimaryPosition.dmPosition.x = 0
        NewPrimaryPosition.dmPosition.y = 0
        Result = WinAPI.ChangeDisplaySettingsEx(NewPrimary, NewPrimaryPosition, 0, WinAPI.DeviceFlags.CDS_NORESET Or WinAPI.DeviceFlags.CDS_UPDATEREGISTRY Or WinAPI.DeviceFlags.CDS_SET_PRIMARY, 0)
        Console.WriteLine(Result.ToString)
        RaiseEvent DebugMSG(" -SetPrimaryDisplayDm2(0,0) " & Result.ToString)
        Dim Dm3 = NewDevMode()
        ' An empty mode has dmFields 0, so no field changes, but dropping CDS_NORESET makes this
        ' call apply what is staged for the old primary.
        Result = WinAPI.ChangeDisplaySettingsEx(OldPrimary, Dm3, 0, WinAPI.DeviceFlags.CDS_UPDATEREGISTRY, 0)
        Console.WriteLine(Result.ToString)
        RaiseEvent DebugMSG(" -SetPrimaryDisplayDm5 " & Result.ToString)
        'Last 
        Dim Dm4 = NewDevMode()
        Result = WinAPI.ChangeDisplaySettingsEx(NewPrimary, Dm4, 0, WinAPI.DeviceFlags.CDS_UPDATEREGISTRY Or WinAPI.DeviceFlags.CDS_SET_PRIMARY, 0)
        Console.WriteLine(Result.ToString)
        RaiseEvent DebugMSG(" -SetPrimaryDisplayDm6 " & Result.ToString)
        Console.WriteLine(Result.ToString)
    End Sub

    ''' <summary>
    ''' Every DEVMODE passed to the API comes from here: dmSize is set to the structure's marshalled
    ''' size, and both name fields are given 32-character strings.
    ''' </summary>
    Public Function NewDevMode() As WinAPI.DEVMODE
        Dim Ret As New WinAPI.DEVMODE
        Ret.dmDeviceName = New String(New Char(31) {})
        Ret.dmFormName = New String(New Char(31) {})
        Ret.dmSize = CShort(Marshal.SizeOf(Ret))
        Return Ret
    End Function

#End Region
End Class
