' Stand-in for the commercial PDF417 server control that the page was written for: only the
' members the page uses. ZXing.Net encodes the symbol; this class draws its modules.
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports ZXing
Imports ZXing.PDF417
Imports ZXing.PDF417.Internal

''' <summary>
''' Turns the properties into ZXing encoding hints, with any ~d escape of three digits first
''' replaced by the character of that code, then scales the module matrix into a white bitmap:
''' centimetre sizes become pixels at ImageResolution, each dark module a rectangle one bar wide and
''' XtoYRatio bars tall, inset by the margins, before the whole image is turned by RotationAngle.
''' </summary>
Public Class PDF417Barcode
    Inherits System.Web.UI.Control

    Public Enum RotationAngles
        Rotation0
        Rotation90
        Rotation180
        Rotation270
    End Enum

    Public Enum PDF417Modes
        PDF417Mode
        PDF417Macro
    End Enum

    Private ecl As Integer = 2

    Public Property DataToEncode As String = "PDF417"
    Public Property XDimensionCM As Double = 0.06
    Public Property LeftMarginCM As Double = 0.2
    Public Property TopMarginCM As Double = 0.2
    Public Property XtoYRatio As Double = 3
    Public Property PDFColumns As Integer = 0
    Public Property PDFRows As Integer = 0
    Public Property ImageResolution As Integer = 96
    Public Property Truncated As Boolean = False
    Public Property ApplyTilde As Boolean = False
    Public Property RotationAngle As RotationAngles = RotationAngles.Rotation0
    Public Property PDFMode As PDF417Modes = PDF417Modes.PDF417Mode

    Public Property PDFErrorCorrectionLevel As Integer
        Get
            Return ecl
        End Get
        Set(value As Integer)
            If value < 0 Or value > 8 Then Throw New ArgumentOutOfRangeException("PDFErrorCorrectionLevel", value, "0 to 8")
            ecl = value
        End Set
    End Property

    Public Function GetBitmapImageForBinaryStream() As Bitmap
        Dim data As String = DataToEncode
        If ApplyTilde Then data = Regex.Replace(data, "~d(\d{3})", Function(m) ChrW(CInt(m.Groups(1).Value)))
        Dim hints As New Dictionary(Of EncodeHintType, Object) From {
            {EncodeHintType.MARGIN, 0},
            {EncodeHintType.PDF417_ASPECT_RATIO, PDF417AspectRatio.A1},
            {EncodeHintType.ERROR_CORRECTION, ecl},
            {EncodeHintType.PDF417_COMPACT, Truncated}}
        If PDFColumns > 0 Or PDFRows > 0 Then
            hints(EncodeHintType.PDF417_DIMENSIONS) = New Dimensions(If(PDFColumns > 0, PDFColumns, 1), If(PDFColumns > 0, PDFColumns, 30), If(PDFRows > 0, PDFRows, 3), If(PDFRows > 0, PDFRows, 90))
        End If
        If PDFMode = PDF417Modes.PDF417Macro Then
            hints(EncodeHintType.PDF417_MACRO_META_DATA) = New PDF417MacroMetadata() With {.SegmentIndex = 0, .SegmentCount = 1, .FileId = "000", .IsLastSegment = True}
        End If
        Dim matrix = New PDF417Writer().encode(data, BarcodeFormat.PDF_417, 0, 0, hints)
        ' The start pattern's first bar runs down the left of every row; where it doesn't, the writer
        ' has turned a symbol taller than wide a quarter turn counterclockwise, and it is read back turned.
        Dim sideways = Enumerable.Range(0, matrix.Height).Any(Function(y) Not matrix(0, y))
        Dim columns = If(sideways, matrix.Height, matrix.Width)
        Dim rows = If(sideways, matrix.Width, matrix.Height)

        Dim bar As Integer = Math.Max(1, CInt(Math.Round(XDimensionCM * ImageResolution / 2.54)))
        Dim rowHeight As Integer = Math.Max(1, CInt(Math.Round(bar * XtoYRatio)))
        Dim left As Integer = CInt(Math.Round(LeftMarginCM * ImageResolution / 2.54))
        Dim top As Integer = CInt(Math.Round(TopMarginCM * ImageResolution / 2.54))
        Dim bmp As New Bitmap(columns * bar + 2 * left, rows * rowHeight + 2 * top)
        bmp.SetResolution(ImageResolution, ImageResolution)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            For y = 0 To rows - 1
                For x = 0 To columns - 1
                    If If(sideways, matrix(y, matrix.Height - 1 - x), matrix(x, y)) Then g.FillRectangle(Brushes.Black, left + x * bar, top + y * rowHeight, bar, rowHeight)
                Next
            Next
        End Using
        ' RotationAngles counts quarter turns clockwise, as RotateFlipType does.
        bmp.RotateFlip(CType(RotationAngle, RotateFlipType))
        Return bmp
    End Function

End Class
