' Wraps a native media decoder library and a native render library behind Shared P/Invoke
' declarations, and adds managed helpers that build the data those libraries take and the cache
' files the editor reuses. Decoding works through a handle: OpenMedia fills it, GetVideoInfo and
' the frame calls read through it, and every helper here that opens one closes it right after use
' or in a Finally. Text drawing turns a TextObject into a marshalled header plus an unmanaged
' per-character array and hands both to DrawTextLayer. The async helpers write thumbnails, proxies
' and waveform peaks into a Temp folder under the project, naming each file with GetStableHashCode
' of the source path so that later runs find them. The only Shared mutable state is the seek time
' and the image ID set.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports NAudio.Wave

Namespace IxtaFen
''' <summary>
''' Mixes Shared native entry points with instance helpers; the instance methods use no instance
''' fields, so one MediaEngine object can serve any number of files and calls.
''' </summary>
Public Class MediaEngine

    ''' <summary>
    ''' A bare file name, so Windows finds the decoder library through its normal DLL search the
    ''' first time a declaration bound to it is called, not when the class loads.
    ''' </summary>
    Private Const DllPath As String = "HuntFFmpegWrapper.dll"
    ''' <summary>
    ''' Every Canvas, text, table and cache declaration binds to this library, but
    ''' GetFrameFastForward and SetGlobalVideoTargetPointer, though placed among them, bind to the
    ''' decoder library.
    ''' </summary>
    Private Const RenderDllPath As String = "HuntRenderEngine.dll"

    ''' <summary>
    ''' Process-wide because it is Shared: every MediaEngine instance and every thread see the same
    ''' set, and ReadOnly fixes only the reference, not its contents.
    ''' </summary>
    Public Shared ReadOnly SentImageIDs As New HashSet(Of Integer)

    ' =========================================================================
    ' 波形描画用コールバック定義
    ' =========================================================================
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Public Delegate Sub WaveformProgressCallback(current As Long, total As Long)

    ' =========================================================================
    ' メディアエンジン関連 (HuntFFmpegWrapper.dll)
    ' =========================================================================

    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, EntryPoint:="OpenMedia")>
    Public Shared Function OpenMedia(path As String, ByRef handle As IntPtr, bitDepth As Integer, scaleDen As Integer, slotIndex As Integer) As Integer
    End Function

    ''' <summary>
    ''' Releases a handle filled by OpenMedia; the helpers here call it once for each successful
    ''' open.
    ''' </summary>
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="CloseMedia")>
    Public Shared Sub CloseMedia(handle As IntPtr)
    End Sub

    ''' <summary>
    ''' Fills five ByRef outputs through an open handle; the player and thumbnail paths treat a
    ''' non-zero return as failure, and the thumbnail path reads bpp as bytes per pixel when it
    ''' sizes its buffer as w*h*bpp.
    ''' </summary>
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetVideoInfo")>
    Public Shared Function GetVideoInfo(handle As IntPtr, ByRef w As Integer, ByRef h As Integer, ByRef bpp As Integer, ByRef fps As Double, ByRef totalFrames As Long) As Integer
    End Function

    ''' <summary>
    ''' Decodes one frame by index into a caller-owned buffer of bufferSize bytes and reports that
    ''' frame's time in outSec; FetchPlayerFrame derives the index from the Shared seek time.
    ''' </summary>
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetFrameAt")>
    Public Shared Function GetFrameAt(handle As IntPtr, frameNumber As Long, outBuffer As IntPtr, bufferSize As Integer, ByRef outSec As Double) As Integer
    End Function

    ''' <summary>
    ''' Same signature as GetFrameAt; GenerateThumbnailAsync uses this one and builds an image only
    ''' when it returns 0.
    ''' </summary>
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetFrameAtSamune")>
    Public Shared Function GetFrameAtSamune(handle As IntPtr, frameNumber As Long, outBuffer As IntPtr, bufferSize As Integer, ByRef outSec As Double) As Integer
    End Function


    ' =========================================================================
    ' 波形BMP画像作成
    ' =========================================================================
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, EntryPoint:="GenerateWaveformFile")>
    Public Shared Function GenerateWaveformFile(videoPath As String, outputPath As String, progressCallback As WaveformProgressCallback) As Integer
    End Function


    ' =========================================================================
    ' 音声・再生同期関連 (HuntFFmpegWrapper.dll)
    ' =========================================================================

    ' Seek後の準備関数 (リセットなし、即時モード)
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="SeekAndPrepare")>
    Public Shared Function SeekAndPrepare(handle As IntPtr, frameNumber As Long, outBuffer As IntPtr, bufferSize As Integer, ByRef outSec As Double) As Integer
    End Function

    ' 再生準備 (SyncBufferのリセット、スレッド起動)
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="InitializePlayback")>
    Public Shared Function InitializePlayback(handle As IntPtr) As Integer
    End Function

    ' 再生開始
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="Play")>
    Public Shared Function Play(handle As IntPtr) As Integer
    End Function

    ' 一時停止
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="Pause")>
    Public Shared Function Pause(handle As IntPtr) As Integer
    End Function

    ' 停止
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="StopPlayback")>
    Public Shared Function StopPlayback(handle As IntPtr) As Integer
    End Function

    ' 同期フレームの取得 (SyncBufferから)
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetSyncedFrame")>
    Public Shared Function GetSyncedFrame(handle As IntPtr, outBuffer As IntPtr, bufferSize As Integer, ByRef width As Integer, ByRef height As Integer, ByRef bpp As Integer, ByRef currentSec As Double) As Integer
    End Function

    ' 書き出し専用シーク (即時モード)
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="ExportSeek")>
    Public Shared Function ExportSeek(handle As IntPtr, frameNumber As Long, outBuffer As IntPtr, bufferSize As Integer, ByRef outSec As Double) As Integer
    End Function

    ' 書き出し時の連続読み込み用（高速・順次取得）
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetNextFrameSequential")>
    Public Shared Function GetNextFrameSequential(handle As IntPtr, outBuffer As IntPtr, bufferSize As Integer, ByRef outSec As Double) As Integer
    End Function

    ' 音量設定 (再生専用)
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="SetVolume")>
    Public Shared Sub SetVolume(handle As IntPtr, volume As Double)
    End Sub

    ''' <summary>
    ''' パスを開いて fps・総フレーム数・幅を読み、すぐ閉じる (0 = 成功)
    ''' </summary>
    Public Function GetVideoInfo(path As String, ByRef fps As Double, ByRef totalFrames As Long, ByRef width As Integer) As Integer
        ' Opens with the same bitDepth, scaleDen and slotIndex arguments as the thumbnail and
        ' proxy paths; h and bpp exist only to fill the native signature and are then discarded.
        Dim handle As IntPtr, h As Integer, bpp As Integer
        Dim res As Integer = OpenMedia(path, handle, 0, 1, 0)
        ' An open failure returns the decoder's own code, leaves all three outputs unwritten and
        ' leaves no handle to close.
        If res <> 0 Then Return res
        ' Overload resolution picks the Shared native declaration because handle is an IntPtr;
        ' width, fps and totalFrames are the caller's own ByRef variables, so the native call
        ' fills them directly.
        res = GetVideoInfo(handle, width, h, bpp, fps, totalFrames)
        ' The handle is closed even when reading the info failed, so the result code is all that
        ' is kept from this open.
        CloseMedia(handle)
        Return res
    End Function

    ''' <summary>
    ''' タイムラインに置いた動画の再生準備 (InitializePlayback)
    ''' </summary>
    Public Function InitializePlaybackOptimized(handle As IntPtr) As Integer
        ' A plain pass-through that returns the native code unchanged.
        Return InitializePlayback(handle)
    End Function

    ' SeekTo で指定した時刻のフレームを、次の FetchPlayerFrame がハンドルから取り出す
    Private Shared _seekSeconds As Double

    ''' <summary>
    ''' Records the time in a Shared field and always returns 0; nothing is decoded until
    ''' FetchPlayerFrame runs, and because the field is Shared the last SeekTo from any caller
    ''' applies to every handle.
    ''' </summary>
    Public Shared Function SeekTo(seconds As Double) As Integer
        _seekSeconds = seconds
        Return 0
    End Function

    ''' <summary>
    ''' SeekTo の時刻のフレームを buffer (1 行 stride バイト、動画の高さ分) に取り出す。
    ''' プレイヤーの面は 1080p 固定なので、それより高い動画でも 1080 行分を超えて書かない
    ''' </summary>
    Public Shared Sub FetchPlayerFrame(handle As IntPtr, buffer As IntPtr, stride As Integer)
        ' Stream info is read again on every call, so the frame index follows this handle's own
        ' frame rate and nothing is cached between frames.
        Dim w As Integer, h As Integer, bpp As Integer, fps As Double, frames As Long, sec As Double
        ' If the info call fails the buffer keeps its previous contents, and the caller gets no
        ' error.
        If GetVideoInfo(handle, w, h, bpp, fps, frames) <> 0 Then Return
        ' CLng rounds to the nearest frame with ties to even: 2.5 s at 29.97 fps is 74.925 and
        ' gives frame 75. The size limit is stride times at most 1080 rows, so a 2160-row video
        ' with a 7680-byte stride is given 8,294,400 bytes; the return code and outSec are
        ' discarded.
        GetFrameAt(handle, CLng(_seekSeconds * fps), buffer, stride * Math.Min(h, 1080), sec)
    End Sub


    ' =========================================================================
    ' 描画エンジン関連 (HuntRenderEngine.dll - Canvas)
    ' =========================================================================

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="InitRenderEngine")>
    Public Shared Function InitRenderEngine() As Integer
    End Function

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="SetCanvasSize")>
    Public Shared Function SetCanvasSize(width As Integer, height As Integer) As Integer
    End Function

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="BeginFrame")>
    Public Shared Sub BeginFrame(r As Single, g As Single, b As Single, a As Single)
    End Sub

    ''' <summary>
    ''' The parameters are marshalled positionally as Cdecl arguments, so their order and their
    ''' Integer or Single types must match the native export exactly; isVideo is an Integer flag,
    ''' not a Boolean.
    ''' </summary>
    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="DrawImageFrame")>
    Public Shared Sub DrawImageFrame(
        trackIdx As Integer, pBuffer As IntPtr, clipID As Integer, isVideo As Integer,
        bufW As Integer, bufH As Integer, origW As Single, origH As Single,
        posX As Single, posY As Single, rotate As Single, scale As Single,
        opacity As Single, bpp As Integer,
        srcX As Single, srcY As Single, srcW As Single, srcH As Single
    )
    End Sub

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="EndFrame")>
    Public Shared Function EndFrame() As Integer
    End Function

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetInteropSurface")>
    Public Shared Function GetInteropSurface() As IntPtr
    End Function

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="ReleaseRenderEngine")>
    Public Shared Sub ReleaseRenderEngine()
    End Sub

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="ClearCanvas")>
    Public Shared Sub ClearCanvas(r As Single, g As Single, b As Single, a As Single)
    End Sub
    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="BeginDraw")>
    Public Shared Sub BeginDraw()
    End Sub

#Region "sh整理予定"
    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="EndDraw")>
    Public Shared Function EndDraw() As Integer
    End Function

    ''' <summary>
    ''' A second overload bound to the same native BeginFrame symbol with two extra integers; VB
    ''' picks between the overloads by argument count, and each call passes only the arguments its
    ''' own declaration lists.
    ''' </summary>
    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="BeginFrame")>
    Public Shared Sub BeginFrame(r As Single, g As Single, b As Single, a As Single, frameIdx As Integer, target As Integer)
    End Sub

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetFramePixels")>
    Public Shared Function GetFramePixels(pDestBuffer As IntPtr, bufferSize As Integer) As Integer
    End Function

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, EntryPoint:="StartEncoder")>
    Public Shared Function StartEncoder(command As String, w As Integer, h As Integer, mode As Integer) As Integer
    End Function

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="SubmitFrame")>
    Public Shared Function SubmitFrame() As Integer
    End Function

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="StopEncoder")>
    Public Shared Sub StopEncoder()
    End Sub
    ' --- GPU FFmpeg 直挿し用インポート関数 ---
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetFrameFastForward")>
    Public Shared Function GetFrameFastForward(handle As IntPtr, frameNumber As Long, outBuffer As IntPtr, bufferSize As Integer, ByRef outSec As Double) As Integer
    End Function

    ''' <summary>
    ''' Twenty-two positional Cdecl arguments; shapeType and the three opt values are forwarded as
    ''' given, so their meaning is set entirely by the native export.
    ''' </summary>
    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="DrawShapeFrame")>
    Public Shared Sub DrawShapeFrame(
        trackIdx As Integer, shapeType As Integer,
        fillR As Single, fillG As Single, fillB As Single, fillA As Single,
        borderR As Single, borderG As Single, borderB As Single, borderThickness As Single,
        lineJoin As Integer, posX As Single, posY As Single, width As Single, height As Single,
        rotate As Single, scale As Single, globalOpacity As Single,
        opt1 As Single, opt2 As Single, opt3 As Single, clipID As Integer
    )
    End Sub
#End Region
    ' =========================================================================
    ' VRAM直描画（クリップパフォーマンス向上アップデート）
    ' =========================================================================
    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="InitMainBuf")>
    Public Shared Function InitMainBuf(width As Integer, height As Integer) As Integer
    End Function

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="InitBuf")>
    Public Shared Function InitBuf(width As Integer, height As Integer, slotCount As Integer) As Integer
    End Function

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="GetVramPtr")>
    Public Shared Function GetVramPtr(slotIndex As Integer) As IntPtr
    End Function

    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="PrepareSlot")>
    Public Shared Function PrepareSlot(slotIndex As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Bound to the decoder library even though it sits among the render-buffer declarations; it
    ''' takes a slot index, a pointer and a size, and returns an IntPtr.
    ''' </summary>
    <DllImport(DllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="SetGlobalVideoTargetPointer")>
    Public Shared Function SetGlobalVideoTargetPointer(slotIndex As Integer, targetPtr As IntPtr, width As Integer, height As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' CharSet.Ansi makes the path reach native code as an ANSI string.
    ''' </summary>
    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi, EntryPoint:="SetLogPath")>
    Public Shared Sub SetLogPath(path As String)
    End Sub

#Region "Text描画"
    ''' <summary>
    ''' Sequential layout with Pack 4 fixes the field order and offsets: one Integer and five
    ''' Singles, 24 bytes, which the header repeats five times inline.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Structure D2D_DecorationLayer
        ''' <summary>
        ''' ConvertToD2DLayer writes 1 for an outline layer and 0 for any other decoration type.
        ''' </summary>
        Public Type As Integer
        Public r As Single, g As Single, b As Single, a As Single
        Public size As Single
    End Structure

    ''' <summary>
    ''' Enabled is an Integer rather than a Boolean, so it takes exactly four bytes; the record is
    ''' 32 bytes in all.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Structure D2D_TextShadow
        Public Enabled As Integer
        Public r As Single, g As Single, b As Single, a As Single
        Public size As Single, angle As Single, blur As Single
    End Structure

    ''' <summary>
    ''' Embedded inline in D2D_TextHeader, so inserting or reordering a field here shifts every
    ''' later offset the native side reads.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Structure D2D_BaseSettings
        Public IsVisible As Integer
        ''' <summary>
        ''' Filled as (100 - GlobalOpacity) / 100 from the style, so it reaches native code as an
        ''' opacity between 0 and 1 whenever the style value lies between 0 and 100.
        ''' </summary>
        Public GlobalOpacity As Single
        Public FillR As Single
        Public FillG As Single
        Public FillB As Single
        Public FillA As Single
        Public BorderR As Single
        Public BorderG As Single
        Public BorderB As Single
        Public BorderA As Single
        Public BorderThickness As Single
        ''' <summary>
        ''' The base shape's enum value is sent as its Integer code.
        ''' </summary>
        Public Shape As Integer
        Public ShapeOption As Single
        Public PadT As Single
        Public PadB As Single
        Public PadL As Single
        Public PadR As Single
        Public ShadowEnabled As Integer
        Public ShadowR As Single
        Public ShadowG As Single
        Public ShadowB As Single
        Public ShadowA As Single
        Public ShadowSize As Single
        Public ShadowBlur As Single
        Public ShadowAngle As Single
        ''' <summary>
        ''' The four ExportBaseAbs values are copied straight from the style's base settings, with
        ''' no conversion.
        ''' </summary>
        Public ExportBaseAbsX As Single
        Public ExportBaseAbsY As Single
        Public ExportBaseAbsW As Single
        Public ExportBaseAbsH As Single
    End Structure

    ''' <summary>
    ''' Passed ByRef to DrawTextLayer, so the marshaller copies it into native memory, allocates a
    ''' wide string for FontFamily, and releases that string when the call returns.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Structure D2D_TextHeader
        ''' <summary>
        ''' Must equal the number of D2D_CharData records in the array passed with it; DrawTextToD2D
        ''' takes both from the same Characters count.
        ''' </summary>
        Public CharCount As Integer
        ''' <summary>
        ''' LPWStr makes this field a pointer to a UTF-16 string in the native layout, not inline
        ''' characters.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public FontFamily As String
        Public FontSize As Single
        Public FontWeight As Integer
        Public FontStyle As Integer
        ''' <summary>
        ''' DrawTextToD2D always sends 96.
        ''' </summary>
        Public Dpi As Single
        Public GlobalPosX As Single, GlobalPosY As Single
        Public GlobalRotation As Single, GlobalPivotX As Single, GlobalPivotY As Single
        Public GlobalOpacity As Single, GlobalKerning As Single
        Public LineSpacing As Single, LineHeight As Single
        ''' <summary>
        ''' hAlign and vAlign are Singles while txtAlign is an Integer; the enum values are assigned
        ''' through CInt and widened into the Single fields.
        ''' </summary>
        Public hAlign As Single, vAlign As Single, txtAlign As Integer
        Public IsLayoutIncludingDecoration As Integer
        ''' <summary>
        ''' The five decoration layers sit inline one after another rather than behind an array
        ''' pointer, so the native side reads each at a fixed offset.
        ''' </summary>
        Public Dec1 As D2D_DecorationLayer, Dec2 As D2D_DecorationLayer, Dec3 As D2D_DecorationLayer
        Public Dec4 As D2D_DecorationLayer, Dec5 As D2D_DecorationLayer
        Public Shadow As D2D_TextShadow
        Public Base As D2D_BaseSettings
    End Structure

    ''' <summary>
    ''' One element of the unmanaged character array; Marshal.SizeOf of this type sets the spacing
    ''' between elements, so the spacing always matches this layout.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Public Structure D2D_CharData
        ''' <summary>
        ''' Filled from AscW of one Char, so it carries a single UTF-16 code unit.
        ''' </summary>
        Public UnicodeChar As Integer
        ''' <summary>
        ''' After StructureToPtr each element owns its own native string, which is why every element
        ''' must go through DestroyStructure.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public FontFamily As String
        Public FontSize As Single
        Public FontWeight As Integer
        Public FontStyle As Integer
        Public r As Single, g As Single, b As Single, a As Single
        Public posX As Single, posY As Single
        Public centerX As Single, centerY As Single
        Public rotate As Single, skew As Single
        Public scaleX As Single, scaleY As Single
        Public kerning As Single
        Public offsetX As Single, offsetY As Single
    End Structure

    ''' <summary>
    ''' pCharDataArray must point to header.CharCount consecutive D2D_CharData records spaced by
    ''' Marshal.SizeOf.
    ''' </summary>
    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="DrawTextLayer")>
    Public Shared Sub DrawTextLayer(ByRef header As D2D_TextHeader, pCharDataArray As IntPtr)
    End Sub

    Public Shared Function GetStableHashCode(str As String) As String
        ' パス "...フォルダ\Projects\ファイル名" の「Projects\ファイル名」以降を抽出
        Dim coreStr As String = str
        ' LastIndexOf finds the last \Projects\ segment; the search ignores case, but the
        ' extracted text keeps its case, so the hash itself is case sensitive.
        Dim pIdx As Integer = str.LastIndexOf("\Projects\", StringComparison.OrdinalIgnoreCase)
        If pIdx >= 0 Then
            ' pIdx + 1 drops the leading backslash: C:\A\Projects\clip.mp4 and
            ' D:\B\Projects\clip.mp4 both reduce to Projects\clip.mp4 and get the same hash.
            coreStr = str.Substring(pIdx + 1)
        Else
            ' Tried only when there is no \Projects\ segment; with neither segment the whole path
            ' is hashed.
            Dim tIdx As Integer = str.LastIndexOf("\textpreset\", StringComparison.OrdinalIgnoreCase)
            If tIdx >= 0 Then
                coreStr = str.Substring(tIdx + 1)
            End If
        End If

        ' 実行ごとに変わらない安定したハッシュを作成
        Dim hash As Long = 0
        ' A polynomial hash over UTF-16 code units, kept modulo 2^32: for "ab" it is 97, then
        ' 97*31+98 = 3105, which is returned as "C21".
        For Each c As Char In coreStr
            ' Before masking the value is at most (2^32 - 1) * 31 + 65535, well inside the range
            ' of Long, so the multiply never overflows.
            hash = (hash * 31 + AscW(c))
            ' 0xFFFFFFFF でマスクし、32bit 値として保持する。
            hash = hash And &HFFFFFFFFL
        Next
        ' 16進数で格納
        Return hash.ToString("X")
    End Function

    Public Shared Function GetResolvedFontInfo(family As System.Windows.Media.FontFamily, weight As System.Windows.FontWeight) As (Name As String, Weight As Integer)
        ' The fallback name, used if no glyph typeface resolves: the family's Source string as
        ' given.
        Dim targetName As String = family.Source

        ' 太さ・スタイルともにデフォルトを設定
        Dim targetWeight As Integer = weight.ToOpenTypeWeight()

        ' Any exception during lookup or trimming is swallowed, and whatever targetName and
        ' targetWeight hold at that point is returned.
        Try
            ' Style and stretch are fixed at Normal, so no italic or condensed face is chosen
            ' here; the callers likewise send FontStyle as 0.
            Dim tf As New System.Windows.Media.Typeface(family, System.Windows.FontStyles.Normal, weight, System.Windows.FontStretches.Normal)
            Dim face As System.Windows.Media.GlyphTypeface = Nothing

            ' TryGetGlyphTypeface fails when no physical face matches, and then the name and
            ' weight keep their fallbacks.
            If tf.TryGetGlyphTypeface(face) Then
                ' フォント名解決
                Dim ja As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("ja-jp")
                ' The Japanese Win32 family name is preferred; otherwise the first name in the
                ' dictionary is taken.
                If face.Win32FamilyNames.ContainsKey(ja) Then
                    targetName = face.Win32FamilyNames(ja)
                Else
                    targetName = face.Win32FamilyNames.Values.FirstOrDefault()
                End If

                ' The weight comes from the face that actually matched, which can differ from the
                ' requested one when the family lacks that weight.
                targetWeight = face.Weight.ToOpenTypeWeight()
            End If

            ' Strips a trailing weight word so native code gets a bare family name plus a separate
            ' numeric weight. "X SemiBold" does not match " Bold" because of the leading space, so
            ' it becomes "X" at " SemiBold". "X Bold Light" keeps " Bold", because " Bold" is
            ' tested before " Light" is stripped.
            For Each w In {" Ultra", " Black", " Heavy", " Bold", " SemiBold", " Light", " Thin", " Regular", " Medium"}
                If targetName.EndsWith(w, StringComparison.OrdinalIgnoreCase) Then
                    targetName = targetName.Substring(0, targetName.Length - w.Length).Trim()
                End If
            Next
        Catch
        End Try

        Return (targetName, targetWeight)
    End Function

    ''' <summary>
    ''' Each channel is divided by 255 to fall between 0 and 1; alpha is always 1 whatever the
    ''' colour's own alpha, and Size is narrowed to Single.
    ''' </summary>
    Public Shared Function ConvertToD2DLayer(layer As DecorationLayer) As D2D_DecorationLayer
        Return New D2D_DecorationLayer With {
            .Type = If(layer.Type = DecorationType.Outline, 1, 0),
            .r = layer.Color.R / 255.0F,
            .g = layer.Color.G / 255.0F,
            .b = layer.Color.B / 255.0F,
            .a = 1.0F,
            .size = CSng(layer.Size)
        }
    End Function

    Public Shared Function GetFadeMultiplier(vClip As VisualClip, currentTime As Double, fps As Double) As Double
        ' relTime is the time since the clip start in seconds; fades are given in frames and
        ' converted with fps.
        Dim relTime As Double = currentTime - vClip.StartTime
        Dim opMult As Double = 1.0

        If vClip.FadeInFrames > 0 Then
            ' 15 fade-in frames at 30 fps give 0.5 s, so at relTime 0.25 the multiplier is 0.5.
            Dim fadeInDuration As Double = vClip.FadeInFrames / fps
            If relTime < fadeInDuration AndAlso fadeInDuration > 0 Then
                opMult = Math.Min(opMult, relTime / fadeInDuration)
            End If
        End If

        If vClip.FadeOutFrames > 0 Then
            Dim fadeOutDuration As Double = vClip.FadeOutFrames / fps
            ' With Duration 4 s and 30 fade-out frames (1 s), relTime 3.5 leaves 0.5 s and gives
            ' 0.5; where the two fades overlap, the smaller value wins.
            Dim timeRemaining As Double = vClip.Duration - relTime
            If timeRemaining < fadeOutDuration AndAlso fadeOutDuration > 0 Then
                opMult = Math.Min(opMult, timeRemaining / fadeOutDuration)
            End If
        End If

        ' Each branch only lowers opMult, and only with a ratio below 1, so the result stays
        ' between 0 and 1. A negative ratio, from a time before the start with a fade-in or past
        ' the end with a fade-out, becomes 0.
        Return Math.Max(0.0, opMult)
    End Function

    ' ==================================================================================
    ' Renderer.DrawTelopToD2D (MediaEngineへ移管・リフファクタリング済) 
    ' ==================================================================================
    ' styleSource に文字スタイルを持つオブジェクトを渡すことで、優先的にそちらのスタイルを描画します。
    ' 後方互換性のため省略可能で、省略時は obj 自身のスタイルを使用します。
    Public Shared Sub DrawTextToD2D(clip As TextClip, obj As TextObject, time_global As Double, fps As Double, Optional styleSource As TextObject = Nothing)
        ' Returns before any allocation when there are no characters, so DrawTextLayer never
        ' receives an empty array.
        If obj.Characters.Count = 0 Then Return

        ' 文字スタイル計算用のソース（指定がなければ自身）
        Dim s_src As TextObject = If(styleSource, obj)

        ' Header font, size, layout and the shadow on/off flag come from obj; only the
        ' decorations, shadow colour and geometry, and base settings come from s_src.
        Dim defaultFontInfo = GetResolvedFontInfo(obj.DefaultFontFamily, System.Windows.FontWeight.FromOpenTypeWeight(obj.DefaultFontWeight))
        ' globalOp combines the clip opacity with the fade multiplier; it is written into the
        ' header and also multiplied into each character's alpha below.
        Dim globalOp As Single = CSng(clip.Opacity * GetFadeMultiplier(clip, time_global, fps))

        ' デコレーションは GetStyleDecorations を通さず、指定されたソースのものを直接参照
        ' 影の色・サイズ等はソースから取得
        Dim d2dHdr As New MediaEngine.D2D_TextHeader With {
            .CharCount = obj.Characters.Count,
            .FontFamily = defaultFontInfo.Name,
            .FontSize = CSng(obj.DefaultFontSize),
            .FontWeight = defaultFontInfo.Weight,
            .FontStyle = 0,
            .Dpi = 96.0F,
            .GlobalPosX = 0.0F,
            .GlobalPosY = 0.0F,
            .GlobalRotation = CSng(obj.Rotation),
            .GlobalPivotX = obj.ExportGlobalPivotX,
            .GlobalPivotY = obj.ExportGlobalPivotY,
            .GlobalOpacity = globalOp,
            .GlobalKerning = CSng(obj.GlobalKerning),
            .LineSpacing = CSng(obj.LineSpacing),
            .LineHeight = CSng(obj.LineHeight),
            .hAlign = CInt(obj.HorizontalAlignment),
            .vAlign = CInt(obj.VerticalAlignment),
            .txtAlign = CInt(obj.TextAlignment),
            .IsLayoutIncludingDecoration = If(obj.IsLayoutIncludingDecoration, 1, 0),
            .Dec1 = ConvertToD2DLayer(s_src.Decorations(0)),
            .Dec2 = ConvertToD2DLayer(s_src.Decorations(1)),
            .Dec3 = ConvertToD2DLayer(s_src.Decorations(2)),
            .Dec4 = ConvertToD2DLayer(s_src.Decorations(3)),
            .Dec5 = ConvertToD2DLayer(s_src.Decorations(4)),
            .Shadow = New MediaEngine.D2D_TextShadow With {
                .Enabled = If(obj.IsShadowEnabled, 1, 0),
                .r = s_src.ShadowColor.R / 255.0F,
                .g = s_src.ShadowColor.G / 255.0F,
                .b = s_src.ShadowColor.B / 255.0F,
                .a = s_src.ShadowColor.A / 255.0F,
                .size = CSng(s_src.ShadowSize),
                .angle = CSng(s_src.ShadowAngle),
                .blur = CSng(s_src.ShadowBlur)
            },
            .Base = New MediaEngine.D2D_BaseSettings()
        }

        ' ベース設定の転送
        Dim base = s_src.BaseSettings
        ' Base settings come from s_src, and the visibility Boolean becomes an Integer 1 or 0.
        d2dHdr.Base.IsVisible = If(base.IsVisible, 1, 0)
        ' Stored as a percentage taken from 100: a style value of 30 sends 0.7.
        d2dHdr.Base.GlobalOpacity = CSng((100 - base.GlobalOpacity) / 100.0)
        d2dHdr.Base.FillR = base.FillColor.R / 255.0F
        d2dHdr.Base.FillG = base.FillColor.G / 255.0F
        d2dHdr.Base.FillB = base.FillColor.B / 255.0F
        ' Fill alpha uses the same inversion, so a FillOpacity of 0 sends 1.0 and 100 sends 0.
        d2dHdr.Base.FillA = CSng((100 - base.FillOpacity) / 100.0)
        d2dHdr.Base.BorderR = base.BorderColor.R / 255.0F
        d2dHdr.Base.BorderG = base.BorderColor.G / 255.0F
        d2dHdr.Base.BorderB = base.BorderColor.B / 255.0F
        ' 現状、エクスポートベースレイヤーのボーダーは不透明度が機能していないため、1.0F で固定
        d2dHdr.Base.BorderA = 1.0F
        d2dHdr.Base.BorderThickness = CSng(base.BorderThickness)
        ' The shape enum is sent as its Integer code.
        d2dHdr.Base.Shape = CInt(base.Shape)
        d2dHdr.Base.ShapeOption = CSng(base.ShapeOption)
        d2dHdr.Base.PadT = CSng(base.PaddingTop)
        d2dHdr.Base.PadB = CSng(base.PaddingBottom)
        d2dHdr.Base.PadL = CSng(base.PaddingLeft)
        d2dHdr.Base.PadR = CSng(base.PaddingRight)
        d2dHdr.Base.ExportBaseAbsX = base.ExportBaseAbsX
        d2dHdr.Base.ExportBaseAbsY = base.ExportBaseAbsY
        d2dHdr.Base.ExportBaseAbsW = base.ExportBaseAbsW
        d2dHdr.Base.ExportBaseAbsH = base.ExportBaseAbsH

        ' Marshal.SizeOf gives the unmanaged size under the Pack 4 layout, including the
        ' FontFamily pointer, so the element spacing matches what native code walks.
        Dim charSize As Integer = Marshal.SizeOf(GetType(MediaEngine.D2D_CharData))
        ' One block holds all characters; AllocHGlobal does not zero it, which is why
        ' StructureToPtr below is told not to free any old contents.
        Dim pCharArray As IntPtr = Marshal.AllocHGlobal(charSize * obj.Characters.Count)

        Try
            For i As Integer = 0 To obj.Characters.Count - 1
                Dim c_info = obj.Characters(i)
                ' Fonts are resolved per character on every draw, so a text with mixed fonts sends
                ' each one separately.
                Dim resolvedCharFont = GetResolvedFontInfo(c_info.FontFamily, System.Windows.FontWeight.FromOpenTypeWeight(c_info.FontWeight))

                ' Position, colour, rotation and scale come from the ExportAbs values already
                ' stored on the character; only alpha is changed here, by globalOp.
                Marshal.StructureToPtr(New MediaEngine.D2D_CharData With {
                    .UnicodeChar = AscW(c_info.Character),
                    .FontFamily = resolvedCharFont.Name,
                    .FontSize = CSng(c_info.FontSize),
                    .FontWeight = resolvedCharFont.Weight,
                    .FontStyle = 0,
                    .r = c_info.ExportAbsR,
                    .g = c_info.ExportAbsG,
                    .b = c_info.ExportAbsB,
                    .a = c_info.ExportAbsA * globalOp,
                    .posX = c_info.ExportAbsPosX,
                    .posY = c_info.ExportAbsPosY,
                    .centerX = c_info.ExportAbsCenterX,
                    .centerY = c_info.ExportAbsCenterY,
                    .rotate = c_info.ExportAbsRotation,
                    .skew = CSng(c_info.SkewAngle),
                    .scaleX = c_info.ExportAbsScaleX,
                    .scaleY = c_info.ExportAbsScaleY,
                    .kerning = CSng(c_info.Kerning),
                    .offsetX = CSng(c_info.Offset.X),
                    .offsetY = CSng(c_info.Offset.Y)
                }, New IntPtr(pCharArray.ToInt64() + (i * charSize)), False) ' False = 上書きモード
            Next
            ' The header is marshalled ByRef and the array pointer is passed as is; native code
            ' must be done with both before the Finally block releases them.
            DrawTextLayer(d2dHdr, pCharArray)
        Finally
            ' 成功・失敗に関わらず、配列内の確保済み文字列を確実に解放する
            For i As Integer = 0 To obj.Characters.Count - 1
                ' DestroyStructure frees each element's marshalled FontFamily string, which
                ' FreeHGlobal alone would leave allocated.
                Marshal.DestroyStructure(New IntPtr(pCharArray.ToInt64() + (i * charSize)), GetType(MediaEngine.D2D_CharData))
            Next
            Marshal.FreeHGlobal(pCharArray)
        End Try
    End Sub
#End Region

#Region "Table描画用 (Direct2D Exports)"
    ''' <summary>
    ''' Embedded inline in D2D_TableHeader; this Sequential, Pack 4 layout must match the native
    ''' struct field for field.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4)>
    Public Structure D2D_TableTitleData
        Public textOffset As Integer
        Public fontOffset As Integer
        Public fontSize As Single
        Public fontWeight As Integer
        Public textR As Single, textG As Single, textB As Single, textA As Single
        Public backR As Single, backG As Single, backB As Single, backA As Single
        Public hAlign As Integer
        Public vAlign As Integer
        Public offset_x As Single, offset_y As Single
    End Structure

    ''' <summary>
    ''' With Pack 4, pImageBuffer falls at offset 76, a 4-byte boundary, even in a 64-bit process,
    ''' so the native struct must use the same packing.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4)>
    Public Structure D2D_TableCellData
        Public rowIndex As Integer
        Public colIndex As Integer
        Public textOffset As Integer
        Public fontOffset As Integer
        Public fontSize As Single
        Public fontWeight As Integer
        Public textR As Single, textG As Single, textB As Single, textA As Single
        Public backR As Single, backG As Single, backB As Single, backA As Single
        Public hAlign As Integer
        Public vAlign As Integer
        ' 描画オフセット ---
        Public offset_x As Single, offset_y As Single
        ' === 画像セル対応 ===
        Public imageID As Integer
        ''' <summary>
        ''' Only a pointer travels in the record; the pixel memory it points to must stay allocated
        ''' until DrawTableLayer returns.
        ''' </summary>
        Public pImageBuffer As System.IntPtr
        Public imgW As Integer
        Public imgH As Integer
        Public imgBpp As Integer
    End Structure

    ''' <summary>
    ''' The title record and the selection fields sit inline, so the whole header has one fixed
    ''' native size and layout.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=4)>
    Public Structure D2D_TableHeader
        Public pos_x As Single, pos_y As Single
        Public colCount As Integer, rowCount As Integer, cellCount As Integer
        Public borderR As Single, borderG As Single, borderB As Single, borderA As Single
        Public borderThickness As Single, borderLineJoin As Integer, globalOpacity As Single
        Public title As D2D_TableTitleData

        Public highlightEnabled As Integer
        ' --- セル選択状態 ---
        Public selectedRow As Integer
        Public selectedCol As Integer
    End Structure

    ''' <summary>
    ''' Takes an IntPtr rather than a structure, so nothing is converted at the call; the memory it
    ''' points to must already hold the table data in native layout.
    ''' </summary>
    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="DrawTableLayer")>
    Public Shared Sub DrawTableLayer(pData As System.IntPtr)
    End Sub
#End Region

#Region "描画キャッシュ連動処理"
    <DllImport(RenderDllPath, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="ClearCache")>
    Public Shared Sub ClearCache()
    End Sub
#End Region

    ' =========================================================================
    ' サムネイル画像生成（非同期）
    ' =========================================================================

    Public Async Function GenerateThumbnailAsync(videoPath As String, projectFolderPath As String, timeInSeconds As Double) As Task(Of String)
        ' All work runs on a thread-pool thread; the result is the path of the cached JPEG, or
        ' Nothing when opening, reading the info or decoding fails.
        Return Await Task.Run(Function()
                                  ' Thumbnails go in the project's Temp folder, which is created
                                  ' on demand.
                                  Dim tempDir As String = System.IO.Path.Combine(projectFolderPath, "Temp")
                                  If Not System.IO.Directory.Exists(tempDir) Then System.IO.Directory.CreateDirectory(tempDir)

                                  ' The cache name is the file's base name, the stable path hash
                                  ' and a _thumb.jpg suffix; the time is not part of it, so a
                                  ' different timeInSeconds still returns an existing thumbnail.
                                  Dim thumbName As String = System.IO.Path.GetFileNameWithoutExtension(videoPath) & "_" & GetStableHashCode(videoPath) & "_thumb.jpg"
                                  Dim thumbPath As String = System.IO.Path.Combine(tempDir, thumbName)

                                  ' 既に存在する場合は生成をスキップ
                                  If System.IO.File.Exists(thumbPath) Then Return thumbPath

                                  ' Both unmanaged resources start at zero, so the Finally block
                                  ' can tell which of them were acquired.
                                  Dim handle As IntPtr = IntPtr.Zero
                                  Dim w As Integer, h As Integer, b As Integer, fps As Double, tf As Long
                                  Dim pBuffer As IntPtr = IntPtr.Zero
                                  Dim sec As Double = 0.0

                                  Try
                                      ' Both the return code and a zero handle are checked; a
                                      ' Return inside the Try still runs the Finally block.
                                      If MediaEngine.OpenMedia(videoPath, handle, 0, 1, 0) <> 0 OrElse handle = IntPtr.Zero Then Return Nothing
                                      ' Zero width, height or fps would give an empty buffer or a
                                      ' meaningless frame index, so any of them ends the attempt.
                                      If MediaEngine.GetVideoInfo(handle, w, h, b, fps, tf) <> 0 OrElse w = 0 OrElse h = 0 OrElse fps = 0 Then Return Nothing

                                      ' The index is clamped to 0..tf-1: at 30 fps with 300
                                      ' frames, a request at 12 s gives 360, which is pulled back
                                      ' to 299.
                                      Dim targetFrame As Long = CLng(timeInSeconds * fps)
                                      If targetFrame < 0 Then targetFrame = 0
                                      If targetFrame >= tf Then targetFrame = tf - 1

                                      ' Pixels times bytes per pixel, e.g. 1920 x 1080 x 4 =
                                      ' 8,294,400; the stride of w*b used below assumes rows with
                                      ' no padding.
                                      Dim bufferSize As Integer = w * h * b
                                      pBuffer = System.Runtime.InteropServices.Marshal.AllocHGlobal(bufferSize)

                                      ' 最速モードでデコード
                                      If MediaEngine.GetFrameAtSamune(handle, targetFrame, pBuffer, bufferSize, sec) = 0 Then
                                          ' b = 4 is read as BGRA with alpha, and any other value
                                          ' as 24-bit BGR.
                                          Dim pFormat As System.Windows.Media.PixelFormat = If(b = 4, System.Windows.Media.PixelFormats.Bgra32, System.Windows.Media.PixelFormats.Bgr24)
                                          Dim stride As Integer = w * b
                                          ' BitmapSource.Create copies the pixels out of pBuffer,
                                          ' so freeing the buffer in Finally does not affect the
                                          ' bitmap.
                                          Dim bitmapSource = System.Windows.Media.Imaging.BitmapSource.Create(w, h, 96.0, 96.0, pFormat, Nothing, pBuffer, bufferSize, stride)
                                          ' Freezing lets the bitmap be used from threads other
                                          ' than the one that created it.
                                          bitmapSource.Freeze()

                                          ' 縮小 (幅が120pxになるよう縮小倍率を計算)
                                          Dim scale As Double = 120.0 / bitmapSource.PixelWidth
                                          ' Both axes use the same factor, so the aspect ratio is
                                          ' kept: a 1920-pixel-wide frame gets 0.0625 and becomes
                                          ' 120 pixels wide.
                                          Dim scaleTransform = New System.Windows.Media.ScaleTransform(scale, scale)
                                          Dim transformedBitmap = New System.Windows.Media.Imaging.TransformedBitmap(bitmapSource, scaleTransform)

                                          ' JPEGエンコードして保存
                                          Dim encoder = New System.Windows.Media.Imaging.JpegBitmapEncoder() With {.QualityLevel = 85}
                                          encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(transformedBitmap))

                                          ' FileMode.Create overwrites any file that appeared
                                          ' after the existence check.
                                          Using fs = New System.IO.FileStream(thumbPath, System.IO.FileMode.Create)
                                              encoder.Save(fs)
                                          End Using
                                          Return thumbPath
                                      End If
                                  Finally
                                      If pBuffer <> IntPtr.Zero Then System.Runtime.InteropServices.Marshal.FreeHGlobal(pBuffer)
                                      If handle <> IntPtr.Zero Then MediaEngine.CloseMedia(handle)
                                  End Try
                                  ' Reached only when GetFrameAtSamune returns non-zero.
                                  Return Nothing
                              End Function)
    End Function

    ' =========================================================================
    ' プロキシ動画作成（非同期・低優先度）
    ' =========================================================================

    Public Async Function CreateProxyFileAsync(asset As MediaAsset, projectFolderPath As String) As Task
        ' ロック状態であれば即座に終了
        If asset.IsProxyProcessing OrElse asset.IsProxyReady Then
            Return
        End If

        ' The path and flags are set on the calling thread before the first await, so a second
        ' call made in the meantime sees IsProxyProcessing and returns at once.
        Dim tempDir As String = System.IO.Path.Combine(projectFolderPath, "Temp")
        If Not System.IO.Directory.Exists(tempDir) Then System.IO.Directory.CreateDirectory(tempDir)
        ' The proxy name is the source base name plus the stable path hash with a .mov extension,
        ' so a given source maps to the same proxy across runs.
        Dim proxyName As String = System.IO.Path.GetFileNameWithoutExtension(asset.FilePath) & "_" & GetStableHashCode(asset.FilePath) & "_proxy.mov"
        ' The path is stored even when the proxy is about to be built, so the failure path can
        ' delete a partial file at this same path.
        asset.ProxyFilePath = System.IO.Path.Combine(tempDir, proxyName)

        ' 既にプロキシファイルが存在する場合はスキップ
        If System.IO.File.Exists(asset.ProxyFilePath) Then
            ' An existing file counts as finished, and progress jumps straight to 1.
            asset.IsProxyReady = True
            asset.ProxyProgress = 1.0
            Return
        End If

        asset.IsProxyProcessing = True
        asset.ProxyProgress = 0.0

        ' Everything below runs on the thread pool, and the Catch absorbs failures, so the
        ' returned Task completes normally even when ffmpeg fails.
        Await Task.Run(Sub()
                           Try

                               ' 1. MediaEngine を使用してトータルフレーム数を取得
                               Dim handle As IntPtr
                               Dim tw As Integer, th As Integer, tb As Integer
                               Dim tfps As Double
                               ' Stays 0 if the source cannot be opened; that turns off progress
                               ' reporting but ffmpeg still runs.
                               Dim totalFrames As Long = 0

                               ' 初期化と情報取得
                               If MediaEngine.OpenMedia(asset.FilePath, handle, 0, 1, 0) = 0 Then
                                   ' The return code is not checked; on failure totalFrames keeps
                                   ' its 0.
                                   MediaEngine.GetVideoInfo(handle, tw, th, tb, tfps, totalFrames)
                                   MediaEngine.CloseMedia(handle)
                               End If

                               ' An ffmpeg.exe next to the application is preferred; otherwise the
                               ' bare name is handed to Process, which searches for it the usual
                               ' Windows way.
                               Dim ffmpegExePath As String = If(System.IO.File.Exists(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "ffmpeg.exe")),
                                                                System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "ffmpeg.exe"), "ffmpeg.exe")

                               ' 2. ハードウェアエンコード設定の最適化 (描画・エンコード優先)
                               Dim isHighQuality As Boolean = TimelineControl.AppSettings.HighQualityProxy
                               ' The HighQualityProxy setting selects a 1920x1080 proxy; otherwise it is
                               ' 960x540.
                               Dim proxyW As Integer = If(isHighQuality, 1920, 960)
                               Dim proxyH As Integer = If(isHighQuality, 1080, 540)
                               Dim proxyGop As Integer = 20 ' 編集のシークのしやすさを考慮し20

                               ' グローバルに設定されたコーデックを使用
                               Dim encoderName As String = MainWindow.OptimalEncoderName
                               ' Replaced in every branch of the Select below.
                               Dim quality As String = ""
                               ' Audio is always AAC at 48 kHz, stereo, 128 kbit/s, whichever
                               ' video encoder is chosen.
                               Dim audioArgs As String = "-c:a aac -ar 48000 -ac 2 -b:a 128k"
                               ' キーフレーム間隔(GOP)を固定し、B-framesを0にすることでシーク精度と負荷を向上
                               Dim gopArgs As String = $"-g {proxyGop} -bf 0 -pix_fmt yuv420p"
                               Dim ffmpegArgs As String

                               ' The three hardware encoders also get -hwaccel auto, while the
                               ' libx264 fallback decodes without it. High-quality mode sends 19
                               ' to the hardware encoders and 18 to libx264, and otherwise 30 or
                               ' 32.
                               Select Case encoderName
                                   Case "h264_nvenc"
                                       Dim cq As Integer = If(isHighQuality, 19, 30)
                                       quality = $"-c:v h264_nvenc -preset p1 -cq {cq} {gopArgs}"
                                       ' Both paths are wrapped in double quotes so spaces
                                       ' survive, and -y lets ffmpeg overwrite the output path.
                                       ffmpegArgs = $"-y -hwaccel auto -i ""{asset.FilePath}"" {quality} {audioArgs} -vf ""scale={proxyW}:{proxyH}"" ""{asset.ProxyFilePath}"""
                                   Case "h264_amf"
                                       Dim qp As Integer = If(isHighQuality, 19, 30)
                                       quality = $"-c:v h264_amf -quality speed -rc cqp -qp_i {qp} -qp_p {qp} {gopArgs}"
                                       ffmpegArgs = $"-y -hwaccel auto -i ""{asset.FilePath}"" {quality} {audioArgs} -vf ""scale={proxyW}:{proxyH}"" ""{asset.ProxyFilePath}"""
                                   Case "h264_qsv"
                                       Dim q As Integer = If(isHighQuality, 19, 30)
                                       quality = $"-c:v h264_qsv -preset veryfast -global_quality {q} {gopArgs}"
                                       ffmpegArgs = $"-y -hwaccel auto -i ""{asset.FilePath}"" {quality} {audioArgs} -vf ""scale={proxyW}:{proxyH}"" ""{asset.ProxyFilePath}"""
                                   Case Else
                                       Dim crf As Integer = If(isHighQuality, 18, 32)
                                       quality = $"-c:v libx264 -preset ultrafast -crf {crf} {gopArgs}"
                                       ffmpegArgs = $"-y -i ""{asset.FilePath}"" {quality} {audioArgs} -vf ""scale={proxyW}:{proxyH}"" ""{asset.ProxyFilePath}"""
                               End Select

                               ' 終了後 (失敗時も) プロセスのハンドルを解放する
                               Using progressProc As New Process() With {
                                       .StartInfo = New ProcessStartInfo With {
                                           .FileName = ffmpegExePath,
                                           .Arguments = ffmpegArgs,
                                           .CreateNoWindow = True,
                                           .UseShellExecute = False,
                                           .RedirectStandardError = True
                                       }
                                   }

                                   ' ffmpeg writes its progress lines to stderr, which is why only
                                   ' that stream is redirected; this handler runs on a background
                                   ' thread and sets ProxyProgress from there.
                                   AddHandler progressProc.ErrorDataReceived, Sub(s, e)
                                                                                  If String.IsNullOrEmpty(e.Data) OrElse totalFrames <= 0 Then Return
                                                                                  ' 取得した totalFrames を使用して進捗を計算
                                                                                  If e.Data.Contains("frame=") Then
                                                                                      Try
                                                                                          ' The pattern takes the running frame count: "frame=
                                                                                          ' 150" with 300 total frames gives 0.5.
                                                                                          Dim m = System.Text.RegularExpressions.Regex.Match(e.Data, "frame=\s*(\d+)")
                                                                                          If m.Success Then
                                                                                              Dim currentFrame As Long = Long.Parse(m.Groups(1).Value)
                                                                                              ' 99%までを上限とし、完了時に100%にする
                                                                                              asset.ProxyProgress = Math.Min(CDbl(currentFrame) / totalFrames, 0.99)
                                                                                          End If
                                                                                      Catch
                                                                                      End Try
                                                                                  End If
                                                                              End Sub

                                   ' BeginErrorReadLine must come after Start, because the
                                   ' asynchronous read needs a running process to attach to.
                                   progressProc.Start()
                                   progressProc.BeginErrorReadLine()
                                   ' The parameterless WaitForExit also waits for the redirected
                                   ' stream to reach its end, so the last progress line has been
                                   ' handled before the exit code is checked.
                                   progressProc.WaitForExit()
                                   If progressProc.ExitCode = 0 Then
                                       asset.ProxyProgress = 1.0
                                       asset.IsProxyReady = True
                                   Else
                                       ' Thrown only to reach the shared failure handling in the
                                       ' Catch below.
                                       Throw New Exception($"FFmpeg ExitCode: {progressProc.ExitCode}")
                                   End If
                               End Using

                           Catch ex As Exception
                               ' プロキシ動画作成に失敗した場合はリセットし、中途半端なファイルを削除
                               asset.ProxyProgress = -1
                               ' Progress -1 marks failure, as distinct from 0 for a build in
                               ' progress, and the output file is removed so the next call does
                               ' not take it for a finished proxy.
                               asset.IsProxyReady = False
                               If System.IO.File.Exists(asset.ProxyFilePath) Then
                                   ' A failed delete is ignored.
                                   Try : System.IO.File.Delete(asset.ProxyFilePath) : Catch : End Try
                               End If
                           Finally
                               ' Cleared on every path, so the asset can be retried after a
                               ' failure.
                               asset.IsProxyProcessing = False
                           End Try
                       End Sub)
    End Function

    ' --- 波形キャッシュ作成 ---
    Public Async Function CreateWaveformCacheAsync(videoPath As String, outputPath As String, Optional onProgress As Action(Of Double) = Nothing) As Task
        ' An existing output file counts as complete: progress is reported as 1 and nothing is
        ' rebuilt.
        If System.IO.File.Exists(outputPath) Then
            onProgress?.Invoke(1.0)
            Return
        End If

        ' 音声ファイル（純粋なオーディオ拡張子）なら NAudio によるネイティブ波形解析を実行
        Dim ext As String = System.IO.Path.GetExtension(videoPath).ToLower()
        ' The extension alone picks the path, and it is lowercased first, so .MP3 also goes to
        ' NAudio.
        If {".mp3", ".wav", ".flac", ".m4a", ".aac"}.Contains(ext) Then
            Await Task.Run(Sub()
                               Try
                                   ' AudioFileReader yields 32-bit float samples, interleaved by
                                   ' channel.
                                   Using reader As New AudioFileReader(videoPath)
                                       Dim peaksPerSecond As Integer = 100
                                       ' The step counts interleaved floats across all channels,
                                       ' so it covers 1/100 s whatever the channel count: at
                                       ' 44.1 kHz stereo it is 882 floats.
                                       Dim samplesPerPixel As Integer = CInt(reader.WaveFormat.SampleRate * reader.WaveFormat.Channels / peaksPerSecond)
                                       ' Guards the Step below, since a step of 0 would never
                                       ' advance the loop.
                                       If samplesPerPixel = 0 Then samplesPerPixel = 1

                                       ' The read buffer holds SampleRate floats, half a second of
                                       ' stereo or a second of mono; at 44.1 kHz stereo that is
                                       ' exactly 50 steps of 882, so no peak spans two reads.
                                       Dim buffer(reader.WaveFormat.SampleRate - 1) As Single
                                       Dim samplesRead As Integer
                                       ' One Short is stored per 1/100 s.
                                       Dim waveform As New List(Of Short)

                                       Do
                                           samplesRead = reader.Read(buffer, 0, buffer.Length)
                                           If samplesRead > 0 Then
                                               For i As Integer = 0 To samplesRead - 1 Step samplesPerPixel
                                                   Dim max As Single = 0
                                                   ' The last chunk can be shorter than
                                                   ' samplesPerPixel; Min keeps j below samplesRead.
                                                   For j As Integer = i To Math.Min(i + samplesPerPixel, samplesRead) - 1
                                                       Dim val As Single = Math.Abs(buffer(j))
                                                       If val > max Then max = val
                                                   Next
                                                   ' The peak magnitude, 0 to 1, is scaled to 0..32767:
                                                   ' a peak of 0.5 gives 16383.5, which CShort rounds
                                                   ' to even, 16384.
                                                   waveform.Add(CShort(max * 32767))
                                               Next
                                           End If
                                           ' Position and Length are byte positions of the reader,
                                           ' so the fraction grows towards 1 as the file is
                                           ' consumed; it is reported once per read.
                                           onProgress?.Invoke(CDbl(reader.Position) / reader.Length)
                                       Loop While samplesRead > 0

                                       ' The file is written only after the whole source has been
                                       ' read, as little-endian 16-bit values with no header.
                                       Using fs As New System.IO.FileStream(outputPath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                                           Using bw As New System.IO.BinaryWriter(fs)
                                               For Each sample In waveform
                                                   bw.Write(sample)
                                               Next
                                           End Using
                                       End Using
                                   End Using
                               Catch ex As Exception
                                   ' Any failure is rethrown as a new Exception with only the
                                   ' original message, so the returned Task faults without the
                                   ' inner exception attached.
                                   Throw New Exception($"NAudio waveform generation failed: {ex.Message}")
                               End Try
                           End Sub)

        Else
            ' 動画ファイル等はこれまで通り C++ ネイティブ側にお任せ
            Await Task.Run(Sub()
                               ' Turns the native current and total counts into a 0..1 fraction; a
                               ' zero total reports nothing.
                               Dim handler = New WaveformProgressCallback(Sub(current As Long, total As Long)
                                                                              If total > 0 Then onProgress?.Invoke(CDbl(current) / CDbl(total))
                                                                          End Sub)
                               ' A synchronous native call on the pool thread; handler keeps a
                               ' reference to the delegate for the whole call.
                               Dim ret As Integer = GenerateWaveformFile(videoPath, outputPath, handler)
                               ' A non-zero native code faults the returned Task, with that code
                               ' in the message.
                               If ret <> 0 Then Throw New Exception($"Waveform generation failed with code: {ret}")
                           End Sub)
        End If
    End Function

    ' =========================================================================
    ' 画像素材用サムネイル生成（非同期）
    ' *FFmpegを使用せず、WPFの機能のみで高速かつ透過(PNG)等の情報も維持したまま生成
    ' =========================================================================

    Public Async Function GenerateImageThumbnailAsync(imagePath As String, projectFolderPath As String) As Task(Of String)
        ' Any exception, including a missing or unreadable image, becomes a Nothing result rather
        ' than a faulted Task.
        Return Await Task.Run(Function()
                                  Try
                                      Dim tempDir As String = System.IO.Path.Combine(projectFolderPath, "Temp")
                                      If Not System.IO.Directory.Exists(tempDir) Then System.IO.Directory.CreateDirectory(tempDir)

                                      ' 拡張子に応じて保存形式を決定 (透過情報を維持するため、PNG・GIF・WebP はPNGに保存)
                                      Dim ext As String = System.IO.Path.GetExtension(imagePath).ToLower()
                                      ' Alpha formats are saved as PNG and all others as JPEG at
                                      ' quality 85; the choice rests on the extension alone, not
                                      ' on the decoded pixel format.
                                      Dim isAlphaNeeded As Boolean = (ext = ".png" OrElse ext = ".gif" OrElse ext = ".webp")

                                      Dim saveExt As String = If(isAlphaNeeded, ".png", ".jpg")

                                      ' 一時ディレクトリ用のキャッシュ名（元ファイル名＋パスに基づくハッシュ＋_imgthumb）
                                      Dim thumbName As String = System.IO.Path.GetFileNameWithoutExtension(imagePath) & "_" & GetStableHashCode(imagePath) & "_imgthumb" & saveExt
                                      Dim thumbPath As String = System.IO.Path.Combine(tempDir, thumbName)

                                      ' 既に存在する場合は生成をスキップ（キャッシュウェア）
                                      If System.IO.File.Exists(thumbPath) Then Return thumbPath

                                      Dim sourceFrame As System.Windows.Media.Imaging.BitmapSource
                                      Using stream As New System.IO.FileStream(imagePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                                          ' OnLoad decodes the whole image while the stream is
                                          ' open, so the frame stays usable after Using closes the
                                          ' file; only the first frame is kept, so an animated GIF
                                          ' yields its first image.
                                          sourceFrame = System.Windows.Media.Imaging.BitmapDecoder.Create(stream, System.Windows.Media.Imaging.BitmapCreateOptions.None, System.Windows.Media.Imaging.BitmapCacheOption.OnLoad).Frames(0)
                                      End Using

                                      ' 縮小率を計算（幅が720を超える場合のみ縮小、元の解像度がそれ以下ならコピー）
                                      Dim origWidth As Double = sourceFrame.PixelWidth
                                      Dim origHeight As Double = sourceFrame.PixelHeight
                                      Dim targetWidth As Double = origWidth
                                      Dim targetHeight As Double = origHeight

                                      ' Only images wider than 720 pixels shrink: 1440 x 900
                                      ' becomes 720 x 450, while 600 x 400 keeps a scale of 1 and
                                      ' is re-encoded at its own size.
                                      If origWidth > 720 Then
                                          Dim ratio = 720 / origWidth
                                          targetWidth = 720
                                          targetHeight = origHeight * ratio
                                      End If

                                      ' Both factors come out equal after the ratio step, so the
                                      ' aspect ratio is kept.
                                      Dim scaleX As Double = targetWidth / origWidth
                                      Dim scaleY As Double = targetHeight / origHeight

                                      Dim scaleTransform = New System.Windows.Media.ScaleTransform(scaleX, scaleY)
                                      ' BitmapSource です
                                      Dim transformedBitmap = New System.Windows.Media.Imaging.TransformedBitmap(sourceFrame, scaleTransform)

                                      ' 透過チェック等によってエンコーダーを選択して保存 (PNG or JPEG)
                                      Dim encoder As System.Windows.Media.Imaging.BitmapEncoder
                                      If isAlphaNeeded Then
                                          encoder = New System.Windows.Media.Imaging.PngBitmapEncoder()
                                      Else
                                          encoder = New System.Windows.Media.Imaging.JpegBitmapEncoder() With {.QualityLevel = 85}
                                      End If

                                      encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(transformedBitmap))

                                      ' FileMode.Create overwrites any file written at this path
                                      ' after the existence check.
                                      Using fs = New System.IO.FileStream(thumbPath, System.IO.FileMode.Create)
                                          encoder.Save(fs)
                                      End Using
                                      Return thumbPath
                                  Catch ex As Exception
                                      Return Nothing
                                  End Try
                              End Function)
    End Function
End Class
End Namespace
