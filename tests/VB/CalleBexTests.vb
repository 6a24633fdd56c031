Imports System.Net
Imports System.Reflection
Imports Microsoft.Win32

Public Class CalleBexTests
    ''' <summary>
    ''' The start: the other Today item is switched off after the question, CalleBex's own stays on,
    ''' the main form takes the screen below the top strip with the three widgets, and a tap and a
    ''' menu item reach them.
    ''' </summary>
    <Fact>
    Public Sub StartsOnTheScreenWithTheWidgets()
        ' Two Today items are set enabled, so the test can see which one the start switches off.
        Dim items As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Today\Items")
        items.CreateSubKey("CalleBex").SetValue("Enabled", 1)
        items.CreateSubKey("Other").SetValue("Enabled", 1)
        Dim answered As New List(Of Form)
        Dim size As Size
        Dim widgets As New List(Of String)
        Dim calendarMonth As Integer
        Answering(Sub(f)
                      ' Each visible form is handled once, and hidden forms are skipped.
                      If answered.Contains(f) Or Not f.Visible Then Return
                      answered.Add(f)
                      If TypeOf f Is CalleBex.frmMain Then
                          size = f.Size
                          For Each w As Object In CalleBex.Main.PluginsLoaded
                              widgets.Add(w.WidgetName)
                          Next
                          ' With the folders sorted, index 0 is Calendar.
                          calendarMonth = CalleBex.Main.PluginsLoaded(0).PopMonth
                          ' Calling OnMouseUp by reflection raises MouseUp, so Widget_MouseUp
                          ' runs. The point 235,5 is near the top-right corner of a 240-wide
                          ' widget.
                          GetType(Control).GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(CalleBex.Main.PluginsControl(0), New Object() {New MouseEventArgs(MouseButtons.Left, 1, 235, 5, 0)})
                          ' Submenu 1 is HomeScreen's, and this clicks its third command.
                          f.Menu.MenuItems(1).MenuItems(2).PerformClick()
                          f.Close()
                      ElseIf f.Controls.OfType(Of TextBox).Any() Then
                          f.Controls.OfType(Of TextBox).First().Text = "C"
                          Click(f, "OK")
                      Else
                          Click(f, If(answered.Count = 1, "Yes", "No"))
                      End If
                  End Sub, AddressOf CalleBex.frmMain.Main)

        Assert.Equal(0, items.OpenSubKey("Other").GetValue("Enabled"))
        Assert.Equal(1, items.OpenSubKey("CalleBex").GetValue("Enabled"))
        Assert.Equal("\Windows\Start Menu\", CalleBex.Main.WindowsStartMenuFolder)
        Assert.Equal(CalleBex.Main.QVGAScreen, CalleBex.Main.FormFactor)
        ' The form fills the 240 by 320 screen less the top strip.
        Assert.Equal(New Size(240, 320 - CalleBex.Main.ControlPanelHeight), size)
        Assert.Equal({"Calendar", "HomeScreen", "MyPix"}, widgets)
        ' One step forward wraps December to January: 12 Mod 12 + 1 gives 1, and 5 gives 6.
        Assert.Equal(calendarMonth Mod 12 + 1, CalleBex.Main.PluginsLoaded(0).PopMonth)
        Assert.Equal("C", Registry.LocalMachine.OpenSubKey("Software\CalleBex\Widgets\HomeScreen").GetValue("TempUnit"))
    End Sub

    <Fact>
    Public Sub GetActiveWindowGivesTheFormsTitle()
        Using f As New Form
            f.Text = "Active Test"
            f.Show()
            ' DoEvents lets the form finish showing before the active window is read.
            Application.DoEvents()
            Assert.Equal("Active Test", CalleBex.Main.GetActiveWindow())
        End Using
    End Sub

    <Fact>
    Public Sub VibrateDeviceSwitchesTheMotorOnThenOff()
        Dim printed As String = StandardError(AddressOf CalleBex.Main.VibrateDevice, "LED 1 off")
        ' Both lines must be printed, with "on" before "off".
        Assert.True(printed.IndexOf("LED 1 on") > -1 And printed.IndexOf("LED 1 on") < printed.IndexOf("LED 1 off"), printed)
    End Sub

    <Fact>
    Public Sub DownloadImageGivesThePictureOrNothing()
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:8093/")
        listener.Start()
        Dim server As New Threading.Thread(Sub()
                                               ' The server answers exactly two requests, the PNG
                                               ' and then a 404 for any other path.
                                               For request As Integer = 1 To 2
                                                   Dim context As HttpListenerContext = listener.GetContext()
                                                   If context.Request.Url.AbsolutePath = "/picture.png" Then
                                                       Using bmp As New Bitmap(30, 20)
                                                           bmp.Save(context.Response.OutputStream, Drawing.Imaging.ImageFormat.Png)
                                                       End Using
                                                   Else
                                                       context.Response.StatusCode = 404
                                                   End If
                                                   context.Response.Close()
                                               Next
                                           End Sub)
        server.Start()
        Try
            Assert.Equal(New Size(30, 20), CalleBex.Main.DownloadImage("http://127.0.0.1:8093/picture.png").Size)
            ' A 404 must give Nothing rather than an exception.
            Assert.Null(CalleBex.Main.DownloadImage("http://127.0.0.1:8093/missing.png"))
        Finally
            ' The listener closes even when an assertion fails.
            listener.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A picture is drawn inset over IconBG; a file with no picture gets the shell's blank icon
    ''' there; a missing file gives nothing.
    ''' </summary>
    <Fact>
    Public Sub ReadiconDrawsTheIconOverIconBG()
        CalleBex.Main.IconSize = 48
        CalleBex.Main.IconSubSize = 32
        CalleBex.Main.IconBG = New Bitmap(48, 48)
        Graphics.FromImage(CalleBex.Main.IconBG).Clear(Color.Blue)
        Dim picture As String = Path.GetTempFileName() & ".png"
        ' The picture is a 16 by 16 red square, and the background is a 48 by 48 blue square.
        SavePicture(picture, 16, 16, Color.Red)
        Dim text As String = Path.GetTempFileName()

        Dim icon As Bitmap = CalleBex.Main.readicon(picture, True)
        Assert.Equal(New Size(48, 48), icon.Size)
        ' The centre shows the inset picture, while the corner pixel keeps the background.
        Assert.Equal(Color.Red.ToArgb(), icon.GetPixel(24, 24).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), icon.GetPixel(1, 1).ToArgb())
        ' For a file that holds no picture, only the centre pixel is checked, and it is blue.
        Assert.Equal(Color.Blue.ToArgb(), CalleBex.Main.readicon(text, True).GetPixel(24, 24).ToArgb())
        Assert.Null(CalleBex.Main.readicon("/no/such/file.png", True))
    End Sub
End Class
