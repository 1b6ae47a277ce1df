''' <summary>
''' The display calls of user32.dll, with Windows' own structure layouts and constant values.
''' </summary>
Public Class WinAPI

    ''' <summary>
    ''' With CharSet.Auto, strings are marshalled as Unicode on current Windows. EnumDisplayDevices
    ''' expects cb to hold this structure's marshalled size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure DISPLAY_DEVICE
        Public cb As Integer
        ''' <summary>
        ''' ByValTStr with SizeConst marshals each string as a fixed inline character array of that
        ''' length, as the native structure declares.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public DeviceName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public DeviceString As String
        Public StateFlags As Display_Device_Stateflags
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public DeviceID As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public DeviceKey As String
    End Structure

    ''' <summary>
    ''' Two 32-bit integers, used for a display's desktop position inside DEVMODE.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure POINTL
        Public x As Integer
        Public y As Integer
    End Structure

    ''' <summary>
    ''' This is the display layout of DEVMODE: dmPosition, dmDisplayOrientation and
    ''' dmDisplayFixedOutput occupy the union space that printers use for paper fields. The field
    ''' order and sizes must match the native structure exactly, because dmSize is taken from
    ''' Marshal.SizeOf.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure DEVMODE
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public dmDeviceName As String
        Public dmSpecVersion As Short
        Public dmDriverVersion As Short
        Public dmSize As Short
        Public dmDriverExtra As Short
        ''' <summary>
        ''' Tells ChangeDisplaySettingsEx which of the members below to read; any member whose flag
        ''' is not set is ignored.
        ''' </summary>
        Public dmFields As DEVMODE_Flags
        Public dmPosition As POINTL
        Public dmDisplayOrientation As Integer
        Public dmDisplayFixedOutput As Integer
        Public dmColor As Short
        Public dmDuplex As Short
        Public dmYResolution As Short
        Public dmTTOption As Short
        Public dmCollate As Short
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public dmFormName As String
        Public dmLogPixels As Short
        Public dmBitsPerPel As Integer
        Public dmPelsWidth As Integer
        Public dmPelsHeight As Integer
        ''' <summary>
        ''' Shares its space in the native union with dmNup.
        ''' </summary>
        Public dmDisplayFlags As Integer
        Public dmDisplayFrequency As Integer
        Public dmICMMethod As Integer
        Public dmICMIntent As Integer
        Public dmMediaType As Integer
        Public dmDitherType As Integer
        Public dmReserved1 As Integer
        Public dmReserved2 As Integer
        Public dmPanningWidth As Integer
        Public dmPanningHeight As Integer
    End Structure

    ''' <summary>
    ''' Values are Windows' own bit constants, so they combine with Or and are tested with And.
    ''' </summary>
    <Flags()> _
    Public Enum Display_Device_Stateflags As Integer
        DISPLAY_DEVICE_ATTACHED_TO_DESKTOP = &H1
        DISPLAY_DEVICE_PRIMARY_DEVICE = &H4
        DISPLAY_DEVICE_MIRRORING_DRIVER = &H8
    End Enum

    <Flags()> _
    Public Enum DEVMODE_Flags As Integer
        DM_POSITION = &H20
        DM_BITSPERPEL = &H40000
        DM_PELSWIDTH = &H80000
        DM_PELSHEIGHT = &H100000
        DM_DISPLAYFLAGS = &H200000
        DM_DISPLAYFREQUENCY = &H400000
    End Enum

    <Flags()> _
    Public Enum DeviceFlags As Integer
        ''' <summary>
        ''' CDS_UPDATEREGISTRY saves the mode in the registry. CDS_NORESET stages a change without
        ''' applying it until ApplyDisplaySettings is called. CDS_SET_PRIMARY makes the device
        ''' primary.
        ''' </summary>
        CDS_UPDATEREGISTRY = &H1
        CDS_SET_PRIMARY = &H10
        CDS_NORESET = &H10000000
        CDS_RESET = &H40000000
    End Enum

    Public Enum DisplaySetting_Results As Integer
        DISP_CHANGE_SUCCESSFUL = 0
        DISP_CHANGE_FAILED = -1
        DISP_CHANGE_BADMODE = -2
        DISP_CHANGE_BADPARAM = -5
    End Enum

    Public Enum EnumDisplaySettingsConst As Integer
        ''' <summary>
        ''' Passed to EnumDisplaySettings as the mode number instead of an index from 0 upward.
        ''' </summary>
        ENUM_CURRENT_SETTINGS = -1
        ENUM_REGISTRY_SETTINGS = -2
    End Enum

    <DllImport("user32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function EnumDisplayDevices(ByVal lpDevice As String, ByVal iDevNum As Integer, ByRef lpDisplayDevice As DISPLAY_DEVICE, ByVal dwFlags As Integer) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function EnumDisplaySettings(ByVal lpszDeviceName As String, ByVal iModeNum As Integer, ByRef lpDevMode As DEVMODE) As Boolean
    End Function

    ''' <summary>
    ''' DEVMODE is passed ByRef so the native side receives a pointer to the marshalled structure.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function ChangeDisplaySettingsEx(ByVal lpszDeviceName As String, ByRef lpDevMode As DEVMODE, ByVal hwnd As IntPtr, ByVal dwflags As DeviceFlags, ByVal lParam As IntPtr) As DisplaySetting_Results
    End Function

    ''' <summary>
    ''' ChangeDisplaySettingsEx with no device and no mode: applies every change staged with
    ''' CDS_NORESET.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="ChangeDisplaySettingsEx", CharSet:=CharSet.Auto)> _
    Public Shared Function ApplyDisplaySettings(ByVal lpszDeviceName As String, ByVal lpDevMode As IntPtr, ByVal hwnd As IntPtr, ByVal dwflags As DeviceFlags, ByVal lParam As IntPtr) As DisplaySetting_Results
    End Function
End Class
