Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Un4seen.Bass

''' <summary>
''' The jobs of Form4, driven as the program runs them: the form is shown in the build's output
''' folder, its public methods are called and its controls' events raised, and its labels are read.
''' </summary>
<TestFixture, Apartment(ApartmentState.STA)>
Public Class Form4Tests
    Private form As Form4
    ''' <summary>
    ''' The back colour expected of the playing row and of a row under the mouse.
    ''' </summary>
    Private ReadOnly highlight As Color = Color.FromArgb(20, 80, 104)

    <SetUp>
    Public Sub ShowForm()
        form = New Form4
        form.Show()
        ' Lets the form's first paints and timer ticks run before the test starts.
        Pump(100)
    End Sub

    <TearDown>
    Public Sub CloseForm()
        ' Some tests close the form themselves, and closing it again once disposed would throw.
        If Not form.IsDisposed Then form.Close()
    End Sub

    <Test>
    Public Sub Start_ShowsTheTrackListAndNoTrack()
        ' Rows come back in the order of pnlTracklist's controls, so this also checks the list's
        ' order.
        Assert.That(Rows.Select(Function(r) r.Text), [Is].EqualTo({"Placeholder - Square dance", "Placeholder - Impulse", "Placeholder - Sine stream", "Placeholder - Triangle tide"}))
        Assert.That(Text("lblNowPlaying"), [Is].EqualTo("No track selected"))
        Assert.That(Text("lblPlayTime"), [Is].EqualTo("00:00"))
        Assert.That(Find(Of Label)("lblPlayTime").Font, [Is].SameAs(CustomFonts.LCD40))
        Assert.That(Rows(0).Font, [Is].SameAs(CustomFonts.GameGirl6pt))
        Assert.That(Find(Of PictureBox)("ImageTop").Image, [Is].Not.Null)
        Assert.That(Bass.BASS_Start(), [Is].True, "audio initialised")
    End Sub

    <Test>
    Public Sub ClickingARow_PlaysTheModuleWithItsDetails()
        ClickRow(1)
        Dim nowPlaying = Find(Of Label)("lblNowPlaying")
        Assert.That(nowPlaying.Text, [Is].EqualTo("Placeholder - Impulse"))
        ' The label is centred in pnlPlayer; Within(1) allows for a pixel lost when an odd
        ' difference is halved.
        Assert.That(nowPlaying.Left, [Is].EqualTo((Find(Of Panel)("pnlPlayer").Width - nowPlaying.Width) / 2).Within(1))
        Assert.That(Text("lblFormat"), [Is].EqualTo("IT"))
        Assert.That(Text("lblNumChannels"), [Is].EqualTo("4ch"))
        Assert.That(Text("lblDuration"), [Is].EqualTo("0:08"))
        Assert.That(Text("lblTrackNumber"), [Is].EqualTo("track 2/4"))
        ' The trackbar counts whole seconds, so its maximum matches the 0:08 duration.
        Assert.That(Find(Of TrackBar)("TrackBar1").Maximum, [Is].EqualTo(8))
        Assert.That(Rows(1).BackColor, [Is].EqualTo(highlight))
        ' Channel's position moves with a stopwatch, so 1.1 seconds of pumping puts it past the
        ' first second.
        Pump(1100)
        Assert.That(form.GetTimeElapsed(), [Is].EqualTo("00:01"))
    End Sub

    <Test>
    Public Sub PlayingAStream_ShowsNoChannelsAndNoOrder()
        form.PlaySong(2)
        Pump(200)
        Assert.That(Text("lblFormat"), [Is].EqualTo("MP3"))
        Assert.That(Text("lblNumChannels"), [Is].EqualTo("-"))
        Assert.That(Text("lblDuration"), [Is].EqualTo("0:05"))
        Assert.That(Text("lblOrder"), [Is].Empty)
    End Sub

    <Test>
    Public Sub PlayTime_CountsAndTheLastSongIsFollowedByTheFirst()
        ClickRow(3)
        Pump(2100)
        ' Channel.FromStream keeps the file's own rate, and the label changes only on timer ticks,
        ' so after 2.1 seconds 1 or 2 may show.
        Assert.That(Text("lblPlayTime"), Does.Match("^00:0[12]$"), "tide.ogg, at 22050 Hz, plays at its own rate")
        Dim clock = Stopwatch.StartNew
        ' Waits at most six seconds for the song to reach its end, where Channel.Position stops at
        ' Length, and the form to move on.
        While Text("lblNowPlaying") = "Placeholder - Triangle tide" And clock.ElapsedMilliseconds < 6000
            Pump(50)
        End While
        Assert.That(Text("lblNowPlaying"), [Is].EqualTo("Placeholder - Square dance"))
        Assert.That(Text("lblTrackNumber"), [Is].EqualTo("track 1/4"))
    End Sub

    <Test>
    Public Sub Playback_MovesTheTrackbarAndTheOrder()
        form.PlaySong(0)
        Pump(2300)
        Assert.That(Find(Of TrackBar)("TrackBar1").Value, [Is].EqualTo(2))
        ' A module's order comes from the order and row that Channel records per 512-frame block.
        Assert.That(Text("lblOrder"), [Is].EqualTo("order 1/3"))
    End Sub

    <Test>
    Public Sub Scroller_RunsRightToLeftAndWraps()
        WithNumberedStrips(
            Sub()
                form.PlaySong(0)
                Dim scroller = Find(Of PictureBox)("imgScroller")
                ' 3000 paints, each giving the text's left edge, or the width when none of the
                ' text shows.
                Dim edges = Enumerable.Range(0, 3000).Select(Function(i) ScrollerEdge(scroller)).ToList
                Dim first = edges.FindIndex(Function(x) x < scroller.Width)
                ' The first paint where text shows must have it within 20 pixels of the right
                ' edge.
                Assert.That(edges(first), [Is].GreaterThan(scroller.Width - 20), "enters at the right")
                ' One pixel a paint: an edge first seen at width - 5 must be at width - 105 a
                ' hundred paints later.
                Assert.That(edges(first + 100), [Is].EqualTo(edges(first) - 100), "one pixel a paint, leftward")
                ' From the first paint where the text touches x = 0, the next paint where nothing
                ' shows marks it gone.
                Dim gone = edges.FindIndex(edges.IndexOf(0), Function(x) x = scroller.Width)
                Assert.That(gone, [Is].GreaterThan(0), "the text leaves at the left")
                ' Within 20 paints of leaving, the text must appear again in the rightmost 20
                ' pixels.
                Assert.That(edges.Skip(gone).Take(20).Any(Function(x) x > scroller.Width - 20 And x < scroller.Width), "and comes in again at the right")
            End Sub)
    End Sub

    <Test>
    Public Sub LevelMeters_GrowOutwardWhilePlaying()
        form.PlaySong(1)
        ' Lets the timers run so the meters draw levels of the playing module.
        Pump(300)
        Dim meter = Find(Of PictureBox)("PictureBox1")
        Dim playing = Snapshot(meter)
        ' Ticks sit at y = 15: left ticks at x 170 then 160, growing leftward, right ticks at 187
        ' then 197, growing rightward.
        Assert.That(playing.GetPixel(170, 15).ToArgb, [Is].EqualTo(Color.White.ToArgb), "first left tick")
        Assert.That(playing.GetPixel(160, 15).ToArgb, [Is].EqualTo(Color.White.ToArgb), "second left tick")
        Assert.That(playing.GetPixel(187, 15).ToArgb, [Is].EqualTo(Color.White.ToArgb), "first right tick")
        Assert.That(playing.GetPixel(197, 15).ToArgb, [Is].EqualTo(Color.White.ToArgb), "second right tick")
        Raise(Find(Of PictureBox)("imgStop"), "OnClick", EventArgs.Empty)
        Assert.That(Snapshot(meter).GetPixel(170, 15).ToArgb, [Is].Not.EqualTo(Color.White.ToArgb), "no ticks when stopped")
    End Sub

    <Test>
    Public Sub NextAndPrevious_WrapAroundTheList()
        ' The private songHandle field is read through reflection to keep the handles of the songs
        ' left.
        Dim songHandle = GetType(Form4).GetField("songHandle", BindingFlags.NonPublic Or BindingFlags.Instance)
        ClickRow(3)
        Dim stream = songHandle.GetValue(form)
        Raise(Find(Of PictureBox)("imgNext"), "OnClick", EventArgs.Empty)
        Assert.That(Text("lblNowPlaying"), [Is].EqualTo("Placeholder - Square dance"))
        Dim [module] = songHandle.GetValue(form)
        Raise(Find(Of PictureBox)("imgPrevious"), "OnClick", EventArgs.Empty)
        Assert.That(Text("lblNowPlaying"), [Is].EqualTo("Placeholder - Triangle tide"))
        Assert.That({Bass.BASS_ChannelGetLength(stream), Bass.BASS_ChannelGetLength([module])}, [Is].EqualTo({-1L, -1L}), "the songs left are freed")
    End Sub

    <Test>
    Public Sub StopResets_AndPlayRestartsTheSong()
        ClickRow(1)
        Pump(1200)
        Raise(Find(Of PictureBox)("imgStop"), "OnClick", EventArgs.Empty)
        Assert.That(Text("lblPlayTime"), [Is].EqualTo("00:00"))
        Pump(1100)
        Assert.That(Text("lblPlayTime"), [Is].EqualTo("00:00"))
        Assert.That(Find(Of TrackBar)("TrackBar1").Value, [Is].EqualTo(0))
        Raise(Find(Of PictureBox)("imgPlayPause"), "OnClick", EventArgs.Empty)
        Assert.That(Text("lblNowPlaying"), [Is].EqualTo("Placeholder - Impulse"))
        Pump(1100)
        Assert.That(form.GetTimeElapsed(), [Is].EqualTo("00:01"))
    End Sub

    <Test>
    Public Sub TransportButtons_ShowTheirHoverImages()
        For Each name In {"imgPrevious", "imgPlayPause", "imgStop", "imgNext"}
            Dim button = Find(Of PictureBox)(name)
            Dim normal = button.Image
            Raise(button, "OnMouseEnter", EventArgs.Empty)
            Assert.That(button.Image, [Is].Not.SameAs(normal), name)
            Raise(button, "OnMouseLeave", EventArgs.Empty)
            Assert.That(button.Image, [Is].SameAs(normal), name)
        Next
    End Sub

    <Test>
    Public Sub Trackbar_SeeksToTheChosenSecond()
        form.PlaySong(0)
        Dim trackbar = Find(Of TrackBar)("TrackBar1")
        ' Setting Value raises no Scroll event, so OnScroll is raised by hand to seek.
        trackbar.Value = 4
        Raise(trackbar, "OnScroll", EventArgs.Empty)
        ' The seek must show as 00:04 at once, before any tick.
        Assert.That(form.GetTimeElapsed(), [Is].EqualTo("00:04"))
        Pump(100)
        Assert.That(Text("lblOrder"), [Is].EqualTo("order 2/3"))
        form.PlaySong(3)
        trackbar.Value = 1
        Raise(trackbar, "OnScroll", EventArgs.Empty)
        Pump(1100)
        ' In Channel's bytes, second 1 at 22050 Hz is 88200; 1.1 s later it adds floor(1.1 *
        ' 22050) * 4 = 97020, giving 185220, which is 2.1 s.
        Assert.That(form.GetTimeElapsed(), [Is].EqualTo("00:02"), "a 22050 Hz stream goes on at its own rate")
    End Sub

    <Test>
    Public Sub TrackListHover_KeepsOnlyThePlayingRowHighlighted()
        ' The row handlers are called directly with the row as sender, as the events would call
        ' them.
        form.lblSong_MouseEnter(Rows(2), EventArgs.Empty)
        Assert.That(Rows(2).BackColor, [Is].EqualTo(highlight))
        form.lblSong_MouseLeave(Rows(2), EventArgs.Empty)
        Assert.That(Rows(2).BackColor, [Is].EqualTo(Color.Transparent))
        ClickRow(0)
        form.lblSong_MouseEnter(Rows(0), EventArgs.Empty)
        form.lblSong_MouseLeave(Rows(0), EventArgs.Empty)
        Assert.That(Rows(0).BackColor, [Is].EqualTo(highlight))
    End Sub

    <Test>
    Public Sub Escape_ShowsTheCreditsWithTheirTuneAndStopsTheClock()
        ClickRow(0)
        Pump(3100)
        Dim shown = Text("lblPlayTime")
        Raise(form, "OnKeyDown", New KeyEventArgs(Keys.Escape))
        ' The credits hide all three panels and show the scroller and a 776-pixel-wide picture
        ' panel in BottomPanel.
        Assert.That(Find(Of Panel)("pnlTracklist").Visible Or Find(Of Panel)("pnlPlayer").Visible Or Find(Of Panel)("pnlButtons").Visible, [Is].False)
        Assert.That(Find(Of PictureBox)("imgScroller").Visible, [Is].True)
        Assert.That(Find(Of Panel)("BottomPanel").Controls.OfType(Of Panel).Any(Function(p) p.Visible And p.BackgroundImage IsNot Nothing And p.Width = 776))
        Pump(1300)
        ' After 1.3 seconds the credits tune, endtune.it, reports its four orders.
        Assert.That(Text("lblOrder"), [Is].EqualTo("order 0/4"), "endtune.it, with four orders, plays")
        ' The time label must not have moved since Escape, pressed after 3.1 seconds of play.
        Assert.That(Text("lblPlayTime"), [Is].EqualTo(shown), "the one-second timer is stopped")
    End Sub

    <Test>
    Public Sub SecondEscape_FadesOutAndExits()
        form.PlaySong(0)
        Raise(form, "OnKeyDown", New KeyEventArgs(Keys.Escape))
        ' A second Escape starts a fade: opacity must drop below 0.9 within 300 ms.
        Raise(form, "OnKeyDown", New KeyEventArgs(Keys.Escape))
        Pump(300)
        Assert.That(form.Opacity, [Is].LessThan(0.9))
        Dim clock = Stopwatch.StartNew
        While Not form.IsDisposed And clock.ElapsedMilliseconds < 3000
            Pump(50)
        End While
        Assert.That(form.IsDisposed, [Is].True)
        Assert.That(Bass.BASS_Start(), [Is].False, "audio freed")
    End Sub

    <Test>
    Public Sub Closing_FreesTheAudio()
        form.PlaySong(0)
        form.Close()
        Assert.That(Bass.BASS_Start(), [Is].False)
    End Sub

    <Test>
    Public Sub AMissingSongFile_IsReported()
        Dim music = Path.Combine(Application.StartupPath, "data", "music")
        For Each file In {"impulse.it", "endtune.it"}
            ' Both module files are moved aside so that opening them fails; Finally puts them back
            ' for later tests.
            IO.File.Move(Path.Combine(music, file), Path.Combine(music, file & ".away"))
        Next
        Try
            Dim message = MessageOf(Sub() form.PlaySong(1))
            ' BASS_MusicLoad gives BASS_ERROR_FILEOPEN when the file can't be read; PlaySong's
            ' message names the full path, Credits' the relative one.
            Assert.That(message, [Is].EqualTo("Error: BASS_ERROR_FILEOPEN while attempting to open file:" & vbCrLf & Application.StartupPath & "\data\music\impulse.it"))
            Assert.That(MessageOf(Sub() form.Credits()), [Is].EqualTo("Error: BASS_ERROR_FILEOPEN while attempting to open file:" & vbCrLf & "data/music/endtune.it"))
        Finally
            For Each file In {"impulse.it", "endtune.it"}
                IO.File.Move(Path.Combine(music, file & ".away"), Path.Combine(music, file))
            Next
        End Try
    End Sub

    <Test>
    Public Sub BitmapText_CutsEachCharacterFromItsFontStrip()
        WithNumberedStrips(
            Sub()
                Dim text = form.BitmapText(Form4.BitmapFont.Kromasky, "a-9")
                Assert.That(text.Size, [Is].EqualTo(New Size(48, 16)))
                ' x = 8, 24 and 40 are the centres of the three 16-pixel cells; each red value is
                ' the strip cell that character was cut from.
                Assert.That({text.GetPixel(8, 8).R, text.GetPixel(24, 8).R, text.GetPixel(40, 8).R}, [Is].EqualTo({33, 6, 25}))
                Assert.That(form.BitmapText(Form4.BitmapFont.Digifont, "-").GetPixel(8, 8).R, [Is].EqualTo(12))
                ' A character with no cell in the font throws KeyNotFoundException.
                Assert.Throws(Of KeyNotFoundException)(Sub() form.BitmapText(Form4.BitmapFont.Digifont, "|"))
            End Sub)
    End Sub

    Private Function Find(Of T As Control)(name As String) As T
        ' Searches the whole control tree; Single throws unless exactly one control has the name.
        Return form.Controls.Find(name, True).Single()
    End Function

    Private Function Text(name As String) As String
        Return Find(Of Control)(name).Text
    End Function

    Private Function Rows() As LinkLabel()
        Return Find(Of Panel)("pnlTracklist").Controls.OfType(Of LinkLabel).ToArray
    End Function

    Private Sub ClickRow(index As Integer)
        ' A left click at (5, 5) on the row, passed to the form's click handler.
        form.lblSong_Click(Rows(index), New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
    End Sub

    ''' <summary>Runs the message loop, so that the timers tick, for the given milliseconds.</summary>
    Private Shared Sub Pump(milliseconds As Integer)
        Dim clock = Stopwatch.StartNew
        While clock.ElapsedMilliseconds < milliseconds
            ' DoEvents lets pending messages and timer ticks run; Sleep keeps the loop from
            ' spinning the processor.
            Application.DoEvents()
            Thread.Sleep(5)
        End While
    End Sub

    ''' <summary>Raises a control's event through its protected On... method, as a click or a key does.</summary>
    Private Shared Sub Raise(target As Control, method As String, args As EventArgs)
        ' The method is looked up by the runtime type of args, so OnKeyDown is found for
        ' KeyEventArgs and OnClick for EventArgs.
        target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {args.GetType}, Nothing).Invoke(target, {args})
    End Sub

    ''' <summary>Paints the control into a bitmap, as the screen would show it.</summary>
    Private Shared Function Snapshot(control As Control) As Bitmap
        Dim bmp As New Bitmap(control.Width, control.Height)
        ' DrawToBitmap runs the control's paint, so each snapshot is one more paint.
        control.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
        Return bmp
    End Function

    ''' <summary>Paints imgScroller once and returns the left edge of the scroller's text, drawn from
    ''' numbered strips, or the scroller's width when none of it shows.</summary>
    Private Shared Function ScrollerEdge(scroller As Control) As Integer
        Using bmp = Snapshot(scroller)
            For x = 0 To bmp.Width - 1
                ' Row 8 runs through the middle of the 16-pixel glyphs; a fully opaque pixel with
                ' no green or blue is strip colour.
                Dim pixel = bmp.GetPixel(x, 8)
                If pixel.A = 255 And pixel.G = 0 And pixel.B = 0 Then Return x
            Next
        End Using
        Return scroller.Width
    End Function

    ''' <summary>Runs the action with font strips whose cell i is filled with the colour (i, 0, 0)
    ''' in place of the blank ones, so that each glyph that is cut can be told.</summary>
    Private Shared Sub WithNumberedStrips(action As Action)
        Dim strips = {"data/kromasky_16x16.png", "data/digifont_16x16.png"}
        For Each strip In strips
            ' The real strips are kept as .blank copies, overwriting any left from before, and
            ' restored in Finally.
            IO.File.Copy(strip, strip & ".blank", True)
            ' 59 cells of 16 by 16 pixels, cell i filled with red i, so a glyph's red value tells
            ' its cell.
            Using cells As New Bitmap(59 * 16, 16)
                Using g = Graphics.FromImage(cells)
                    For i = 0 To 58
                        Using b As New SolidBrush(Color.FromArgb(i, 0, 0))
                            g.FillRectangle(b, i * 16, 0, 16, 16)
                        End Using
                    Next
                End Using
                cells.Save(strip)
            End Using
        Next
        Try
            action()
        Finally
            For Each strip In strips
                IO.File.Copy(strip & ".blank", strip, True)
                IO.File.Delete(strip & ".blank")
            Next
        End Try
    End Sub

    ''' <summary>Runs the action and returns the text of the message box that it shows, which is
    ''' then closed, so that no modal box holds the run.</summary>
    Private Shared Function MessageOf(action As Action) As String
        Dim message As String = Nothing
        Dim closer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler closer.Tick,
            Sub()
                ' The modal box runs its own message loop, in which this timer still ticks; the
                ' box is found by its type name and its text read from its private field.
                For Each box In Application.OpenForms.OfType(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList
                    message = box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
                    box.Close()
                Next
            End Sub
        closer.Start()
        action()
        closer.Stop()
        Return message
    End Function
End Class
