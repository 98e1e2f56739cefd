Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports ZXing

' Starts the site with ./serve on a free port, as the README does, for the tests of one class.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' The address ends in "?", so each test appends its query string straight after it.
    ''' </summary>
    Public ReadOnly Url As String
    Private ReadOnly server As Process

    Public Sub New()
        ' Listening on port 0 makes the system pick a free port, which is read back and released
        ' so the server started below can bind it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Url = "http://127.0.0.1:" & port & "/GenerateImage.aspx?"
        ' The serve script is looked up four folders above the test binaries, and it gets its port
        ' through the PORT environment variable.
        Dim start As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../serve")) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.EnvironmentVariables("PORT") = port.ToString()
        server = Process.Start(start)
        ' Reading both redirected streams asynchronously keeps their pipes drained, so a chatty
        ' server cannot block on a full pipe.
        server.BeginOutputReadLine()
        server.BeginErrorReadLine()
        ' Polls every 500 ms, up to 240 times (about two minutes), until one request succeeds; an
        ' error status also raises WebException and counts as not ready, and if time runs out the
        ' constructor returns anyway, so the tests then fail on their own requests.
        For i = 1 To 240
            Try
                Call New WebClient().DownloadData(Url)
                Return
            Catch ex As WebException
                Threading.Thread.Sleep(500)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends the kill command's default signal to the server's process id; the wait covers only
        ' the kill command, not the server's exit.
        Process.Start("kill", server.Id.ToString()).WaitForExit()
    End Sub
End Class

''' <summary>
''' Through IClassFixture, xUnit builds one Site for all tests in this class and disposes it after
''' the last one.
''' </summary>
Public Class GenerateImageTests
    Implements IClassFixture(Of Site)

    ' One module is 10 x 10 pixels and there are no margins, so sizes count modules and rows.
    Const Unit = "X=0.254&IR=100&XYR=1&Left_Margin=0&Top_Margin=0&"
    Private ReadOnly site As Site

    Public Sub New(site As Site)
        Me.site = site
    End Sub

    ''' <summary>
    ''' An error status from the page surfaces here as a WebException rather than as returned bytes.
    ''' </summary>
    Private Function Fetch(query As String) As Byte()
        Return New WebClient().DownloadData(site.Url & query)
    End Function

    Private Function Image(query As String) As Bitmap
        Return New Bitmap(New MemoryStream(Fetch(query)))
    End Function

    ''' <summary>
    ''' Decode gives Nothing when no PDF417 symbol is found, so reading Text then throws and fails
    ''' the test.
    ''' </summary>
    Private Function Decode(query As String) As Result
        Dim reader As New BarcodeReader()
        reader.Options.PossibleFormats = {BarcodeFormat.PDF_417}
        reader.Options.TryHarder = True
        Return reader.Decode(Image(query))
    End Function

    <Fact>
    Public Sub ImageOfTheData()
        Assert.Equal(ImageFormat.Gif, Image("Barcode=Hello").RawFormat)
        Assert.Equal("Hello", Decode("Barcode=Hello").Text)
    End Sub

    <Fact>
    Public Sub SymbolOptions()
        Const query = Unit & "Barcode=Hello&COL=3&ROWS=20&ECL=4"
        ' COL=3 gives start, left indicator, three data columns and right indicator at 17 modules
        ' each, plus an 18-module stop: 17 * 7 + 1 = 120 modules, times 10 px, by 20 rows of 10
        ' px.
        Assert.Equal(New Size(10 * (17 * 7 + 1), 10 * 20), Image(query).Size)
        Assert.Equal("4", Decode(query).ResultMetadata(ResultMetadataType.ERROR_CORRECTION_LEVEL))
    End Sub

    <Fact>
    Public Sub SizeAndPlacement()
        ' Bars of 10 px, rows of 20 px, 20 px left and right, 10 px above and below.
        Const query = "X=0.127&IR=200&XYR=2&Left_Margin=0.254&Top_Margin=0.127&COL=1&ROWS=15&Barcode=Hi"
        ' COL=1 gives 17 * 5 + 1 = 86 modules across.
        Assert.Equal(New Size(10 * 86 + 40, 15 * 20 + 20), Image(query).Size)
        ' A quarter turn swaps width and height, margins included.
        Assert.Equal(New Size(15 * 20 + 20, 10 * 86 + 40), Image(query & "&Rotate=90").Size)
        Assert.Equal("Hi", Decode(query & "&Rotate=90").Text)
    End Sub

    <Fact>
    Public Sub MissingOrEmptyBarcodeKeepsTheDefaultData()
        ' A missing or empty Barcode parameter leaves the control's default data, "PDF417".
        Assert.Equal("PDF417", Decode("").Text)
        Assert.Equal("PDF417", Decode("Barcode=").Text)
    End Sub

    <Fact>
    Public Sub OnlyExactJpegGivesJpeg()
        Assert.Equal(ImageFormat.Jpeg, Image("Barcode=Hello&FORMAT=JPEG").RawFormat)
        Assert.Equal("Hello", Decode("Barcode=Hello&FORMAT=JPEG").Text)
        ' Lower-case "jpeg" falls back to the default GIF.
        Assert.Equal(ImageFormat.Gif, Image("FORMAT=jpeg").RawFormat)
    End Sub

    <Fact>
    Public Sub OnlyExactAnglesRotate()
        Dim plain = Fetch("")
        ' Whole responses are compared byte for byte, so an unsupported angle must give exactly
        ' the unrotated image.
        Assert.Equal(plain, Fetch("Rotate=45"))
        Assert.NotEqual(plain, Fetch("Rotate=180"))
        Assert.Equal(Image("").Size, Image("Rotate=180").Size)
        ' 90 and 270 give images of the same size, so only their bytes can tell them apart.
        Assert.NotEqual(Fetch("Rotate=90"), Fetch("Rotate=270"))
    End Sub

    <Fact>
    Public Sub OnlyModeTwoAddsMacroBlock()
        For Each mode In {"1", "2", "3"}
            ' This relies on the decoder returning this metadata for every mode, with a file id
            ' only when a macro block was encoded.
            Dim macro = CType(Decode("MODE=" & mode).ResultMetadata(ResultMetadataType.PDF417_EXTRA_METADATA), PDF417.PDF417ResultMetadata)
            Assert.Equal(mode = "2", macro.FileId IsNot Nothing)
        Next
        Assert.Equal(Fetch(""), Fetch("MODE=two"))
    End Sub

    <Fact>
    Public Sub ResolutionThatIsNoIntegerIsIgnored()
        Assert.Equal(Fetch(""), Fetch("IR=abc"))
    End Sub

    <Fact>
    Public Sub TruncationAndTildeTakeTheSameSpellings()
        ' A truncated symbol loses its right row indicator and most of its stop pattern: 17 * 2 + 1 modules.
        Assert.Equal(10 * (17 * 3 + 1), Image(Unit & "COL=1&TRN=TRUE").Width)
        ' With tilde processing, ~d065 becomes the character with code 65, "A".
        Assert.Equal("A", Decode("Barcode=~d065&PT=TRUE").Text)
        ' More rows than modules across: still drawn upright, the start pattern's 8-module bar on the left.
        Dim tall = Image(Unit & "COL=1&ECL=0&TRN=Y&Barcode=" & New String("A"c, 150))
        Assert.Equal(10 * (17 * 3 + 1), tall.Width)
        ' x = 75 falls in module 7 (75 / 10), the last module of the start bar, in the top row.
        Assert.Equal(Color.Black.ToArgb(), tall.GetPixel(75, 0).ToArgb())
        ' "YES" is not taken as true for truncation, so the full 86-module width is drawn, and
        ' likewise the tilde stays literal below.
        Assert.Equal(10 * (17 * 5 + 1), Image(Unit & "COL=1&TRN=YES").Width)
        Assert.Equal("~d065", Decode("Barcode=~d065&PT=YES").Text)
    End Sub

    <Fact>
    Public Sub ErrorCorrectionLevelOutOfRangeIsAnError()
        ' Level 9 is outside the 0 to 8 the setter accepts, and the page answers with status 500.
        Dim ex = Assert.Throws(Of WebException)(Function() Fetch("ECL=9"))
        Assert.Equal(HttpStatusCode.InternalServerError, CType(ex.Response, HttpWebResponse).StatusCode)
    End Sub
End Class
