' STAND-IN for Managed DirectX DirectSound (a sound device), which no registry serves. It plays
' nothing: a buffer reads the WAV stream it is handed to know its length, keeps a play position
' that moves with the clock, and writes one line to standard error on each Play and Stop, so a run
' shows the sounds the game started. Only the members the game calls are here.
Imports System.IO

Public Enum CooperativeLevel
  Normal = 1
End Enum

<Flags()> _
Public Enum BufferPlayFlags
  [Default] = 0
  Looping = 1
End Enum

Public Class Device
  Public Sub SetCooperativeLevel(ByVal owner As System.Windows.Forms.Control, ByVal level As CooperativeLevel)
  End Sub
End Class

Public Class BufferDescription
End Class

Public Structure BufferStatus
  Private ReadOnly _playing As Boolean

  Public Sub New(ByVal playing As Boolean)
    _playing = playing
  End Sub

  Public ReadOnly Property Playing() As Boolean
    Get
      Return _playing
    End Get
  End Property
End Structure

Public Class SecondaryBuffer
  Private ReadOnly _length As Integer          ' bytes of sound data
  Private ReadOnly _bytesPerSecond As Integer
  Private ReadOnly _clock As New Stopwatch()   ' runs from the last start while playing
  Private _startPosition As Long
  Private _looping As Boolean

  ''' <summary>
  ''' Reads the RIFF chunks of the WAV stream: "fmt " gives the bytes per second, "data" the length.
  ''' </summary>
  Public Sub New(ByVal source As Stream, ByVal description As BufferDescription, ByVal parent As Device)
    Dim reader As New BinaryReader(source)
    reader.ReadBytes(12) ' "RIFF", size, "WAVE"
    Do While source.Position < source.Length
      Dim chunkId As String = New String(reader.ReadChars(4))
      Dim chunkSize As Integer = reader.ReadInt32()
      Dim chunk() As Byte = reader.ReadBytes(chunkSize + (chunkSize And 1))
      If chunkId = "fmt " Then _bytesPerSecond = BitConverter.ToInt32(chunk, 8)
      If chunkId = "data" Then _length = chunkSize
    Loop
  End Sub

  Private ReadOnly Property Position() As Long
    Get
      Dim played As Long = _startPosition + _clock.ElapsedMilliseconds * _bytesPerSecond \ 1000
      If _looping Then Return played Mod _length
      Return Math.Min(played, _length)
    End Get
  End Property

  Public ReadOnly Property Status() As BufferStatus
    Get
      Return New BufferStatus(_clock.IsRunning AndAlso Position < _length)
    End Get
  End Property

  ''' <summary>
  ''' Starts from the current position, or from the beginning once the sound has played to its end.
  ''' </summary>
  Public Sub Play(ByVal priority As Integer, ByVal flags As BufferPlayFlags)
    If Not Status.Playing Then
      _startPosition = If(Position < _length, Position, 0)
      _clock.Restart()
    End If
    _looping = (flags And BufferPlayFlags.Looping) <> 0
    Console.Error.WriteLine("DirectSound stand-in: Play {0} bytes{1}", _length, If(_looping, " looping", ""))
  End Sub

  Public Sub [Stop]()
    _startPosition = Position
    _clock.Reset()
    Console.Error.WriteLine("DirectSound stand-in: Stop {0} bytes", _length)
  End Sub

  Public Sub SetCurrentPosition(ByVal newPosition As Integer)
    Dim playing As Boolean = Status.Playing
    _startPosition = newPosition
    If playing Then _clock.Restart() Else _clock.Reset()
  End Sub
End Class
