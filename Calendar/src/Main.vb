' Draws a month calendar widget onto a caller's Graphics and device context, marks days that have
' Pocket Outlook appointments, and turns taps into month changes or a launch of the device
' calendar for the tapped day. Init must run first: it matches the form factor rectangle to pick
' the widget size and background image, opens the Outlook session and sets the shown month to the
' current one. SetOrientation builds the title, arrow and 43 day-cell rectangles that Update,
' PopulateMonth and MouseUp all read. Each Update draws the background, title and weekday names,
' then PopulateMonth walks the grid dates and records them in calDates, which MouseUp later maps
' taps to.
Imports System.Security.Cryptography

Imports System.Runtime.InteropServices
Imports JalneRex
Imports System.Drawing
Imports System.Resources
Imports Microsoft.WindowsMobile.PocketOutlook
Imports Microsoft.WindowsMobile.Status
Partial Public Class Main
    ' Common variables
    Public WidgetName As String
    ''' <summary>
    ''' Init fixes the height for each form factor. SetOrientation sets the width again on each
    ''' rotation change, and every layout rectangle derives from this size.
    ''' </summary>
    Public WidgetRect As System.Drawing.Rectangle
    ''' <summary>
    ''' Holds whichever screen rectangle matched in Init. SetOrientation reads its Width or Height,
    ''' and PopulateMonth compares it to pick thicker appointment outlines.
    ''' </summary>
    Public FormFactor As System.Drawing.Rectangle
    Public WidgetType As String
    Public AutoUpdate As Boolean
    Public AutoUpdateMinutes As Integer
    ''' <summary>
    ''' Rotation the layout was last built for. Update rebuilds the layout whenever
    ''' SystemState.DisplayRotation differs from it.
    ''' </summary>
    Private PrevOrientation As Int32
    Public ResPath As String

    Private offsetleft, offsettop As Integer
    Private tmpScreenNum As Integer
    ''' <summary>
    ''' Day cell rectangles 0 to 42, filled left to right and top to bottom by SetOrientation. Index
    ''' i is column i Mod 7, where 0 is Sunday, and row i \ 7.
    ''' </summary>
    Private CalRects() As Rectangle
    ''' <summary>
    ''' Date shown in each cell, written by PopulateMonth at the same index as CalRects so MouseUp
    ''' can map a tap to a date.
    ''' </summary>
    Private calDates() As DateTime
    ''' <summary>
    ''' menrect2 is the whole widget area that the background fills, and menTitle is the title band
    ''' that holds the month name and the arrow buttons.
    ''' </summary>
    Private menRectBorder, menRect, menrect2, menTitle As Rectangle
    Private btnMonthPrev As Rectangle
    Private btnMonthNext As Rectangle
    ''' <summary>
    ''' Background image, loaded in Init only while it is Nothing, so later Init calls keep the
    ''' first image loaded.
    ''' </summary>
    Private calendarbg As IImage
    
    ' Form factor variables - these must be supported by any widget
    Public WVGAScreen As Rectangle ' Screen 480x800
    ''' <summary>
    ''' Init compares its form factor argument to these rectangles by value, so they must hold the
    ''' host's screen sizes before Init runs.
    ''' </summary>
    Public VGAScreen As Rectangle ' Screen 480x640
    Public QVGAScreen As Rectangle ' Screen 240x320
    Public WQVGAScreen As Rectangle ' Screen 240x400
    Public SquareScreen As Rectangle ' Screen 240x240
    Public HVGAScreen As Rectangle ' Screen 320x480, e.g HTC Touch HD
    ' Menus
    Public MenuCount As Integer ' Number of menu items
    Public MenuTitles() As String
    Public MenuCommands() As String
    Public PopMonth, PopYear As Integer ' Populate Month calendar with this month
    ''' <summary>
    ''' Outlook session opened by Init. PopulateMonth reads its appointment items for every grid
    ''' cell.
    ''' </summary>
    Private oapp As OutlookSession
    
    
    'Variables to be used with the new interface functions
    Private factory As IImagingFactory
    
    
    Public Sub SetWeatherZip()
    End Sub
    
    ''' <summary>
    ''' Each image load sits in a Try with an empty Catch. A missing or unreadable file leaves
    ''' calendarbg as Nothing, and no error reaches the caller.
    ''' </summary>
    Public Sub Init(ByVal ResourcePath As String, ByVal FFactor As System.Drawing.Rectangle)
        ' Reset variables first, these must be reset by the widget:
        oapp = New OutlookSession()
        ' Creates the imaging factory through COM late binding. In this code it only loads the
        ' background image.
        factory = CreateObject("Imaging.ImagingFactory")
        ResPath = ResourcePath
        ' Branches compare whole rectangles, so a match needs equal position and size, not just
        ' equal width. A form factor equal to none of them leaves FormFactor and WidgetRect as
        ' they were.
        If FFactor = QVGAScreen Then
            FormFactor = QVGAScreen
            ' 268 of QVGA's 320 pixel height goes to the widget. The width set here is replaced by
            ' SetOrientation with the side that is horizontal at the current rotation.
            WidgetRect.Height = 268
            WidgetRect.Width = QVGAScreen.Width
            Try

                ' Skipping the load when an image exists means a repeat Init with another form
                ' factor keeps the first background.
                If calendarbg Is Nothing Then
                    factory.CreateImageFromFile(ResourcePath & "calbg_qvga.png", calendarbg)
                End If
            Catch ex As Exception

            End Try
        ElseIf FFactor = VGAScreen Then
            FormFactor = VGAScreen
            WidgetRect.Height = 536
            WidgetRect.Width = VGAScreen.Width

            Try

                If calendarbg Is Nothing Then
                    factory.CreateImageFromFile(ResourcePath & "calbg_vga.png", calendarbg)
                End If
            Catch ex As Exception

            End Try
        ElseIf FFactor = HVGAScreen Then
            FormFactor = HVGAScreen
            WidgetRect.Height = 400
            WidgetRect.Width = HVGAScreen.Width
            Try

                If calendarbg Is Nothing Then
                    ' HVGA and WQVGA reuse the VGA background and Square reuses the QVGA one.
                    ' IImage.Draw scales the image to menrect2, so any of them fills the widget.
                    factory.CreateImageFromFile(ResourcePath & "calbg_vga.png", calendarbg)
                End If
            Catch ex As Exception

            End Try
        ElseIf FFactor = WVGAScreen Then
            FormFactor = WVGAScreen
            WidgetRect.Height = 696
            WidgetRect.Width = WVGAScreen.Width
            Try
                If calendarbg Is Nothing Then
                    factory.CreateImageFromFile(ResourcePath & "calbg_wvga.png", calendarbg)
                End If
            Catch ex As Exception
            End Try
        ElseIf FFactor = WQVGAScreen Then
            FormFactor = WQVGAScreen
            WidgetRect.Height = 328
            ' WQVGA takes a fixed width of 240 instead of reading the screen rectangle.
            WidgetRect.Width = 240
            Try
                If calendarbg Is Nothing Then factory.CreateImageFromFile(ResourcePath & "calbg_vga.png", calendarbg)
            Catch ex As Exception

            End Try
        ElseIf FFactor = SquareScreen Then
            FormFactor = SquareScreen
            WidgetRect.Height = 250
            WidgetRect.Width = SquareScreen.Width
            Try
                If calendarbg Is Nothing Then factory.CreateImageFromFile(ResourcePath & "calbg_qvga.png", calendarbg)
            Catch ex As Exception

            End Try
        End If
        ' Builds the layout now so the rectangles exist before the first Update or MouseUp.
        SetOrientation()
        ' Starts on the current month. MouseUp changes these values, and Update passes them to
        ' PopulateMonth.
        PopMonth = Now.Month : PopYear = Now.Year
        PrevOrientation = -99 ' Ensure that the calendar is write by initialising to a different value from current setting e.g. use -99
    End Sub
    
    ''' <summary>
    ''' Lays the widget out for the current rotation: the width of the screen as it is turned, the title
    ''' band with the arrows at its ends, a row for the weekday names, then the cells seven a row from
    ''' Sunday in six rows; the 43rd cell starts a seventh row below the widget and is not seen.
    ''' </summary>
    Private Sub SetOrientation()
        ' At rotation 0 the widget spans the form factor's width, and any other rotation uses its
        ' height as the width. The widget height stays as Init set it.
        If SystemState.DisplayRotation = 0 Then
            WidgetRect.Width = FormFactor.Width
        Else
            WidgetRect.Width = FormFactor.Height
        End If
        ' The background is drawn through IImage.Draw, so it is in RECT form.
        menrect2 = New Rectangle(0, 0, WidgetRect.Width, WidgetRect.Height)
        ' The title band is one eighth of the widget height. Each arrow button is a square of that
        ' height at one end of the band.
        menTitle = New Rectangle(0, 0, WidgetRect.Width, WidgetRect.Height \ 8)
        btnMonthPrev = New Rectangle(0, 0, menTitle.Height, menTitle.Height)
        btnMonthNext = New Rectangle(menTitle.Width - menTitle.Height, 0, menTitle.Height, menTitle.Height)
        ' Half a title height below the band is left for the weekday names that Update draws at
        ' menTitle.Bottom. At QVGA, 240 by 268: band 268 \ 8 = 33, grid top 33 + 16 = 49, cells
        ' 240 \ 7 = 34 wide and (268 - 49) \ 6 = 36 high.
        Dim gridTop As Integer = menTitle.Bottom + menTitle.Height \ 2
        Dim cellWidth As Integer = WidgetRect.Width \ 7
        Dim cellHeight As Integer = (WidgetRect.Height - gridTop) \ 6
        ' ReDim without Preserve replaces both arrays. calDates holds default dates until the next
        ' PopulateMonth fills it.
        ReDim CalRects(42)
        ReDim calDates(42)
        For i As Integer = 0 To 42
            ' Integer division can leave up to six pixels unused at the right edge. At QVGA, 240 -
            ' 7 * 34 = 2.
            CalRects(i) = New Rectangle((i Mod 7) * cellWidth, gridTop + (i \ 7) * cellHeight, cellWidth, cellHeight)
        Next
        ' Recording the rotation keeps Update from rebuilding the layout on every frame.
        PrevOrientation = SystemState.DisplayRotation
    End Sub

    ''' <summary>
    ''' The background is drawn through hdc before any text is drawn through tmpGfx. Then come the
    ''' outlined month title, the weekday row and the day grid from PopulateMonth.
    ''' </summary>
    Public Sub Update(ByRef tmpGfx As System.Drawing.Graphics, ByRef hdc As IntPtr)
        ' A rotation change rebuilds the layout before drawing. So does the -99 that Init leaves,
        ' which forces a rebuild on the first frame.
        If PrevOrientation <> SystemState.DisplayRotation Then
            SetOrientation()
            ' This forces all controls to recalculate their coordinates
            ' Draw the standard stuff
        End If
        
        ' Any exception while drawing ends the frame silently in the outer empty Catch, leaving
        ' whatever was drawn so far.
        Try
            offsetleft = 0 : offsettop = 0
            calendarbg.Draw(hdc, menrect2, IntPtr.Zero)
            ' The title comes from the first day of PopMonth and PopYear, as the full month name
            ' and the four digit year in the current culture.
            Dim UpdateTitle As New DateTime(PopYear, PopMonth, 1)
            Dim strTitle As String = UpdateTitle.ToString("MMMM yyyy")
            ' Centers the title across the band. The Double from / is rounded when it is stored in
            ' the Integer.
            Dim startX As Integer = ((menTitle.Width / 2) - (tmpGfx.MeasureString(strTitle, New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold)).Width / 2)) + menTitle.X
            Dim startY As Integer
            ' Rotations 0 and 90 center the text on a quarter of the band height. Larger rotation
            ' values put it 2 pixels below the widget top.
            If SystemState.DisplayRotation <= 90 Then
                startY = ((menTitle.Height / 4) - (tmpGfx.MeasureString(strTitle, New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold)).Height / 2)) + menTitle.Y
            Else
                startY = menrect2.Y + 2
            End If


            ' Four black copies shifted one pixel down, up, right and left, then a white copy on
            ' top, give the title a black outline.
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold), New SolidBrush(Color.Black), startX, startY + 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold), New SolidBrush(Color.Black), startX, startY - 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold), New SolidBrush(Color.Black), startX + 1, startY)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold), New SolidBrush(Color.Black), startX - 1, startY)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 11, FontStyle.Bold), New SolidBrush(Color.White), startX, startY)

            
            ' Weekday names sit just under the title band. Each is centered in its column using
            ' the width of cell 0, which every cell shares.
            startY = menTitle.Bottom
            strTitle = "Sun"
            startX = (CalRects(0).Width / 2) - (tmpGfx.MeasureString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold)).Width / 2)
            ' Two black copies one pixel below and above, then the green text, give each name a
            ' dark edge above and below.
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(0).X + startX, startY + 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(0).X + startX, startY - 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.FromArgb(119, 177, 20)), CalRects(0).X + startX, startY)

            strTitle = "Mon"
            startX = (CalRects(0).Width / 2) - (tmpGfx.MeasureString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold)).Width / 2)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(1).X + startX, startY + 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(1).X + startX, startY - 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.FromArgb(119, 177, 20)), CalRects(1).X + startX, startY)

            strTitle = "Tue"
            startX = (CalRects(0).Width / 2) - (tmpGfx.MeasureString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold)).Width / 2)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(2).X + startX, startY + 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(2).X + startX, startY - 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.FromArgb(119, 177, 20)), CalRects(2).X + startX, startY)

            strTitle = "Wed"
            startX = (CalRects(0).Width / 2) - (tmpGfx.MeasureString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold)).Width / 2)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(3).X + startX, startY + 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(3).X + startX, startY - 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.FromArgb(119, 177, 20)), CalRects(3).X + startX, startY)

            strTitle = "Thu"
            startX = (CalRects(0).Width / 2) - (tmpGfx.MeasureString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold)).Width / 2)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(4).X + startX, startY + 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(4).X + startX, startY - 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.FromArgb(119, 177, 20)), CalRects(4).X + startX, startY)

            strTitle = "Fri"
            startX = (CalRects(0).Width / 2) - (tmpGfx.MeasureString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold)).Width / 2)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(5).X + startX, startY + 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(5).X + startX, startY - 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.FromArgb(119, 177, 20)), CalRects(5).X + startX, startY)

            strTitle = "Sat"
            startX = (CalRects(0).Width / 2) - (tmpGfx.MeasureString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold)).Width / 2)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(6).X + startX, startY + 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(6).X + startX, startY - 1)
            tmpGfx.DrawString(strTitle, New Font(FontFamily.GenericSansSerif, 9, FontStyle.Bold), New SolidBrush(Color.FromArgb(119, 177, 20)), CalRects(6).X + startX, startY)


            ' Finally call populate month
            PopulateMonth(tmpGfx, PopMonth, PopYear)

            Try
                ' Runs pending finalizers and a collection after every frame. Its own empty Catch
                ' keeps a failure here from reaching the outer one.
                GC.WaitForPendingFinalizers()
                GC.Collect()
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub
    
    ''' <summary>
    ''' Arrow taps step PopMonth and PopYear, and a tap on a day cell opens the device calendar on
    ''' that cell's date. Nothing is redrawn here, so a new month appears on the next Update.
    ''' </summary>
    Public Sub MouseUp(ByVal x As Integer, ByVal y As Integer)
        ' A 1 by 1 rectangle stands for the tap so IntersectsWith can test it. Adjacent cells only
        ' touch at edges and IntersectsWith needs overlap, so at most one cell matches.
        Dim pt as Drawing.Rectangle = New Drawing.Rectangle(x, y, 1, 1)
        If pt.IntersectsWith(btnMonthNext) Then
            ' Next Month
            If PopMonth = 12 Then
                ' December wraps to January of the next year. The previous-month arrow below wraps
                ' January back to December of the previous year.
                PopMonth = 1 : PopYear += 1
            Else
                PopMonth += 1
            End If
        ElseIf pt.IntersectsWith(btnMonthPrev) Then
            ' Prev Month
            If PopMonth = 1 Then
                PopMonth = 12 : PopYear -= 1
            Else
                PopMonth -= 1
            End If
        End If
        ' Cells 0 to 41, the six rows drawn, are tested. calDates still holds the grid from the last
        ' Update, so a tap right after an arrow press maps to the previously drawn dates until the
        ' next redraw.
        For i As Integer = 0 To 41
            If pt.IntersectsWith(CalRects(i)) Then
                ' Builds a command line that ends with the date as year, two digit month and two
                ' digit day. For example, month 3 and day 7 add 0307 after the year.
                Dim strDate As String = "\Windows\Calendar.exe -vd -d" & calDates(i).Year.ToString
                If calDates(i).Month < 10 Then
                    strDate = strDate & "0" & calDates(i).Month.ToString
                Else
                    strDate = strDate & calDates(i).Month.ToString
                End If
                If calDates(i).Day < 10 Then
                    strDate = strDate & "0" & calDates(i).Day.ToString
                Else
                    strDate = strDate & calDates(i).Day.ToString
                End If
                ' Starts the command line built above for the matched cell.
                Shell(strDate)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Draws 43 day numbers starting from the Sunday on or before the first of Mnth in yr, marks
    ''' days with appointments, and saves each cell's date in calDates. Mnth and yr are ByVal and
    ''' are reused as the month and year of the date being drawn.
    ''' </summary>
    Public Sub PopulateMonth(ByRef tmpGfx As Graphics, ByVal Mnth As Integer, ByVal yr As Integer)
        Try
            Dim currday As DateTime
            Dim CurrentMonth As Boolean = False
            Dim intCurrDay As Integer = 1
            currday = New DateTime(yr, Mnth, 1)
            Dim dayWidth, dayHeight, i As Integer
            Dim appCalendar As Appointment
            Dim AppointmentsOnDay As Boolean
            ' If the first is not a Sunday, the walk starts in the previous month and steps back
            ' from its last day to a Sunday. If the first is a Wednesday and the previous month
            ' has 30 days, the walk goes 30th Tuesday, 29th Monday, 28th Sunday, so cells 0 to 2
            ' show 28 to 30.
            If currday.DayOfWeek <> DayOfWeek.Sunday Then
                ' Start from last Sunday of the prev month
                If Mnth = 1 Then
                    Mnth = 12 : yr = yr - 1
                Else
                    Mnth = Mnth - 1
                End If
                intCurrDay = DateTime.DaysInMonth(yr, Mnth)
                currday = New DateTime(yr, Mnth, intCurrDay)
                Do Until currday.DayOfWeek = DayOfWeek.Sunday
                    intCurrDay = intCurrDay - 1
                    currday = New DateTime(yr, Mnth, intCurrDay)
                Loop
            End If
            ' Cell 42 gets a date and is drawn too, although MouseUp tests only cells 0 to 41.
            For i = 0 To 42
                ' CurrentMonth turns on at the first day 1 reached and off at the next one, so
                ' only Mnth's own days count as current. When the month starts on a Sunday, cell 0
                ' is day 1 and the flag is set at once.
                If currday.Day = 1 And CurrentMonth = False Then
                    CurrentMonth = True
                Else
                    If CurrentMonth = True And currday.Day = 1 Then
                        CurrentMonth = False
                    End If
                End If
                ' The size measured with the regular 10 point font centers every style of the
                ' number in its cell.
                dayWidth = tmpGfx.MeasureString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Regular)).Width
                dayHeight = tmpGfx.MeasureString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Regular)).Height
                ' Scan events
                AppointmentsOnDay = False
                ' Every appointment item is scanned for every cell, so one grid makes 43 passes
                ' over the list. The first match ends the scan for that cell.
                For Each appCalendar In oapp.Appointments.Items
                    ' Only appointments that start on this date, or that recur, reach the pattern
                    ' test. A non-recurring one on this date is marked through the NoRecurrence
                    ' case.
                    If currday = appCalendar.Start.Date Or appCalendar.IsRecurring Then
                        ' Check recurrence
                        Select Case appCalendar.RecurrencePattern.RecurrenceType
                            ' Daily marks any day between the pattern's start and end dates.
                            Case RecurrenceType.Daily
                                If currday.Date >= appCalendar.RecurrencePattern.PatternStartDate And currday.Date <= appCalendar.RecurrencePattern.PatternEndDate Then
                                    AppointmentsOnDay = True
                                    ' Exit For leaves the For Each over appointments, not the
                                    ' outer loop over cells.
                                    Exit For
                                End If
                            ' MonthByNumber and YearByNumber cases are empty and never mark a day.
                            ' Visual Basic cases do not fall through to the next case.
                            Case RecurrenceType.MonthByNumber
                            Case RecurrenceType.Monthly
                                ' Monthly marks a day with the same day of month as the pattern
                                ' start, inside the pattern range.
                                If currday.Day = appCalendar.RecurrencePattern.PatternStartDate.Day And (currday.Date >= appCalendar.RecurrencePattern.PatternStartDate And currday.Date <= appCalendar.RecurrencePattern.PatternEndDate) Then
                                    AppointmentsOnDay = True
                                    Exit For
                                End If
                            Case RecurrenceType.NoRecurrence
                                AppointmentsOnDay = True
                                Exit For
                            Case RecurrenceType.Weekly
                                ' Weekly compares only the weekday of the pattern start date,
                                ' inside the pattern range.
                                If (currday.DayOfWeek = appCalendar.RecurrencePattern.PatternStartDate.DayOfWeek) And (currday.Date >= appCalendar.RecurrencePattern.PatternStartDate And currday.Date <= appCalendar.RecurrencePattern.PatternEndDate) Then
                                    AppointmentsOnDay = True
                                    Exit For
                                End If
                            Case RecurrenceType.YearByNumber

                            Case RecurrenceType.Yearly
                                ' Yearly: same month and day as the pattern start, inside the
                                ' pattern range.
                                If currday.Month = appCalendar.RecurrencePattern.PatternStartDate.Month And currday.Day = appCalendar.RecurrencePattern.PatternStartDate.Day And (currday.Date >= appCalendar.RecurrencePattern.PatternStartDate And currday.Date <= appCalendar.RecurrencePattern.PatternEndDate) Then
                                    AppointmentsOnDay = True
                                    Exit For
                                End If

                        End Select
                    End If
                Next
                ' Start drawing dates
                If CurrentMonth = True Then
                    ' Today is bold green over a black copy 3 pixels down and right. With
                    ' appointments, red copies at 1 pixel offsets, and also at 2 on VGA and WVGA,
                    ' add a red outline.
                    If currday.Day = Now.Day And currday.Month = Now.Month And currday.Year = Now.Year Then
                        ' Today
                        If AppointmentsOnDay = True Then
                            ' Draw with red border
                            tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(i).X + 3 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + 3 + (CalRects(i).Height / 2) - (dayHeight / 2))
                            tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Red), CalRects(i).X + 1 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + 1 + (CalRects(i).Height / 2) - (dayHeight / 2))
                            tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Red), CalRects(i).X - 1 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y - 1 + (CalRects(i).Height / 2) - (dayHeight / 2))
                            If FormFactor = VGAScreen Or FormFactor = WVGAScreen Then
                                tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Red), CalRects(i).X + 2 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + 2 + (CalRects(i).Height / 2) - (dayHeight / 2))
                                tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Red), CalRects(i).X - 2 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y - 2 + (CalRects(i).Height / 2) - (dayHeight / 2))
                            End If
                        Else
                            ' Draw with black border
                            tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(i).X + 3 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + 3 + (CalRects(i).Height / 2) - (dayHeight / 2))
                        End If
                        ' Draw today text
                        tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.FromArgb(119, 177, 20)), CalRects(i).X + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + (CalRects(i).Height / 2) - (dayHeight / 2))
                    Else
                        ' An ordinary date in the current month
                        If AppointmentsOnDay = True Then
                            ' Draw with red border
                            tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(i).X + 3 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + 3 + (CalRects(i).Height / 2) - (dayHeight / 2))
                            tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Red), CalRects(i).X + 1 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + 1 + (CalRects(i).Height / 2) - (dayHeight / 2))
                            tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Red), CalRects(i).X - 1 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y - 1 + (CalRects(i).Height / 2) - (dayHeight / 2))
                            If FormFactor = VGAScreen Or FormFactor = WVGAScreen Then
                                tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Red), CalRects(i).X + 2 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + 2 + (CalRects(i).Height / 2) - (dayHeight / 2))
                                tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Red), CalRects(i).X - 2 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y - 2 + (CalRects(i).Height / 2) - (dayHeight / 2))
                            End If
                        Else
                            ' Draw with black border
                            tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(i).X + 3 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + 3 + (CalRects(i).Height / 2) - (dayHeight / 2))
                        End If
                        ' Other days of the shown month are bold white over the same shadow and
                        ' red marks.
                        tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.White), CalRects(i).X + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + (CalRects(i).Height / 2) - (dayHeight / 2))
                    End If
                Else
                    If AppointmentsOnDay = True Then
                        ' Draw with red border
                        tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(i).X + 3 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + 3 + (CalRects(i).Height / 2) - (dayHeight / 2))
                        tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Red), CalRects(i).X + 1 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + 1 + (CalRects(i).Height / 2) - (dayHeight / 2))
                        tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Red), CalRects(i).X - 1 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y - 1 + (CalRects(i).Height / 2) - (dayHeight / 2))
                        If FormFactor = VGAScreen Or FormFactor = WVGAScreen Then
                            tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Red), CalRects(i).X + 2 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + 2 + (CalRects(i).Height / 2) - (dayHeight / 2))
                            tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Red), CalRects(i).X - 2 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y - 2 + (CalRects(i).Height / 2) - (dayHeight / 2))
                        End If
                    Else
                        ' Draw with black border
                        tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Bold), New SolidBrush(Color.Black), CalRects(i).X + 3 + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + 3 + (CalRects(i).Height / 2) - (dayHeight / 2))
                    End If
                    ' Days of the previous or next month are regular dark gray over the same
                    ' shadow and red marks as in-month days.
                    tmpGfx.DrawString(currday.Day.ToString, New Font(FontFamily.GenericSansSerif, 10, FontStyle.Regular), New SolidBrush(Color.DarkGray), CalRects(i).X + (CalRects(i).Width / 2) - (dayWidth / 2), CalRects(i).Y + (CalRects(i).Height / 2) - (dayHeight / 2))
                End If
                ' Finally add date to array
                calDates(i) = currday
                ' After the last day of the date's month, the walk moves to day 1 of the next
                ' month, and December wraps into January of the next year. Day 30 of a 30-day
                ' month is followed by day 1.
                If currday.Day = DateTime.DaysInMonth(yr, Mnth) Then
                    intCurrDay = 1
                    If Mnth = 12 Then
                        Mnth = 1 : yr += 1
                    Else
                        Mnth += 1
                    End If
                Else
                    intCurrDay += 1
                End If
                ' The date is rebuilt from day, month and year instead of by adding a day, so
                ' intCurrDay, Mnth and yr must stay in step.
                currday = New DateTime(yr, Mnth, intCurrDay)
            Next
        Catch ex As Exception

        End Try
    End Sub

End Class
