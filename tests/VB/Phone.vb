Imports System.Runtime.InteropServices

' The tests share the display, the registry and the standard error: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests need to watch the phone: the standard error that the stand-ins and the programs
''' they start write to, and the dialogs that a job opens.
''' </summary>
Public Module Phone
    <DllImport("libc")> Private Function dup(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function dup2(ByVal oldfd As Integer, ByVal newfd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function open(ByVal path As String, ByVal flags As Integer, ByVal mode As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function close(ByVal fd As Integer) As Integer
    End Function

    ''' <summary>
    ''' Runs action with file descriptor 2 going to a file, waits up to five seconds for expected to
    ''' appear there, and returns what was written.
    ''' </summary>
    Public Function StandardError(ByVal action As Action, ByVal expected As String) As String
        Dim file As String = Path.GetTempFileName()
        Dim saved As Integer = dup(2)
        Dim fd As Integer = open(file, &H401, 0) ' O_WRONLY | O_APPEND
        dup2(fd, 2)
        close(fd)
        Try
            action()
            Dim until As DateTime = Now.AddSeconds(5)
            Do While Not IO.File.ReadAllText(file).Contains(expected) And Now < until
                Threading.Thread.Sleep(50)
            Loop
        Finally
            dup2(saved, 2)
            close(saved)
        End Try
        Return IO.File.ReadAllText(file)
    End Function

    ''' <summary>
    ''' Runs action while answer is called with each open form whenever the forms go idle.
    ''' </summary>
    Public Sub Answering(ByVal answer As Action(Of Form), ByVal action As Action)
        Dim handler As EventHandler = Sub(sender, e)
                                          For Each f As Form In New ArrayList(Application.OpenForms)
                                              answer(f)
                                          Next
                                      End Sub
        AddHandler Application.Idle, handler
        Try
            action()
        Finally
            RemoveHandler Application.Idle, handler
        End Try
    End Sub

    ''' <summary>
    ''' Clicks the button of form whose text, less its accelerator, is text.
    ''' </summary>
    Public Sub Click(ByVal form As Form, ByVal text As String)
        For Each c As Control In form.Controls
            If TypeOf c Is Button AndAlso c.Text.Replace("&", "") = text Then CType(c, Button).PerformClick()
        Next
    End Sub

    ''' <summary>
    ''' A picture of width by height in colour, with a black top-left pixel, saved as file.
    ''' </summary>
    Public Sub SavePicture(ByVal file As String, ByVal width As Integer, ByVal height As Integer, ByVal colour As Color)
        Using bmp As New Bitmap(width, height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(colour)
            End Using
            bmp.SetPixel(0, 0, Color.Black)
            bmp.Save(file, Drawing.Imaging.ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>
    ''' Starts widget on a 240x320 screen with the resources that the build put in Widgets/name.
    ''' </summary>
    Public Function Started(ByVal widget As Object, ByVal name As String) As Object
        widget.QVGAScreen = New Rectangle(0, 0, 240, 320)
        widget.Init(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Widgets", name) & "/", widget.QVGAScreen)
        Return widget
    End Function

    ''' <summary>
    ''' Draws widget through the home screen's own PaintWidget and returns what it shows.
    ''' </summary>
    Public Function Draw(ByVal widget As Object) As Bitmap
        CalleBex.Main.PluginsLoaded = New Object() {widget}
        CalleBex.Main.PluginsControl = New Control() {New PictureBox}
        Call New CalleBex.frmMain().PaintWidget(0)
        Return CType(CalleBex.Main.PluginsControl(0), PictureBox).Image
    End Function
End Module
