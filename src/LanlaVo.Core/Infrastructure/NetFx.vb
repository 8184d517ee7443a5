Imports System.IO
Imports System.Security.Cryptography

Namespace Infrastructure
''' <summary>.NET Framework 4.8 にない .NET の API の代わり。</summary>
Public Module NetFx
    ''' <summary>File.Move(src, dst, overwrite:=True) の代わり。</summary>
    Public Sub MoveOverwrite(source As String, destination As String)
        ' File.Move on .NET Framework throws when the destination exists, so the destination is
        ' deleted first. These are two separate calls, so for a moment no file stands at the
        ' destination.
        If File.Exists(destination) Then File.Delete(destination)
        File.Move(source, destination)
    End Sub

    ''' <summary>SHA-256 を小文字 16 進で返す。</summary>
    Public Function Sha256Hex(data As Byte()) As String
        Using sha = SHA256.Create()
            ' Gives 64 characters, two for each byte of the 32-byte hash.
            Return Hex(sha.ComputeHash(data))
        End Using
    End Function

    ''' <summary>
    ''' Hashes the stream from its current position to its end and leaves it positioned at the end.
    ''' </summary>
    Public Function Sha256Hex(data As Stream) As String
        Using sha = SHA256.Create()
            Return Hex(sha.ComputeHash(data))
        End Using
    End Function

    Private Function Hex(hash As Byte()) As String
        ' The "x2" format keeps the leading zero and uses lowercase, so byte 0x0A becomes "0a".
        Return String.Concat(hash.Select(Function(b) b.ToString("x2")))
    End Function

    ''' <summary>Path.GetRelativePath の代わり（区切りは OS のもの）。</summary>
    Public Function RelativePath(relativeTo As String, path As String) As String
        ' Trailing separators are trimmed and one is added back so Uri treats the base as a
        ' folder. Without it, the last segment would be taken as a file name and left out of the
        ' base.
        Dim baseDir = IO.Path.GetFullPath(relativeTo).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim rel = New Uri(baseDir).MakeRelativeUri(New Uri(IO.Path.GetFullPath(path)))
        ' Uri escapes characters such as spaces, so the result is unescaped and its slashes are
        ' turned into the OS separator: base C:\data and path C:\data\a b\x.txt give "a b\x.txt".
        Return Uri.UnescapeDataString(rel.ToString()).Replace("/"c, IO.Path.DirectorySeparatorChar)
    End Function
End Module
End Namespace

Namespace Global.System.Threading
''' <summary>.NET 6 の PeriodicTimer の代わり: 前回の刻みから period ごとに起こす。</summary>
Friend NotInheritable Class PeriodicTimer
    Implements IDisposable

    Private ReadOnly _period As TimeSpan
    Private _next As DateTime

    Public Sub New(period As TimeSpan)
        _period = period
        ' The first tick falls one period after construction, not at once.
        _next = DateTime.UtcNow + period
    End Sub

    Public Async Function WaitForNextTickAsync(Optional ct As CancellationToken = Nothing) As Task(Of Boolean)
        Dim wait = _next - DateTime.UtcNow
        ' An overdue tick does not wait, so ThrowIfCancellationRequested still catches a token
        ' that was cancelled before the call.
        If wait > TimeSpan.Zero Then Await Task.Delay(wait, ct).ConfigureAwait(False)
        ct.ThrowIfCancellationRequested()
        ' Ticks keep a fixed cadence from the previous tick, but a caller more than a whole period
        ' late restarts from now and drops the missed ticks. With period 1 s and _next 10.0, a
        ' call at 10.2 gives 11.0 and a call at 12.5 gives 13.5.
        _next = If(DateTime.UtcNow > _next + _period, DateTime.UtcNow + _period, _next + _period)
        Return True
    End Function

    ''' <summary>
    ''' Dispose does nothing, so a wait ends only by time or by ct, and its result is always True.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
End Namespace

Namespace Global.System.IO.Compression
''' <summary>
''' .NET 6 の ZLibStream の代わり: zlib の枠（2 バイトの頭と Adler-32 の尾）で包んだ Deflate。
''' </summary>
Friend NotInheritable Class ZLibStream
    Inherits Stream

    Private ReadOnly _inner As Stream
    Private ReadOnly _deflate As DeflateStream
    Private ReadOnly _compress As Boolean
    Private ReadOnly _leaveOpen As Boolean
    Private _a As UInteger = 1, _b As UInteger = 0

    Public Sub New(stream As Stream, level As CompressionLevel, Optional leaveOpen As Boolean = False)
        _inner = stream : _compress = True : _leaveOpen = leaveOpen
        ' zlib header: 8 in the low nibble of 0x78 marks deflate. Both this pair and 0x78 0x9C
        ' below form multiples of 31, as the header check in the reading constructor requires.
        _inner.WriteByte(&H78) : _inner.WriteByte(&HDA)
        ' The DeflateStream leaves the inner stream open so Dispose can still append the checksum
        ' after it.
        _deflate = New DeflateStream(stream, level, leaveOpen:=True)
    End Sub

    Public Sub New(stream As Stream, mode As CompressionMode, Optional leaveOpen As Boolean = False)
        _inner = stream : _compress = mode = CompressionMode.Compress : _leaveOpen = leaveOpen
        If _compress Then
            _inner.WriteByte(&H78) : _inner.WriteByte(&H9C)
        Else
            Dim cmf = _inner.ReadByte(), flg = _inner.ReadByte()
            If cmf < 0 OrElse flg < 0 OrElse (cmf And &HF) <> 8 OrElse ((cmf << 8) Or flg) Mod 31 <> 0 Then
                Throw New InvalidDataException("zlib の頭がありません。")
            End If
        End If
        _deflate = New DeflateStream(stream, mode, leaveOpen:=True)
    End Sub

    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        For i = offset To offset + count - 1
            ' The checksum covers the uncompressed bytes. Both sums stay below 65521, so no
            ' addition can overflow a UInteger. Writing only "a" (97) gives _a 98 and _b 98, so
            ' the checksum is 0x00620062.
            _a = (_a + buffer(i)) Mod 65521UI
            _b = (_b + _a) Mod 65521UI
        Next
        _deflate.Write(buffer, offset, count)
    End Sub

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Return _deflate.Read(buffer, offset, count)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The deflate stream is disposed first so its final block is written before the four
            ' checksum bytes, which go high byte first.
            _deflate.Dispose()
            If _compress Then
                Dim adler = (_b << 16) Or _a
                For shift = 24 To 0 Step -8
                    _inner.WriteByte(CByte((adler >> shift) And &HFFUI))
                Next
            End If
            If Not _leaveOpen Then _inner.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return Not _compress
        End Get
    End Property
    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return _compress
        End Get
    End Property
    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property Length As Long
        Get
            Throw New NotSupportedException()
        End Get
    End Property
    Public Overrides Property Position As Long
        Get
            Throw New NotSupportedException()
        End Get
        Set(value As Long)
            Throw New NotSupportedException()
        End Set
    End Property
    Public Overrides Sub Flush()
        _deflate.Flush()
    End Sub
    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
        Throw New NotSupportedException()
    End Function
    Public Overrides Sub SetLength(value As Long)
        Throw New NotSupportedException()
    End Sub
End Class
End Namespace
