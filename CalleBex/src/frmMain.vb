Imports System.IO

''' <summary>
''' The home screen's main form: it hosts the widgets found under AppPath's Widgets folder, one
''' control each, stacked top to bottom, with a menu item each for their commands.
''' </summary>
Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The start: the program's folder and the phone's screen sizes, then intial, which runs this form.
    ''' </summary>
    Public Shared Sub Main()
        ' AppPath is the folder holding the running assembly, and frmMain_Load looks for the
        ' Widgets folder beneath it.
        AppPath = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        ' Each screen is a rectangle at 0,0 given as width by height in pixels, and each rev twin
        ' swaps the two for landscape. Widgets compare the form factor against these by value, so
        ' the same rectangles are copied into every widget before its Init.
        WVGAScreen = New Rectangle(0, 0, 480, 800) : revWVGAScreen = New Rectangle(0, 0, 800, 480)
        VGAScreen = New Rectangle(0, 0, 480, 640) : revVGAScreen = New Rectangle(0, 0, 640, 480)
        QVGAScreen = New Rectangle(0, 0, 240, 320) : revQVGAScreen = New Rectangle(0, 0, 320, 240)
        WQVGAScreen = New Rectangle(0, 0, 240, 400) : revWQVGAScreen = New Rectangle(0, 0, 400, 240)
        SquareScreen = New Rectangle(0, 0, 240, 240) : revSquareScreen = New Rectangle(0, 0, 240, 240)
        HVGAScreen = New Rectangle(0, 0, 320, 480) : revHVGAScreen = New Rectangle(0, 0, 480, 320)
        ' This call comes last, so every screen rectangle is already set when it runs.
        intial()
    End Sub

    Public Sub New()
        Me.Text = "CalleBex"
        Me.StartPosition = FormStartPosition.Manual
        Me.BackColor = Color.Black
        ' AutoScroll lets the form scroll when the stacked widgets are taller than it is.
        Me.AutoScroll = True
        ' The menu starts empty, and frmMain_Load adds one submenu per widget.
        Me.Menu = New MainMenu
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim folders() As String = Directory.GetDirectories(Path.Combine(AppPath, "Widgets"))
        ' Sorting fixes the index of each widget, which is also the stacking order: folders
        ' Calendar, HomeScreen and MyPix become 0, 1 and 2.
        Array.Sort(folders)
        ' count is the last index. With no folders it is -1, the ReDims make empty arrays and the
        ' loop does not run.
        Dim count As Integer = folders.Length - 1
        ' These parallel arrays are all indexed by the widget's position in the sorted folder
        ' list.
        ReDim PluginsAssemblies(count), PluginsLoaded(count), PluginsType(count), PluginsControl(count), PluginsPosition(count)
        ReDim PluginsAutoUpdate(count), PluginsAutoUpdateMinutes(count), PluginsMenuItems(count), PluginsMenuItemsCount(count), PluginsMenuItemsCommands(count)
        Dim top As Integer = 0
        For i As Integer = 0 To count
            ' A failure at any step is caught for this widget alone, and the loop goes on to the
            ' next folder.
            Try
                ' A widget is <Name>.dll with a class <Name>.Main; all share one surface, called late-bound.
                Dim name As String = Path.GetFileName(folders(i))
                PluginsAssemblies(i) = Reflection.Assembly.LoadFrom(Path.Combine(folders(i), name & ".dll"))
                PluginsType(i) = PluginsAssemblies(i).GetType(name & ".Main")
                Dim widget As Object = Activator.CreateInstance(PluginsType(i))
                widget.WidgetName = name
                widget.WVGAScreen = WVGAScreen
                widget.VGAScreen = VGAScreen
                widget.QVGAScreen = QVGAScreen
                widget.WQVGAScreen = WQVGAScreen
                widget.SquareScreen = SquareScreen
                widget.HVGAScreen = HVGAScreen
                ' The folder is passed with a trailing separator, so the widget can append file
                ' names directly, as in ResourcePath & "calendarbg.png".
                widget.Init(folders(i) & Path.DirectorySeparatorChar, FormFactor)
                PluginsLoaded(i) = widget

                ' Widgets stack with no gap: heights of 180 and 240 give tops of 0 and 180. The
                ' width and height come from WidgetRect, which Init has just set.
                PluginsPosition(i) = New Rectangle(0, top, widget.WidgetRect.Width, widget.WidgetRect.Height)
                top += PluginsPosition(i).Height
                PluginsControl(i) = New PictureBox
                PluginsControl(i).Bounds = PluginsPosition(i)
                ' The Tag holds the index, so one shared handler can find the widget behind the
                ' control.
                PluginsControl(i).Tag = i
                AddHandler PluginsControl(i).MouseUp, AddressOf Widget_MouseUp
                Me.Controls.Add(PluginsControl(i))

                PluginsMenuItemsCount(i) = widget.MenuCount
                PluginsMenuItems(i) = widget.MenuTitles
                PluginsMenuItemsCommands(i) = widget.MenuCommands
                Dim widgetMenu As New MenuItem(name)
                ' Titles and commands are parallel arrays, so item m of the submenu runs command
                ' m.
                For m As Integer = 0 To PluginsMenuItemsCount(i) - 1
                    Dim item As New MenuItem(PluginsMenuItems(i)(m), AddressOf WidgetMenu_Click)
                    item.Tag = i
                    widgetMenu.MenuItems.Add(item)
                Next
                Me.Menu.MenuItems.Add(widgetMenu)

                PluginsAutoUpdate(i) = widget.AutoUpdate
                PluginsAutoUpdateMinutes(i) = widget.AutoUpdateMinutes
                If PluginsAutoUpdate(i) And PluginsAutoUpdateMinutes(i) > 0 Then
                    Dim tmrUpdate As New Timer
                    ' The interval is in minutes converted to milliseconds, so 5 minutes gives
                    ' 300000.
                    tmrUpdate.Interval = PluginsAutoUpdateMinutes(i) * 60000
                    tmrUpdate.Tag = i
                    AddHandler tmrUpdate.Tick, AddressOf UpdateTimer_Tick
                    tmrUpdate.Start()
                End If
                ' This is the first draw. Later draws follow taps, menu commands and timer ticks.
                PaintWidget(i)
            Catch ex As Exception
                PluginsLoaded(i) = Nothing
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Draws the widget into an off-screen bitmap, through a Graphics and the hdc of a second
    ''' Graphics on the same bitmap, then shows the bitmap on its control.
    ''' </summary>
    Public Sub PaintWidget(ByVal i As Integer)
        Try
            ' WidgetRect is read on each paint, so the bitmap and the control follow any size the
            ' widget sets.
            Dim widgetRect As Rectangle = PluginsLoaded(i).WidgetRect
            Dim bmp As New Bitmap(widgetRect.Width, widgetRect.Height)
            Dim tmpGfx As Graphics = Graphics.FromImage(bmp)
            ' Two Graphics share the bitmap: tmpGfx is for managed drawing, and hdc is for native
            ' drawing through a device context.
            Dim hdcGfx As Graphics = Graphics.FromImage(bmp)
            Dim hdc As IntPtr = hdcGfx.GetHdc()
            PluginsLoaded(i).Update(tmpGfx, hdc)
            ' The hdc is released before the Graphics is disposed and before the bitmap is shown,
            ' so the native drawing reaches the bitmap first.
            hdcGfx.ReleaseHdc(hdc)
            hdcGfx.Dispose()
            tmpGfx.Dispose()
            PluginsControl(i).Size = widgetRect.Size
            CType(PluginsControl(i), PictureBox).Image = bmp
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Widget_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' The Tag holds the widget index set in frmMain_Load.
        Dim i As Integer = sender.Tag
        Try
            PluginsLoaded(i).MouseUp(e.X, e.Y)
        Catch ex As Exception
        End Try
        ' The repaint runs even if MouseUp threw, so any change made before the failure is still
        ' shown.
        PaintWidget(i)
    End Sub

    Private Sub WidgetMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim i As Integer = sender.Tag
        Try
            ' sender.Index is the item's position in its submenu, which matches m in the load
            ' loop. That position picks the command name, and CallByName calls that name on the
            ' widget.
            CallByName(PluginsLoaded(i), PluginsMenuItemsCommands(i)(sender.Index), CallType.Method)
        Catch ex As Exception
        End Try
        PaintWidget(i)
    End Sub

    Private Sub UpdateTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A tick only repaints, and the widget's Update does any refreshing.
        PaintWidget(sender.Tag)
    End Sub
End Class
