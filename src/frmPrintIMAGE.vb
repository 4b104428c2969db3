''' <summary>
''' Loads an image file, counts its frames along the page dimension and prints them through a
''' PrintDocument whose PrintPage handler makes frame iPage active and hands it to DrawPageImage
''' together with the page count. StartPrintingImages must set myImage and iPageCount before calling
''' Print, because the handler reads both. The image is disposed only after Print returns. On any
''' error, the handler shows the last step number reached.
''' </summary>
Public Class frmPrintIMAGE
    Inherits Form

    Private WithEvents myPrintDocument As PrintDocument
    Private myImage As Image
    Private iPageCount As Integer
    Private iPage As Integer

    ' Prints every frame of the image file on a page of its own.
    Public Function StartPrintingImages(ByVal fileName As String) As Boolean
        On Error GoTo ErrHandler

        Dim iCurrentLine As Integer
        iCurrentLine = 2
        WriteToLog("StartPrintingImages", "Printing image " + fileName)
        myImage = Image.FromFile(fileName)
        iPageCount = myImage.GetFrameCount(Imaging.FrameDimension.Page)
        iCurrentLine = 4
        myPrintDocument = NewPrintDocument()
        iCurrentLine = 6
        ' Print raises PrintPage for each page before it returns, so myImage is still open while
        ' its frames are drawn.
        myPrintDocument.Print()
        myImage.Dispose()
        StartPrintingImages = True

        Exit Function
ErrHandler:
        YSUtil_MsgBox("Error occurred at line " + CStr(iCurrentLine) + ".  Reason: " + Err.Description, MsgBoxStyle.OkCancel, m_section + ".StartPrintingImages")
    End Function

    Private Sub myPrintDocument_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs) Handles myPrintDocument.PrintPage
        myImage.SelectActiveFrame(Imaging.FrameDimension.Page, iPage)
        DrawPageImage(e, myImage, iPage, iPageCount)
    End Sub
End Class
