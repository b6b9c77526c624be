Imports System.IO
Imports IxtaFen.IxtaFen
Imports Xunit

''' <summary>
''' The media-pool import of an audio file: MediaEngine.CreateWaveformCacheAsync writes the
''' waveform cache that the timeline draws, and GetStableHashCode names it.
''' </summary>
Public Class MediaEngineTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "IxtaFenTests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>Writes a 16-bit PCM WAV whose samples come from sampleAt(frame, channel).</summary>
    Private Function WriteWav(name As String, rate As Integer, channels As Integer, frames As Integer, sampleAt As Func(Of Integer, Integer, Short)) As String
        Dim p = Path.Combine(_dir, name)
        Using bw As New BinaryWriter(File.Create(p))
            Dim dataLen = frames * channels * 2
            bw.Write("RIFF".ToCharArray()) : bw.Write(36 + dataLen) : bw.Write("WAVE".ToCharArray())
            bw.Write("fmt ".ToCharArray()) : bw.Write(16) : bw.Write(CShort(1)) : bw.Write(CShort(channels))
            bw.Write(rate) : bw.Write(rate * channels * 2) : bw.Write(CShort(channels * 2)) : bw.Write(CShort(16))
            bw.Write("data".ToCharArray()) : bw.Write(dataLen)
            For f = 0 To frames - 1
                For c = 0 To channels - 1
                    bw.Write(sampleAt(f, c))
                Next
            Next
        End Using
        Return p
    End Function

    Private Shared Function ReadPeaks(p As String) As Short()
        Dim bytes = File.ReadAllBytes(p)
        Dim peaks(bytes.Length \ 2 - 1) As Short
        Buffer.BlockCopy(bytes, 0, peaks, 0, bytes.Length)
        Return peaks
    End Function

    <Fact>
    Public Async Function WaveformCacheHoldsOnePeakPerHundredthOfASecond() As Task
        ' 1 s of mono 48 kHz: silent first half, then a constant half-scale level.
        Dim wav = WriteWav("tone.wav", 48000, 1, 48000, Function(f, c) If(f < 24000, 0S, 16384S))
        Dim cache = Path.Combine(_dir, "tone_" & MediaEngine.GetStableHashCode(wav) & ".waveform")

        Await New MediaEngine().CreateWaveformCacheAsync(wav, cache)

        Dim peaks = ReadPeaks(cache)
        Assert.Equal(100, peaks.Length)
        Assert.All(peaks.Take(50), Sub(v) Assert.Equal(0S, v))
        Assert.All(peaks.Skip(50), Sub(v) Assert.InRange(v, 16380S, 16390S))
    End Function

    <Fact>
    Public Async Function WaveformCacheCountsStereoFramesNotSamples() As Task
        ' Stereo interleaves two samples a frame: still 100 peaks for one second, and the louder
        ' channel gives the peak.
        Dim wav = WriteWav("stereo.wav", 44100, 2, 44100, Function(f, c) If(c = 0, 8192S, -32767S))
        Dim cache = Path.Combine(_dir, "stereo.waveform")

        Await New MediaEngine().CreateWaveformCacheAsync(wav, cache)

        Dim peaks = ReadPeaks(cache)
        Assert.Equal(100, peaks.Length)
        Assert.All(peaks, Sub(v) Assert.InRange(v, 32760S, 32767S))
    End Function

    <Fact>
    Public Async Function ExistingWaveformCacheIsKeptAndReportedDone() As Task
        Dim wav = WriteWav("keep.wav", 8000, 1, 800, Function(f, c) 1000S)
        Dim cache = Path.Combine(_dir, "keep.waveform")
        File.WriteAllBytes(cache, {1, 2})
        Dim reported As Double = -1

        Await New MediaEngine().CreateWaveformCacheAsync(wav, cache, Sub(v) reported = v)

        Assert.Equal(New Byte() {1, 2}, File.ReadAllBytes(cache))
        Assert.Equal(1.0, reported)
    End Function

    <Fact>
    Public Async Function UnreadableAudioFileFailsWithoutWritingACache() As Task
        Dim bad = Path.Combine(_dir, "broken.wav")
        File.WriteAllText(bad, "not a wave file")
        Dim cache = Path.Combine(_dir, "broken.waveform")

        Dim ex = Await Assert.ThrowsAsync(Of Exception)(Function() New MediaEngine().CreateWaveformCacheAsync(bad, cache))

        Assert.StartsWith("NAudio waveform generation failed", ex.Message)
        Assert.False(File.Exists(cache))
    End Function

    <Fact>
    Public Sub StableHashNamesTheSameProjectFileTheSameFromAnyFolder()
        ' Cache and thumbnail names are looked up again on the next run and after the program
        ' folder moves: only the part from "Projects\" on counts.
        Dim a = MediaEngine.GetStableHashCode("C:\Apps\IxtaFen\Projects\demo\clip.mp4")
        Dim b = MediaEngine.GetStableHashCode("D:\Moved\Projects\demo\clip.mp4")

        Assert.Equal(a, b)
        Assert.Equal(a, MediaEngine.GetStableHashCode("Projects\demo\clip.mp4"))
        Assert.NotEqual(a, MediaEngine.GetStableHashCode("D:\Moved\Projects\demo\clip2.mp4"))
        ' "ab" = 97 * 31 + 98, in upper-case hex without padding.
        Assert.Equal("C21", MediaEngine.GetStableHashCode("ab"))
    End Sub

    <Fact>
    Public Sub StableHashOfAPresetCountsFromTheTextPresetFolder()
        Assert.Equal(MediaEngine.GetStableHashCode("textpreset\big.prs"),
                     MediaEngine.GetStableHashCode("E:\Tools\textpreset\big.prs"))
        ' Outside both folders the whole path counts.
        Assert.NotEqual(MediaEngine.GetStableHashCode("E:\a\clip.mp4"),
                        MediaEngine.GetStableHashCode("F:\a\clip.mp4"))
    End Sub
End Class
