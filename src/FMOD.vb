' Plays one audio file at a time through the native fmodce.dll library, reached by the P/Invoke
' declarations below. Each Play overload stores the file name and passes a mode to play_track.
' play_track stops any current stream, starts the engine again, opens the file through a pinned
' null-terminated byte copy of its name, and plays it. soundHandle is the shared state: nonzero
' means a stream is open, and stop_track and Dispose set it back to zero after tearing the stream
' and engine down. The length and position members query the stream through that same handle.
Imports System.Runtime.InteropServices
Public Class FMOD
    Implements IDisposable

    Private currentSoundTrack As String = String.Empty
    Private isOnPause As Boolean = False
    Private currentPosition As Int32 = 0
    Private soundHandle As IntPtr = IntPtr.Zero
    Private currentSoundLength As Int32 = 0
    Private uPausePosition As UInteger
    ''' <summary>
    ''' Holds the pin on the byte buffer built by fmod_getStream; play_track frees it once the
    ''' native open call has returned.
    ''' </summary>
    Private gch As GCHandle

#Region "Interop-calls"
    ' Stream functions
    <DllImport("fmodce.dll", EntryPoint:="FSOUND_Init", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function getfmod_Init(ByVal mixrate As Int32, ByVal maxsoftwarechannels As Int32, ByVal flags As Int32) As Boolean
    End Function
    <DllImport("fmodce.dll", EntryPoint:="FSOUND_Stream_GetLength", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function getfmod_GetLength(ByVal fstream As IntPtr) As Integer
    End Function
    <DllImport("fmodce.dll", EntryPoint:="FSOUND_Stream_GetLengthMs", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function getfmod_GetLengthMS(ByVal fstream As IntPtr) As Integer
    End Function
    <DllImport("fmodce.dll", EntryPoint:="FSOUND_Stream_GetPosition", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function getfmod_GetPosition(ByVal fstream As IntPtr) As UInteger
    End Function
    <DllImport("fmodce.dll", EntryPoint:="FSOUND_Stream_Open", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function getfmod_Open(ByVal data As IntPtr, ByVal mode As Integer, ByVal offset As Integer, ByVal length As Integer) As IntPtr
    End Function
    <DllImport("fmodce.dll", EntryPoint:="FSOUND_Stream_Play", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function getfmod_Play(ByVal channel As Integer, ByVal fstream As IntPtr) As Integer
    End Function
    <DllImport("fmodce.dll", EntryPoint:="FSOUND_Stream_SetPosition", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function getfmod_SetPosition(ByVal fstream As IntPtr, ByVal position As UInt32) As Boolean
    End Function
    <DllImport("fmodce.dll", EntryPoint:="FSOUND_Stream_Stop", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function getfmod_Stop(ByVal fstream As IntPtr) As Boolean
    End Function
    <DllImport("fmodce.dll", EntryPoint:="FSOUND_Stream_Close", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function getfmod_StreamClose(ByVal fstream As IntPtr) As Boolean
    End Function
    <DllImport("fmodce.dll", EntryPoint:="FSOUND_Close", CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Sub getfmod_Close()
    End Sub

#End Region

    Public Sub New()

    End Sub

#Region " IDisposable Support "

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Try
            ' A handle of zero or less counts as no open stream, so disposing an idle player makes
            ' no native calls; any exception is swallowed, so Dispose does not throw.
            If soundHandle.ToInt32 > 0 Then

                uPausePosition = getfmod_GetPosition(soundHandle)
                getfmod_Stop(soundHandle)
                getfmod_Close()
                soundHandle = IntPtr.Zero
            End If

        Catch ex As Exception
        End Try

    End Sub
#End Region

    Public Sub Play(ByVal FileName As String)
        Me.currentSoundTrack = FileName
        play_track(0)
    End Sub
    ''' <summary>
    ''' Mode goes unchanged to the mode argument of the native stream open; the other overload
    ''' passes 0 and PlayLoop passes 2.
    ''' </summary>
    Public Sub Play(ByVal FileName As String, ByVal Mode As Int32)
        Me.currentSoundTrack = FileName
        play_track(Mode)
    End Sub
    Public Sub PlayLoop(ByVal FileName As String)
        Me.currentSoundTrack = FileName
        play_track(2)
    End Sub
    Public Sub Stop1()
        stop_track()
    End Sub

    'TIME AND POSITION FUNCTIONS


    Public ReadOnly Property Length1() As Integer
        Get
            ' Queries whatever handle is current; after stop_track or Dispose that handle is
            ' IntPtr.Zero.
            Return getfmod_GetLength(soundHandle)
        End Get
    End Property

    Public ReadOnly Property LengthMs() As Integer
        Get
            Return getfmod_GetLengthMS(soundHandle)
        End Get
    End Property

    Public Property Position() As UInteger
        Get
            Return getfmod_GetPosition(soundHandle)
        End Get

        Set(ByVal Value As UInteger)
            ' Value goes straight to the native call and its Boolean result is discarded, so
            ' callers get no report of whether the seek happened.
            getfmod_SetPosition(soundHandle, Value)
        End Set

    End Property

    Public ReadOnly Property DLLVersion() As Double
        Get
            ' A fixed value held by this class, not read from the native library.
            Return 1.3
        End Get
    End Property

    'INTERNAL METHODS

    Private Sub play_track(ByVal f As Int32)
        stop_track()
        ' stop_track ends with FSOUND_Close, so the engine is set up again on every play, with a
        ' 44100 mix rate, 16 software channels and flags 0.
        getfmod_Init(44100, 16, 0)
        Dim mStream As IntPtr = Me.fmod_getStream(Me.currentSoundTrack)
        soundHandle = getfmod_Open(mStream, f, 0, 0)
        ' The file name stays pinned until the native open has read it.
        If gch.IsAllocated Then gch.Free()
        ' Plays on channel 0; the returned value is ignored.
        getfmod_Play(0, soundHandle)
    End Sub

    Private Sub stop_track()
        ' IntPtr.Zero means no stream is open, so there is nothing to stop.
        If soundHandle.ToInt32 > 0 Then
            ' The position is saved before the stream is stopped and closed, and only then is the
            ' engine itself shut down.
            uPausePosition = getfmod_GetPosition(soundHandle)
            getfmod_Stop(soundHandle)
            getfmod_StreamClose(soundHandle)
            getfmod_Close()
            soundHandle = IntPtr.Zero
        End If
    End Sub

    Private Function fmod_getStream(ByVal filename As String) As IntPtr
        ' Encoding.Default yields bytes in the system's default code page, and the appended
        ' vbNullChar ends the string for the native side; CharSet.Unicode has no effect here
        ' because the argument is an IntPtr.
        Dim stringBytes As Byte() = System.Text.Encoding.Default.GetBytes(filename & vbNullChar)

        ' Pinning keeps the array from moving while native code holds its address; each call
        ' overwrites gch, so play_track frees the pin right after the open.
        gch = GCHandle.Alloc(stringBytes, GCHandleType.Pinned)
        Return gch.AddrOfPinnedObject
    End Function

End Class
