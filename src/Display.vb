''' <summary>
''' One adapter with its first monitor, read from the system when it is made.
''' </summary>
Public Class Display
    ''' <summary>
    ''' Each Changed event is raised only when the new value differs from the old one. Toggling
    ''' Attached raises StateFlagsChanged first and then AttachedChanged.
    ''' </summary>
    Public Event SizeChanged(sender As Object, e As EventArgs)
    Public Event BitPerPixelChanged(sender As Object, e As EventArgs)
    Public Event FrequencyChanged(sender As Object, e As EventArgs)
    Public Event LocationChanged(sender As Object, e As EventArgs)
    Public Event AttachedChanged(sender As Object, e As EventArgs)
    Public Event PrimaryChanged(sender As Object, e As EventArgs)
    Public Event StateFlagsChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' The names come from the adapter, except MonitorName, which is the monitor's DeviceString.
    ''' Primary is read from bit &amp;H4 of the adapter's state flags.
    ''' </summary>
    Public Sub New(ByVal Adapter As WinAPI.DISPLAY_DEVICE, ByVal Monitor As WinAPI.DISPLAY_DEVICE)
        DeviceName = Adapter.DeviceName
        AdapterName = Adapter.DeviceString
        MonitorName = Monitor.DeviceString
        m_StateFlags = Adapter.StateFlags
        m_Primary = (m_StateFlags And WinAPI.Display_Device_Stateflags.DISPLAY_DEVICE_PRIMARY_DEVICE) <> 0

        'Every mode the display offers
        Dim ModeList As New List(Of Mode)
        ' The mode index passed in is ModeList.Count, so modes are requested as 0, 1, 2 and so on
        ' until the call returns False. A fresh DEVMODE each time sets dmSize again, and no field
        ' carries over from the previous mode.
        Dim Dm As WinAPI.DEVMODE = NewDevMode()
        While WinAPI.EnumDisplaySettings(DeviceName, ModeList.Count, Dm)
            ModeList.Add(New Mode(New Size(Dm.dmPelsWidth, Dm.dmPelsHeight), Dm.dmBitsPerPel, Dm.dmDisplayFrequency))
            Dm = NewDevMode()
        End While
        Me.Modes = ModeList.ToArray

        'A detached display has no current settings, only registry ones
        Dm = NewDevMode()
        ' A detached display fails the current-settings query, so the registry settings are used
        ' instead.
        If Not WinAPI.EnumDisplaySettings(DeviceName, WinAPI.EnumDisplaySettingsConst.ENUM_CURRENT_SETTINGS, Dm) Then
            WinAPI.EnumDisplaySettings(DeviceName, WinAPI.EnumDisplaySettingsConst.ENUM_REGISTRY_SETTINGS, Dm)
        End If
        m_Size = New Size(Dm.dmPelsWidth, Dm.dmPelsHeight)
        m_BitsPerPixel = Dm.dmBitsPerPel
        m_Frequency = Dm.dmDisplayFrequency
        m_Location = New Point(Dm.dmPosition.x, Dm.dmPosition.y)
        ' If the current size matches no offered mode, the size, depth and rate of the first mode
        ' are taken, while the location is kept. When there are no modes, the DEVMODE values stay
        ' as they are, and they are all zero if both queries failed.
        If Me.Modes.Length > 0 AndAlso Not Array.Exists(Me.Modes, Function(M) M.Size = m_Size) Then
            m_Size = Me.Modes(0).Size
            m_BitsPerPixel = Me.Modes(0).BitsPerPixel
            m_Frequency = Me.Modes(0).Frequency
        End If
    End Sub

    Private Shared Function NewDevMode() As WinAPI.DEVMODE
        Dim Ret As New WinAPI.DEVMODE
        ' The API reads dmSize to learn the structure's layout, so it must equal the marshalled
        ' size before every call.
        Ret.dmSize = CShort(Marshal.SizeOf(Ret))
        Return Ret
    End Function

    Public ReadOnly Property DeviceName As String
    Public ReadOnly Property AdapterName As String
    Public ReadOnly Property MonitorName As String
    Public ReadOnly Property Modes As Mode()

    Private m_Size As Size
    Public Property Size As Size
        Get
            Return m_Size
        End Get
        Set(value As Size)
            If value = m_Size Then Return
            m_Size = value
            RaiseEvent SizeChanged(Me, New EventArgs)
        End Set
    End Property

    Private m_BitsPerPixel As Integer
    Public Property BitsPerPixel As Integer
        Get
            Return m_BitsPerPixel
        End Get
        Set(value As Integer)
            If value = m_BitsPerPixel Then Return
            m_BitsPerPixel = value
            RaiseEvent BitPerPixelChanged(Me, New EventArgs)
        End Set
    End Property

    Private m_Frequency As Integer
    Public Property Frequency As Integer
        Get
            Return m_Frequency
        End Get
        Set(value As Integer)
            If value = m_Frequency Then Return
            m_Frequency = value
            RaiseEvent FrequencyChanged(Me, New EventArgs)
        End Set
    End Property

    Private m_Location As Point
    Public Property Location As Point
        Get
            Return m_Location
        End Get
        Set(value As Point)
            If value = m_Location Then Return
            m_Location = value
            RaiseEvent LocationChanged(Me, New EventArgs)
        End Set
    End Property

    Private m_StateFlags As WinAPI.Display_Device_Stateflags
    Public Property Attached As Boolean
        Get
            Return (m_StateFlags And WinAPI.Display_Device_Stateflags.DISPLAY_DEVICE_ATTACHED_TO_DESKTOP) <> 0
        End Get
        Set(value As Boolean)
            If value = Attached Then Return
            ' The guard above ensures the bit differs from the value being set, so Xor flips only
            ' the attached bit and leaves the primary and mirroring bits as they were.
            m_StateFlags = m_StateFlags Xor WinAPI.Display_Device_Stateflags.DISPLAY_DEVICE_ATTACHED_TO_DESKTOP
            RaiseEvent StateFlagsChanged(Me, New EventArgs)
            RaiseEvent AttachedChanged(Me, New EventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Friend lets code in this assembly set or clear the flag directly without raising
    ''' PrimaryChanged.
    ''' </summary>
    Friend m_Primary As Boolean
    Public ReadOnly Property Primary As Boolean
        Get
            Return m_Primary
        End Get
    End Property

    ''' <summary>
    ''' This can only set the flag to True. It changes no other display's flag.
    ''' </summary>
    Public Sub SetPrimary()
        If m_Primary Then Return
        m_Primary = True
        RaiseEvent PrimaryChanged(Me, New EventArgs)
    End Sub
End Class
