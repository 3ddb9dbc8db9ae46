Imports System.Globalization
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

''' <summary>
''' Writes the licence-plate list the AI server holds for a plate-list filter to a file: the CSV
''' file the server builds itself (get_csvfile "yes", the form ImportLicensePlateListFromCSV sends
''' back), or a PDF table with the columns of the plate list. Used by the plate list's
''' ExportResultLPRCMD.
''' </summary>
Public Class LicensePlateExport

    ''' <summary>
    ''' Returns False when the server sends no CSV file or the file cannot be written.
    ''' </summary>
    Public Shared Function ExportCSV(request As GetLicensePlateRequest, fileName As String) As Boolean
        Try
            request.GetCSVFile = "yes"
            Dim result As GetLicensePlateResponse = RequestAPI.GetInstance().GetLicensePlateList(request)
            If result Is Nothing OrElse result.ResultBody Is Nothing OrElse String.IsNullOrEmpty(result.ResultBody.LicensePlateCSVFile) Then
                Return False
            End If
            File.WriteAllBytes(fileName, Convert.FromBase64String(result.ResultBody.LicensePlateCSVFile))
            Return True
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' One A4 landscape table, continued on new pages: No., country and state (when the country
    ''' column is shown), plate number, owner names (when the owner column is shown), group and
    ''' expiry in local time. Returns False when the server gives no list or the file cannot be
    ''' written.
    ''' </summary>
    Public Shared Function ExportPDF(request As GetLicensePlateRequest, fileName As String, isVisibleOwner As Boolean, isVisibleCountry As Boolean) As Boolean
        Try
            Dim result As GetLicensePlateResponse = RequestAPI.GetInstance().GetLicensePlateList(request)
            If result Is Nothing OrElse result.ResultBody Is Nothing OrElse result.ResultBody.LicensePlateList Is Nothing Then
                Return False
            End If
            Dim plates As List(Of LicensePlateDetailResponse) = result.ResultBody.LicensePlateList

            Dim headers As New List(Of String) From {My.Resources.Seq}
            If isVisibleCountry Then headers.AddRange({My.Resources.Country, My.Resources.State})
            headers.Add(My.Resources.LicensePlateNumber)
            If isVisibleOwner Then headers.AddRange({My.Resources.OwnerFirstName, My.Resources.OwnerLastName})
            headers.AddRange({My.Resources.Group, My.Resources.ValidityPeriod})

            Dim rows As New List(Of List(Of String))
            For i As Integer = 0 To plates.Count - 1
                Dim plate = plates(i)
                Dim row As New List(Of String) From {(i + 1).ToString()}
                If isVisibleCountry Then row.AddRange({plate.Country, plate.IssuingEntity})
                row.Add(plate.LicensePlateNumber)
                If isVisibleOwner Then row.AddRange({plate.OwnerFirstName, plate.OwnerLastName})
                ' The expiry is shown in local time, as the plate list shows it.
                Dim expireDate As DateTime
                Dim expireText As String = String.Empty
                If Not String.IsNullOrEmpty(plate.ExpireDate) AndAlso DateTime.TryParse(plate.ExpireDate, CultureInfo.InvariantCulture, DateTimeStyles.None, expireDate) Then
                    expireDate = expireDate.ToLocalTime()
                    expireText = expireDate.ToShortDateString() & " " & expireDate.ToShortTimeString()
                End If
                row.AddRange({plate.GroupName, expireText})
                rows.Add(row)
            Next

            WritePDFTable(fileName, $"{My.Resources.LicensePlateTitle} ({plates.Count})", headers, rows)
            Return True
        Catch ex As Exception
            Logger.WriteException(ex, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try
        Return False
    End Function

    Private Shared Sub WritePDFTable(fileName As String, title As String, headers As List(Of String), rows As List(Of List(Of String)))
        ' PDFsharp finds no fonts by itself: its fail-safe resolver gives every face the Segoe WP
        ' fonts the package ships, so the export needs no font installed on the machine.
        If GlobalFontSettings.FontResolver Is Nothing Then
            GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
        End If
        Const margin As Double = 30
        Const rowHeight As Double = 18
        Dim titleFont As New XFont("Report", 14, XFontStyleEx.Bold)
        Dim headerFont As New XFont("Report", 9, XFontStyleEx.Bold)
        Dim cellFont As New XFont("Report", 9, XFontStyleEx.Regular)

        Using document As New PdfDocument()
            document.Info.Title = title
            Dim page As PdfPage = Nothing
            Dim graphics As XGraphics = Nothing
            Dim columnWidth As Double = 0
            Dim y As Double = 0
            Dim rowIndex As Integer = 0
            ' A new page starts with the title and the header row, then takes rows until full.
            Do
                If page Is Nothing OrElse y + rowHeight > page.Height.Point - margin Then
                    If graphics IsNot Nothing Then graphics.Dispose()
                    page = document.AddPage()
                    page.Orientation = PdfSharp.PageOrientation.Landscape
                    graphics = XGraphics.FromPdfPage(page)
                    columnWidth = (page.Width.Point - 2 * margin) / headers.Count
                    graphics.DrawString(title, titleFont, XBrushes.Black, margin, margin + 14)
                    y = margin + 30
                    DrawRow(graphics, headers, headerFont, margin, y, columnWidth, rowHeight, XBrushes.LightGray)
                    y += rowHeight
                End If
                If rowIndex >= rows.Count Then Exit Do
                DrawRow(graphics, rows(rowIndex), cellFont, margin, y, columnWidth, rowHeight, Nothing)
                y += rowHeight
                rowIndex += 1
            Loop
            graphics.Dispose()
            document.Save(fileName)
        End Using
    End Sub

    ''' <summary>
    ''' Text too wide for its cell is cut and ends in "...".
    ''' </summary>
    Private Shared Sub DrawRow(graphics As XGraphics, cells As List(Of String), font As XFont, x As Double, y As Double, columnWidth As Double, rowHeight As Double, background As XBrush)
        For Each cell In cells
            Dim rect As New XRect(x, y, columnWidth, rowHeight)
            If background IsNot Nothing Then graphics.DrawRectangle(background, rect)
            graphics.DrawRectangle(XPens.Gray, rect)
            Dim text As String = If(cell, String.Empty)
            If graphics.MeasureString(text, font).Width > columnWidth - 6 Then
                Do While text.Length > 0 AndAlso graphics.MeasureString(text & "...", font).Width > columnWidth - 6
                    text = text.Substring(0, text.Length - 1)
                Loop
                text &= "..."
            End If
            graphics.DrawString(text, font, XBrushes.Black, New XRect(x + 3, y, columnWidth - 6, rowHeight), XStringFormats.CenterLeft)
            x += columnWidth
        Next
    End Sub
End Class
