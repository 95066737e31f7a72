Public Class COCTests
    Implements IDisposable

    ''' <summary>
    ''' The trailing slash lets paths be built by plain concatenation, such as Folder &amp;
    ''' "in.docx".
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString()) & "/"
    Private ReadOnly Coc As New COC()

    Public Sub New()
        IO.Directory.CreateDirectory(Folder & "img")
        IO.File.WriteAllText(Folder & "in.docx", "text")
        IO.File.WriteAllText(Folder & "letter.dotx", "template")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub

    ' What Word's stand-in prints while Job runs.
    Private Function Printed(Job As Func(Of String)) As String
        Dim Out As New IO.StringWriter, Before As IO.TextWriter = Console.Out
        Console.SetOut(Out)
        ' Console.Out is process-wide, so it is restored in Finally; otherwise a failed job would
        ' leave later output going to this writer.
        Try
            Assert.Equal("", Job())
        Finally
            Console.SetOut(Before)
        End Try
        ' Trim drops the newline from Console.WriteLine, so one print compares as, say, "Default
        ' Printer: in.docx".
        Return Out.ToString().Trim()
    End Function

    ' The mails that Outlook's stand-in keeps in Place (Drafts or Outbox) while Job runs.
    Private Function Kept(Place As String, Job As Func(Of String), Expected As String) As String()
        Dim Mails As String = IO.Path.Combine(IO.Path.GetTempPath(), "Outlook", Place)
        ' The folder sits under the shared temp path and may not exist yet, and GetFiles throws on
        ' a missing directory.
        IO.Directory.CreateDirectory(Mails)
        Dim Before As String() = IO.Directory.GetFiles(Mails)
        Assert.Equal(Expected, Job())
        ' Except drops files that were already there, so mails left by earlier runs or tests don't
        ' count.
        Return IO.Directory.GetFiles(Mails).Except(Before).Select(AddressOf IO.File.ReadAllText).ToArray()
    End Function

    <Fact>
    Public Sub OpenDocxPrintsOnTheCurrentPrinter()
        Assert.Equal("Default Printer: in.docx", Printed(Function() Coc.OpenDocx(Folder & "in.docx", "STD,CLOSE", False)))
    End Sub

    <Fact>
    Public Sub OpenDocxMakesANewDocumentFromATemplateAndPrintsOnTheNamedPrinter()
        ' A .dotx goes through Documents.Add, whose first document in a new Word is Document1;
        ' "hp5" is expected back upper-cased.
        Assert.Equal("HP5: Document1", Printed(Function() Coc.OpenDocx(Folder & "letter.dotx", "hp5,C", False)))
    End Sub

    <Fact>
    Public Sub OpenDocxReportsAMissingFileAndOnlyChecksWordForNoName()
        Assert.StartsWith("100-5 ", Coc.OpenDocx(Folder & "missing.docx", "", False))
        ' With no file name, the call is expected to succeed without printing or opening anything.
        Assert.Equal("", Coc.OpenDocx("", "STD", False))
    End Sub

    <Fact>
    Public Sub PrintDocPrintsOnTheNamedPrinter()
        Assert.Equal("LASER: in.docx", Printed(Function() Coc.PrintDoc(Folder & "in.docx", "Laser")))
    End Sub

    <Fact>
    Public Sub WordExistsFindsWord()
        Assert.Equal("1", Coc.WordExists())
    End Sub

    <Theory>
    <InlineData("out.pdf", "wdFormatPDF in.docx")>
    <InlineData("out.htm", "wdFormatFilteredHTML msoEncodingUTF8 in.docx")>
    <InlineData("out.HTML", "wdFormatFilteredHTML msoEncodingUTF8 in.docx")>
    <InlineData("out.rtf", "wdFormatRTF in.docx")>
    <InlineData("out.xps", "wdFormatXPS in.docx")>
    <InlineData("out.doc", "wdFormatDocument in.docx")>
    <InlineData("out.docx", "wdFormatXMLDocument in.docx")>
    Public Sub ConvDocxChoosesTheFormatByExtension(SaveName As String, Saved As String)
        Assert.Equal("", Coc.ConvDocx(Folder & "in.docx", Folder & SaveName))
        Assert.Equal(Saved, IO.File.ReadAllText(Folder & SaveName).Trim())
    End Sub

    <Fact>
    Public Sub ConvDocxSavesNothingForAnUnsupportedFormat()
        Assert.Equal("100-5 Not supported format  (txt)", Coc.ConvDocx(Folder & "in.docx", Folder & "out.txt"))
        Assert.False(IO.File.Exists(Folder & "out.txt"))
    End Sub

    <Fact>
    Public Sub SendMailKeepsADraft()
        IO.File.WriteAllText(Folder & "a.pdf", "pdf")
        Dim Mail As String = Kept("Drafts", Function() Coc.SendMail("a@x.org;b@x.org", "Hi", False, "c@x.org", "d@x.org", Folder & "a.pdf", True, Folder, "<p>Hi</p>"), "").Single()
        ' Property: is empty because no MAPI property was set on the mail itself, and the blank
        ' line separates the headers from the body.
        Assert.Equal("To: a@x.org; b@x.org|CC: c@x.org|BCC: d@x.org|Subject: Hi|ReadReceiptRequested: True|Attachment: " & Folder & "a.pdf|Property:||<p>Hi</p>",
                     Mail.Replace(Environment.NewLine, "|"))
    End Sub

    <Fact>
    Public Sub SendMailSendsWhenAsked()
        Assert.Single(Kept("Outbox", Function() Coc.SendMail("a@x.org", "Hi", True, "", "", "", False, Folder, ""), ""))
    End Sub

    <Fact>
    Public Sub SendMailStopsAtAMissingAttachment()
        ' The attachment is checked before anything is saved, so the error comes back and no draft
        ' appears.
        Assert.Empty(Kept("Drafts", Function() Coc.SendMail("a@x.org", "Hi", False, "", "", Folder & "no.pdf", False, Folder, ""), "304-1 Attachment " & Folder & "no.pdf doesn't exist!"))
    End Sub

    <Fact>
    Public Sub SendMailEmbedsLocalImagesOnly()
        IO.File.WriteAllText(Folder & "img/my logo.png", "png")
        IO.File.WriteAllText(Folder & "photo.JPG", "jpg")
        ' The four sources are a relative path with an escaped space, an absolute path with an
        ' upper-case extension, a remote URL and a missing local file; only the first two should
        ' be embedded.
        Dim Data As String = "<img src=""img/my%20logo.png""><img src=""" & Folder & "photo.JPG""><img src=""http://x.org/a.gif""><img src=""none.gif"">"
        Dim Mail As String = Kept("Drafts", Function() Coc.SendMail("a@x.org", "Hi", False, "", "", "", False, Folder, Data), "").Single()
        Const Id As String = "http://schemas.microsoft.com/mapi/proptag/0x3712001f=", Mime As String = "http://schemas.microsoft.com/mapi/proptag/0x370E001E="
        Assert.Contains("Attachment: " & Folder & "img/my logo.png " & Id & "my logo.png " & Mime & "image/png", Mail)
        Assert.Contains("Attachment: " & Folder & "photo.JPG " & Id & "photo.JPG " & Mime & "image/jpeg", Mail)
        Assert.EndsWith("<img src=""cid:my logo.png""><img src=""cid:photo.JPG""><img src=""http://x.org/a.gif""><img src=""none.gif"">", Mail)
    End Sub
End Class
