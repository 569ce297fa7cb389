Imports System.IO
Imports System.Web

Public Class WebForm1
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

    ''' <summary>
    ''' Saves each posted file in the configured upload folder under one random prefix, then writes
    ''' a text summary from form fields; the client sees only "Success." or "Failure.".
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Prevents the transaction site from being cached
        Response.Cache.SetExpires(DateTime.Now.AddDays(-1))
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.Cache.SetValidUntilExpires(False)

        Dim i As Integer
        Dim outputFile As StreamWriter
        Dim extension As String
        Dim fullFileName As String
        Dim fileName As String
        Dim fileNamePrefix As String
        Dim sourcePath As String
        Dim uploadGuid As Guid
        Dim letterCode As Integer

        Try
            sourcePath = System.Configuration.ConfigurationSettings.AppSettings("UploadPath")
            uploadGuid = Guid.NewGuid
            fileNamePrefix = uploadGuid.ToString.Replace("-", "").Trim
            ' One below the code of "A", so after the increment the first non-XML file gets A
            ' (65), the next B, and so on.
            letterCode = 64

            For i = 0 To Request.Files.Count - 1

                'Grab the original file name excluding the drive and path information
                fileName = Request.Files(i).FileName.Replace("/", "\")
                ' Turning forward slashes into backslashes lets one split handle both separators,
                ' so "C:\docs\report.pdf" becomes "report.pdf".
                fileName = fileName.Substring(fileName.LastIndexOf("\") + 1, fileName.Length - (fileName.LastIndexOf("\") + 1))
                ' "report.pdf" yields "pdf"; with no dot, LastIndexOf returns -1 and the whole
                ' name becomes the extension.
                extension = fileName.Substring(fileName.LastIndexOf(".") + 1, fileName.Length - (fileName.LastIndexOf(".") + 1))

                fullFileName = ""
                ' XML files take the bare prefix with no letter.
                If extension.ToUpper.Trim = "XML" Then
                    fullFileName = (fileNamePrefix & "." & extension).ToUpper
                Else
                    letterCode = letterCode + 1
                    fullFileName = (fileNamePrefix & Chr(letterCode) & "." & extension).ToUpper
                End If

                Request.Files(i).SaveAs(sourcePath & "\" & fullFileName)
            Next

            ' The summary is created only once every file in the loop has saved without an
            ' exception.
            outputFile = File.CreateText(sourcePath & "\" & (fileNamePrefix & ".txt").ToUpper)
            outputFile.WriteLine("Number of Files: " & Request("numberOfFiles"))
            outputFile.WriteLine("Subject: " & Request("subject"))
            outputFile.WriteLine("Comments: " & Request("comments"))
            outputFile.Close()

            Response.Write("Success.")
        Catch ex As Exception
            ' Any exception ends up here with no detail, and files saved earlier stay on disk.
            Response.Write("Failure.")
        End Try
    End Sub

End Class
