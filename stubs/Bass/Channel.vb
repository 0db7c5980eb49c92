' Stands in for a BASS.NET channel: a song decoded whole into 16-bit stereo, XM and IT modules
' through libopenmpt, MP3 through NLayer and OGG through NVorbis, of which its length and the peaks
' of each block are kept. No sound goes out: while it plays, the position advances with the clock.
Imports System.Runtime.InteropServices
Imports NLayer
Imports NVorbis

Friend Class Channel
    ''' <summary>Frames a block: peaks, and a module's order and row, are kept per block.</summary>
    Private Const BlockFrames As Integer = 512

    Public ReadOnly Rate As Integer
    Public ReadOnly ModuleChannels As Integer
    Public ReadOnly Orders As Integer
    Public Volume As Integer = 100
    Private ReadOnly frames As Long
    ''' <summary>Per block, the right peak in the high word and the left peak in the low word.</summary>
    Private ReadOnly peaks As New List(Of Integer)
    Private ReadOnly orderRows As Integer()
    Private speed As Integer
    Private startPosition As Long
    Private ReadOnly clock As New Stopwatch

    Private Sub New(rate As Integer, samples As Short(), Optional moduleChannels As Integer = 0, Optional orders As Integer = 0, Optional orderRows As Integer() = Nothing)
        Me.Rate = rate
        speed = rate
        frames = samples.Length \ 2
        For block = 0 To (frames - 1) \ BlockFrames
            Dim left, right As Integer
            For i = block * BlockFrames To Math.Min(frames, (block + 1) * BlockFrames) - 1
                left = Math.Max(left, Math.Abs(CInt(samples(2 * i))))
                right = Math.Max(right, Math.Abs(CInt(samples(2 * i + 1))))
            Next
            peaks.Add(right << 16 Or left)
        Next
        Me.ModuleChannels = moduleChannels
        Me.Orders = orders
        Me.orderRows = orderRows
    End Sub

    ''' <summary>Bytes of 16-bit stereo.</summary>
    Public ReadOnly Property Length As Long
        Get
            Return frames * 4
        End Get
    End Property

    ''' <summary>Where playback is, in bytes; reaching the end stops the channel there.</summary>
    Public Function Position() As Long
        If Not clock.IsRunning Then Return startPosition
        Dim pos = startPosition + CLng(Math.Floor(clock.Elapsed.TotalSeconds * speed)) * 4
        If pos < Length Then Return pos
        clock.Reset()
        startPosition = Length
        Return Length
    End Function

    Public Sub Play(restart As Boolean)
        If restart Then startPosition = 0
        If Not clock.IsRunning Then clock.Restart()
    End Sub

    Public Sub [Stop]()
        startPosition = Position()
        clock.Reset()
    End Sub

    Public Sub SetPosition(bytes As Long)
        startPosition = Math.Max(0, Math.Min(Length, bytes - bytes Mod 4))
        If clock.IsRunning Then clock.Restart()
    End Sub

    ''' <summary>Playback rate in Hz: the position moves by that many frames a second.</summary>
    Public Sub SetSpeed(freq As Integer)
        startPosition = Position()
        If clock.IsRunning Then clock.Restart()
        speed = freq
    End Sub

    ''' <summary>The peaks of the block just before the position, scaled by the volume: left in the
    ''' low word, right in the high word; 0 while the channel isn't playing.</summary>
    Public Function Level() As Integer
        Dim frame = Position() \ 4
        If Not clock.IsRunning Then Return 0
        Dim peak = peaks(CInt(Math.Max(0, frame - 1) \ BlockFrames))
        Return ((peak >> 16 And &HFFFF) * Volume \ 100) << 16 Or (peak And &HFFFF) * Volume \ 100
    End Function

    Public Function OrderPosition() As Integer
        If orderRows.Length = 0 Then Return 0
        Return orderRows(Math.Min(orderRows.Length - 1, CInt(Position() \ 4 \ BlockFrames)))
    End Function

    ''' <summary>Renders a whole XM or IT module; Nothing when libopenmpt can't read it.</summary>
    Public Shared Function FromModule(data As Byte(), rate As Integer) As Channel
        Dim [error] As Integer
        Dim handle = openmpt_module_create_from_memory2(data, New IntPtr(data.Length), IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, [error], IntPtr.Zero, IntPtr.Zero)
        If handle = IntPtr.Zero Then Return Nothing
        Try
            Dim pcm As New List(Of Short)
            Dim rows As New List(Of Integer)
            Dim block(2 * BlockFrames - 1) As Short
            Dim frames = openmpt_module_read_interleaved_stereo(handle, rate, New IntPtr(BlockFrames), block).ToInt32
            While frames > 0
                pcm.AddRange(block.Take(2 * frames))
                rows.Add(openmpt_module_get_current_row(handle) << 16 Or openmpt_module_get_current_order(handle))
                frames = openmpt_module_read_interleaved_stereo(handle, rate, New IntPtr(BlockFrames), block).ToInt32
            End While
            Return New Channel(rate, pcm.ToArray, openmpt_module_get_num_channels(handle), openmpt_module_get_num_orders(handle), rows.ToArray)
        Finally
            openmpt_module_destroy(handle)
        End Try
    End Function

    ''' <summary>Decodes a whole OGG (by its "OggS" signature) or MP3 file at its own rate; Nothing
    ''' when it can't be read.</summary>
    Public Shared Function FromStream(path As String) As Channel
        Dim reader As Object
        Try
            Dim signature(3) As Byte
            Using file = IO.File.OpenRead(path)
                file.Read(signature, 0, 4)
            End Using
            reader = If(Text.Encoding.ASCII.GetString(signature) = "OggS", CObj(New VorbisReader(path)), New MpegFile(path))
        Catch ex As Exception
            Return Nothing
        End Try
        Try
            Dim channels As Integer = reader.Channels
            Dim pcm As New List(Of Short)
            Dim buffer(4095) As Single
            Dim count As Integer = reader.ReadSamples(buffer, 0, buffer.Length)
            While count > 0
                For i = 0 To count - channels Step channels
                    pcm.Add(ToSample(buffer(i)))
                    pcm.Add(ToSample(buffer(i + Math.Min(1, channels - 1))))
                Next
                count = reader.ReadSamples(buffer, 0, buffer.Length)
            End While
            If pcm.Count = 0 Then Return Nothing
            Return New Channel(reader.SampleRate, pcm.ToArray)
        Catch ex As Exception
            Return Nothing
        Finally
            reader.Dispose()
        End Try
    End Function

    Private Shared Function ToSample(value As Single) As Short
        Return CShort(Math.Max(-32768, Math.Min(32767, Math.Round(value * 32767))))
    End Function

    <DllImport("libopenmpt.so.0")>
    Private Shared Function openmpt_module_create_from_memory2(filedata As Byte(), filesize As IntPtr, logfunc As IntPtr, loguser As IntPtr, errfunc As IntPtr, erruser As IntPtr, ByRef [error] As Integer, error_message As IntPtr, ctls As IntPtr) As IntPtr
    End Function

    <DllImport("libopenmpt.so.0")>
    Private Shared Sub openmpt_module_destroy(handle As IntPtr)
    End Sub

    <DllImport("libopenmpt.so.0")>
    Private Shared Function openmpt_module_read_interleaved_stereo(handle As IntPtr, samplerate As Integer, count As IntPtr, interleaved_stereo As Short()) As IntPtr
    End Function

    <DllImport("libopenmpt.so.0")>
    Private Shared Function openmpt_module_get_num_channels(handle As IntPtr) As Integer
    End Function

    <DllImport("libopenmpt.so.0")>
    Private Shared Function openmpt_module_get_num_orders(handle As IntPtr) As Integer
    End Function

    <DllImport("libopenmpt.so.0")>
    Private Shared Function openmpt_module_get_current_order(handle As IntPtr) As Integer
    End Function

    <DllImport("libopenmpt.so.0")>
    Private Shared Function openmpt_module_get_current_row(handle As IntPtr) As Integer
    End Function
End Class
