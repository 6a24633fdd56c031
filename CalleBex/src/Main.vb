' Holds the program's shared state and its native Windows CE calls, and drives startup. intial
' first fills the folder paths through CheckLanguage and, if the user agrees, switches off other
' enabled Today items in the registry. It then finds the task manager menu window, picks
' FormFactor by matching the primary screen bounds against the portrait and landscape rectangles,
' and calls LoadMainForm. LoadMainForm sizes a new frmMain below a control strip whose height
' depends on screen class and OS build, then runs it with Application.Run, so it returns only
' after the form closes. readicon and DownloadImage produce Bitmaps; readicon needs IconBG,
' IconSize and IconSubSize set before it is called.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO
Imports System.Net

Public Module Main
#Region "Public"
    Public AppPath As String
    Public Const WM_LBUTTONDOWN As Integer = &H201 'Left mousebutton down
    Public Const WM_LBUTTONUP As Integer = &H202 'Left mousebutton up
    Public Const WM_CLOSE As Integer = &H10
    Public Const SWP_SHOWWINDOW As Integer = &H40
    Public Const SWP_HIDEWINDOW As Integer = &H80
#End Region

#Region "WindowsAPI"
    ''' <summary>
    ''' These are the standard Windows values; WM_MOUSEDOWN and WM_MOUSEUP carry the same numbers as
    ''' the public WM_LBUTTONDOWN and WM_LBUTTONUP.
    ''' </summary>
    Private Const WH_CALLWNDPROC As Integer = 4
    Private Const GW_HWNDFIRST As Integer = 0
    Private Const GW_HWNDLAST As Integer = 1
    Private Const GW_HWNDNEXT As Integer = 2
    Private Const GW_HWNDPREV As Integer = 3
    Private Const GW_OWNER As Integer = 4
    Private Const GW_CHILD As Integer = 5
    Private Const GWL_WNDPROC As Integer = (-4)
    Private Const WM_DESTROY As Integer = &H2
    Private Const WM_MOUSEDOWN As Integer = &H201
    Private Const WM_MOUSEUP As Integer = &H202
    Private Const WM_MOUSEMOVE As Integer = &H200
    Private Const WM_GESTURE As Integer = &H119
    Private Const VK_UP As Integer = &H26
    Private Const VK_DOWN As Integer = &H28
    Private Const WM_KEYFIRST As Integer = &H100
    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_KEYUP As Integer = &H101
    Private Const WM_CHAR As Integer = &H102
    Private Const WM_DEADCHAR As Integer = &H103
    Private Const WM_SYSKEYDOWN As Integer = &H104
    Private Const WM_SYSKEYUP As Integer = &H105
    Private Const WM_SYSCHAR As Integer = &H106
    Private Const WM_SYSDEADCHAR As Integer = &H107
    Private Const WM_KEYLAST As Integer = &H108
    Private Const WM_VSCROLL As Integer = &H115
    Private Const WM_ACTIVATE As Integer = &H6
    Private Const SB_LINEUP As Integer = 0
    Private Const SB_LINEDOWN As Integer = 1


    ''' <summary>
    ''' Native entry points in coredll.dll and aygshell.dll. The W entry points take Unicode
    ''' strings, and with SetLastError:=True a failure code can be read through
    ''' Marshal.GetLastWin32Error after the call.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="DrawIconEx")> _
    Public Function DrawIconEx(ByVal HDC As IntPtr, ByVal xLeft As Integer, ByVal yTop As Integer, ByVal HICON As IntPtr, ByVal cxWidth As Integer, ByVal cyHeight As Integer, ByVal isstepIfAniCur As UInt32, ByVal HBRUSH As IntPtr, ByVal diFlags As UInt32) As Boolean
    End Function
    ''' <summary>
    ''' Fills slot 0 of each handle array it is given. Any HICON returned belongs to the caller and
    ''' must be released with DestroyIcon, as readicon does on each path.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="ExtractIconEx")> _
    Public Function ExtractIconEx(ByVal szFileName As String, ByVal nIconIndex As Integer, ByVal phiconLarge() As IntPtr, ByVal phiconSmall() As IntPtr, ByVal nIcons As UInt32) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="LoadLibraryW", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Function LoadLibrary(ByVal lpFileName As String) As IntPtr
    End Function
    <DllImport("coredll.dll", EntryPoint:="LoadIconW", SetLastError:=True)> _
    Public Function LoadIcon(ByVal hInst As IntPtr, ByVal sID As IntPtr) As IntPtr
    End Function
    <DllImport("coredll.dll", EntryPoint:="GetModuleHandleW", SetLastError:=True)> _
    Public Function GetModuleHandle(ByVal moduleName As String) As IntPtr
    End Function
    <DllImport("coredll.dll", EntryPoint:="DestroyIcon", SetLastError:=True)> _
    Public Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Two declarations bind to two different export names; intial uses FindWindow, not
    ''' FindWindowW.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="FindWindowW", SetLastError:=True)> _
    Public Function FindWindowW(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function
    <DllImport("coredll.dll", EntryPoint:="FindWindow", SetLastError:=True)> _
    Public Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function
    <DllImport("coredll.dll", EntryPoint:="SetWindowPos", SetLastError:=True)> _
    Public Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Passed ByRef to NLedSetDevice, so field order and sizes must match the native structure.
    ''' VibrateDevice sets only LedNum and OffOnBlink; the other fields keep their default of zero.
    ''' </summary>
    Public Structure NLED_SETTINGS_INFO
        Dim LedNum As Integer
        Dim OffOnBlink As Integer
        Dim TotalCycleTime As Integer
        Dim OnTime As Integer
        Dim OffTime As Integer
        Dim MetaCycleOn As Integer
        Dim MetaCycleOff As Integer
    End Structure
    <DllImport("Coredll.dll", EntryPoint:="NLedSetDevice")> _
    Public Function NLedSetDevice(ByVal deviceId As Integer, ByRef info As NLED_SETTINGS_INFO) As Boolean
    End Function
    Declare Function waveOutGetVolume Lib "coredll.dll" (ByVal device As IntPtr, ByVal volume As Integer) As Integer
    Declare Function waveOutSetVolume Lib "coredll.dll" (ByVal device As IntPtr, ByVal volume As Integer) As Integer
    Declare Auto Function PostMessage Lib "coredll.dll" Alias "PostMessage" (ByVal hWnd As IntPtr, ByVal Message As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    Declare Auto Function SetParent Lib "coredll.dll" (ByVal hWndChild As IntPtr, ByVal hWndNewParent As IntPtr) As IntPtr
    Declare Auto Function SHFullScreen Lib "aygshell.dll" (ByVal hwndRequester As IntPtr, ByVal dwState As Integer) As Boolean

    ''' <summary>
    ''' Returns Integer rather than IntPtr, which matches the Integer hWnd of GetWindowText, so
    ''' GetActiveWindow can pass the value straight through.
    ''' </summary>
    Declare Auto Function GetForegroundWindow Lib "coredll.dll" () As Integer
    <DllImport("coredll.dll", EntryPoint:="GetCapture", CharSet:=CharSet.Auto)> _
    Public Function GetCapture() As IntPtr
    End Function
    <DllImport("coredll.dll", EntryPoint:="GetWindowText", CharSet:=CharSet.Auto)> _
    Public Function GetWindowText(ByVal hWnd As Integer, ByVal text As System.Text.StringBuilder, ByVal count As Integer) As Integer
    End Function
    Declare Auto Function SetForegroundWindow Lib "coredll.dll" (ByVal hWnd As Integer) As Integer
    Declare Auto Function GetLastError Lib "coredll.dll" () As Integer
    ''' <summary>
    ''' Each value is a distinct power of two, so several can be combined as flags; for example GSM
    ''' Or GPRS is 24.
    ''' </summary>
    Public Enum LINESYSTEMTYPE
        NONE = 0
        IS95A = 1
        IS95B = 2
        RTT = 4
        GSM = 8
        GPRS = 16
        EDGE = 32
        EVDO = 64
        EVDO_A = 128
        UMTS = 256
        HSDPA = 512
    End Enum
    Declare Auto Function lineGetCurrentSystemType Lib "coredll.dll" (ByVal hLine As IntPtr, ByVal lpdwCurrentSystemType As LINESYSTEMTYPE) As Integer
    Declare Auto Function lineOpen Lib "coredll.dll" (ByVal hLineApp As IntPtr, ByVal dwDeviceID As Integer, ByVal lphLine As IntPtr, ByVal dwAPIVersion As Integer, ByVal dwExtVersion As Integer, ByVal dwCallbackInstance As Integer, ByVal dwPrivileges As Integer, ByVal dwMediaModes As Integer, ByVal lpCallParams As IntPtr) As Long
    Declare Auto Function lineClose Lib "coredll.dll" (ByVal hLineApp As IntPtr) As Integer
    <DllImport("coredll.dll", EntryPoint:="ShowWindow", CharSet:=CharSet.Auto)> _
    Public Function ShowWindow(ByVal hwnd As IntPtr, ByVal Show As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' With GWL_WNDPROC, SetWindowLong swaps a window's procedure and returns the previous one;
    ''' CallWindowProc needs that previous pointer to pass on messages the new procedure does not
    ''' handle.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="SetWindowLong", CharSet:=CharSet.Auto)> _
    Public Function SetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Int32, ByVal dwNewLong As IntPtr) As IntPtr
    End Function
    <DllImport("coredll.dll", EntryPoint:="CallWindowProc", CharSet:=CharSet.Auto)> _
    Public Function CallWindowProc(ByVal lpPrevWndFunc As IntPtr, ByVal hwnd As IntPtr, ByVal msg As UInt32, ByVal wParam As UInt32, ByVal lParam As UInt32) As Integer
    End Function
    <DllImport("coredll.dll", EntryPoint:="GetWindow")> _
    Public Function GetWindow(ByVal hwnd As IntPtr, ByVal relationship As UInt32) As IntPtr
    End Function
    Declare Auto Function SendMessage Lib "coredll.dll" (ByVal hWnd As IntPtr, ByVal Message As UInt32, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

#End Region

#Region "Variable Definitions"
    ''' <summary>
    ''' Set by CheckLanguage; WindowsStartMenuFolder ends up cut back to its first two path
    ''' segments, with a backslash at each end.
    ''' </summary>
    Public WindowsFolder, WindowsStartMenuFolder, ProgramFilesFolder As String
    ''' <summary>
    ''' Shared by successive VibrateDevice calls, so its fields keep whatever values the last call
    ''' left in them.
    ''' </summary>
    Private VibrateInfo As NLED_SETTINGS_INFO
    ''' <summary>
    ''' Window class names that intial uses to locate the taskbar and, under it, the task manager
    ''' menu window.
    ''' </summary>
    Public Const TaskBarClass As String = "HHTaskBar"
    Public Const TaskQMenuClass As String = "TASKMANAGERQMENU"
    Public TaskBarhWnd, DesktophWnd, TaskQMenuWnd As IntPtr
    Public ThemePath As String
    ''' <summary>
    ''' Height of the strip above the main form, chosen per screen class and OS build in
    ''' LoadMainForm; the form's Top equals this value and its height is reduced by it.
    ''' </summary>
    Public ControlPanelHeight As Integer
    ''' <summary>
    ''' Holds the portrait rectangle of the matched screen class, so a landscape screen of the same
    ''' class gets the same value.
    ''' </summary>
    Public FormFactor As Rectangle
    ''' <summary>
    ''' These start as empty rectangles, so the Equals tests in intial and LoadMainForm can match
    ''' only after they hold real bounds. Each rev rectangle is the landscape counterpart of the
    ''' rectangle with the same base name.
    ''' </summary>
    Public WVGAScreen, VGAScreen, QVGAScreen, SquareScreen, WQVGAScreen, HVGAScreen As New Rectangle
    Public revWVGAScreen, revVGAScreen, revHVGAScreen, revQVGAScreen, revSquareScreen, revWQVGAScreen As New Rectangle
    ''' <summary>
    ''' Arrays declared without bounds stay Nothing until they are sized with ReDim.
    ''' </summary>
    Public pbxIcns() As Bitmap
    Public pbxIcnsI() As JalneRex.IImage
    Public pbxIcnsCmd(), pbxIcnsCustom(), pbxIcnsCmdExe() As String
    Public pbxIcnsName() As String
    Public pbxIcnsRect(), pbxIcnsRectL() As Rectangle
    Public pbxIcnsScreen(), pbxIcnsScreenL() As Integer
    Public pbxIcnsCustomType() As String
    Public PluginsAssemblies() As Reflection.Assembly
    Public PluginsLoaded() As Object
    Public PluginsType() As Type
    Public PluginsWidgetType(), icnsCustomCmd(), icnsCustomImg(), icnsCustomImgType() As String
    Public PluginsPosition() As Rectangle
    Public PluginsScreen() As Integer
    Public PluginsMenuItems() As Object
    Public PluginsMenuItemsCount() As Integer
    Public PluginsMenuItemsCommands() As Object
    Public PluginsMenuItemsIndex() As Object
    Public PluginsAutoUpdate() As Boolean
    Public PluginsAutoUpdateMinutes() As Integer
    Public PluginsControlName() As String
    Public PluginsControlIndex() As Integer
    Public PluginsControl() As Windows.Forms.Control
    Public scIcns() As Bitmap
    Public scIcnsI() As JalneRex.IImage
    Public scCmd(), scCmdExe() As String
    Public scName() As String
    Public scRect() As Rectangle
    Public scScreen(), scSID() As Integer
    Public scSpecial() As SpecialShortcut
    ''' <summary>
    ''' None is -1 and the others count up from 0: MissedCalls 0, EmailsUnread 1, SMS 2, Calendar 3.
    ''' </summary>
    Public Enum SpecialShortcut
        None = -1
        MissedCalls
        EmailsUnread
        SMS
        Calendar
    End Enum
    ''' <summary>
    ''' readicon composes each icon onto an IconSize square and scales the icon itself to
    ''' IconSubSize.
    ''' </summary>
    Public IconSize, IconSubSize, IconSepSize, FontSize, PanelSize As Integer
    Public sysIcns() As Bitmap
    Public sysIcnsCmd() As String
    Public sysIcnsName() As String
    Public sysIcnsRect() As Rectangle
    ''' <summary>
    ''' The form currently running. LoadMainForm closes it and replaces it with a new one.
    ''' </summary>
    Public frmMain1 As frmMain
    Public ScreenWidth, ScreenHeight, ScreenMaxLeft, ScreenMaxTop As Integer
    Public IconBG As Bitmap
    Public IconBGO As JalneRex.IImage
    Public BaloonIMG As JalneRex.IImage
#End Region

#Region "Functions"
    ''' <summary>
    ''' Returns the foreground window's title, or an empty string when that window has no title or
    ''' the text call fails. The buffer holds 256 characters, so a longer title is cut short.
    ''' </summary>
    Public Function GetActiveWindow() As String
        Dim sa As New System.Text.StringBuilder(256)
        Dim h As Integer = 0
        h = GetForegroundWindow()

        If GetWindowText(h, sa, 256) > 0 Then
            Return sa.ToString()
        End If
        Return ""
    End Function
    ''' <summary>
    ''' LED 1 is switched on and then off after about 60 ms, through the settings id 2. The calling
    ''' thread sleeps for that time, so calling this on the UI thread stalls the UI briefly.
    ''' </summary>
    Public Sub VibrateDevice()
        VibrateInfo.LedNum = 1
        VibrateInfo.OffOnBlink = 1
        NLedSetDevice(2, VibrateInfo)
        Threading.Thread.Sleep(60)
        VibrateInfo.LedNum = 1
        VibrateInfo.OffOnBlink = 0
        NLedSetDevice(2, VibrateInfo)
    End Sub
    Public Function GetCoverageType() As LINESYSTEMTYPE
        Dim sytype As LINESYSTEMTYPE
        Dim hLineApp As IntPtr
        lineOpen(0, 0, hLineApp, 0, 0, 0, 0, 0, 0)
        lineClose(hLineApp)
        Return sytype
    End Function
    ''' <summary>
    ''' A Start menu path of \Windows\Start Menu\Programs splits into "", "Windows", "Start Menu",
    ''' "Programs". The empty first part selects the first branch, which gives \Windows\Start Menu\.
    ''' A path without a leading backslash gives the same result through the second branch. The path
    ''' must have at least two segments after any leading backslash, or the indexing throws.
    ''' </summary>
    Public Sub CheckLanguage()
        WindowsFolder = JalneRex.AYGSHELL.GetSpecialFolder(JalneRex.AYGSHELL.CSIDL_WINDOWS)
        WindowsStartMenuFolder = JalneRex.AYGSHELL.GetSpecialFolder(JalneRex.AYGSHELL.CSIDL_PROGRAMS)
        Dim ch() As String = WindowsStartMenuFolder.Split(CType("\", Char))
        If ch(0).Trim = "" Then
            WindowsStartMenuFolder = "\" & ch(1) & "\" & ch(2) & "\"
        Else
            WindowsStartMenuFolder = "\" & ch(0) & "\" & ch(1) & "\"
        End If
        ProgramFilesFolder = JalneRex.AYGSHELL.GetSpecialFolder(JalneRex.AYGSHELL.CSIDL_PROGRAM_FILES)
    End Sub
    ''' <summary>
    ''' Order matters: the folders come first, then the registry scan and prompt, then the window
    ''' lookup and FormFactor. LoadMainForm comes last because it blocks until the main form closes.
    ''' </summary>
    Public Sub intial()
        CheckLanguage()
        Dim found As Boolean = False
        Try
            ' Any Today item that is enabled and whose last key segment is not "CalleBex" counts
            ' as a conflicting plug-in. An exception here, such as a missing key, leaves found
            ' False, so the user is not prompted.
            Dim keykey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Today\Items\", True)
            Dim loopindex As Integer
            ' Pass one only decides whether to prompt and changes nothing in the registry.
            For loopindex = 0 To keykey.SubKeyCount - 1
                Dim newvalue As Microsoft.Win32.RegistryKey
                newvalue = keykey.OpenSubKey(keykey.GetSubKeyNames(loopindex), True)
                ' An Enabled value that is missing compares as not equal to 1, so such an item
                ' counts as disabled.
                Dim isenabled As Object = newvalue.GetValue("Enabled") = 1
                Dim nparts() As String = newvalue.Name.Split(CType("\", Char))
                ' The index re-splits the full key name, such as
                ' HKEY_LOCAL_MACHINE\Software\Microsoft\Today\Items\CalleBex, and takes its length
                ' minus one, so it reads the last element of nparts.
                If isenabled And Not nparts(newvalue.Name.Split(CType("\", Char)).Length - 1) = "CalleBex" Then
                    found = True
                End If
                newvalue.Close()
                newvalue = Nothing
            Next loopindex
            keykey.Close()
            keykey = Nothing
        Catch ex As Exception
        End Try
        Try
            If found Then
                If MsgBox("CalleBex detected other Today plugins that will cause erratic behavior, would you like CalleBex to disable these?  If you choose no, you may have an unpleasant experience using CalleBex.", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    ' Pass two runs only after a Yes answer. It reopens the key, takes a snapshot
                    ' of the subkey names, and writes the changes, flushing each one.
                    Dim keykey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Today\Items\", True)
                    Dim keykeys() As String = keykey.GetSubKeyNames
                    Dim loopindex As Integer
                    For loopindex = 0 To keykeys.Length - 1
                        Dim newvalue As Microsoft.Win32.RegistryKey
                        newvalue = keykey.OpenSubKey(keykeys(loopindex), True)
                        Dim isenabled As Object = newvalue.GetValue("Enabled") = 1
                        Dim nparts() As String = newvalue.Name.Split(CType("\", Char))
                        ' CalleBex's own item is forced back to enabled, even if it had been off.
                        If isenabled And Not nparts(newvalue.Name.Split(CType("\", Char)).Length - 1) = "CalleBex" Then
                            newvalue.SetValue("Enabled", 0)
                            newvalue.Flush()
                            found = True
                        ElseIf nparts(newvalue.Name.Split(CType("\", Char)).Length - 1) = "CalleBex" Then
                            newvalue.SetValue("Enabled", 1)
                            newvalue.Flush()
                        End If
                        newvalue.Close()
                        newvalue = Nothing
                    Next loopindex
                    keykey.Close()
                    keykey = Nothing
                    ' The restart prompt appears only after the changes have been written;
                    ' choosing No leaves them stored but not yet in effect.
                    If MsgBox("CalleBex is finished making changes, would you like to restart your phone now?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        JalneRex.AYGSHELL.SoftReset()
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        TaskQMenuWnd = 0
        TaskQMenuWnd = JalneRex.Processapi.FindChildWindow(TaskQMenuClass, TaskQMenuClass, FindWindow(TaskBarClass, ""), False)

        ' Rectangle.Equals compares X, Y, Width and Height, so the bounds must match a rectangle
        ' exactly. If no branch matches, FormFactor keeps its previous value.
        If System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(VGAScreen) Or System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revVGAScreen) Then
            FormFactor = VGAScreen
        ElseIf System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(WVGAScreen) Or System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revWVGAScreen) Then
            FormFactor = WVGAScreen
        ElseIf System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(QVGAScreen) Or System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revQVGAScreen) Then
            FormFactor = QVGAScreen
        ElseIf System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(WQVGAScreen) Or System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revWQVGAScreen) Then
            FormFactor = WQVGAScreen
        ElseIf System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(SquareScreen) Or System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revSquareScreen) Then
            FormFactor = SquareScreen
        ElseIf System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(HVGAScreen) Or System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revHVGAScreen) Then
            FormFactor = HVGAScreen
        End If
        LoadMainForm()
    End Sub
    ''' <summary>
    ''' Closes any form already running first; when frmMain1 is Nothing, the exception is swallowed
    ''' and startup carries on.
    ''' </summary>
    Public Sub LoadMainForm()
        Try
            frmMain1.Close()
            frmMain1 = Nothing
        Catch ex As Exception
        End Try

        ' The branches follow the same screen order as intial, and only the first match builds a
        ' form; if none match, no form is created or run.
        If System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(VGAScreen) Or System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revVGAScreen) Then
            ' Builds above 23001 get the smaller strip. For example, with build 23002 and a bounds
            ' height of 640, the form is 604 tall and placed at Top 36.
            If Environment.OSVersion.Version.Build > 23001 Then
                ControlPanelHeight = 36
            Else
                ControlPanelHeight = 52
            End If
            FontSize = 7
            frmMain1 = New frmMain
            frmMain1.WindowState = FormWindowState.Normal
            If System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revVGAScreen) Then
                frmMain1.Height = Main.revVGAScreen.Height - ControlPanelHeight
                frmMain1.Width = Main.revVGAScreen.Width
            Else
                frmMain1.Height = Main.VGAScreen.Height - ControlPanelHeight
                frmMain1.Width = Main.VGAScreen.Width
            End If
            frmMain1.Top = ControlPanelHeight
            ' Application.Run blocks on this thread until frmMain1 closes, so LoadMainForm returns
            ' only at that point.
            Windows.Forms.Application.Run(frmMain1)
        ElseIf System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(WVGAScreen) Or System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revWVGAScreen) Then
            If Environment.OSVersion.Version.Build > 23001 Then
                ControlPanelHeight = 36
            Else
                ControlPanelHeight = 52
            End If
            FontSize = 7
            frmMain1 = New frmMain
            frmMain1.WindowState = FormWindowState.Normal
            If System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revWVGAScreen) Then
                frmMain1.Height = Main.revWVGAScreen.Height - ControlPanelHeight
                frmMain1.Width = Main.revWVGAScreen.Width
            Else
                frmMain1.Height = Main.WVGAScreen.Height - ControlPanelHeight
                frmMain1.Width = Main.WVGAScreen.Width
            End If
            frmMain1.Top = ControlPanelHeight
            Windows.Forms.Application.Run(frmMain1)
        ElseIf System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(HVGAScreen) Or System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revHVGAScreen) Then
            FontSize = 7
            If Environment.OSVersion.Version.Build > 23001 Then
                ControlPanelHeight = 18
            Else
                ControlPanelHeight = 26
            End If
            frmMain1 = New frmMain
            frmMain1.WindowState = FormWindowState.Normal
            If System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revHVGAScreen) Then
                frmMain1.Height = Main.revHVGAScreen.Height - ControlPanelHeight
                frmMain1.Width = Main.revHVGAScreen.Width
            Else
                frmMain1.Height = Main.HVGAScreen.Height - ControlPanelHeight
                frmMain1.Width = Main.HVGAScreen.Width
            End If
            frmMain1.Top = ControlPanelHeight
            Windows.Forms.Application.Run(frmMain1)
        ElseIf System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(QVGAScreen) Or System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revQVGAScreen) Then
            FontSize = 7
            If Environment.OSVersion.Version.Build > 23001 Then
                ControlPanelHeight = 18
            Else
                ControlPanelHeight = 26
            End If
            frmMain1 = New frmMain
            frmMain1.WindowState = FormWindowState.Normal
            If System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revQVGAScreen) Then
                frmMain1.Height = Main.revQVGAScreen.Height - ControlPanelHeight
                frmMain1.Width = Main.revQVGAScreen.Width
            Else
                frmMain1.Height = Main.QVGAScreen.Height - ControlPanelHeight
                frmMain1.Width = Main.QVGAScreen.Width
            End If
            frmMain1.Top = ControlPanelHeight
            Windows.Forms.Application.Run(frmMain1)
        ElseIf System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(WQVGAScreen) Or System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revWQVGAScreen) Then
            FontSize = 7
            If Environment.OSVersion.Version.Build > 23001 Then
                ControlPanelHeight = 18
            Else
                ControlPanelHeight = 26
            End If
            frmMain1 = New frmMain
            frmMain1.WindowState = FormWindowState.Normal
            If System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revWQVGAScreen) Then
                frmMain1.Height = Main.revWQVGAScreen.Height - ControlPanelHeight
                frmMain1.Width = Main.revWQVGAScreen.Width
            Else
                frmMain1.Height = Main.WQVGAScreen.Height - ControlPanelHeight
                frmMain1.Width = Main.WQVGAScreen.Width
            End If
            frmMain1.Top = ControlPanelHeight
            Windows.Forms.Application.Run(frmMain1)
        ElseIf System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(SquareScreen) Or System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revSquareScreen) Then
            FontSize = 6
            If Environment.OSVersion.Version.Build > 23001 Then
                ControlPanelHeight = 24
            Else
                ControlPanelHeight = 34
            End If
            frmMain1 = New frmMain
            frmMain1.WindowState = FormWindowState.Normal
            If System.Windows.Forms.Screen.PrimaryScreen.Bounds.Equals(revSquareScreen) Then
                frmMain1.Height = Main.revSquareScreen.Height - ControlPanelHeight
                frmMain1.Width = Main.revSquareScreen.Width
            Else
                frmMain1.Height = Main.SquareScreen.Height - ControlPanelHeight
                frmMain1.Width = Main.SquareScreen.Width
            End If
            frmMain1.Top = ControlPanelHeight
            Windows.Forms.Application.Run(frmMain1)
        End If
    End Sub
    ''' <summary>
    ''' Fetches a URL with the default credentials and decodes the response body into a Bitmap. Any
    ''' failure, from the request or from decoding, returns Nothing.
    ''' </summary>
    Public Function DownloadImage(ByVal sURL As String) As Bitmap
        Try
            Dim request As HttpWebRequest = HttpWebRequest.Create(sURL)
            request.Credentials = CredentialCache.DefaultCredentials
            Dim oStream As Stream
            Dim oResponse As HttpWebResponse = request.GetResponse()
            oStream = oResponse.GetResponseStream
            Dim myBitmap As Bitmap
            Try
                ' The bitmap is decoded while the response is still open; the Finally closes the
                ' response afterwards, whether decoding succeeds or throws.
                myBitmap = New Bitmap(oStream)
            Finally
                oResponse.Close()
            End Try
            Return myBitmap
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a new IconSize bitmap with IconBG behind the file's icon, which the caller then
    ''' owns. It uses ExtractIconEx first and falls back to loading a resource by IconIndex. Nothing
    ''' is returned when every source fails or an exception occurs.
    ''' </summary>
    Public Function readicon(ByVal FileName As String, ByVal Large As Boolean, Optional ByVal IconIndex As String = "") As Bitmap
        Dim iconsc As Icon
        Dim Returncount As Integer = Nothing
        Dim icooutl(1) As IntPtr
        Dim icooutms(1) As IntPtr
        Dim bmp, newBitmap As Bitmap
        Dim hLib As IntPtr
        Dim iG, iGr As Graphics
        Dim iIA As System.Drawing.Imaging.ImageAttributes
        ' Drops arguments: "calc.exe -x" becomes "calc.exe". A path that starts with a backslash,
        ' such as "\Program Files\a.exe", keeps its spaces.
        If FileName.IndexOf(" ") > -1 AndAlso Not FileName.Substring(0, 1) = "\" Then
            FileName = FileName.Split(CType(" ", Char))(0).Trim
        End If
        ' Anything after a question mark is removed: "app.exe?x=1" becomes "app.exe".
        If FileName.IndexOf("?") > -1 Then
            FileName = FileName.Split(CType("?", Char))(0).Trim
        End If
        Try
            If Large Then
                ' When Large is False, the arrays are passed in swapped order, so the small icon
                ' lands in icooutl(0) and the later code can read slot 0 either way.
                Returncount = Main.ExtractIconEx(FileName, 0, icooutl, icooutms, 1)
            Else
                Returncount = Main.ExtractIconEx(FileName, 0, icooutms, icooutl, 1)
            End If
            ' The fallback runs only when extraction returned no icons and icooutl(0) is still
            ' zero. A count above zero with a zero handle, or the reverse, falls through to the
            ' final Else and returns Nothing.
            If Returncount <= 0 And Not icooutl(0) <> IntPtr.Zero Then
                Try
                    hLib = Main.LoadLibrary(FileName)
                    ' The library handle is freed straight after LoadImage; the icon handle
                    ' returned does not depend on it staying loaded. If no handle comes back,
                    ' GetLargeIcon is tried by file name.
                    icooutl(0) = JalneRex.ShellIcon.LoadImage(hLib, IconIndex, JalneRex.ShellIcon.ImageType.Icon, IconSize, IconSize, 0)
                    JalneRex.ShellIcon.FreeLibrary(hLib)
                    If icooutl(0) = IntPtr.Zero Then
                        iconsc = JalneRex.ShellIcon.GetLargeIcon(FileName)
                    Else
                        iconsc = CType(System.Drawing.Icon.FromHandle(icooutl(0)).Clone(), System.Drawing.Icon)
                    End If
                    bmp = New Bitmap(iconsc.Width, iconsc.Height)
                    newBitmap = New Bitmap(Main.IconSize, Main.IconSize)
                    iG = Graphics.FromImage(bmp)
                    iGr = Graphics.FromImage(newBitmap) ' make IconBG bitmap
                    iIA = New System.Drawing.Imaging.ImageAttributes()
                    iIA.SetColorKey(Color.Magenta, Color.Magenta)
                    iG.DrawIcon(iconsc, 0, 0)
                    ' The same ImageAttributes is used to draw both IconBG and the icon. When the
                    ' icon's top-left pixel is not magenta, that pixel's colour becomes
                    ' transparent instead of magenta in both images.
                    If Not bmp.GetPixel(0, 0) = Color.Magenta Then iIA.SetColorKey(bmp.GetPixel(0, 0), bmp.GetPixel(0, 0))
                    iGr.DrawImage(Main.IconBG, New Rectangle(0, 0, Main.IconSize, Main.IconSize), 0, 0, Main.IconSize, Main.IconSize, GraphicsUnit.Pixel, iIA)
                    ' The icon is inset by IconSubSize / 8 on each axis: IconSubSize 32 gives 32 /
                    ' 4 / 2 = 4. The Double result is converted to Integer with banker's rounding,
                    ' so 36 gives 4.5, which becomes 4.
                    iGr.DrawImage(bmp, New Rectangle((Main.IconSubSize / 4) / 2, (Main.IconSubSize / 4) / 2, Main.IconSubSize, Main.IconSubSize), 0, 0, iconsc.Width, iconsc.Height, GraphicsUnit.Pixel, iIA)
                    Try
                        ' The clone owns its own handle, so the extracted handles can be destroyed
                        ' here. On failure the Catch simply repeats the same calls.
                        DestroyIcon(icooutl(0))
                        DestroyIcon(icooutms(0))
                        DestroyIcon(iconsc.Handle)
                    Catch ex As Exception
                        DestroyIcon(icooutl(0))
                        DestroyIcon(icooutms(0))
                        DestroyIcon(iconsc.Handle)
                    End Try
                    iG.Dispose()
                    iGr.Dispose()
                    iG = Nothing
                    iGr = Nothing
                    iconsc.Dispose()
                    iconsc = Nothing
                    bmp.Dispose()
                    iIA.Dispose()
                    bmp = Nothing
                    ' The clone is returned and the working bitmap is disposed, so only the
                    ' caller's copy stays alive.
                    readicon = CType(newBitmap.Clone, Bitmap)
                    newBitmap.Dispose()
                Catch ex As Exception
                    DestroyIcon(icooutl(0))
                    DestroyIcon(icooutms(0))
                    DestroyIcon(iconsc.Handle)
                    readicon = Nothing
                End Try
            ElseIf Returncount > 0 And Not icooutl(0) = IntPtr.Zero Then
                iconsc = CType(System.Drawing.Icon.FromHandle(icooutl(0)).Clone(), System.Drawing.Icon)
                bmp = New Bitmap(iconsc.Width, iconsc.Height)
                newBitmap = New Bitmap(Main.IconSize, Main.IconSize)
                iG = Graphics.FromImage(bmp)
                iGr = Graphics.FromImage(newBitmap) ' make IconBG bitmap
                iIA = New System.Drawing.Imaging.ImageAttributes()
                iIA.SetColorKey(Color.Magenta, Color.Magenta)
                iG.DrawIcon(iconsc, 0, 0)
                If Not bmp.GetPixel(0, 0) = Color.Magenta Then iIA.SetColorKey(bmp.GetPixel(0, 0), bmp.GetPixel(0, 0))
                iGr.DrawImage(Main.IconBG, New Rectangle(0, 0, Main.IconSize, Main.IconSize), 0, 0, Main.IconSize, Main.IconSize, GraphicsUnit.Pixel, iIA)
                iGr.DrawImage(bmp, New Rectangle((Main.IconSubSize / 4) / 2, (Main.IconSubSize / 4) / 2, Main.IconSubSize, Main.IconSubSize), 0, 0, iconsc.Width, iconsc.Height, GraphicsUnit.Pixel, iIA)
                Try
                    DestroyIcon(icooutl(0))
                    DestroyIcon(icooutms(0))
                Catch ex As Exception
                End Try
                iG.Dispose()
                iGr.Dispose()
                iG = Nothing
                iGr = Nothing
                iconsc.Dispose()
                iconsc = Nothing
                bmp.Dispose()
                iIA.Dispose()
                bmp = Nothing
                readicon = CType(newBitmap.Clone, Bitmap)
                newBitmap.Dispose()
            Else
                readicon = Nothing
            End If
        Catch ex As Exception
            readicon = Nothing
        End Try
    End Function
#End Region

End Module
