Public Class frmPrintHTML
    Inherits Form

    ' Prints the file through the web browser's automation object, without a dialog.
    Public Function PrintIt() As Boolean
        On Error GoTo ErrHandler

        Dim iCurrentLine As Integer
        iCurrentLine = 2
        Dim myBrowser As Object = CreateObject("InternetExplorer.Application")
        iCurrentLine = 4
        myBrowser.Navigate(m_fileName)
        Do While myBrowser.Busy
            Threading.Thread.Sleep(100)
        Loop
        iCurrentLine = 6
        ' 6 prints, 2 without prompting the user.
        myBrowser.ExecWB(6, 2)
        myBrowser.Quit()
        PrintIt = True

        Exit Function
ErrHandler:
        YSUtil_MsgBox("Error occurred at line " + CStr(iCurrentLine) + ".  Reason: " + Err.Description, MsgBoxStyle.OkCancel, m_section + ".PrintIt")
    End Function
End Class
