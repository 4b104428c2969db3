' Each test starts the built program as its caller does, on a request in a folder of its own.
Public Class JobTests
    ''' <summary>
    ''' The random name serves as both the request's Section and the folder name, so separate tests
    ''' share neither files nor the SavedTIFFilename setting read back by GetSetting.
    ''' </summary>
    Private ReadOnly sSection As String = IO.Path.GetRandomFileName()
    Private ReadOnly sFolder As String = IO.Path.GetTempPath() + sSection + "/"

    Public Sub New()
        IO.Directory.CreateDirectory(sFolder)
        ' Switches to a test profile whose AppDataFolder is this test's folder; Run expects the
        ' program's log there.
        SaveSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", "PrintHelperEx Tests")
        SaveSetting("PrintHelperEx Tests", "ElnetoSoftware", "AppDataFolder", sFolder)
    End Sub

    ' Runs the program on a request and returns its log.
    Private Function Run(ByVal sFileToPrint As String, Optional ByVal sPrintStyle As String = "Print", Optional ByVal sFriendlyName As String = "<FriendlyName>Test</FriendlyName>") As String
        ' The request is built by concatenation, so sFriendlyName is passed as a whole element, or
        ' as an empty string to leave it out.
        IO.File.WriteAllText(sFolder + "request.xml", "<Request><Section>" + sSection + "</Section>" + sFriendlyName + "<PrintStyle>" + sPrintStyle + "</PrintStyle><FileToPrint>" + sFileToPrint + "</FileToPrint></Request>")
        ' The trailing space inside the combined path separates the program path from its single
        ' argument, the request file.
        Dim myStart As New ProcessStartInfo("mono", IO.Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48/PrintHelperEx.exe ") + sFolder + "request.xml") With {.UseShellExecute = False}
        ' MONO_IOMAP=all makes Mono ignore differences in case and in path separators when it
        ' opens files.
        myStart.EnvironmentVariables("MONO_IOMAP") = "all"
        ' WaitForExit returns False after 120000 ms (two minutes), so the assertion fails the test
        ' instead of letting it hang.
        Assert.True(Process.Start(myStart).WaitForExit(120000))
        Return IO.File.ReadAllText(sFolder + "PrintHelperEx.log")
    End Function

    ' Writes doc.pdf with blank pages; poppler rebuilds the cross-reference table it lacks.
    Private Function MakePdf(ByVal iPages As Integer) As String
        Dim sKids As String = "", sPages As String = ""
        ' Objects 1 and 2 are the catalog and the page tree, so pages are numbered from 3; with
        ' iPages = 2, the Kids entry is " 3 0 R 4 0 R" and Count is 2.
        For i As Integer = 3 To iPages + 2
            sKids += " " & i & " 0 R"
            sPages += i & " 0 obj<</Type/Page/Parent 2 0 R/MediaBox[0 0 200 200]>>endobj" + vbLf
        Next
        IO.File.WriteAllText(sFolder + "doc.pdf", "%PDF-1.4" + vbLf + "1 0 obj<</Type/Catalog/Pages 2 0 R>>endobj" + vbLf + "2 0 obj<</Type/Pages/Kids[" + sKids + "]/Count " & iPages & ">>endobj" + vbLf + sPages + "trailer<</Root 1 0 R>>")
        Return sFolder + "doc.pdf"
    End Function

    ' Prints into a PostScript file named by PageSettings.xml and counts its pages.
    Private Function PrintedPages(ByVal sFileToPrint As String) As Integer
        ' PrintToFile with a PrintFileName sends the job to out.ps instead of to a printer.
        IO.File.WriteAllText(sFolder + "PageSettings.xml", "<PageSettings><PrinterSettings><PrintToFile>true</PrintToFile><PrintFileName>" + sFolder + "out.ps</PrintFileName></PrinterSettings></PageSettings>")
        Run(sFileToPrint)
        ' Each page of PostScript output carries one %%Page: comment, so the number of matches is
        ' the number of printed pages.
        Return Text.RegularExpressions.Regex.Matches(IO.File.ReadAllText(sFolder + "out.ps"), "%%Page:").Count
    End Function

    <Fact>
    Public Sub RequestWithoutFriendlyNameLogsAnErrorAndDoesNothing()
        ' With no FriendlyName element, the log must show Main with the section in parentheses and
        ' the ERROR flag, separated by tabs as CLog writes them, and no TIFF may be created.
        Assert.Contains(vbTab + "PrintHelper.Main (" + sSection + ")" + vbTab + "ERROR", Run(MakePdf(1), "Convert", ""))
        Assert.False(IO.File.Exists(sFolder + "doc.tif"))
    End Sub

    <Fact>
    Public Sub ConvertMakesATiffPagePerPdfPage()
        ' The three-page PDF must reach image frame 2, and its output path must be recorded under
        ' the request's section.
        Assert.Contains("Image Frame: 2", Run("CDATA[" + MakePdf(3) + "]", "Convert"))
        Assert.Equal(sFolder + "doc.tif", GetSetting("PrintHelperEx Tests", sSection, "SavedTIFFilename"))
        Using myTiff As Image = Image.FromFile(sFolder + "doc.tif")
            Assert.Equal(3, myTiff.GetFrameCount(Imaging.FrameDimension.Page))
        End Using
    End Sub

    <Fact>
    Public Sub ConvertOfAMissingFileSavesError()
        Assert.Contains(".PrintHelperEx.ConvertToTiff" + vbTab + "ERROR", Run(sFolder + "missing.pdf", "Convert"))
        ' On failure, the setting holds the word Error instead of a path.
        Assert.Equal("Error", GetSetting("PrintHelperEx Tests", sSection, "SavedTIFFilename"))
    End Sub

    <Fact>
    Public Sub PdfPrintsAPagePerPdfPage()
        Assert.Equal(2, PrintedPages(MakePdf(2)))
    End Sub

    <Fact>
    Public Sub TiffPrintsAPagePerFrame()
        ' Builds a three-page doc.tif through Convert first, and then prints it.
        Run("CDATA[" + MakePdf(3) + "]", "Convert")
        Assert.Equal(3, PrintedPages(sFolder + "doc.tif"))
    End Sub

    <Fact>
    Public Sub HtmlPrintsItsTextOnTheDefaultPrinter()
        Dim dStart As Date = Now
        Dim sPdfFolder As String = IO.Directory.CreateDirectory(Environment.GetEnvironmentVariable("HOME") + "/PDF").FullName
        IO.File.WriteAllText(sFolder + "page.html", "<html><body><h1>Heading " + sSection + "</h1><p>Paragraph " + sSection + "</p></body></html>")
        Run(sFolder + "page.html")
        ' The CUPS-PDF printer writes the job into $HOME/PDF a moment later.
        For i As Integer = 1 To 60
            Threading.Thread.Sleep(1000)
            For Each sPdf As String In IO.Directory.GetFiles(sPdfFolder, "*.pdf")
                ' Only PDFs written since the test began count, so jobs left over from earlier
                ' runs are ignored.
                If IO.File.GetLastWriteTime(sPdf) < dStart Then Continue For
                Dim myStart As New ProcessStartInfo("pdftotext", sPdf + " -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                Dim sText As String = Process.Start(myStart).StandardOutput.ReadToEnd
                ' The section name in both lines ties the match to this test's page, and the check
                ' confirms that both the heading and the paragraph survived markup removal.
                If sText.Contains("Heading " + sSection) And sText.Contains("Paragraph " + sSection) Then Exit Sub
            Next
        Next
        ' Reached after 60 one-second polls without a match.
        Assert.Fail("The printed text did not appear in " + sPdfFolder)
    End Sub
End Class
