Imports Microsoft.Win32

''' <summary>
''' xUnit makes a new instance for each test, so every test starts with its own empty, randomly
''' named folder and freshly written settings.
''' </summary>
Public Class MyPixTests
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "mypix-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The dark grey shown wherever there is neither picture nor frame; pixels are compared with it
    ''' as ARGB integers.
    ''' </summary>
    Private ReadOnly background As Integer = Color.FromArgb(48, 48, 48).ToArgb()

    ''' <summary>
    ''' The settings are written before any widget exists. A saved index left by an earlier test is
    ''' reset to 0.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(folder)
        Registry.LocalMachine.CreateSubKey("Software\CalleBex\Widgets\MyPix").SetValue("MyPictures", folder)
        Registry.LocalMachine.CreateSubKey("Software\CalleBex\Widgets\MyPix").SetValue("PicIndex", 0)
    End Sub

    ''' <summary>
    ''' Each call starts a new widget that reads the saved settings, so a second call behaves like a
    ''' restart.
    ''' </summary>
    Private Function NewWidget() As MyPix.Main
        Return Started(New MyPix.Main, "MyPix")
    End Function

    ''' <summary>
    ''' The colour at the centre of what the widget shows.
    ''' </summary>
    Private Function Shown(ByVal widget As MyPix.Main) As Integer
        ' x 120 is half the 240-pixel screen width, and row 90 is the row these tests treat as the
        ' picture's middle.
        Return Draw(widget).GetPixel(120, 90).ToArgb()
    End Function

    ''' <summary>
    ''' Each shape is drawn whole in a white frame, centred, at its own proportions.
    ''' </summary>
    <Theory>
    <InlineData(80, 40)>
    <InlineData(40, 80)>
    <InlineData(60, 60)>
    Public Sub ShowsThePictureFramedAndCentred(ByVal width As Integer, ByVal height As Integer)
        SavePicture(Path.Combine(folder, "picture.jpg"), width, height, Color.Red)
        Dim shown As Bitmap = Draw(NewWidget())
        Dim left As Integer = 0, right As Integer = 0, top As Integer = 0, bottom As Integer = 0
        ' After the loop, right holds the last non-background x from the left and left holds the
        ' last one from the right, which is the leftmost. A frame spanning 20..219 gives left 20
        ' and right 219.
        For x As Integer = 0 To shown.Width - 1
            If shown.GetPixel(x, 90).ToArgb() <> background Then right = x
            If shown.GetPixel(shown.Width - 1 - x, 90).ToArgb() <> background Then left = shown.Width - 1 - x
        Next
        ' The same scan runs down column 120 to find the top and bottom of the frame.
        For y As Integer = 0 To shown.Height - 1
            If shown.GetPixel(120, y).ToArgb() <> background Then bottom = y
            If shown.GetPixel(120, shown.Height - 1 - y).ToArgb() <> background Then top = shown.Height - 1 - y
        Next
        Assert.Equal(Color.White.ToArgb(), shown.GetPixel(left, 90).ToArgb())
        Assert.Equal(Color.White.ToArgb(), shown.GetPixel(120, top).ToArgb())
        Assert.Equal(Color.Red.ToArgb(), shown.GetPixel(120, 90).ToArgb())
        ' Both margins must match within 1 pixel. With left 20 and right 219 the margins are 20
        ' and 239-219=20.
        Assert.InRange(left - (shown.Width - 1 - right), -1, 1)
        ' VB's / divides in floating point. A span of 200 for an 80x40 picture gives
        ' 200*40/80=100, so bottom-top must lie in 98..102.
        Assert.InRange((right - left) * height / width - (bottom - top), -2, 2)
    End Sub

    ''' <summary>
    ''' Next and previous step through the pictures and wrap at both ends; the picture comes back
    ''' after a restart.
    ''' </summary>
    <Fact>
    Public Sub StepsWrapsAndComesBackAfterARestart()
        SavePicture(Path.Combine(folder, "a.png"), 50, 40, Color.Red)
        SavePicture(Path.Combine(folder, "b.bmp"), 50, 40, Color.Green)
        Directory.CreateDirectory(Path.Combine(folder, "sub", "subsub"))
        SavePicture(Path.Combine(folder, "sub", "subsub", "c.png"), 50, 40, Color.Blue)
        ' Not a picture, so it must be skipped, leaving three pictures across the nested folders.
        File.WriteAllText(Path.Combine(folder, "notes.txt"), "not a picture")
        Dim widget As MyPix.Main = NewWidget()
        Dim seen As New List(Of Integer)
        ' The x 235 taps step forward. The third step wraps back to the first picture, and the
        ' fourth leaves the widget on the second.
        For i As Integer = 0 To 3
            seen.Add(Shown(widget))
            widget.MouseUp(235, 90)
        Next
        Assert.Equal(3, seen.Distinct().Count())
        Assert.Equal(seen(0), seen(3))
        ' An x 5 tap steps back from the second picture to the first. The next tap wraps from the
        ' first picture to the last, seen(2).
        widget.MouseUp(5, 90)
        Assert.Equal(seen(0), Shown(widget))
        widget.MouseUp(5, 90)
        Assert.Equal(seen(2), Shown(widget))

        ' The new widget reads the saved index, so it reopens on the last picture.
        Assert.Equal(seen(2), Shown(NewWidget()))
    End Sub

    <Fact>
    Public Sub AFolderWithNoPicturesShowsOnlyTheBackground()
        Dim shown As Bitmap = Draw(NewWidget())
        ' Every seventh pixel in each direction is sampled.
        For x As Integer = 0 To shown.Width - 1 Step 7
            For y As Integer = 0 To shown.Height - 1 Step 7
                Assert.Equal(background, shown.GetPixel(x, y).ToArgb())
            Next
        Next
    End Sub

    ''' <summary>
    ''' The menu item's dialog lists the root's folders and the chosen one's subfolders; the choice
    ''' is saved and its pictures are shown.
    ''' </summary>
    <Fact>
    Public Sub SetPixFolderChoosesTheFolder()
        ' The saved folder does not exist, so only the dialog can set a usable one.
        Registry.LocalMachine.CreateSubKey("Software\CalleBex\Widgets\MyPix").SetValue("MyPictures", "/nowhere")
        SavePicture(Path.Combine(folder, "a.png"), 50, 40, Color.Green)
        Dim widget As MyPix.Main = NewWidget()
        Assert.Equal("SetPixFolder", widget.MenuCommands(0))
        ' At each idle, the handler picks the folder's parent among the roots, then the folder in
        ' the list, and closes the dialog while SetPixFolder runs.
        Answering(Sub(f)
                      Dim roots As ComboBox = f.Controls.OfType(Of ComboBox).First()
                      Dim folders As ListBox = f.Controls.OfType(Of ListBox).First()
                      roots.SelectedItem = roots.Items.Cast(Of String).First(Function(root) root = Path.GetDirectoryName(folder))
                      folders.SelectedItem = folders.Items.Cast(Of String).First(Function(name) name.EndsWith(Path.GetFileName(folder)))
                      f.Close()
                  End Sub, AddressOf widget.SetPixFolder)
        Assert.Equal(folder, Registry.LocalMachine.OpenSubKey("Software\CalleBex\Widgets\MyPix").GetValue("MyPictures"))
        Assert.Equal(Color.Green.ToArgb(), Shown(widget))
    End Sub

    <Fact>
    Public Sub ATapOnThePictureOpensItInTheViewer()
        SavePicture(Path.Combine(folder, "a.png"), 50, 40, Color.Green)
        Dim widget As MyPix.Main = NewWidget()
        ' Tapping the middle should start the viewer. Its command line, with the picture's full
        ' path, is read from what the viewer writes to the standard error.
        Dim printed As String = StandardError(Sub() widget.MouseUp(120, 90), "htcalbum.exe")
        Assert.Contains("htcalbum.exe " & Path.Combine(folder, "a.png"), printed)
    End Sub
End Class
