Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Text

Public Class SvgHelper

    ''' <summary>
    ''' This rewraps the file's drawing in a new svg tag. From the original root tag only viewBox is
    ''' carried over, so any other root attributes are not kept.
    ''' </summary>
    Public Shared Function AddSvgToHtml(svgFilePath As String, width As String, height As String, Optional cssClass As String = "", Optional altText As String = "") As String
        Try
            ' Read SVG file
            Dim svgContent As String = File.ReadAllText(svgFilePath)

            ' Start with the base SVG structure
            Dim svgOutput As New StringBuilder()

            ' Extract the viewBox from the original SVG to maintain scaling
            Dim viewBoxMatch = Regex.Match(svgContent, "viewBox=""([^""]*)""")
            ' This takes the first viewBox attribute anywhere in the text, normally the root
            ' tag's. It gives an empty string when none exists, and then no viewBox is written.
            Dim viewBox As String = If(viewBoxMatch.Success, viewBoxMatch.Groups(1).Value, "")

            ' Build the opening SVG tag with proper attributes
            svgOutput.Append("<svg ")

            ' Add viewBox if found
            If Not String.IsNullOrEmpty(viewBox) Then
                svgOutput.Append($"viewBox=""{viewBox}"" ")
            End If

            ' Set desired width
            svgOutput.Append($"width=""{width}"" ")

            ' Add class if provided
            If Not String.IsNullOrEmpty(cssClass) Then
                svgOutput.Append($"class=""{cssClass}"" ")
            End If

            ' Add alternative text if provided
            If Not String.IsNullOrEmpty(altText) Then
                svgOutput.Append($"aria-label=""{altText}"" role=""img"" ")
            End If

            ' Extract content between SVG tags
            Dim innerContent = ExtractSvgInnerContent(svgContent)

            ' Close the opening tag
            svgOutput.Append(">")

            ' Add the inner SVG content
            svgOutput.Append(innerContent)

            ' Close the SVG tag
            svgOutput.Append("</svg>")

            ' On any read or parse error the caller gets an HTML comment instead of an exception,
            ' so the result can always be inserted into a page.
            Return svgOutput.ToString()
        Catch ex As Exception
            ' Return the error as an HTML comment
            Return $"<!-- Error adding SVG: {ex.Message} -->"
        End Try
    End Function

    ' Extract just the inner content of an SVG file (everything between <svg> and </svg>)
    Private Shared Function ExtractSvgInnerContent(svgContent As String) As String
        ' The pattern is greedy with Singleline, so it spans from the first svg opening tag to the
        ' last closing tag and keeps nested svg elements inside. Anything before the root tag,
        ' such as an XML declaration, is dropped. With no match, the whole text comes back and
        ' gets wrapped in a second svg tag.
        Try
            ' Match the content between <svg> and </svg> tags
            Dim match = Regex.Match(svgContent, "<svg[^>]*>(.*)</svg>", RegexOptions.Singleline)

            If match.Success Then
                Return match.Groups(1).Value
            Else
                ' If we can't extract using regex, return the original content
                ' (though this shouldn't happen with valid SVG files)
                Return svgContent
            End If
        Catch ex As Exception
            ' If anything goes wrong, return the original content
            Return svgContent
        End Try
    End Function

    ' Alternative method that uses an img tag approach (simpler but less flexible)
    Public Shared Function AddSvgAsImage(svgFilePath As String, width As String, height As String, Optional cssClass As String = "", Optional altText As String = "") As String
        Try
            ' For images, we just reference the SVG file path
            Dim imgOutput As New StringBuilder()

            ' The path is written into src exactly as given, so it must resolve from wherever the
            ' HTML is rendered.
            imgOutput.Append($"<img src=""{svgFilePath}"" ")
            imgOutput.Append($"width=""{width}"" ")

            ' Add class if provided
            If Not String.IsNullOrEmpty(cssClass) Then
                imgOutput.Append($"class=""{cssClass}"" ")
            End If

            ' Add alternative text if provided
            If Not String.IsNullOrEmpty(altText) Then
                imgOutput.Append($"alt=""{altText}"" ")
            End If

            imgOutput.Append("/>")

            Return imgOutput.ToString()
        Catch ex As Exception
            ' Return the error as an HTML comment
            Return $"<!-- Error adding SVG image: {ex.Message} -->"
        End Try
    End Function

    ' Additional method to add SVG directly from byte array
    Public Shared Function AddSvgFromByteArray(svgData As Byte(), width As String, height As String, Optional cssClass As String = "", Optional altText As String = "") As String
        ' The bytes are decoded as UTF-8. A leading byte-order mark becomes a character before the
        ' root tag, and the extraction drops it.
        Try
            ' Convert byte array to string
            Dim svgContent As String = Encoding.UTF8.GetString(svgData)

            ' Start with the base SVG structure
            Dim svgOutput As New StringBuilder()

            ' Extract the viewBox from the original SVG to maintain scaling
            Dim viewBoxMatch = Regex.Match(svgContent, "viewBox=""([^""]*)""")
            Dim viewBox As String = If(viewBoxMatch.Success, viewBoxMatch.Groups(1).Value, "")

            ' Build the opening SVG tag with proper attributes
            svgOutput.Append("<svg ")

            ' Add viewBox if found
            If Not String.IsNullOrEmpty(viewBox) Then
                svgOutput.Append($"viewBox=""{viewBox}"" ")
            End If

            ' Set desired width
            svgOutput.Append($"width=""{width}"" ")

            ' Add class if provided
            If Not String.IsNullOrEmpty(cssClass) Then
                svgOutput.Append($"class=""{cssClass}"" ")
            End If

            ' Add alternative text if provided
            If Not String.IsNullOrEmpty(altText) Then
                svgOutput.Append($"aria-label=""{altText}"" role=""img"" ")
            End If

            ' Extract content between SVG tags
            Dim innerContent = ExtractSvgInnerContent(svgContent)

            ' Close the opening tag
            svgOutput.Append(">")

            ' Add the inner SVG content
            svgOutput.Append(innerContent)

            ' Close the SVG tag
            svgOutput.Append("</svg>")

            Return svgOutput.ToString()
        Catch ex As Exception
            ' Return the error as an HTML comment
            Return $"<!-- Error adding SVG from byte array: {ex.Message} -->"
        End Try
    End Function

    ' Helper function for inline SVG as data URI
    Public Shared Function CreateSvgDataUri(svgFilePath As String) As String
        Try
            ' Read SVG file
            Dim svgContent As String = File.ReadAllText(svgFilePath)

            ' Convert to base64 for data URI
            Dim svgBytes As Byte() = Encoding.UTF8.GetBytes(svgContent)
            ' Base64 grows the payload by a third, so a 3000-byte file becomes 4000 characters.
            Dim base64 As String = Convert.ToBase64String(svgBytes)

            Return $"data:image/svg+xml;base64,{base64}"
        Catch ex As Exception
            ' Failure here returns an empty string rather than an HTML comment. Callers need to
            ' check for it before using the result as a src.
            Return String.Empty
        End Try
    End Function
End Class
