' Runs a music-disk player window: it lists songs from an XML playlist, plays tracker modules and
' MP3/OGG streams through the BASS library, and draws a bitmap-font scroller and a stereo level
' meter with raw GDI blits. Form4_Load loads graphics and the XML, initialises BASS and starts two
' timers: a one-second playTimer that updates the elapsed time and advances at the end of a track,
' and a 10 ms displayTimer that refreshes the order label and trackbar and repaints the scroller
' and meter. PlaySong starts playlist tracks: it frees the previous handle, finds the song by its
' 1-based order attribute, sets songHandle, fmt, bmpScrollText and scrollerX, and clears
' blnStopped, which the timers and paint handlers check before touching the channel. Escape first
' swaps the player for a credits panel with its own tune, and a second Escape fades window and
' sound out and exits.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Un4seen.Bass
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Xml
Imports System.Drawing.Text
Imports System.Threading
Imports System.Timers

Public Class Form4
    ''' <summary>
    ''' BASS channel handle of the current track; 0 (Nothing for Integer) means no channel, which is
    ''' what the "songHandle = Nothing" tests across the form check.
    ''' </summary>
    Dim songHandle As Integer
    ''' <summary>
    ''' Length of the current channel in bytes, compared against the play position by playTimer_Tick
    ''' to detect the end of a track.
    ''' </summary>
    Dim bytelen As Long
    Dim vol As Integer = 100
    Dim xmlSongs As XmlDocument
    Dim playlist As XmlNodeList
    Dim intFirstVisible As Integer = 0
    ''' <summary>
    ''' Zero-based playlist position of the current song; PlaySong turns it into the 1-based order
    ''' attribute of the XML.
    ''' </summary>
    Dim intOrder As Integer = 0
    ''' <summary>
    ''' True while nothing is playing; the paint handlers, timers and GetTimeElapsed skip channel
    ''' queries while it is set.
    ''' </summary>
    Dim blnStopped As Boolean = True
    Dim blnPaused As Boolean = False
    ''' <summary>
    ''' Chooses whether displayTimer_Elapsed queries module order positions; only MusicModule does.
    ''' </summary>
    Dim fmt As FileFormat = FileFormat.None
    Dim intSongCount As Integer = 0
    Dim bmpBackMouseOut As Bitmap = Image.FromFile("data/gfx/button-back_mouseout.png")
    Dim bmpBackMouseOver As Bitmap = Image.FromFile("data/gfx/button-back_mouseover.png")
    Dim bmpStopMouseOut As Bitmap = Image.FromFile("data/gfx/button-stop_mouseout.png")
    Dim bmpStopMouseOver As Bitmap = Image.FromFile("data/gfx/button-stop_mouseover.png")
    Dim bmpPlayMouseOut As Bitmap = Image.FromFile("data/gfx/button-play_mouseout.png")
    Dim bmpPlayMouseOver As Bitmap = Image.FromFile("data/gfx/button-play_mouseover.png")
    Dim bmpFwdMouseOut As Bitmap = Image.FromFile("data/gfx/button-forward_mouseout.png")
    Dim bmpFwdMouseOver As Bitmap = Image.FromFile("data/gfx/button-forward_mouseover.png")
    ''' <summary>
    ''' Left edge of the scroller text in imgScroller, decremented by one pixel on each imgScroller
    ''' paint.
    ''' </summary>
    Dim scrollerX As Integer
    Dim bmpScrollText As Bitmap
    Dim bmpVisible As Bitmap
    Dim rgb As Integer = 0
    Dim intColorCycling = 1

    ''' <summary>
    ''' Scratch GDI handles shared by both paint handlers; each is valid only inside a single blit
    ''' sequence and released before the handler returns.
    ''' </summary>
    Dim tgt As IntPtr
    Dim src As IntPtr
    Dim orig As IntPtr
    Dim pnew As IntPtr
    Dim bmpGDI As IntPtr

    Enum FileFormat
        MusicModule         'protracker / soundtracker / fasttracker modules
        MusicStream         'mp3/ ogg streams
        None
    End Enum

    Dim playTimer As New BASSTimer()
    Dim fadeTimer As New BASSTimer()
    Dim outro As Boolean = False

    ''' <summary>
    ''' Sets up graphics, fonts, the level-meter tick and the playlist before starting BASS and the
    ''' timers, so the first timer tick already finds playlist and labels in place.
    ''' </summary>
    Private Sub Form4_Load(sender As Object, e As EventArgs) Handles MyBase.Load


        BassNet.Registration("registered.user@mail.example", "YOUR-REGISTRATION-KEY")

        ' User painting, painting only in WM_PAINT and double buffering together keep the constant
        ' 10 ms repaints from flickering.
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)

        Me.Icon = New Icon("vortex.ico")
        outro = False
        ImageTop.Image = Image.FromFile("data/gfx/top_logo.png")
        BottomPanel.BackgroundImage = Image.FromFile("data/gfx/bottom_gradient1.png")
        pnlButtons.BackgroundImage = Image.FromFile("data/gfx/bottom_gradient2.png")
        pnlTracklist.BackgroundImage = Image.FromFile("data/gfx/frame_tracklist.png")
        pnlPlayer.BackgroundImage = Image.FromFile("data/gfx/frame_player.png")
        imgPrevious.Image = bmpBackMouseOut
        imgPlayPause.Image = bmpPlayMouseOut
        imgStop.Image = bmpStopMouseOut
        imgNext.Image = bmpFwdMouseOut
        Dim fnt As Font = CustomFonts.GameGirl6pt
        lblNowPlaying.Font = fnt
        lblFormat.Font = fnt
        lblNumChannels.Font = fnt
        lblDuration.Font = fnt
        lblTrackNumber.Font = fnt
        lblOrder.Font = fnt
        lblFormat.Text = "-"
        lblNumChannels.Text = "-"
        lblDuration.Text = "-"
        lblTrackNumber.Text = ""
        lblOrder.Text = ""
        lblNowPlaying.Text = "No track selected"
        ' Centres by the label's current width, so it has to run after Text is set; PlaySong
        ' repeats it for each new title.
        lblNowPlaying.Left = (pnlPlayer.Width - lblNowPlaying.Width) / 2   'Center the string
        lblPlayTime.Font = CustomFonts.LCD40
        PictureBox1.Image = Image.FromFile("data/gfx/trackbar_foregr.png")
        ' The tick is 10x10 with an 8-pixel white bar at x=1, leaving a one-pixel transparent
        ' column on each side that later blits fill with the meter's background colour, giving
        ' visible gaps between ticks.
        Dim bmp As Bitmap = New Bitmap(10, 10)
        Dim g As Graphics = Graphics.FromImage(bmp)
        With g
            .FillRectangle(Brushes.White, New RectangleF(1, 0, 8, 10))
        End With
        bmpLevelTick = bmp.Clone
        bmp.Dispose()
        xmlSongs = New XmlDocument

        ' The XML must contain song elements with author, title, file and comment children and an
        ' order attribute, which DisplaySongs and PlaySong read.
        xmlSongs.Load("data/songdata.xml")

        playlist = xmlSongs.GetElementsByTagName("song")

        ' Builds the first page of up to 14 track links before audio is initialised; listing does
        ' not need BASS.
        DisplaySongs(0)

        ' Device -1 selects the default output at 44100 Hz; on failure the BASS error code is
        ' shown and the form is asked to close.
        If Not Bass.BASS_Init(-1, 44100, BASSInit.BASS_DEVICE_DEFAULT, 0, Nothing) Then
            MsgBox("BASS failed initialization: " & Bass.BASS_ErrorGetCode.ToString)
            Me.Close()
        End If

        If Not Bass.BASS_Start() Then
            MsgBox("BASS failed startup: " & Bass.BASS_ErrorGetCode.ToString)
            Me.Close()
        End If

        ' Once a second is enough for the mm:ss display and the end-of-track check.
        playTimer.Interval = 1000
        AddHandler playTimer.Tick, AddressOf playTimer_Tick
        playTimer.Start()

        Dim displayTimer As System.Timers.Timer
        displayTimer = New System.Timers.Timer
        displayTimer.Interval = 10
        ' With SynchronizingObject set, Elapsed runs on the UI thread, so the handler can touch
        ' controls. Every 10 ms it invalidates imgScroller and PictureBox1, and each imgScroller paint
        ' moves the scroller one pixel.
        displayTimer.SynchronizingObject = imgScroller
        AddHandler displayTimer.Elapsed, AddressOf displayTimer_Elapsed
        displayTimer.Enabled = True
        GC.KeepAlive(displayTimer)

    End Sub

    Dim bmpLevelTick As Bitmap
    ''' <summary>
    ''' Draws the scroll text one pixel further left per paint; once the whole bitmap has left the
    ''' left edge it restarts at the form's width, e.g. a 1600-pixel text wraps after scrollerX
    ''' falls below -1600.
    ''' </summary>
    Private Sub imgScroller_Paint(sender As Object, e As PaintEventArgs) Handles imgScroller.Paint

        ' Comparison binds tighter than Not, so this reads (songHandle <> 0) and (not stopped);
        ' And evaluates both sides.
        If Not songHandle = Nothing And Not blnStopped Then
            'update scroller, from right to left
            scrollerX -= 1
            If scrollerX < 0 - bmpScrollText.Width Then
                scrollerX = Me.Width
            End If

            ' The compatible memory DC holds the GDI bitmap so BitBlt can copy it straight onto
            ' the control's HDC.
            tgt = e.Graphics.GetHdc()
            src = GDI.CreateCompatibleDC(tgt)
            bmpGDI = bmpScrollText.GetHbitmap(Color.Black)
            orig = GDI.SelectObject(src, bmpGDI)
            ' Blits one 16-pixel-high strip, matching the 16x16 font cells and imgScroller's height.
            ' GetHbitmap fills transparent pixels with black because BitBlt copies no alpha.
            GDI.BitBlt(tgt, scrollerX, 0, bmpScrollText.Width, 16, src, 0, 0, GDI.TernaryRasterOperations.SRCCOPY)
            ' The original bitmap has to be selected back before the GDI bitmap from GetHbitmap
            ' can be deleted; SelectObject returns that bitmap, so pnew is the handle to free.
            pnew = GDI.SelectObject(src, orig)
            GDI.DeleteObject(pnew)
            GDI.DeleteDC(src)
            ' ReleaseHdc must follow every GetHdc before e.Graphics is used again or the paint
            ' ends.
            e.Graphics.ReleaseHdc(tgt)
        End If
    End Sub

    ''' <summary>
    ''' Draws a stereo meter of 10-pixel ticks: left-channel ticks grow leftward from x=166,
    ''' right-channel ticks grow rightward from x=183.
    ''' </summary>
    Private Sub PictureBox1_Paint(sender As Object, e As PaintEventArgs) Handles PictureBox1.Paint
        If Not songHandle = Nothing And Not blnStopped Then
            Dim levelLeft As Integer
            Dim levelRight As Integer
            ' BASS packs the left level in the low 16 bits and the right in the high 16 bits, each
            ' from 0 to 32768.
            Dim level As Integer = Bass.BASS_ChannelGetLevel(songHandle)
            'get the levels in stereo
            levelLeft = Utils.LowWord32(level) / 2048
            levelRight = Utils.HighWord32(level) / 2048

            ' A level of 0 draws nothing; otherwise the loop 0 To level draws level+1 ticks, e.g.
            ' level 3 gives ticks at x = 166, 156, 146 and 136.
            If levelLeft > 0 And levelLeft < 32 Then
                For i As Integer = 0 To levelLeft
                    tgt = e.Graphics.GetHdc()
                    src = GDI.CreateCompatibleDC(tgt)
                    ' Transparent pixels of the tick become this colour, which is how the gaps
                    ' between ticks are painted.
                    bmpGDI = bmpLevelTick.GetHbitmap(Color.FromArgb(56, 119, 152))
                    orig = GDI.SelectObject(src, bmpGDI)
                    GDI.BitBlt(tgt, 176 - ((i + 1) * 10), 10, bmpLevelTick.Width, bmpLevelTick.Height, src, 0, 0, GDI.TernaryRasterOperations.SRCCOPY)
                    pnew = GDI.SelectObject(src, orig)
                    GDI.DeleteObject(pnew)
                    GDI.DeleteDC(src)
                    e.Graphics.ReleaseHdc(tgt)
                Next
            End If
            If levelRight > 0 And levelRight < 32 Then
                For i As Integer = 0 To levelRight
                    tgt = e.Graphics.GetHdc()
                    src = GDI.CreateCompatibleDC(tgt)
                    bmpGDI = bmpLevelTick.GetHbitmap(Color.FromArgb(56, 119, 152))
                    orig = GDI.SelectObject(src, bmpGDI)
                    ' Right-channel ticks start at 183 and step +10, e.g. i = 0, 1, 2 gives 183,
                    ' 193 and 203.
                    GDI.BitBlt(tgt, 183 + (i * 10), 10, bmpLevelTick.Width, bmpLevelTick.Height, src, 0, 0, GDI.TernaryRasterOperations.SRCCOPY)
                    pnew = GDI.SelectObject(src, orig)
                    GDI.DeleteObject(pnew)
                    GDI.DeleteDC(src)
                    e.Graphics.ReleaseHdc(tgt)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the track list with up to 14 links for playlist items intFirst to intFirst+13, one
    ''' row every 10 pixels from y=3; indexes past the end of the playlist are skipped.
    ''' </summary>
    Public Sub DisplaySongs(intFirst As Integer)
        Dim n As XmlNode
        Dim c As Integer = 0
        Dim lng As LinkLabel
        Dim strText As String
        pnlTracklist.Controls.Clear()
        For i As Integer = intFirst To intFirst + 13
            If Not i >= playlist.Count Then
                n = playlist.Item(i)
                lng = New LinkLabel
                ' Link text is "author - title", the same form PlaySong writes into lblNowPlaying,
                ' which ResetTracklistColors compares against.
                strText = n("author").InnerText + " - " + n("title").InnerText

                lng.Text = strText
                lng.Font = CustomFonts.GameGirl6pt
                lng.LinkColor = Color.White
                lng.ActiveLinkColor = Color.DeepSkyBlue
                lng.LinkBehavior = LinkBehavior.NeverUnderline
                lng.BackColor = Color.Transparent
                lng.Height = 11
                lng.Width = 350
                ' The row's Y position is the only place the row number is kept; the click and
                ' leave handlers recover it with (y - 3) / 10.
                lng.Location = New Point(4, c * 10 + 3)
                c += 1
                AddHandler lng.MouseClick, New MouseEventHandler(AddressOf lblSong_Click)
                AddHandler lng.MouseEnter, New EventHandler(AddressOf lblSong_MouseEnter)
                AddHandler lng.MouseLeave, New EventHandler(AddressOf lblSong_MouseLeave)
                pnlTracklist.Controls.Add(lng)
            End If
        Next
        ' Counts only the links created on this page, and PlaySong shows it as the total in "track
        ' n/total".
        intSongCount = c
    End Sub

    ''' <summary>
    ''' Turns the clicked row back into an index: a link at y=53 gives (53-3)/10 = 5, so PlaySong(5)
    ''' plays order 6; the index is the row within the page, so it equals the playlist index when
    ''' the page starts at 0.
    ''' </summary>
    Public Sub lblSong_Click(sender As Object, e As MouseEventArgs)
        Dim y As Integer = sender.Location.Y
        intOrder = (y - 3) / 10
        PlaySong(intOrder)
    End Sub

    Public Sub lblSong_MouseEnter(sender As Object, e As EventArgs)
        Dim lbl As LinkLabel
        lbl = sender
        lbl.BackColor = Color.FromArgb(20, 80, 104)
        lbl.Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Keeps the highlight on the row of the current song while a channel exists, so leaving that
    ''' row does not clear its marker.
    ''' </summary>
    Public Sub lblSong_MouseLeave(sender As Object, e As EventArgs)
        Dim lbl As LinkLabel
        lbl = sender
        Dim y As Integer = sender.Location.Y
        Dim highlight As Integer = (y - 3) / 10
        If highlight = intOrder And Not songHandle = Nothing Then
            lbl.BackColor = Color.FromArgb(20, 80, 104)
        Else
            lbl.BackColor = Color.Transparent
        End If
    End Sub
    ''' <summary>
    ''' Marks the playing song by matching link text to lblNowPlaying, so it must run after that
    ''' label is updated; every link with the same text is highlighted.
    ''' </summary>
    Public Sub ResetTracklistColors()
        For Each lbl As Control In pnlTracklist.Controls
            ' The cast throws for a control that is not a LinkLabel, and the empty Catch skips
            ' that control.
            Try
                Dim l As LinkLabel
                l = lbl

                l.BackColor = Color.Transparent
                l.LinkColor = Color.White

                If l.Text = lblNowPlaying.Text Then
                    l.BackColor = Color.FromArgb(20, 80, 104)
                    l.LinkColor = Color.LightBlue
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Order of steps: release the old channel, look up and load the new file, fill the info
    ''' labels, build the scroller text, clear blnStopped, then play.
    ''' </summary>
    Public Sub PlaySong(intOrder As Integer)
        Bass.BASS_ChannelStop(songHandle) ' Stop last playing song
        ' The handle type of the previous channel is not tracked, so both free calls are made; the
        ' one that does not match the handle type has nothing to free.
        Bass.BASS_MusicFree(songHandle) ' and free it, whether module or stream
        Bass.BASS_StreamFree(songHandle)
        Dim fileText As String
        Dim node As XmlNode
        ' The order attribute is 1-based, so intOrder 0 selects song[@order='1'].
        node = xmlSongs.SelectSingleNode("/songs/song[@order='" + (intOrder + 1).ToString + "']")
        fileText = Application.StartupPath + "\data\music\" + node("file").InnerText
        Dim splitString() = Split(fileText, ".")
        ' Takes the text after the last dot, lowercased, e.g. "tune.Final.XM" gives "xm"; the
        ' Select below uses it to choose module or stream loading.
        Dim ext = LCase(splitString(UBound(splitString)))
        lblNowPlaying.Text = node("author").InnerText + " - " + node("title").InnerText
        lblNowPlaying.Left = (pnlPlayer.Width - lblNowPlaying.Width) / 2   'Center the string
        ResetTracklistColors()
        lblPlayTime.Text = "00:00"
        Dim fl As Integer
        ' The same flag sum is passed to both loaders; the credits tune in Credits uses this sum
        ' without 524288.
        fl = 1024 + 32768 + 131072 + 524288
        Select Case ext
            Case "xm", "it"
                songHandle = Bass.BASS_MusicLoad(fileText, 0, 0, fl, 44100)
                fmt = FileFormat.MusicModule
            Case "mp3", "ogg"
                songHandle = Bass.BASS_StreamCreateFile(fileText, 0, 0, fl)
                fmt = FileFormat.MusicStream
            Case Else
                ' Any other extension leaves songHandle 0, so the error box below reports it and
                ' playback state stays unchanged.
                songHandle = Nothing
                fmt = FileFormat.None
        End Select

        If songHandle = Nothing Then
            MsgBox("Error: " + Bass.BASS_ErrorGetCode().ToString() + " while attempting to open file:" + vbCrLf + fileText)
        Else
            lblFormat.Text = UCase(ext)
            If fmt = FileFormat.MusicModule Then
                ' Probes attributes 257 upward until BASS returns -1, starting with i = 1, so the
                ' count includes slot 256 unprobed; e.g. 257 and 258 valid and 259 returning -1
                ' gives "3ch".
                Dim i As Integer = 1
                While Bass.BASS_MusicGetAttribute(songHandle, 256 + i) <> -1
                    i += 1
                End While
                lblNumChannels.Text = i.ToString + "ch"
            Else
                lblNumChannels.Text = "-"
            End If

            lblTrackNumber.Text = "track " + (intOrder + 1).ToString + "/" + intSongCount.ToString
            lblOrder.Text = ""
            bytelen = Bass.BASS_ChannelGetLength(songHandle)
            ' Bytes are converted to seconds and rounded to an Integer, e.g. 185.4 s gives ts =
            ' 185.
            Dim ts As Integer = Bass.BASS_ChannelBytes2Seconds(songHandle, bytelen)
            Dim m As Integer = Math.Floor(ts / 60)
            Dim min As String = m.ToString
            ' For ts = 185, m = 3 and s = 5, padded to "3:05"; minutes are not padded.
            Dim s As Integer = ts - m * 60
            Dim sec As String = s.ToString
            If Len(sec) < 2 Then
                sec = "0" & sec
            End If
            lblDuration.Text = min & ":" & sec
            TrackBar1.Minimum = 0
            ' The trackbar runs in whole seconds, matching the seconds value displayTimer_Elapsed
            ' writes and TrackBar1_Scroll seeks to.
            TrackBar1.Maximum = ts
            TrackBar1.Value = 0
            Dim strScroller As String = node("comment").InnerText
            bmpScrollText = BitmapText(BitmapFont.Kromasky, strScroller)
            ' Starting at the form's width puts the text just off the right edge, so it scrolls in
            ' from the right.
            scrollerX = Me.Width
            ' Cleared only after the scroll bitmap exists, because imgScroller_Paint reads
            ' bmpScrollText as soon as this is False.
            blnStopped = False

            ' Frequency -1, volume -1 and pan -101 leave those settings as they are.
            Bass.BASS_ChannelSetAttributes(songHandle, -1, -1, -101)
            Bass.BASS_ChannelPlay(songHandle, False)
        End If
    End Sub
    Enum BitmapFont
        Digifont
        Kromasky
    End Enum
    ''' <summary>
    ''' Builds a bitmap of len*16 by 16 pixels by copying one 16x16 cell per character from a
    ''' single-row font sheet; characters are uppercased first, and any character not in the map
    ''' makes the dictionary lookup throw.
    ''' </summary>
    Public Function BitmapText(fontFace As BitmapFont, strText As String) As Bitmap
        'returns the passed string as bitmap
        Dim w As Integer = 0
        Dim h As Integer = 0
        Dim fontpath As String = ""
        Dim strMap() As String = {}
        Select Case fontFace
            Case BitmapFont.Digifont
                w = 16
                h = 16
                fontpath = "data/digifont_16x16.png"

                strMap = {" ", "!", Chr(34), "©", "*", "%", "'", "(", ")", "_", "+", ",", "-", ".", "/", "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", ":", ";", "<", "=", ">", "?", "@", "A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"}
            Case BitmapFont.Kromasky
                w = 16
                h = 16
                fontpath = "data/kromasky_16x16.png"
                ' The sheet's cell order differs between the two fonts, so each has its own map;
                ' in this one "A" is entry 33, at x = 33*16 = 528.
                strMap = {" ", "!", Chr(34), "©", "*", "%", "-", "'", "(", ")", "_", "+", ",", "=", ".", "/", "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", ":", ";", "<", "|", ">", "?", "@", "A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"}
        End Select
        Dim charPos As New Dictionary(Of String, Integer)
        For i As Integer = 0 To strMap.Length - 1
            ' Keys must be unique, since Dictionary.Add throws on a repeated key.
            charPos.Add(strMap(i), i * w)
        Next

        Dim bmpGlyph As Bitmap
        ' Premultiplied ARGB keeps the glyph transparency when the cells are drawn side by side.
        Dim bmpText As Bitmap = New Bitmap(Len(strText) * w, h, PixelFormat.Format32bppPArgb)
        Dim bmp As Bitmap = Bitmap.FromFile(fontpath)
        Dim g As Graphics = Graphics.FromImage(bmpText)
        With g
            For x As Integer = 0 To Len(strText) - 1
                Dim c As String = UCase(Mid(strText, x + 1, 1))
                Dim charPosX As Integer = charPos(c)
                ' Copies the glyph's cell; character x lands at x*16 in the output, e.g. the third
                ' character at x = 32.
                bmpGlyph = bmp.Clone(New Rectangle(charPosX, 0, w, h), PixelFormat.DontCare)
                .DrawImage(bmpGlyph, x * w, 0)
                bmpGlyph.Dispose()
            Next
            .Dispose()
        End With
        bmp.Dispose()
        Return bmpText
    End Function

    ''' <summary>
    ''' Formats the play position as mm:ss; the hour part is dropped, e.g. 3725 s gives minutes
    ''' (3725 mod 3600)/60 = 2 and seconds 5, so "02:05".
    ''' </summary>
    Public Function GetTimeElapsed() As String
        If Not blnStopped Then
            Dim eSeconds As Long = CLng(Bass.BASS_ChannelBytes2Seconds(songHandle, Bass.BASS_ChannelGetPosition(songHandle)))
            ' Int truncates before the result is stored, so 125 s gives 2 minutes, not a rounded
            ' value.
            Dim intMinutes As Integer = Int((eSeconds Mod 3600) / 60)
            Dim intSeconds As Integer = CInt(eSeconds Mod 3600 Mod 60)
            Dim strMinutes As String = ""
            Dim strSeconds As String = ""

            If intMinutes < 10 Then
                strMinutes = "0" + intMinutes.ToString
            Else
                strMinutes = intMinutes.ToString
            End If
            If intSeconds < 10 Then
                strSeconds = "0" + intSeconds.ToString
            Else
                strSeconds = intSeconds.ToString
            End If
            Return strMinutes + ":" + strSeconds
        Else
            Return "00:00"
        End If

    End Function

    ''' <summary>
    ''' Going back from the first song wraps to the last playlist entry.
    ''' </summary>
    Private Sub imgPrevious_Click(sender As Object, e As EventArgs) Handles imgPrevious.Click
        intOrder -= 1
        If intOrder < 0 Then intOrder = playlist.Count - 1
        PlaySong(intOrder)
    End Sub

    ''' <summary>
    ''' Going forward past the last playlist entry wraps to 0; the bound is the full XML count, not
    ''' the number of rows shown.
    ''' </summary>
    Private Sub imgNext_Click(sender As Object, e As EventArgs) Handles imgNext.Click
        intOrder += 1
        If intOrder >= playlist.Count Then intOrder = 0
        PlaySong(intOrder)
    End Sub

    Private Sub imgStop_Click(sender As Object, e As EventArgs) Handles imgStop.Click

        ' The channel stays loaded and is rewound to 0; play restarts it through PlaySong, which
        ' reloads the file.
        If Not songHandle = Nothing Then
            Bass.BASS_ChannelStop(songHandle)
            Bass.BASS_ChannelSetPosition(songHandle, 0)
            TrackBar1.Value = 0
            lblPlayTime.Text = "00:00"
            ' Setting fmt to None stops displayTimer_Elapsed from updating the order label.
            fmt = FileFormat.None
            blnStopped = True
        End If
    End Sub

    ''' <summary>
    ''' Restarts the current song from the start by reloading it, whether or not it is already
    ''' playing.
    ''' </summary>
    Private Sub imgPlayPause_Click(sender As Object, e As EventArgs) Handles imgPlayPause.Click
        PlaySong(intOrder)
    End Sub

    ''' <summary>
    ''' Once a second, updates the elapsed time and moves to the next song when the position has
    ''' reached the channel length.
    ''' </summary>
    Private Sub playTimer_Tick(sender As Object, e As EventArgs)
        If Not songHandle = Nothing Then
            lblPlayTime.Text = GetTimeElapsed()
            ' Checking blnStopped stops a track that was stopped and rewound from being taken as
            ' finished.
            If Bass.BASS_ChannelGetPosition(songHandle) >= bytelen And Not blnStopped Then
                PlayNextSong()
            End If
        Else
            lblPlayTime.Text = "00:00"
        End If
    End Sub

    ''' <summary>
    ''' Runs every 10 ms on the UI thread: refreshes the module order label and trackbar, then
    ''' invalidates the scroller and meter so their paint handlers draw the next frame.
    ''' </summary>
    Private Sub displayTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        If fmt = FileFormat.MusicModule Then
            ' The low word of the order position holds the current order, shown against the total
            ' number of orders in the module.
            lblOrder.Text = "order " & Utils.LowWord32(Bass.BASS_MusicGetOrderPosition(songHandle)) & "/" & Bass.BASS_MusicGetOrders(songHandle)
        End If
        If Not songHandle = Nothing And Not blnStopped Then

            If pnlPlayer.Visible = True Then
                Try
                    ' A rounded position can exceed TrackBar1.Maximum, which makes setting Value
                    ' throw; the Catch resets it to 0 in that case.
                    TrackBar1.Value = CInt(Bass.BASS_ChannelBytes2Seconds(songHandle, Bass.BASS_ChannelGetPosition(songHandle)))  'update trackbar
                Catch ex As Exception
                    TrackBar1.Value = 0
                End Try
            End If
        Else
            If pnlPlayer.Visible = True Then
                TrackBar1.Value = 0
            End If
        End If
        ' The meter repaints only while the scroller is shown, so both stop while the credits are
        ' being built.
        If imgScroller.Visible Then
            imgScroller.Invalidate()
            PictureBox1.Invalidate()
        End If
    End Sub


    ''' <summary>
    ''' Same wrap rule as the next button, used by playTimer_Tick when a track ends.
    ''' </summary>
    Public Sub PlayNextSong()
        intOrder += 1
        If intOrder > playlist.Count - 1 Then
            intOrder = 0
        End If
        PlaySong(intOrder)
    End Sub

    Private Sub TrackBar1_Scroll(sender As Object, e As EventArgs) Handles TrackBar1.Scroll
        If Not songHandle = Nothing Then
            ' Volume drops to 0 during the seek and is set to 100 after it, muting the jump.
            Bass.BASS_ChannelSetAttributes(songHandle, -1, 0, -101)
            ' The trackbar value is in seconds, as set from ts in PlaySong.
            Bass.BASS_ChannelSetPosition(songHandle, CSng(TrackBar1.Value))
            Bass.BASS_ChannelSetAttributes(songHandle, -1, 100, -101)
        End If
        GetTimeElapsed()
    End Sub

    Private Sub imgPrevious_MouseEnter(sender As Object, e As EventArgs) Handles imgPrevious.MouseEnter
        imgPrevious.Image = bmpBackMouseOver
    End Sub

    Private Sub imgStop_MouseEnter(sender As Object, e As EventArgs) Handles imgStop.MouseEnter
        imgStop.Image = bmpStopMouseOver
    End Sub

    Private Sub imgPlayPause_MouseEnter(sender As Object, e As EventArgs) Handles imgPlayPause.MouseEnter
        imgPlayPause.Image = bmpPlayMouseOver
    End Sub

    Private Sub imgNext_MouseEnter(sender As Object, e As EventArgs) Handles imgNext.MouseEnter
        imgNext.Image = bmpFwdMouseOver
    End Sub

    Private Sub imgPrevious_MouseLeave(sender As Object, e As EventArgs) Handles imgPrevious.MouseLeave
        imgPrevious.Image = bmpBackMouseOut
    End Sub

    Private Sub imgStop_MouseLeave(sender As Object, e As EventArgs) Handles imgStop.MouseLeave
        imgStop.Image = bmpStopMouseOut
    End Sub

    Private Sub imgPlayPause_MouseLeave(sender As Object, e As EventArgs) Handles imgPlayPause.MouseLeave
        imgPlayPause.Image = bmpPlayMouseOut
    End Sub

    Private Sub imgNext_MouseLeave(sender As Object, e As EventArgs) Handles imgNext.MouseLeave
        imgNext.Image = bmpFwdMouseOut
    End Sub

    ''' <summary>
    ''' The first Escape shows the credits; a later Escape starts the fade-out, once, while a
    ''' channel exists and the fade is not already running.
    ''' </summary>
    Private Sub Form4_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Escape Then
            If outro Then
                If Not songHandle = Nothing And Not fadeTimer.Enabled Then
                    imgScroller.Visible = False
                    ' Opacity starts just below 1 and fadeTimer_Tick lowers it by 0.01 per tick.
                    Me.Opacity = 0.99
                    fadeTimer.Interval = 10
                    ' The handler is attached only here, behind the fadeTimer.Enabled test, so the
                    ' fade is not started twice while it runs.
                    AddHandler fadeTimer.Tick, AddressOf fadeTimer_Tick
                    fadeTimer.Start()
                End If
            Else
                Credits()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stops the channel and releases BASS when the window closes by any route.
    ''' </summary>
    Private Sub Form4_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Not songHandle = Nothing Then
            Bass.BASS_ChannelStop(songHandle) ' Stop last playing song
        End If
        Bass.BASS_Free()
    End Sub

    ''' <summary>
    ''' Each 10 ms tick lowers opacity by 0.01 and volume by 1, so from 0.99 and 100 both reach
    ''' about zero after roughly 99 ticks; then BASS is released and the application exits.
    ''' </summary>
    Private Sub fadeTimer_Tick(sender As Object, e As EventArgs)
        If Not Me.Opacity <= 0 Then
            Me.Opacity = Me.Opacity - 0.01
            Refresh()
            vol -= 1
            Bass.BASS_ChannelSetAttributes(songHandle, 44100, vol, -101)
        Else
            fadeTimer.Stop()
            Bass.BASS_ChannelStop(songHandle) ' Stop last playing song
            Bass.BASS_Free()
            Application.Exit()
        End If
    End Sub
    ''' <summary>
    ''' Built in code by Credits and drawn by pnlCredits_Paint.
    ''' </summary>
    Dim pnlCredits As New Panel
    ''' <summary>
    ''' Sets outro so the next Escape fades out, hides the player panels, adds a 776x146 credits
    ''' panel centred in BottomPanel, and plays the credits tune with its own scroll text.
    ''' </summary>
    Public Sub Credits()
        outro = True

        pnlTracklist.Visible = False
        pnlButtons.Visible = False
        pnlPlayer.Visible = False
        imgScroller.Visible = False
        pnlCredits.Width = 776
        pnlCredits.Height = 146
        pnlCredits.BackgroundImage = Image.FromFile("data/gfx/frame_credits.png")
        pnlCredits.Top = 0
        ' Centres horizontally, e.g. a BottomPanel 800 wide gives Left = 12.
        pnlCredits.Left = (BottomPanel.Width - pnlCredits.Width) / 2   'Center the panel
        AddHandler pnlCredits.Paint, New PaintEventHandler(AddressOf pnlCredits_Paint)
        BottomPanel.Controls.Add(pnlCredits)
        imgScroller.Visible = True
        ' imgScroller is brought above pnlCredits so the scroller still draws on top.
        imgScroller.BringToFront()
        ' Stopping playTimer keeps the end of the credits tune from calling PlayNextSong.
        playTimer.Stop()
        Dim fil = "data/music/endtune.it"
        Bass.BASS_ChannelStop(songHandle) ' Stop last playing song
        Dim fl As Integer
        fl = 1024 + 32768 + 131072
        songHandle = Bass.BASS_MusicLoad(fil, 0, 0, fl, 44100)
        ' MusicModule keeps displayTimer_Elapsed updating the order label for this tune.
        fmt = FileFormat.MusicModule
        If songHandle = Nothing Then
            MsgBox("Error: " + Bass.BASS_ErrorGetCode().ToString() + " while attempting to open file:" + vbCrLf + fil)
            Exit Sub
        End If
        Dim strCredits As String
        strCredits = "Thanks for checking out our musicdisk, and keep a lookout for more in the future! Greets and respect to: Pixel Ghosts + Trackerz.example + Orbit + Zenith + Lowfield + Nodes + Fizzbit + Bytewave + The Radio revival project. The tune which you are hearing now has been arranged by Quartz, based on parts of a previously released tune by Pixelduke."
        bmpScrollText = BitmapText(BitmapFont.Kromasky, strCredits)
        ' Restarting the scroller from the right edge and clearing blnStopped lets the scroller
        ' and meter draw the credits text.
        scrollerX = Me.Width
        blnStopped = False
        ' 44100 sets the frequency explicitly; -1 and -101 leave volume and pan as they are.
        Bass.BASS_ChannelSetAttributes(songHandle, 44100, -1, -101)
        Bass.BASS_ChannelPlay(songHandle, False)
    End Sub

    ''' <summary>
    ''' Redraws every credit line on each paint at fixed y positions, headings in the shared font
    ''' and names in a 12-pixel Arial created and disposed per paint.
    ''' </summary>
    Private Sub pnlCredits_Paint(sender As Object, e As PaintEventArgs)
        Dim nameFont = New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel)
        Dim headingFont = CustomFonts.GameGirl6pt
        DisplayLabel("Code", headingFont, Brushes.White, 4, pnlCredits)
        DisplayLabel("Quartz", nameFont, Brushes.White, 14, pnlCredits)
        DisplayLabel("Graphics", headingFont, Brushes.LightBlue, 38, pnlCredits)
        DisplayLabel("Lumen", nameFont, Brushes.White, 48, pnlCredits)
        DisplayLabel("Misc support", headingFont, Brushes.LightBlue, 72, pnlCredits)
        DisplayLabel("Pixelduke", nameFont, Brushes.White, 82, pnlCredits)
        DisplayLabel("Music", headingFont, Brushes.LightBlue, 106, pnlCredits)
        DisplayLabel("Quartz, Rvd, Pixelduke, Tidal and Zorn of Vortex Sound Crew", nameFont, Brushes.White, 116, pnlCredits)
        DisplayLabel("and guests Lumen, Kestrel and Wobbler", nameFont, Brushes.White, 128, pnlCredits)
        nameFont.Dispose()
    End Sub

    ''' <summary>
    ''' Draws text centred horizontally on parent: first a black copy offset one pixel right and
    ''' down as a shadow, then the text in foreColor; e.g. parent width 776 and text width 100 put
    ''' the shadow at x=339 and the text at x=338.
    ''' </summary>
    Public Sub DisplayLabel(text As String, font As Font, foreColor As Brush, yPos As Integer, parent As Control)
        'directly renders the passed string to an object's graphics
        Dim g As Graphics = parent.CreateGraphics()
        Dim stringLength As Integer = g.MeasureString(text, font).ToSize.Width
        g.TextRenderingHint = TextRenderingHint.AntiAlias

        g.DrawString(text, font, Brushes.Black, (parent.Width - stringLength) / 2 + 1, yPos + 1)
        g.DrawString(text, font, foreColor, (parent.Width - stringLength) / 2, yPos)
        g.Dispose()

    End Sub

End Class
