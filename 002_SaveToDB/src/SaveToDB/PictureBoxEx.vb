' Extends PictureBox to show images from raw bytes or from URLs, with a disk cache and optional
' aspect-ratio resizing. Byte input is scanned for a known image signature and anything before it
' is cut off before decoding. URL input loads asynchronously, from a cached file named after the
' URL or from the URL itself, and OnLoadCompleted writes newly downloaded images to the cache and
' then starts any URL requested while the previous load was running. When docked to an edge, the
' control resizes its free dimension to keep the image's proportions.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms
Imports System.ComponentModel

Namespace SaveToDB
Public Class PictureBoxEx
    Inherits PictureBox

    ''' <summary>
    ''' Shared by all instances; the first constructor call that finds it empty sets it to a
    ''' SaveToDB folder under the temp path and creates that folder.
    ''' </summary>
    Public Shared Property ImageCachePath As String

    Public Property AutoResizeMode As Boolean

    Private ImageURL As String
    Private NextURL As String
    Private IsLoading As Boolean
    ''' <summary>
    ''' True only when the current load comes from the URL rather than the cache, so only those
    ''' images are written back to disk.
    ''' </summary>
    Private SaveToCache As Boolean

    Public Sub New()
        If String.IsNullOrEmpty(ImageCachePath) Then
            ImageCachePath = Path.GetTempPath() & "SaveToDB\"
            Directory.CreateDirectory(ImageCachePath)
        End If
        Me.SizeMode = PictureBoxSizeMode.Zoom
        Me.AutoResizeMode = True
    End Sub

    Public Sub LoadPicture(ByVal data As Byte())
        If data Is Nothing Then Return
        Dim headerLength As Integer = GetOleImageHeaderLength(data)
        If headerLength > 0 Then
            data = GetImageBytes(data, headerLength)
        End If
        Dim stream As Stream = Nothing
        Try
            stream = New MemoryStream(data)
            Me.Image = System.Drawing.Image.FromStream(stream)
            ' The image keeps reading from its stream, so the stream stays open with it.
            stream = Nothing
        Catch ex As System.ArgumentException
            MsgBox(ex.Message)
        Finally
            If stream IsNot Nothing Then stream.Close()
        End Try
    End Sub

    Public Sub LoadPicture(ByVal url As String)
        If String.IsNullOrEmpty(url) Then Return
        ' Only one load runs at a time: a new request during a load replaces any queued URL and
        ' cancels the current load, and OnLoadCompleted then starts the queued one.
        If IsLoading Then
            NextURL = url
            CancelAsync()
            Return
        End If
        NextURL = Nothing
        IsLoading = True

        Me.ImageURL = url
        Dim cacheFile As String = GetCacheUrl(url, ImageCachePath)
        If File.Exists(cacheFile) Then
            SaveToCache = False
            LoadAsync(cacheFile)
        Else
            SaveToCache = True
            LoadAsync(url)
        End If
    End Sub

    Friend Shared Function GetOleImageHeaderLength(ByVal data As Byte()) As Integer
        Dim probeLength As Integer = Math.Min(300, data.Length)
        ' The single-byte code page maps each byte to one char, so a string index found below
        ' equals the byte offset in data; only the first 300 bytes are searched.
        Dim imageProbe As String = Encoding.GetEncoding(28591).GetString(data, 0, probeLength)
        If imageProbe.Length > probeLength Then imageProbe = imageProbe.Substring(0, probeLength)
        ' Signatures are tried in list order and the first one found anywhere in the probe wins; a
        ' match at offset 0 returns 0, which LoadPicture treats as no header to strip.
        For Each pattern As String In {"BM", "ÿØÿ", ChrW(137) & "PNG" & ChrW(13) & ChrW(10) & ChrW(26) & ChrW(10), "GIF8", "II*" & ControlChars.NullChar}
            Dim pos As Integer = imageProbe.IndexOf(pattern, StringComparison.Ordinal)
            If pos >= 0 Then Return pos
        Next
        Return 0
    End Function

    Friend Shared Function GetImageBytes(ByVal data As Byte(), ByVal startPosition As Integer) As Byte()
        ' A null array or an out-of-range or zero start returns the input array itself rather than
        ' a copy.
        If data Is Nothing OrElse startPosition <= 0 OrElse startPosition >= data.Length Then Return data
        Dim buf As Byte() = New Byte(CInt(data.Length - CLng(startPosition) - 1L)) {}
        Dim ms As MemoryStream = Nothing
        Try
            ms = New MemoryStream()
            ms.Write(data, startPosition, data.Length - startPosition)
            buf = ms.ToArray()
        Finally
            If ms IsNot Nothing Then ms.Close()
        End Try
        Return buf
    End Function

    Private Shared Function GetCacheUrl(ByVal url As String, ByVal dir As String) As String
        Dim s As New StringBuilder(url)
        For Each c As Char In Path.GetInvalidFileNameChars()
            s.Replace(CStr(c), "%" & Asc(c).ToString("x2", CultureInfo.InvariantCulture))
        Next
        Dim fn As String = Path.Combine(dir, s.ToString())

        ' Ultra-long URL cause PathTooLongException in File.Exists(). The limit is Byte based, therefore 260 is a safe marging for Unicode charactes (up to 2 bytes).
        If fn.Length < 260 Then Return fn
        ' The fallback name is the 32 hex digits of the URL's MD5 hash, with no extension.
        Dim u As Byte() = Encoding.UTF8.GetBytes(url)
        Using hasher As MD5 = MD5.Create()
            Dim b As Byte() = hasher.ComputeHash(u)
            s.Clear()
            For i As Integer = 0 To b.Length - 1
                s.Append(b(i).ToString("x2", CultureInfo.InvariantCulture))
            Next
        End Using
        fn = Path.Combine(dir, s.ToString())
        Return fn
    End Function

    Protected Overrides Sub OnLoadCompleted(ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        MyBase.OnLoadCompleted(e)
        If e IsNot Nothing AndAlso Not e.Cancelled AndAlso e.Error Is Nothing AndAlso SaveToCache AndAlso Not String.IsNullOrEmpty(Me.ImageURL) Then
            Dim cacheFile As String = GetCacheUrl(Me.ImageURL, ImageCachePath)
            Dim img As System.Drawing.Image = Nothing
            Try
                img = DirectCast(Me.Image.Clone(), System.Drawing.Image)
                img.Save(cacheFile)
            Catch ex As Exception
                '' Ignore error if file couldn't be saved.
            Finally
                If img IsNot Nothing Then img.Dispose()
            End Try
        End If

        ' The flag is cleared before starting the queued URL; otherwise LoadPicture would queue it
        ' again instead of loading it.
        IsLoading = False
        If Not String.IsNullOrEmpty(NextURL) Then Me.LoadPicture(NextURL)
    End Sub


#Region "Resize"
    Private IsResizing As Boolean = False

    Public Overrides Function GetPreferredSize(ByVal proposedSize As System.Drawing.Size) As System.Drawing.Size
        Return MyBase.GetPreferredSize(proposedSize)
    End Function

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        ' IsResizing blocks the nested OnResize raised by setting Height or Width here. Example:
        ' docked Top at width 400 with an 800x600 image, height becomes 400 * 600 \ 800 = 300;
        ' other dock styles leave the size unchanged.
        If Not IsResizing AndAlso Me.Image IsNot Nothing AndAlso Me.AutoResizeMode Then
            Try
                IsResizing = True
                Select Case Me.Dock
                    Case System.Windows.Forms.DockStyle.Top, System.Windows.Forms.DockStyle.Bottom
                        Me.Height = Me.Width * Image.Height \ Image.Width
                    Case DockStyle.Left, DockStyle.Right
                        Me.Width = Me.Height * Image.Width \ Image.Height
                End Select
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                IsResizing = False
            End Try
        End If
    End Sub
#End Region

End Class
End Namespace
