''' <summary>
''' Prints the PDF named by m_fileName through three calls made in order. InitializePDFs opens the
''' file stream, counts its pages with the decoder and creates the PrintDocument. StartPrintingPDFs
''' resets the page index and prints. FinishPrintingPDFs closes the stream and the decoder. The
''' PrintPage handler renders page iPage from the still-open stream to a bitmap and passes it to
''' DrawPageImage with the page count, so the stream and decoder must stay open until Print has
''' returned. bPrinted becomes True only after Print finishes without an error.
''' </summary>
Public Class frmPrintPDF
    Inherits Form

    Private myPDFDecoder As Atalasoft.Imaging.Codec.Pdf.PdfDecoder
    Private myPDFStream As System.IO.FileStream
    Private WithEvents myPrintDocument As PrintDocument
    Private iPageCount As Integer
    Private iPage As Integer
    Private bPrinted As Boolean

    Public Function InitializePDFs() As Boolean
        On Error GoTo ErrHandler

        Dim iCurrentLine As Integer
        iCurrentLine = 2
        myPDFDecoder = New Atalasoft.Imaging.Codec.Pdf.PdfDecoder
        myPDFStream = System.IO.File.OpenRead(m_fileName)
        iCurrentLine = 4
        iPageCount = myPDFDecoder.GetFrameCount(myPDFStream)
        WriteToLog("InitializePDFs", "Page count: " + CStr(iPageCount))
        iCurrentLine = 6
        myPrintDocument = NewPrintDocument()
        InitializePDFs = True

        Exit Function
ErrHandler:
        YSUtil_MsgBox("Error occurred at line " + CStr(iCurrentLine) + ".  Reason: " + Err.Description, MsgBoxStyle.OkCancel, m_section + ".InitializePDFs")
    End Function

    Public Function StartPrintingPDFs() As Boolean
        On Error GoTo ErrHandler

        iPage = 0
        myPrintDocument.Print()
        bPrinted = True
        StartPrintingPDFs = True

        Exit Function
ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxStyle.OkCancel, m_section + ".StartPrintingPDFs")
    End Function

    Private Sub myPrintDocument_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs) Handles myPrintDocument.PrintPage
        DrawPageImage(e, myPDFDecoder.Read(myPDFStream, iPage, Nothing).ToBitmap, iPage, iPageCount)
    End Sub

    Public Function FinishPrintingPDFs() As Boolean
        On Error GoTo ErrHandler

        myPDFStream.Close()
        myPDFDecoder.Dispose()
        ' Returns False when StartPrintingPDFs never got past Print, even though the stream and
        ' decoder are still closed.
        FinishPrintingPDFs = bPrinted

        Exit Function
ErrHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxStyle.OkCancel, m_section + ".FinishPrintingPDFs")
    End Function
End Class
