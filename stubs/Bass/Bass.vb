' Stands in for BASS.NET (Un4seen.Bass), the audio library, which is not to be had here. Only the
' members that Form4 calls. Songs are decoded for real (see Channel); the sound device is a plain
' stand-in and no sound goes out. Form4 opens whole files, so offsets, lengths and flags go unused.

Public Enum BASSInit
    BASS_DEVICE_DEFAULT = 0
End Enum

Public Enum BASSError
    BASS_OK = 0
    BASS_ERROR_FILEOPEN
    BASS_ERROR_FILEFORM
    BASS_ERROR_HANDLE
    BASS_ERROR_INIT
    BASS_ERROR_ILLTYPE
End Enum

Public Class Bass
    Private Shared ReadOnly channels As New Dictionary(Of Integer, Channel)
    Private Shared lastHandle As Integer
    Private Shared lastError As BASSError
    Private Shared initialized As Boolean

    Public Shared Function BASS_Init(device As Integer, freq As Integer, flags As BASSInit, win As IntPtr, clsid As Object) As Boolean
        initialized = True
        lastError = BASSError.BASS_OK
        Return True
    End Function

    Public Shared Function BASS_Start() As Boolean
        lastError = If(initialized, BASSError.BASS_OK, BASSError.BASS_ERROR_INIT)
        Return initialized
    End Function

    Public Shared Function BASS_Free() As Boolean
        channels.Clear()
        initialized = False
        Return True
    End Function

    Public Shared Function BASS_ErrorGetCode() As BASSError
        Return lastError
    End Function

    ''' <summary>Loads an XM or IT module, rendered at freq Hz. Returns 0 when it fails.</summary>
    Public Shared Function BASS_MusicLoad(file As String, offset As Long, length As Integer, flags As Integer, freq As Integer) As Integer
        If Not initialized Then Return Fail(BASSError.BASS_ERROR_INIT)
        Dim data As Byte()
        Try
            data = IO.File.ReadAllBytes(file)
        Catch ex As Exception
            Return Fail(BASSError.BASS_ERROR_FILEOPEN)
        End Try
        Return Add(Channel.FromModule(data, freq))
    End Function

    ''' <summary>Opens an MP3 or OGG file. Returns 0 when it fails.</summary>
    Public Shared Function BASS_StreamCreateFile(file As String, offset As Long, length As Long, flags As Integer) As Integer
        If Not initialized Then Return Fail(BASSError.BASS_ERROR_INIT)
        If Not IO.File.Exists(file) Then Return Fail(BASSError.BASS_ERROR_FILEOPEN)
        Return Add(Channel.FromStream(file))
    End Function

    ''' <summary>Frees a module; a handle that is no module fails.</summary>
    Public Shared Function BASS_MusicFree(handle As Integer) As Boolean
        Return Free(handle, True)
    End Function

    ''' <summary>Frees a stream; a handle that is no stream fails.</summary>
    Public Shared Function BASS_StreamFree(handle As Integer) As Boolean
        Return Free(handle, False)
    End Function

    ''' <summary>256 + n answers the volume of module channel n, or -1 past the last channel.</summary>
    Public Shared Function BASS_MusicGetAttribute(handle As Integer, attrib As Integer) As Integer
        Dim ch = Find(handle)
        If ch Is Nothing Then Return -1
        If attrib < 256 Or attrib - 256 >= ch.ModuleChannels Then
            lastError = BASSError.BASS_ERROR_ILLTYPE
            Return -1
        End If
        ' Channel volumes start at full, and nothing here changes them.
        Return 100
    End Function

    Public Shared Function BASS_MusicGetOrders(handle As Integer) As Integer
        Dim ch = Find(handle)
        If ch Is Nothing OrElse ch.ModuleChannels = 0 Then Return -1
        Return ch.Orders
    End Function

    ''' <summary>The order (low word) and row (high word) at the current position.</summary>
    Public Shared Function BASS_MusicGetOrderPosition(handle As Integer) As Integer
        Dim ch = Find(handle)
        If ch Is Nothing OrElse ch.ModuleChannels = 0 Then Return -1
        Return ch.OrderPosition()
    End Function

    Public Shared Function BASS_ChannelGetLength(handle As Integer) As Long
        Dim ch = Find(handle)
        Return If(ch Is Nothing, -1, ch.Length)
    End Function

    Public Shared Function BASS_ChannelGetPosition(handle As Integer) As Long
        Dim ch = Find(handle)
        Return If(ch Is Nothing, -1, ch.Position())
    End Function

    ''' <summary>Moves to a position in bytes.</summary>
    Public Shared Function BASS_ChannelSetPosition(handle As Integer, pos As Long) As Boolean
        Dim ch = Find(handle)
        If ch Is Nothing Then Return False
        ch.SetPosition(pos)
        Return True
    End Function

    ''' <summary>Moves to a position in seconds.</summary>
    Public Shared Function BASS_ChannelSetPosition(handle As Integer, seconds As Single) As Boolean
        Dim ch = Find(handle)
        If ch Is Nothing Then Return False
        ch.SetPosition(CLng(seconds * ch.Rate) * 4)
        Return True
    End Function

    Public Shared Function BASS_ChannelBytes2Seconds(handle As Integer, pos As Long) As Double
        Dim ch = Find(handle)
        Return If(ch Is Nothing, -1, pos / (ch.Rate * 4))
    End Function

    Public Shared Function BASS_ChannelPlay(handle As Integer, restart As Boolean) As Boolean
        Dim ch = Find(handle)
        If ch Is Nothing Then Return False
        ch.Play(restart)
        Return True
    End Function

    Public Shared Function BASS_ChannelStop(handle As Integer) As Boolean
        Dim ch = Find(handle)
        If ch Is Nothing Then Return False
        ch.Stop()
        Return True
    End Function

    ''' <summary>freq in Hz and volume 0 to 100; a freq of 0 or less and a volume of -1 leave that
    ''' value as it is. With no sound going out, pan changes nothing.</summary>
    Public Shared Function BASS_ChannelSetAttributes(handle As Integer, freq As Integer, volume As Integer, pan As Integer) As Boolean
        Dim ch = Find(handle)
        If ch Is Nothing Then Return False
        If freq > 0 Then ch.SetSpeed(freq)
        If volume <> -1 Then ch.Volume = Math.Max(0, Math.Min(100, volume))
        Return True
    End Function

    ''' <summary>The peak level, left in the low word and right in the high word, 0 to 32768.</summary>
    Public Shared Function BASS_ChannelGetLevel(handle As Integer) As Integer
        Dim ch = Find(handle)
        Return If(ch Is Nothing, -1, ch.Level())
    End Function

    Private Shared Function Add(ch As Channel) As Integer
        If ch Is Nothing Then Return Fail(BASSError.BASS_ERROR_FILEFORM)
        lastHandle += 1
        channels.Add(lastHandle, ch)
        lastError = BASSError.BASS_OK
        Return lastHandle
    End Function

    Private Shared Function Find(handle As Integer) As Channel
        Dim ch As Channel = Nothing
        lastError = If(channels.TryGetValue(handle, ch), BASSError.BASS_OK, BASSError.BASS_ERROR_HANDLE)
        Return ch
    End Function

    Private Shared Function Free(handle As Integer, isModule As Boolean) As Boolean
        Dim ch = Find(handle)
        If ch Is Nothing OrElse (ch.ModuleChannels > 0) <> isModule Then
            lastError = BASSError.BASS_ERROR_HANDLE
            Return False
        End If
        Return channels.Remove(handle)
    End Function

    Private Shared Function Fail(code As BASSError) As Integer
        lastError = code
        Return 0
    End Function
End Class

Public Class BassNet
    ''' <summary>The library's licence registration. This stand-in takes no key and unlocks nothing.</summary>
    Public Shared Sub Registration(email As String, key As String)
    End Sub
End Class

Public Class Utils
    Public Shared Function LowWord32(dword As Integer) As Integer
        Return dword And &HFFFF
    End Function

    Public Shared Function HighWord32(dword As Integer) As Integer
        Return (dword >> 16) And &HFFFF
    End Function
End Class

''' <summary>A timer whose Tick runs on the UI thread.</summary>
Public Class BASSTimer
    Inherits System.Windows.Forms.Timer
End Class
