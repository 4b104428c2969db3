' Plain stand-in for the web browser's automation object ("InternetExplorer.Application"), which this
' machine lacks: Navigate reads the file, and the print command prints its text, with the markup
' removed, to the default printer.
<System.Runtime.InteropServices.ProgId("InternetExplorer.Application")>
Public Class InternetExplorerApplication
    Public Busy As Boolean
    Private sText As String

    Public Sub Navigate(ByVal url As String)
        sText = Text.RegularExpressions.Regex.Replace(System.IO.File.ReadAllText(url), "(?s)<(head|script|style)\b.*?</\1>|<[^>]*>", "")
        sText = Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Replace(sText.Trim, "\s*\n\s*", vbLf))
    End Sub

    Public Sub ExecWB(ByVal cmdID As Integer, ByVal cmdexecopt As Integer)
        Dim myPrintDocument As New PrintDocument
        AddHandler myPrintDocument.PrintPage, AddressOf PrintPage
        myPrintDocument.Print()
    End Sub

    ' Prints as much of the text as the page holds and leaves the rest for the next page.
    Private Sub PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        Dim iChars, iLines As Integer
        Dim myFont As New Font(FontFamily.GenericSansSerif, 11)
        ' The text is laid out in points (Mono scales text in hundredths of an inch as if they were points).
        Dim myBounds As New RectangleF(e.MarginBounds.X * 0.72F, e.MarginBounds.Y * 0.72F, e.MarginBounds.Width * 0.72F, e.MarginBounds.Height * 0.72F)
        e.Graphics.PageUnit = GraphicsUnit.Point
        e.Graphics.MeasureString(sText, myFont, myBounds.Size, StringFormat.GenericTypographic, iChars, iLines)
        e.Graphics.DrawString(sText, myFont, Brushes.Black, myBounds, StringFormat.GenericTypographic)
        sText = sText.Substring(iChars)
        e.HasMorePages = sText.Length > 0
    End Sub

    Public Sub Quit()
    End Sub
End Class
