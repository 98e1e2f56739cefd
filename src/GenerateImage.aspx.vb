' Builds a PDF417 barcode image for each request and writes the image bytes straight into the
' response. Each named request value (Barcode, X, margins, XYR, COL, ECL, ROWS, IR, TRN, PT,
' Rotate, MODE) is copied onto the PDF417Barcode1 control only when it is present and non-empty,
' so an omitted value leaves the control's own setting in place. All settings are applied before
' the bitmap is generated, and the FORMAT value then picks GIF or JPEG encoding.
Option Explicit On
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports IDAutomation.PDF417ServerControl


Public Class GenerateImage
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ' Update the values that you pass for defaults.
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Params.Get returns Nothing for an absent key, and VB's = treats Nothing as equal to "",
        ' so this one test covers both missing and empty values; the empty Then branch keeps the
        ' default.
        If Request.Params.Get("Barcode") = "" Or Request.Params.Get("Barcode") = Nothing Then

        Else
            PDF417Barcode1.DataToEncode = Request.Params.Get("Barcode")
        End If

        If Request.Params.Get("X") = "" Or Request.Params.Get("X") = Nothing Then

        Else
            ' The string is assigned to the property through VB's implicit conversion at run time,
            ' so a value such as "0.03" becomes the number 0.03.
            PDF417Barcode1.XDimensionCM = Request.Params.Get("X")
        End If

        If Request.Params.Get("Left_Margin") = "" Or Request.Params.Get("Left_Margin") = Nothing Then

        Else
            PDF417Barcode1.LeftMarginCM = Request.Params.Get("Left_Margin")
        End If

        If Request.Params.Get("Top_Margin") = "" Or Request.Params.Get("Top_Margin") = Nothing Then

        Else
            PDF417Barcode1.TopMarginCM = Request.Params.Get("Top_Margin")
        End If

        If Request.Params.Get("XYR") = "" Or Request.Params.Get("XYR") = Nothing Then

        Else
            PDF417Barcode1.XtoYRatio = Request.Params.Get("XYR")
        End If

        If Request.Params.Get("COL") = "" Or Request.Params.Get("COL") = Nothing Then

        Else
            PDF417Barcode1.PDFColumns = Request.Params.Get("COL")
        End If

        If Request.Params.Get("ECL") = "" Or Request.Params.Get("ECL") = Nothing Then

        Else
            PDF417Barcode1.PDFErrorCorrectionLevel = Request.Params.Get("ECL")
        End If

        If Request.Params.Get("ROWS") = "" Or Request.Params.Get("ROWS") = Nothing Then

        Else
            PDF417Barcode1.PDFRows = Request.Params.Get("ROWS")
        End If

        If Request.Params.Get("IR") = "" Or Request.Params.Get("IR") = Nothing Then

        Else
            ' Conversion errors are swallowed, so "abc" leaves the resolution unchanged, while
            ' "300" sets it to 300.
            Try
                PDF417Barcode1.ImageResolution = Convert.ToInt32(Request.Params.Get("IR"))
            Catch
            End Try
        End If

        If Request.Params.Get("TRN") = "" Or Request.Params.Get("TRN") = Nothing Then

        Else
            Dim Option1 As String

            Option1 = Request.Params.Get("TRN")

            ' Equals is case-sensitive, so only these seven spellings give True. Any other
            ' non-empty value, such as "YES" or "1", sets False rather than keeping the default.
            If Option1.Equals("Y") Or Option1.Equals("Yes") Or Option1.Equals("True") Or Option1.Equals("TRUE") Or Option1.Equals("y") Or Option1.Equals("yes") Or Option1.Equals("true") Then
                PDF417Barcode1.Truncated = True
            Else
                PDF417Barcode1.Truncated = False
            End If
        End If

        If Request.Params.Get("PT") = "" Or Request.Params.Get("PT") = Nothing Then

        Else
            Dim Option1 As String

            Option1 = Request.Params.Get("PT")

            ' Uses the same seven accepted spellings as TRN. Here they control ApplyTilde.
            If Option1.Equals("Y") Or Option1.Equals("Yes") Or Option1.Equals("True") Or Option1.Equals("TRUE") Or Option1.Equals("y") Or Option1.Equals("yes") Or Option1.Equals("true") Then
                PDF417Barcode1.ApplyTilde = True
            Else
                PDF417Barcode1.ApplyTilde = False
            End If
        End If


        If Request.Params.Get("Rotate") = "" Or Request.Params.Get("Rotate") = Nothing Then

        Else
            ' Only the exact strings "90", "180" and "270" rotate the barcode. Any other non-empty
            ' value, such as "45", resets the rotation to 0.
            If Request.Params.Get("Rotate").Equals("90") Then
                PDF417Barcode1.RotationAngle = PDF417Barcode.RotationAngles.Rotation90
            ElseIf Request.Params.Get("Rotate").Equals("180") Then
                PDF417Barcode1.RotationAngle = PDF417Barcode.RotationAngles.Rotation180
            ElseIf Request.Params.Get("Rotate").Equals("270") Then
                PDF417Barcode1.RotationAngle = PDF417Barcode.RotationAngles.Rotation270
            Else
                PDF417Barcode1.RotationAngle = PDF417Barcode.RotationAngles.Rotation0
            End If
        End If

        If Request.Params.Get("MODE") = "" Or Request.Params.Get("MODE") = Nothing Then

        Else
            Try
                ' Only 1 and 2 match a Case, so MODE=3 leaves the mode untouched. A non-integer
                ' value throws in Convert.ToInt32 and is ignored by the empty Catch.
                Select Case Convert.ToInt32(Request.Params.Get("MODE"))
                    Case 1
                        PDF417Barcode1.PDFMode = PDF417Barcode.PDF417Modes.PDF417Mode
                    Case 2
                        PDF417Barcode1.PDFMode = PDF417Barcode.PDF417Modes.PDF417Macro
                End Select
            Catch
            End Try
        End If

        ' With no FORMAT the image is sent as GIF. Only the exact string "JPEG" selects JPEG; any
        ' other value, including "jpeg", also falls back to GIF.
        If Request.Params.Get("FORMAT") = "" Or Request.Params.Get("FORMAT") = Nothing Then
            ' Using disposes the generated image once Save has written it to the output stream.
            Using bitmap As Image = PDF417Barcode1.GetBitmapImageForBinaryStream()
                bitmap.Save(Response.OutputStream, ImageFormat.Gif)
            End Using
        Else
            If Request.Params.Get("FORMAT").Equals("JPEG") Then
                Using bitmap As Image = PDF417Barcode1.GetBitmapImageForBinaryStream()
                    bitmap.Save(Response.OutputStream, ImageFormat.Jpeg)
                End Using
            Else
                Using bitmap As Image = PDF417Barcode1.GetBitmapImageForBinaryStream()
                    bitmap.Save(Response.OutputStream, ImageFormat.Gif)
                End Using
            End If
        End If

    End Sub

End Class
