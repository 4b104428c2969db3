''' <summary>
''' Reads a print request XML named by the first command-line argument, keeps its fields in
''' module-level variables, and dispatches the job. A "Convert" style renders a PDF into a
''' multi-page TIFF. HTML, XML and MHT files go to frmPrintHTML, PDFs go through frmPrintPDF's
''' initialize, start and finish steps, and every other extension goes to frmPrintIMAGE. m_appTitle
''' and m_section choose the registry application and section for settings, so Main fills them
''' before the settings helpers run. Printer and page settings come from a serialized
''' PageSettings.xml, with registry fallbacks for collation and copy count.
''' </summary>
Module Global_Renamed
    ''' <summary>
    ''' Main fills these from the request, and the other routines read them. m_section serves both
    ''' as the registry section for settings and as the tag in error titles.
    ''' </summary>
    Public m_printStyle As String
    Public m_appTitle As String
    Public m_section As String
    Public m_friendlyName As String
    Public m_fileName As String
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Private Declare Function ShowWindow Lib "user32" (ByVal hWnd As Integer, ByVal nCmdShow As Integer) As Integer
    Const SW_HIDE As Short = 0
    Const WM_CLOSE = &H10

    ''' <summary>
    ''' Main calls these three wrappers in order and ignores their Boolean results, so a failing
    ''' step does not stop the next one.
    ''' </summary>
    Public Function Initialize(ByVal myFrmPrintPDF As frmPrintPDF) As Boolean
        Return myFrmPrintPDF.InitializePDFs
    End Function

    Public Function StartPrinting(ByVal myFrmPrintPDF As frmPrintPDF) As Boolean
        Return myFrmPrintPDF.StartPrintingPDFs
    End Function

    Public Function FinishPrinting(ByVal myFrmPrintPDF As frmPrintPDF) As Boolean
        Return myFrmPrintPDF.FinishPrintingPDFs
    End Function

    Public Sub Main()
        On Error GoTo ErrHandler

        ' The current profile name serves as the registry application name for the other settings
        ' lookups, defaulting to "ElnetoSoftware - Outlook" as in ConvertToTiff.
        m_appTitle = GetSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", "ElnetoSoftware - Outlook")

        ' These are cleared before the request is read, so the error title built from m_section is
        ' empty if loading fails.
        m_section = ""
        m_friendlyName = ""
        m_fileName = ""

        Dim strFileName As String
        ' The first argument is the path of the request XML. With no argument the indexer throws,
        ' and control goes to ErrHandler.
        strFileName = My.Application.CommandLineArgs.Item(0)
        WriteToLog("Main", "Loading request at " + strFileName)

        Dim xmlDoc As New Xml.XmlDocument
        ' With no resolver, DTDs or external entities referenced by the request are not fetched.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.Load(strFileName)

        Dim xmlNodes As Xml.XmlNodeList = xmlDoc.GetElementsByTagName("Section")
        ' Only the first element with each tag name is used.
        If Not xmlNodes Is Nothing Then m_section = xmlNodes.Item(0).InnerText
        xmlNodes = Nothing

        xmlNodes = xmlDoc.GetElementsByTagName("FriendlyName")
        If Not xmlNodes Is Nothing Then m_friendlyName = xmlNodes.Item(0).InnerText
        xmlNodes = Nothing

        xmlNodes = xmlDoc.GetElementsByTagName("PrintStyle")
        If Not xmlNodes Is Nothing Then m_printStyle = xmlNodes.Item(0).InnerText
        xmlNodes = Nothing

        xmlNodes = xmlDoc.GetElementsByTagName("FileToPrint")
        If Not xmlNodes Is Nothing Then
            m_fileName = xmlNodes.Item(0).InnerText
            ' A value wrapped as CDATA[...] is unwrapped here. For example, "CDATA[C:\a.pdf]" has
            ' length 15, so Mid from position 7 for 8 characters gives "C:\a.pdf" and drops the
            ' closing bracket.
            If Left(m_fileName, 5) Like "CDATA" Then
                m_fileName = Mid(m_fileName, 7, Len(m_fileName) - 7)
            End If
        End If
        xmlNodes = Nothing

        xmlDoc = Nothing

        ' A conversion job writes a TIFF and returns without printing anything.
        If m_printStyle = "Convert" Then
            WriteToLog("Main", "Starting conversion job")
            ConvertToTiff(m_fileName)
            WriteToLog("Main", "Ending conversion job")
            Exit Sub
        End If

        Dim sExtension As String
        sExtension = System.IO.Path.GetExtension(m_fileName)

        ' The extension is upper-cased before comparing, so ".Html" and ".html" both take the HTML
        ' path.
        If sExtension.ToUpper = ".HTM" Or sExtension.ToUpper = ".HTML" Or sExtension.ToUpper = ".XML" Or sExtension.ToUpper = ".MHT" Or sExtension.ToUpper = ".MHTML" Then
            WriteToLog("Main", "Initializing HTML print job")
            Dim frmPrintHTML As New frmPrintHTML
            frmPrintHTML.PrintIt()
            frmPrintHTML = Nothing
            WriteToLog("Main", "Finishing HTML print job")
            Exit Sub
        End If

        ' Any extension other than PDF, including a file with no extension, is handed to the image
        ' printer.
        If sExtension.ToUpper <> ".PDF" Then
            Dim frmPrintIMAGE As New frmPrintIMAGE
            frmPrintIMAGE.StartPrintingImages(m_fileName)
            frmPrintIMAGE = Nothing
            Exit Sub
        End If

        Dim frmPrintPDF As New frmPrintPDF
        WriteToLog("Main", "Initializing print job")
        Initialize(frmPrintPDF)
        WriteToLog("Main", "Starting print job")
        StartPrinting(frmPrintPDF)
        WriteToLog("Main", "Finishing print job")
        FinishPrinting(frmPrintPDF)
        frmPrintPDF.Dispose()
        frmPrintPDF = Nothing

        Exit Sub
ErrHandler:
        ' The error is reported with the request's section in the title, and Main then ends.
        YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxStyle.OkOnly, "PrintHelper.Main (" + m_section + ")")
    End Sub

    Public Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        Dim myCLog As New CLog
        ' The final argument is False here, while YSUtil_MsgBox passes True for the same log
        ' source.
        myCLog.SaveMessage("PrintHelperEx", functionName, msg, False)
        myCLog = Nothing
    End Sub


    ''' <summary>
    ''' The buttons argument is ignored, and no dialog is shown here. The message goes to CLog with
    ''' the flag set to True.
    ''' </summary>
    Public Sub YSUtil_MsgBox(ByRef msg As String, ByRef buttons As MsgBoxStyle, ByRef title As String)
        Dim myCLog As New CLog
        myCLog.SaveMessage("PrintHelperEx", title, msg, True)
        myCLog = Nothing
    End Sub

    Public Function YSUtil_GetAppDataFolder() As String
        Dim appDataFolder As String
        ' The folder is read per profile. The fallback ends in a backslash so callers can append a
        ' file name directly.
        appDataFolder = GetSetting(m_appTitle, "ElnetoSoftware", "AppDataFolder", "")
        If appDataFolder = "" Then appDataFolder = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "\Elneto Software\"
        Return appDataFolder
    End Function

    Public Function FetchPageSettings() As System.Drawing.Printing.PageSettings
        On Error GoTo ErrHandler

        Dim iCurrentLine As Integer

        ' The result is preset to Nothing so that an error returns Nothing.
        FetchPageSettings = Nothing

        ' iCurrentLine is a breadcrumb that the error message reports. Its values are step
        ' markers, not source positions.
        iCurrentLine = 2

        Dim psPageSettings As New System.Drawing.Printing.PageSettings
        Dim sFullPath As String
        Dim myXmlSerializer As New System.Xml.Serialization.XmlSerializer(psPageSettings.GetType)
        Dim myStreamReader As System.IO.StreamReader = Nothing
        sFullPath = YSUtil_GetAppDataFolder() + "PageSettings.xml"
        iCurrentLine = 4
        ' When the file is missing, a fresh default PageSettings is returned.
        If My.Computer.FileSystem.FileExists(sFullPath) = True Then
            myStreamReader = New System.IO.StreamReader(sFullPath)
            iCurrentLine = 6
            psPageSettings = myXmlSerializer.Deserialize(myStreamReader)
            myStreamReader.Close()
        End If
        FetchPageSettings = psPageSettings

        Exit Function
ErrHandler:
        ' This closes the reader if deserialization failed while it was still open.
        If Not myStreamReader Is Nothing Then myStreamReader.Close()
        YSUtil_MsgBox("Error occurred at line " + CStr(iCurrentLine) + ".  Reason: " + Err.Description, MsgBoxStyle.OkCancel, m_section + ".FetchPageSettings")
    End Function

    Public Function FetchPrinterSettings() As System.Drawing.Printing.PrinterSettings
        On Error GoTo ErrHandler

        Dim iCurrentLine As Integer

        FetchPrinterSettings = Nothing

        iCurrentLine = 2

        Dim psPrinterSettings As System.Drawing.Printing.PrinterSettings = Nothing
        Dim psPageSettings As System.Drawing.Printing.PageSettings

        iCurrentLine = 4

        psPageSettings = FetchPageSettings()

        iCurrentLine = 6

        ' The printer settings are taken from those stored with the page settings.
        If Not psPageSettings Is Nothing Then
            psPrinterSettings = psPageSettings.PrinterSettings
        End If


        ' This is the fallback when no saved settings were found. The "Collate" string converts to
        ' a Boolean, and copies default to 1.
        If psPrinterSettings Is Nothing Then
            psPrinterSettings = New System.Drawing.Printing.PrinterSettings
            psPrinterSettings.Collate = GetSetting(m_appTitle, m_section, "Collate", CStr(False))
            psPrinterSettings.Copies = CInt(GetSetting(m_appTitle, m_section, "NumberOfCopies", CStr(1)))
        End If

        FetchPrinterSettings = psPrinterSettings
        Exit Function
ErrHandler:
        YSUtil_MsgBox("Error occurred at line " + CStr(iCurrentLine) + ".  Reason: " + Err.Description, MsgBoxStyle.OkCancel, m_section + ".FetchPrinterSettings")
    End Function
    Private Function ConvertToTiff(ByVal myTempPDFFullPath As String) As String
        On Error GoTo ErrHandler

        Dim sCurrentProfile As String = ""
        ConvertToTiff = ""
        ' The current profile name is the registry application name for the result,
        ' defaulting to "ElnetoSoftware - Outlook".
        sCurrentProfile = GetSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", "ElnetoSoftware - Outlook")

        Dim iCurrentLine As Integer
        iCurrentLine = 2

        Dim myPDFDecoder As New Atalasoft.Imaging.Codec.Pdf.PdfDecoder
        WriteToLog("ConvertToTiff", "Original Resolution: " + CStr(myPDFDecoder.Resolution))
        ' The decoder's original resolution is logged before pages are rendered at 96.
        myPDFDecoder.Resolution = 96
        iCurrentLine = 4
        Dim myPDFStream As System.IO.FileStream
        myPDFStream = System.IO.File.OpenRead(myTempPDFFullPath)
        Dim myTiffName As String
        ' The TIFF goes beside the PDF. For example, C:\x\doc.pdf becomes C:\x\doc.tif.
        myTiffName = System.IO.Path.ChangeExtension(myTempPDFFullPath, ".tif")
        iCurrentLine = 6
        Dim myTiffStream As New Atalasoft.Imaging.AtalaFileStream(myTiffName, System.IO.FileMode.Create, System.IO.FileAccess.Write)
        iCurrentLine = 8
        Dim myTiffEncoder As New Atalasoft.Imaging.Codec.TiffEncoder(Atalasoft.Imaging.Codec.TiffCompression.Default)
        iCurrentLine = 10
        Dim iPDFPageCount As Integer = myPDFDecoder.GetFrameCount(myPDFStream)

        For i As Integer = 0 To iPDFPageCount - 1
            WriteToLog("ConvertToTiff", "Image Frame: " + CStr(i))
            WriteToLog("ConvertToTiff", "Image Type: " + myPDFDecoder.GetImageInfo(myPDFStream, i).ImageType.ToString)
            WriteToLog("ConvertToTiff", "Image Resolution: " + myPDFDecoder.GetImageInfo(myPDFStream, i).Resolution.ToString)
            WriteToLog("ConvertToTiff", "Image Size: " + myPDFDecoder.GetImageInfo(myPDFStream, i).Size.ToString)
            iCurrentLine = 12
            Dim myAtalaImage As Atalasoft.Imaging.AtalaImage = myPDFDecoder.Read(myPDFStream, i, Nothing)
            ' Page 0 creates the TIFF, and every later page is appended to it.
            If Not i = 0 Then
                myTiffEncoder.Append = True
            End If
            iCurrentLine = 14
            ' The stream is rewound before every save, so each call, including the appends, works
            ' on the TIFF from its start.
            myTiffStream.Seek(0, IO.SeekOrigin.Begin)
            iCurrentLine = 16
            myTiffEncoder.Save(myTiffStream, myAtalaImage, Nothing)
            myAtalaImage = Nothing
        Next i

        iCurrentLine = 18
        myPDFStream.Close()
        myTiffStream.Close()
        myPDFStream.Dispose()
        myTiffStream.Dispose()
        myTiffEncoder = Nothing
        myPDFDecoder.Dispose()
        myPDFDecoder = Nothing
        myPDFStream = Nothing
        myTiffStream = Nothing

        ConvertToTiff = myTiffName

        ' Main discards the return value. The path is also saved to the registry under the current
        ' profile and section.
        SaveSetting(sCurrentProfile, m_section, "SavedTIFFilename", myTiffName)

        Exit Function

ErrHandler:
        YSUtil_MsgBox("Error occurred at line " + CStr(iCurrentLine) + ".  Reason: " + Err.Description, MsgBoxStyle.OkCancel, m_section + ".PrintHelperEx.ConvertToTiff")
        ' Err is cleared before the cleanup steps, which close whichever streams were opened.
        Err.Clear()
        If Not myPDFStream Is Nothing Then myPDFStream.Close()
        If Not myTiffStream Is Nothing Then myTiffStream.Close()
        ' On failure, the same setting holds "Error" in place of a path.
        SaveSetting(sCurrentProfile, m_section, "SavedTIFFilename", "Error")

    End Function

    ' The print forms' PrintDocument: the request's name and the saved printer and page settings.
    Public Function NewPrintDocument() As PrintDocument
        NewPrintDocument = New PrintDocument
        NewPrintDocument.DocumentName = m_friendlyName
        NewPrintDocument.PrinterSettings = FetchPrinterSettings()
        ' Page settings are read from the same PageSettings.xml that FetchPrinterSettings falls
        ' back from.
        NewPrintDocument.DefaultPageSettings = FetchPageSettings()
    End Function

    ' Draws page iPage fitted to the margin bounds, keeping its proportions, and moves on to the next.
    Public Sub DrawPageImage(ByVal e As PrintPageEventArgs, ByVal myImage As Image, ByRef iPage As Integer, ByVal iPageCount As Integer)
        WriteToLog("DrawPageImage", "Printing page: " + CStr(iPage))
        ' The smaller ratio keeps the whole image inside the margins. For example, with margins of
        ' 650x900 and an image of 1300x1000, the ratios are 0.5 and 0.9, so the page is drawn at
        ' 650x500.
        Dim dScale As Double = Math.Min(e.MarginBounds.Width / myImage.Width, e.MarginBounds.Height / myImage.Height)
        e.Graphics.DrawImage(myImage, e.MarginBounds.X, e.MarginBounds.Y, CInt(myImage.Width * dScale), CInt(myImage.Height * dScale))
        ' iPage is ByRef, so the caller's counter advances. With iPageCount 3, printing index 2
        ' makes iPage 3, and HasMorePages becomes False.
        iPage += 1
        e.HasMorePages = iPage < iPageCount
    End Sub
End Module
