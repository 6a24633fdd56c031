' A picture frame that sizes itself to the screen, collects .bmp, .jpg and .png paths from a
' chosen folder down to two levels below it, and draws the current picture centred in a white
' frame over a background image. Init must run first: it builds the layout rectangles, the imaging
' factory, the background and the list, then restores the saved position. Update redraws and
' writes PicIndex to the registry each time. MouseUp steps through the list or opens the current
' picture. SetPixFolder rebuilds the list after the dialog stores a new folder under the same
' registry key.
Imports System.Drawing
Imports JalneRex
Imports Microsoft.Win32
Imports System.io
Public Class Main

    'Default variables needed for widget
    Public WidgetName As String
    Public WidgetType As String
    ''' <summary>
    ''' Chosen by Init from the form factor, always with origin 0,0; every layout rectangle below is
    ''' derived from it.
    ''' </summary>
    Public WidgetRect As Rectangle
    Public FormFactor As Rectangle

    Public AutoUpdate As Boolean
    Public AutoUpdateMinutes As Integer

#Region "Resources and Backgrounds"

    Public ResPath As String
    'Images should always be created on startup for performance reasons
    Dim PixBG As IImage

    ''' <summary>
    ''' After ListPictures this always has at least one slot, left Nothing when nothing is found, so
    ''' Length is never zero.
    ''' </summary>
    Dim Pictures() As String
    ''' <summary>
    ''' Position of the shown picture; ListPictures also uses it as a running count while filling
    ''' Pictures, then resets it to 0.
    ''' </summary>
    Dim PicIndex As Integer

#End Region


    ''' <summary>
    ''' The picture may occupy this area; the strips to its left and right are the previous and next
    ''' tap zones.
    ''' </summary>
    Dim PicBox As Rectangle

    Dim menRect As Rectangle
    Dim btnPicPrev As Rectangle
    Dim btnPicNext As Rectangle

    Private calendarbg As JalneRex.IImage

    Public WVGAScreen As Rectangle 'WVGA TOUCH Phone
    Public VGAScreen As Rectangle 'Polaris, Dash Express
    Public QVGAScreen As Rectangle 'Teal, Manilla
    Public HVGAScreen As Rectangle 'Majestic
    Public WQVGAScreen As Rectangle 'Lux
    Public SquareScreen As Rectangle 'Kaiser

    Public MenuCount As Integer

    Public MenuTitles As String()
    Public MenuCommands As String()

    Dim MyPictures As String
    Dim DCIM As String
    Dim factory As JalneRex.IImagingFactory

    ''' <summary>
    ''' Lays the widget out for the form factor, loads its background and lists the pictures, then
    ''' returns to the picture shown last where it is still in the list.
    ''' </summary>
    Public Sub Init(ByVal ResourcePath As String, ByVal FFactor As System.Drawing.Rectangle)
        ' The form factor is compared by value with the screen rectangles, so those must hold the
        ' host's sizes before Init is called.
        If FFactor = QVGAScreen Or FFactor = WQVGAScreen Or FFactor = SquareScreen Then
            WidgetRect = New Rectangle(0, 0, 240, 180)
        ElseIf FFactor = HVGAScreen Then
            WidgetRect = New Rectangle(0, 0, 320, 240)
        ElseIf FFactor = VGAScreen Or FFactor = WVGAScreen Then
            WidgetRect = New Rectangle(0, 0, 480, 360)
        Else
            ' With no matching size nothing is laid out or loaded, and the later Update fails
            ' inside its Try and draws nothing.
            Exit Sub
        End If
        ResPath = ResourcePath
        FormFactor = FFactor
        ' For 240x180 this gives PicBox (30, 15, 180, 150): margins of an eighth of the width and
        ' a twelfth of the height on each side.
        PicBox = New Rectangle(WidgetRect.Width \ 8, WidgetRect.Height \ 12, WidgetRect.Width * 3 \ 4, WidgetRect.Height * 5 \ 6)
        ' The background is drawn through IImage.Draw, so it is in RECT form.
        menRect = New Rectangle(0, 0, WidgetRect.Width, WidgetRect.Height)
        ' Continuing 240x180: the previous zone is (0, 15, 30, 150) and the next zone is (210, 15,
        ' 30, 150), both flush with PicBox.
        btnPicPrev = New Rectangle(0, PicBox.Y, PicBox.X, PicBox.Height)
        btnPicNext = New Rectangle(PicBox.Right, PicBox.Y, WidgetRect.Width - PicBox.Right, PicBox.Height)
        Try
            ' If the factory or background cannot be created, the error is swallowed and Update
            ' later draws nothing.
            factory = CreateObject("Imaging.ImagingFactory")
            factory.CreateImageFromFile(ResourcePath & "calendarbg.png", calendarbg)
        Catch ex As Exception

        End Try
        ' MenuCount matches the length of both arrays, and each command string matches the name of
        ' a public method here.
        MenuCount = 1
        MenuTitles = New String() {"Set Pictures Folder"}
        MenuCommands = New String() {"SetPixFolder"}

        ' Must come before the registry read, because ListPictures resets PicIndex to 0.
        ListPictures()
        Try
            Dim rk As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\CalleBex\Widgets\MyPix")
            ' A saved index is restored only when it is below the new list length, so a position
            ' beyond a shrunken list falls back to 0.
            If rk.GetValue("PicIndex") < Pictures.Length Then PicIndex = rk.GetValue("PicIndex")
            rk.Close()
            rk = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the chooser modally, then lists the pictures of the chosen folder.
    ''' </summary>
    Public Sub SetPixFolder()

        Dim mySetPix As New folderChoose

        Try
            ' ShowDialog blocks until the chooser closes; the list is rebuilt even if no new
            ' folder was picked.
            mySetPix.ShowDialog()
            ListPictures()
        Catch ex As Exception

        End Try

        mySetPix = Nothing

    End Sub

    ''' <summary>
    ''' Lists pictures in the saved folder, its subfolders and theirs, two levels deep only.
    ''' </summary>
    Private Sub ListPictures()

        Try
            Dim rk As RegistryKey
            Try
                rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\CalleBex\Widgets\MyPix")
                MyPictures = rk.GetValue("MyPictures")
                rk.Close()
                rk = Nothing
            Catch ex As Exception
                ' Used when the key cannot be opened, so the device's My Pictures folder is the
                ' default.
                MyPictures = AYGSHELL.GetSpecialFolder(AYGSHELL.CSIDL_MY_PICTURES)
            End Try


            'Initialize Photo Data Objects
            PicIndex = 0
            ' Starts a one-slot array; the first match fills slot 0 without growing it.
            ReDim Pictures(0)

            Try
                Dim sFile As String
                Dim sfold As String
                Dim sSubFold As String
                Dim sSubFile As String
                ' Order is root files, then each subfolder's files followed by its own subfolders'
                ' files; an exception stops the scan but keeps the entries found so far.
                For Each sFile In Directory.GetFiles(MyPictures)
                    ' The extension test matches the end of the path, case-insensitively.
                    If sFile.ToLower.EndsWith(".bmp") Or sFile.ToLower.EndsWith(".jpg") Or sFile.ToLower.EndsWith(".png") Then
                        ReDim Preserve Pictures(PicIndex)
                        Pictures(PicIndex) = sFile
                        PicIndex += 1
                    End If
                Next
                For Each sfold In Directory.GetDirectories(MyPictures)
                    For Each sSubFile In Directory.GetFiles(sfold)
                        If sSubFile.ToLower.EndsWith(".bmp") Or sSubFile.ToLower.EndsWith(".jpg") Or sSubFile.ToLower.EndsWith(".png") Then
                            ReDim Preserve Pictures(PicIndex)
                            Pictures(PicIndex) = sSubFile
                            PicIndex += 1
                        End If
                    Next
                    For Each sSubFold In Directory.GetDirectories(sfold)
                        For Each sSubFile In Directory.GetFiles(sSubFold)
                            If sSubFile.ToLower.EndsWith(".bmp") Or sSubFile.ToLower.EndsWith(".jpg") Or sSubFile.ToLower.EndsWith(".png") Then
                                ReDim Preserve Pictures(PicIndex)
                                Pictures(PicIndex) = sSubFile
                                PicIndex += 1
                            End If
                        Next
                    Next
                Next
            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try

        ' Every rebuild starts the viewer at the first picture.
        PicIndex = 0

    End Sub


    'Called for every time the widget is redrawn.
    Public Sub Update(ByRef tmpGfx As System.Drawing.Graphics, ByRef hdc As IntPtr)

        Try

            'Draw the background
            calendarbg.Draw(hdc, menRect, IntPtr.Zero)

            Try
                Dim RectPicture As Rectangle
                Dim pImageInfo As ImageInfo
                RectPicture = New Rectangle
                pImageInfo = New ImageInfo

                Dim gotPicture As IImage
                ' The picture is decoded again from its file on every redraw; only the background
                ' is kept.
                factory.CreateImageFromFile(Pictures(PicIndex), gotPicture)
                gotPicture.GetImageInfo(pImageInfo)
                If pImageInfo.Width > pImageInfo.Height Then 'Landscape Mode
                    RectPicture.Width = PicBox.Width
                    RectPicture.X = WidgetRect.Width / 2 - RectPicture.Width / 2
                    ' The 640x480 example in the 180x150 box: width 180, X 30, height 180/640*480
                    ' = 135, Y 15+7.5 rounded to 22 by the Integer conversion.
                    RectPicture.Height = RectPicture.Width / pImageInfo.Width * pImageInfo.Height
                    RectPicture.Y = PicBox.Y + (PicBox.Height - RectPicture.Height) / 2
                    tmpGfx.FillRectangle(New Drawing.SolidBrush(Color.White), RectPicture)
                    ' Shrinking by 4 on every side leaves the white fill showing as a 4-pixel
                    ' frame; the example becomes 34, 26, 172 wide, 127 high.
                    RectPicture.Y = RectPicture.Y + 4
                    RectPicture.X = RectPicture.X + 4
                    RectPicture.Height = RectPicture.Height - 8
                    RectPicture.Width = RectPicture.Width - 8
                    ' Size now holds the right and bottom edges, 206 and 153 in the example,
                    ' rather than width and height.
                    RectPicture.Size = New Drawing.Size(RectPicture.X + RectPicture.Width, RectPicture.Y + RectPicture.Height)

                ElseIf pImageInfo.Height > pImageInfo.Width Then 'Port Mode
                    ' Portrait fills the box height, so Y equals PicBox.Y; a 480x640 picture at
                    ' height 150 gets width 112.5, rounded to 112, and X 64.
                    RectPicture.Height = PicBox.Height
                    RectPicture.Y = PicBox.Y + (PicBox.Height - RectPicture.Height) / 2
                    RectPicture.Width = RectPicture.Height / pImageInfo.Height * pImageInfo.Width
                    RectPicture.X = WidgetRect.Width / 2 - RectPicture.Width / 2
                    tmpGfx.FillRectangle(New Drawing.SolidBrush(Color.White), RectPicture)
                    RectPicture.Y = RectPicture.Y + 4
                    RectPicture.X = RectPicture.X + 4
                    RectPicture.Height = RectPicture.Height - 8
                    RectPicture.Width = RectPicture.Width - 8
                    RectPicture.Size = New Drawing.Size(RectPicture.X + RectPicture.Width, RectPicture.Y + RectPicture.Height)
                Else 'Square Mode
                    ' Square pictures use the box height for both sides, 150x150 at X 45 in the
                    ' 240-wide layout.
                    RectPicture.Height = PicBox.Height
                    RectPicture.Y = PicBox.Y + (PicBox.Height - RectPicture.Height) / 2
                    RectPicture.Width = RectPicture.Height
                    RectPicture.X = WidgetRect.Width / 2 - RectPicture.Width / 2
                    tmpGfx.FillRectangle(New Drawing.SolidBrush(Color.White), RectPicture)
                    RectPicture.Y = RectPicture.Y + 4
                    RectPicture.X = RectPicture.X + 4
                    RectPicture.Height = RectPicture.Height - 8
                    RectPicture.Width = RectPicture.Width - 8
                    RectPicture.Size = New Drawing.Size(RectPicture.X + RectPicture.Width, RectPicture.Y + RectPicture.Height)
                End If

                gotPicture.Draw(hdc, RectPicture, IntPtr.Zero)

                gotPicture = Nothing
                pImageInfo = Nothing
                RectPicture = Nothing

            Catch ex As Exception

            End Try

            'Reclaim all memory used by garbage collection
            GC.WaitForPendingFinalizers()
            GC.Collect()


            Try
                Dim rk As RegistryKey
                rk = Registry.LocalMachine.CreateSubKey("Software\CalleBex\Widgets\MyPix")
                ' Saving on every redraw means Init restores the last picture actually shown.
                rk.SetValue("PicIndex", PicIndex)
                rk.Close()
                rk = Nothing
            Catch ex As Exception

            End Try


            Try
                GC.WaitForPendingFinalizers()
                GC.Collect()
            Catch ex As Exception

            End Try


        Catch ex As Exception
        End Try


    End Sub

    'Called when the widget is tapped upon.
    Public Sub MouseUp(ByVal x As Integer, ByVal y As Integer)

        Dim MousePos As Rectangle
        ' A 1x1 rectangle at the tap point makes the hit test a plain IntersectsWith call.
        MousePos = New Rectangle(x, y, 1, 1)

        If MousePos.IntersectsWith(btnPicNext) = True Then
            PicIndex += 1
            ' Wraps past the end back to 0, so with one entry the index stays 0.
            If PicIndex >= Pictures.Length Then
                PicIndex = 0
            End If
        ElseIf MousePos.IntersectsWith(btnPicPrev) = True Then
            PicIndex -= 1
            ' Wraps from the first picture to the last.
            If PicIndex <= -1 Then
                PicIndex = Pictures.Length - 1
            End If
        ElseIf MousePos.IntersectsWith(PicBox) = True Then

            Try
                ' The path is quoted so folders with spaces reach the viewer as one argument; if
                ' this launch throws, the second viewer is tried.
                Shell("\windows\htcalbum.exe """ & Pictures(PicIndex) & """", AppWinStyle.MinimizedFocus, False)
            Catch ex As Exception
                Shell("\windows\pimg.exe """ & Pictures(PicIndex) & """", AppWinStyle.MinimizedFocus, False)
            End Try

        End If

    End Sub

End Class
