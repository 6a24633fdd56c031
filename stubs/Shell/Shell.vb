' Stand-in for the Visual Basic run-time's Shell, which under Mono cannot start a program through a
' phone path such as "\windows\pimg.exe". Compiled into the widgets that call Shell, so their calls
' bind to it: backslashes become "/", a program that is not there is looked up by its file name on
' PATH (as \Windows is on the phone's), and the rest of the line is its arguments.
Imports System.Diagnostics
Imports System.IO

Module PhoneShell
    Public Function Shell(ByVal PathName As String, Optional ByVal Style As AppWinStyle = AppWinStyle.MinimizedFocus, Optional ByVal Wait As Boolean = False, Optional ByVal Timeout As Integer = -1) As Integer
        Dim line As String = PathName.Replace("\", "/").Trim()
        Dim program As String = line
        Dim arguments As String = ""
        If line.IndexOf(" ") > -1 Then
            program = line.Substring(0, line.IndexOf(" "))
            arguments = line.Substring(line.IndexOf(" ") + 1)
        End If
        If Not File.Exists(program) Then
            Dim found As String = Nothing
            For Each folder As String In Environment.GetEnvironmentVariable("PATH").Split(Path.PathSeparator)
                If found Is Nothing AndAlso File.Exists(Path.Combine(folder, Path.GetFileName(program))) Then found = Path.Combine(folder, Path.GetFileName(program))
            Next
            If found Is Nothing Then Throw New FileNotFoundException("Program not found", program)
            program = found
        End If
        Dim started As Process = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False})
        If Wait Then started.WaitForExit(Timeout)
        Return started.Id
    End Function
End Module
