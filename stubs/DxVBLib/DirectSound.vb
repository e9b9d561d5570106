' Stand-in for the DirectSound part of DirectX 7 for Visual Basic (DxVBLib), a Windows-only COM
' type library. There is no sound device here: a buffer holds the WAV file's data and keeps its
' play state, looping flag and position, with no audio output. Only what Form1 uses is here.
Imports System.IO
Imports System.Text

Public Class DirectSound
    Public Sub SetCooperativeLevel(ByVal hdl As Integer, ByVal level As CONST_DSSCLFLAGS)
    End Sub

    ' Reads the WAV file (a missing file raises an error) and fills format from its header.
    Public Function CreateSoundBufferFromFile(ByVal file As String, ByRef bufferDesc As DSBUFFERDESC, ByRef format As WAVEFORMATEX) As DirectSoundBuffer
        Using reader As New BinaryReader(New FileStream(file, FileMode.Open, FileAccess.Read))
            If Encoding.ASCII.GetString(reader.ReadBytes(4)) <> "RIFF" Then Throw New InvalidDataException(file)
            reader.ReadInt32()
            If Encoding.ASCII.GetString(reader.ReadBytes(4)) <> "WAVE" Then Throw New InvalidDataException(file)
            Do
                Dim chunk As String = Encoding.ASCII.GetString(reader.ReadBytes(4))
                Dim size As Integer = reader.ReadInt32()
                If chunk = "data" Then Return New DirectSoundBuffer(reader.ReadBytes(size))
                Dim body As New BinaryReader(New MemoryStream(reader.ReadBytes(size + (size And 1))))
                If chunk = "fmt " Then
                    format.nFormatTag = body.ReadInt16()
                    format.nChannels = body.ReadInt16()
                    format.lSamplesPerSec = body.ReadInt32()
                    format.lAvgBytesPerSec = body.ReadInt32()
                    format.nBlockAlign = body.ReadInt16()
                    format.nBitsPerSample = body.ReadInt16()
                End If
            Loop
        End Using
    End Function
End Class

Public Class DirectSoundBuffer
    Private ReadOnly data() As Byte
    Private playing, looping As Boolean
    Private position As Integer

    Friend Sub New(ByVal data() As Byte)
        Me.data = data
    End Sub

    Public Sub Play(ByVal flags As CONST_DSBPLAYFLAGS)
        playing = True
        looping = (flags And CONST_DSBPLAYFLAGS.DSBPLAY_LOOPING) <> 0
    End Sub

    Public Sub [Stop]()
        playing = False
    End Sub

    Public Sub SetCurrentPosition(ByVal newPosition As Integer)
        position = newPosition
    End Sub
End Class

Public Structure DSBUFFERDESC
    Public lFlags As CONST_DSBCAPSFLAGS
End Structure

Public Structure WAVEFORMATEX
    Public nFormatTag As Short
    Public nChannels As Short
    Public lSamplesPerSec As Integer
    Public lAvgBytesPerSec As Integer
    Public nBlockAlign As Short
    Public nBitsPerSample As Short
End Structure

Public Enum CONST_DSSCLFLAGS
    DSSCL_NORMAL = 1
End Enum

Public Enum CONST_DSBCAPSFLAGS
    DSBCAPS_STATIC = 2
End Enum

Public Enum CONST_DSBPLAYFLAGS
    DSBPLAY_DEFAULT = 0
    DSBPLAY_LOOPING = 1
End Enum
