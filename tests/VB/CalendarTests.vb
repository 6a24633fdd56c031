Imports System.Reflection

Public Class CalendarTests
    ''' <summary>
    ''' This temp file is the appointment store. The constructor points OUTLOOK_STORE at it before
    ''' any widget is made.
    ''' </summary>
    Private ReadOnly store As String = Path.GetTempFileName()
    ''' <summary>
    ''' This is the first day of the current month, and the appointment dates are built from it.
    ''' </summary>
    Private ReadOnly monthStart As New DateTime(Now.Year, Now.Month, 1)

    Public Sub New()
        Environment.SetEnvironmentVariable("OUTLOOK_STORE", store)
    End Sub

    Private Function NewCalendar() As Calendar.Main
        Return Started(New Calendar.Main, "Calendar")
    End Function

    Private Function Field(ByVal widget As Calendar.Main, ByVal name As String) As Object
        ' This reads a private instance field by reflection.
        Return GetType(Calendar.Main).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(widget)
    End Function

    ''' <summary>
    ''' The days of the shown month drawn with colour in their cell.
    ''' </summary>
    Private Function DaysWith(ByVal widget As Calendar.Main, ByVal colour As Color) As List(Of Integer)
        Dim shown As Bitmap = Draw(widget)
        Dim cells() As Rectangle = Field(widget, "CalRects")
        Dim dates() As DateTime = Field(widget, "calDates")
        Dim days As New List(Of Integer)
        ' Cells 0 to 41 are six rows of seven days.
        For i As Integer = 0 To 41
            Dim found As Boolean = False
            For x As Integer = cells(i).Left To cells(i).Right - 1
                ' The bottom is clamped to the bitmap's height, so a cell below the drawn area is
                ' not read out of range.
                For y As Integer = cells(i).Top To Math.Min(cells(i).Bottom, shown.Height) - 1
                    If shown.GetPixel(x, y).ToArgb() = colour.ToArgb() Then found = True
                Next
            Next
            ' Cells showing days of the neighbouring months are left out by the month test.
            If found And dates(i).Month = widget.PopMonth Then days.Add(dates(i).Day)
        Next
        Return days
    End Function

    <Fact>
    Public Sub ShowsTheMonthWithTodayMarked()
        Dim widget As Calendar.Main = NewCalendar()
        ' The green mark must appear on exactly one day, today.
        Assert.Equal({Now.Day}, DaysWith(widget, Color.FromArgb(119, 177, 20)))
        Dim dates() As DateTime = Field(widget, "calDates")
        ' The grid starts on a Sunday, and its first row holds the 1st.
        Assert.Equal(DayOfWeek.Sunday, dates(0).DayOfWeek)
        Assert.Contains(monthStart, dates.Take(7))
        ' Cells 7 and 13 begin and end the second row, so they share a top.
        Assert.Equal(Field(widget, "CalRects")(7).Y, Field(widget, "CalRects")(13).Y)
    End Sub

    <Fact>
    Public Sub AppointmentsMarkTheirDays()
        ' Each line is either a single date or a start date, a repeat kind and a first and last
        ' date.
        File.WriteAllLines(store, {
            monthStart.AddDays(2).ToString("yyyy-MM-dd"),
            monthStart.AddMonths(-2).ToString("yyyy-MM-dd"),
            monthStart.ToString("yyyy-MM-dd") & " Weekly " & monthStart.ToString("yyyy-MM-dd") & " " & monthStart.AddDays(20).ToString("yyyy-MM-dd"),
            monthStart.AddMonths(-1).AddDays(19).ToString("yyyy-MM-dd") & " Monthly " & monthStart.AddMonths(-1).AddDays(19).ToString("yyyy-MM-dd") & " " & monthStart.AddYears(1).ToString("yyyy-MM-dd"),
            monthStart.AddDays(23).ToString("yyyy-MM-dd") & " Daily " & monthStart.AddDays(23).ToString("yyyy-MM-dd") & " " & monthStart.AddDays(24).ToString("yyyy-MM-dd"),
            monthStart.AddYears(-3).AddDays(11).ToString("yyyy-MM-dd") & " Yearly " & monthStart.AddYears(-3).AddDays(11).ToString("yyyy-MM-dd") & " " & monthStart.AddYears(1).ToString("yyyy-MM-dd")})
        ' The expected days are built up this way. Day 3 comes from AddDays(2). Weekly from day 1
        ' to day 21 gives 1, 8 and 15. Monthly from the 20th of last month gives 20. Daily from 24
        ' to 25 gives 24 and 25. Yearly from three years back gives 12. The date two months back
        ' adds nothing.
        Assert.Equal({1, 3, 8, 12, 15, 20, 24, 25}, DaysWith(NewCalendar(), Color.Red))
    End Sub

    <Fact>
    Public Sub ArrowsStepAcrossTheYear()
        Dim widget As Calendar.Main = NewCalendar()
        widget.PopMonth = 12
        widget.PopYear = 2026
        ' A tap near the top-right corner steps forward, so December 2026 becomes January 2027. A
        ' tap near the top-left corner steps back.
        widget.MouseUp(widget.WidgetRect.Width - 5, 5)
        Assert.Equal({1, 2027}, {widget.PopMonth, widget.PopYear})
        widget.MouseUp(5, 5)
        Assert.Equal({12, 2026}, {widget.PopMonth, widget.PopYear})
    End Sub

    ''' <summary>
    ''' A day in the first rows, and one in the sixth, which a month starting late in the week needs.
    ''' </summary>
    <Fact>
    Public Sub ATapOnADayOpensThePhonesCalendarThere()
        Dim widget As Calendar.Main = NewCalendar()
        Draw(widget)
        ' Cell 10 lies in the second row, and cell 36 lies in the sixth.
        For Each i As Integer In {10, 36}
            Dim cell As Rectangle = Field(widget, "CalRects")(i)
            Dim day As DateTime = Field(widget, "calDates")(i)
            Dim printed As String = StandardError(Sub() widget.MouseUp(cell.X + cell.Width \ 2, cell.Y + cell.Height \ 2), day.ToString("yyyyMMdd"))
            ' A tap on a day's centre is expected to print a command line that opens Calendar.exe
            ' on that date as yyyyMMdd.
            Assert.Contains("Calendar.exe -vd -d" & day.ToString("yyyyMMdd"), printed)
        Next
    End Sub

    ''' <summary>
    ''' Run on a screen wider than it is tall: the widget lays itself out across it.
    ''' </summary>
    <Fact, Trait("Screen", "Landscape")>
    Public Sub LaysItselfOutAcrossALandscapeScreen()
        Dim widget As Calendar.Main = NewCalendar()
        ' On the landscape screen the widget is 320 wide, and the first row's last cell ends
        ' within 20 pixels of that edge.
        Assert.Equal(320, widget.WidgetRect.Width)
        Assert.InRange(CType(Field(widget, "CalRects"), Rectangle())(6).Right, 300, 320)
        Assert.Equal({Now.Day}, DaysWith(widget, Color.FromArgb(119, 177, 20)))
    End Sub
End Class
