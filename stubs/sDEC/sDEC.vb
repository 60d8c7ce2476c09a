' Stand-in for the audio decoder sDEC that Listen.vb was written against: only the members Listen
' calls. It decodes PCM WAV itself and MP3 through the NLayer package; for any other format
' OpenFile returns False. Decoded audio goes to the callback as interleaved signed 16-bit stereo
' (a mono source is duplicated), in blocks, from a thread of its own.
Namespace libsDEC

    Friend Class sDEC

        Const BLOCK_FRAMES As Integer = 4096

        Dim _Callback As TCallbackFunc
        Dim _CallbackMessages As TCallbackMessage
        Dim _UserData As Integer
        Dim _SampleRate As Integer
        Dim _Channels As Integer
        Dim _Pcm() As Short                                     ' decoded track, interleaved stereo
        Dim _Playing As Boolean

        Public Sub SetCallbackFunc(ByVal Callback As TCallbackFunc, ByVal Messages As TCallbackMessage, ByVal UserData As Integer)
            _Callback = Callback
            _CallbackMessages = Messages
            _UserData = UserData
        End Sub

        Public Function OpenFile(ByVal FileName As String, ByVal Format As TStreamFormat) As Boolean
            _Pcm = Nothing
            If Format = TStreamFormat.sfAutodetect Then Format = GetFileFormat(FileName)
            Try
                Select Case Format
                    Case TStreamFormat.sfWav
                        Return ReadWav(IO.File.ReadAllBytes(FileName))
                    Case TStreamFormat.sfMp3
                        Return ReadMp3(FileName)
                End Select
            Catch ex As Exception
                _Pcm = Nothing
            End Try
            Return False
        End Function

        Public Sub GetStreamInfo(ByRef Info As TStreamInfo)
            Dim Frames As UInteger = If(_Pcm Is Nothing, 0UI, CUInt(_Pcm.Length \ 2))
            Dim TotalMs As ULong = If(_SampleRate > 0, CULng(Frames) * 1000UL \ CULng(_SampleRate), 0UL)
            Info.SamplingRate = _SampleRate
            Info.ChannelNumber = _Channels
            Info.Length.samples = Frames
            Info.Length.sec = CUInt(TotalMs \ 1000UL)
            Info.Length.ms = CUInt(TotalMs)
            Info.Length.hms.hour = CUInt(TotalMs \ 3600000UL)
            Info.Length.hms.minute = CUInt((TotalMs \ 60000UL) Mod 60UL)
            Info.Length.hms.second = CUInt((TotalMs \ 1000UL) Mod 60UL)
            Info.Length.hms.millisecond = CUInt(TotalMs Mod 1000UL)
        End Sub

        ' Output goes only to the callback; no file and no sound card are written.
        Public Function SetWaveOutFile(ByVal FileName As String, ByVal Format As TStreamFormat, ByVal ToSoundcard As Boolean) As Boolean
            Return True
        End Function

        Public Function StartPlayback() As Boolean
            If _Pcm Is Nothing Or _Playing Then Return False
            _Playing = True
            Dim Worker As New Threading.Thread(AddressOf DeliverBlocks)
            Worker.IsBackground = True
            Worker.Start()
            Return True
        End Function

        ' fPlay turns False only after the last block has been handed to the callback.
        Public Sub GetStatus(ByRef Status As TStreamStatus)
            Status.fPlay = Threading.Volatile.Read(_Playing)
        End Sub

        Public Function GetFileFormat(ByVal FileName As String) As TStreamFormat
            Dim Head(11) As Byte
            Try
                Using Stream As IO.FileStream = IO.File.OpenRead(FileName)
                    If Stream.Read(Head, 0, Head.Length) < 4 Then Return TStreamFormat.sfUnknown
                End Using
            Catch ex As Exception
                Return TStreamFormat.sfUnknown
            End Try
            Dim Tag As String = Text.Encoding.ASCII.GetString(Head, 0, 4)
            If Tag = "RIFF" And Text.Encoding.ASCII.GetString(Head, 8, 4) = "WAVE" Then Return TStreamFormat.sfWav
            If Tag = "fLaC" Then Return TStreamFormat.sfFLAC
            If Tag = "OggS" Then Return TStreamFormat.sfOgg
            If Tag.StartsWith("ID3") Then Return TStreamFormat.sfMp3
            If Head(0) = &HB And Head(1) = &H77 Then Return TStreamFormat.sfAC3
            If Head(0) = &HFF And (Head(1) And &HE0) = &HE0 Then
                ' An MPEG audio frame sync; layer bits 00 mark an AAC ADTS header instead.
                If (Head(1) And &H6) = 0 Then Return TStreamFormat.sfAacADTS
                Return TStreamFormat.sfMp3
            End If
            Return TStreamFormat.sfUnknown
        End Function

        Private Sub DeliverBlocks()
            Dim Handle As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(_Pcm, Runtime.InteropServices.GCHandleType.Pinned)
            Try
                Dim Frames As Integer = _Pcm.Length \ 2
                For Start As Integer = 0 To Frames - 1 Step BLOCK_FRAMES
                    Dim Count As Integer = Math.Min(BLOCK_FRAMES, Frames - Start)
                    If _Callback IsNot Nothing And (_CallbackMessages And TCallbackMessage.MsgWaveBuffer) <> 0 Then
                        _Callback(0, _UserData, TCallbackMessage.MsgWaveBuffer, Handle.AddrOfPinnedObject() + 4 * Start, CUInt(4 * Count))
                    End If
                Next
            Finally
                Handle.Free()
                Threading.Volatile.Write(_Playing, False)
            End Try
        End Sub

        ' RIFF WAVE with integer PCM of 8 to 32 bits or 32-bit float, plain or extensible.
        Private Function ReadWav(ByVal Data() As Byte) As Boolean
            Dim Tag As Integer = 0, Bits As Integer = 0, Pos As Integer = 12
            While Pos + 8 <= Data.Length
                Dim Id As String = Text.Encoding.ASCII.GetString(Data, Pos, 4)
                Dim Size As Integer = BitConverter.ToInt32(Data, Pos + 4)
                If Id = "fmt " Then
                    Tag = BitConverter.ToUInt16(Data, Pos + 8)
                    _Channels = BitConverter.ToUInt16(Data, Pos + 10)
                    _SampleRate = BitConverter.ToInt32(Data, Pos + 12)
                    Bits = BitConverter.ToUInt16(Data, Pos + 22)
                    If Tag = &HFFFE Then Tag = BitConverter.ToUInt16(Data, Pos + 32)
                ElseIf Id = "data" Then
                    If (Tag <> 1 And Tag <> 3) Or _Channels < 1 Or Bits Mod 8 <> 0 Or Bits < 8 Then Return False
                    If Tag = 3 And Bits <> 32 Then Return False
                    Dim Width As Integer = Bits \ 8
                    Dim Frames As Integer = Math.Min(Size, Data.Length - Pos - 8) \ (Width * _Channels)
                    ReDim _Pcm(2 * Frames - 1)
                    For n As Integer = 0 To Frames - 1
                        Dim At As Integer = Pos + 8 + n * Width * _Channels
                        _Pcm(2 * n) = WavSample(Data, At, Width, Tag)
                        _Pcm(2 * n + 1) = If(_Channels > 1, WavSample(Data, At + Width, Width, Tag), _Pcm(2 * n))
                    Next
                    Return True
                End If
                Pos += 8 + Size + (Size And 1)
            End While
            Return False
        End Function

        Private Shared Function WavSample(ByVal Data() As Byte, ByVal At As Integer, ByVal Width As Integer, ByVal Tag As Integer) As Short
            If Tag = 3 Then Return ToShort(BitConverter.ToSingle(Data, At))
            If Width = 1 Then Return CShort((CInt(Data(At)) - 128) * 256)
            ' The two most significant bytes of a little-endian signed sample.
            Return BitConverter.ToInt16(Data, At + Width - 2)
        End Function

        Private Shared Function ToShort(ByVal Value As Single) As Short
            Return CShort(Math.Max(-32768.0, Math.Min(32767.0, Math.Round(Value * 32768.0))))
        End Function

        Private Function ReadMp3(ByVal FileName As String) As Boolean
            Using Mpeg As New NLayer.MpegFile(FileName)
                _SampleRate = Mpeg.SampleRate
                _Channels = Mpeg.Channels
                Dim Pcm As New List(Of Short)
                Dim Buffer(2 * BLOCK_FRAMES * _Channels - 1) As Single
                Dim Count As Integer = Mpeg.ReadSamples(Buffer, 0, Buffer.Length)
                While Count > 0
                    For n As Integer = 0 To Count \ _Channels - 1
                        Pcm.Add(ToShort(Buffer(n * _Channels)))
                        Pcm.Add(ToShort(Buffer(n * _Channels + If(_Channels > 1, 1, 0))))
                    Next
                    Count = Mpeg.ReadSamples(Buffer, 0, Buffer.Length)
                End While
                _Pcm = Pcm.ToArray()
            End Using
            Return _Pcm.Length > 0
        End Function

    End Class

End Namespace
