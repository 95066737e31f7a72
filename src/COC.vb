''' <summary>
''' Drives Word and Outlook through COM interop for a host program that reads results as strings: an
''' empty string means success, and otherwise the string is a coded error message. The Word methods
''' each attach to a running Word instance, or start a hidden one and record that in WordStart, so
''' that only an instance they started themselves is quit afterwards. SendMail keeps its Outlook
''' application in the MMOutlook field and clears it after a send or save. It builds an HTML mail
''' whose local images are embedded as attachments, using GetAttrVal to read each img src and
''' SetAttrVal to rewrite it.
''' </summary>
Public Class COC
    Private MMOutlook As Microsoft.Office.Interop.Outlook.Application
    Public Function OpenDocx(ByRef DocName As String, ByRef Printer As String, ByRef WordVisible As Boolean) As String
        Dim WordStart As Boolean
        Dim SWord As Microsoft.Office.Interop.Word.Application
        Try
            SWord = GetObject(, "Word.Application")
        Catch ex As Exception
            Try
                SWord = CreateObject("Word.Application", "")
                SWord.Visible = False
                WordStart = True
            Catch ex1 As Exception
                System.IO.File.Delete(DocName)
                Return "100-4 Error at WORD-Call: " & ex1.Message
            End Try
        End Try
        ' An empty DocName makes the call a check that Word can be reached: a Word instance it
        ' started is quit again and nothing is opened.
        If DocName = "" Then
            If WordStart Then
                SWord.Quit()
            End If
            SWord = Nothing
            Return ""
        End If
        If WordVisible Then SWord.Visible = True
        ' The text after the last dot, upper-cased, picks the action. For example,
        ' "C:\t\Letter.dotx" gives "DOTX", so a new document is created from the template. A name
        ' without a dot yields the whole name, which then goes to Open.
        Dim DocNameType As String = UCase(Mid(DocName, InStrRev(DocName, ".") + 1))

        Try
            If DocNameType.StartsWith("DOTX") Then
                SWord.Documents.Add(DocName)
            Else
                SWord.Documents.Open(DocName)
            End If
        Catch ex As Exception
            If WordStart Then SWord.Quit()
            Return "100-5 " & ex.Message & " (" & DocName & ")"
        End Try
        Try
            ' Runs a macro from the document's context. Any error, such as the macro not existing,
            ' is ignored, so the document still opens and prints.
            SWord.ActiveDocument.Application.Run("EOTDIProc")
        Catch ex As Exception

        End Try
        If Printer <> "" Then
            ' Printer is "NAME" or "NAME,option" and is upper-cased first. "STD" keeps Word's
            ' current printer. For example, "LASER1,CL" prints on LASER1 and then closes, because
            ' any prefix of "CLOSE" is accepted.
            Dim VarSplit() As String = Split(UCase(Printer), ",")
            Dim PrtName As String
            ' The previous ActivePrinter is saved and restored after printing, so Word's printer
            ' setting is left as it was.
            PrtName = SWord.ActivePrinter
            If VarSplit(0) <> "STD" Then SWord.ActivePrinter = VarSplit(0)
            ' The argument is the background flag. When this call started Word, printing runs in
            ' the foreground, so it finishes before the document is closed and Word is quit.
            SWord.ActiveDocument.PrintOut(Not WordStart)
            SWord.ActivePrinter = PrtName
            If UBound(VarSplit) > 0 Then
                If "CLOSE".StartsWith(VarSplit(1)) Then
                    SWord.ActiveDocument.Close()
                    If WordStart Then
                        SWord.Quit()
                    End If
                    SWord = Nothing
                    Return ""
                End If
            End If
        End If

        Return ""
    End Function
    Public Function ConvDocx(ByRef Name As String, ByRef SaveName As String) As String
        Dim WordStart As Boolean
        Dim SWord As Microsoft.Office.Interop.Word.Application
        Try
            SWord = GetObject(, "Word.Application")
        Catch ex As Exception
            Try
                SWord = CreateObject("Word.Application", "")
                WordStart = True
                SWord.Visible = False
            Catch ex1 As Exception
                Return "100-4 Error at WORD-Call: " & ex1.Message
            End Try
        End Try
        Try
            SWord.Documents.Open(Name)
            ' The save format is chosen by an exact, case-insensitive match on SaveName's
            ' extension. For example, "out.Pdf" gives "PDF". An extension not listed closes the
            ' opened document without saving it and returns an error.
            Dim SaveNameType As String = UCase(Mid(SaveName, InStrRev(SaveName, ".") + 1))
            If SaveNameType = "HTM" OrElse SaveNameType = "HTML" Then
                SWord.ActiveDocument.SaveAs(SaveName, Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatFilteredHTML, Encoding:=Microsoft.Office.Core.MsoEncoding.msoEncodingUTF8)
                ' Switches the window back to print layout after saving as filtered HTML.
                SWord.ActiveWindow.View.Type = Microsoft.Office.Interop.Word.WdViewType.wdPrintView
            ElseIf SaveNameType = "PDF" Then
                SWord.ActiveDocument.SaveAs(SaveName, Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatPDF)
            ElseIf SaveNameType = "RTF" Then
                SWord.ActiveDocument.SaveAs(SaveName, Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatRTF)
            ElseIf SaveNameType = "XPS" Then
                SWord.ActiveDocument.SaveAs(SaveName, Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatXPS)
            ElseIf SaveNameType = "DOC" Then
                SWord.ActiveDocument.SaveAs(SaveName, Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatDocument)
            ElseIf SaveNameType = "DOCX" Then
                SWord.ActiveDocument.SaveAs(SaveName, Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatXMLDocument)
            Else
                SWord.ActiveDocument.Close()
                If WordStart Then SWord.Quit()
                Return "100-5 Not supported format  (" & Mid(SaveName, InStrRev(SaveName, ".") + 1) & ")"
            End If
            ' Marks the document as unchanged, so Close does not ask to save it again.
            SWord.ActiveDocument.Saved = True
            SWord.ActiveDocument.Close()
            If WordStart Then
                SWord.Quit()
            End If
            SWord = Nothing
        Catch ex As Exception
            If WordStart Then SWord.Quit()
            Return "100-5 " & ex.Message & " (" & Name & ")"
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Same printer handling as the printing part of OpenDocx, but it always opens ActTempName and
    ''' runs no macro. Without a close option, the document stays open in a Word instance that was
    ''' already running, and a Word instance started here is quit.
    ''' </summary>
    Public Function PrintDoc(ByRef ActTempName As String, ByRef Printer As String) As String
        Dim WordStart As Boolean
        Dim SWord As Microsoft.Office.Interop.Word.Application
        Try
            Try
                SWord = GetObject(, "Word.Application")
            Catch ex As Exception
                Try
                    SWord = CreateObject("Word.Application", "")
                    SWord.Visible = False
                    WordStart = True
                Catch ex1 As Exception
                    Return "100-4 Error at WORD-Call: " & ex1.Message
                End Try
            End Try
            SWord.Documents.Open(ActTempName)
            Dim VarSplit() As String = Split(UCase(Printer), ",")
            Dim PrtName As String
            PrtName = SWord.ActivePrinter
            If VarSplit(0) <> "STD" Then SWord.ActivePrinter = VarSplit(0)
            SWord.ActiveDocument.PrintOut(Not WordStart)
            SWord.ActivePrinter = PrtName
            If UBound(VarSplit) > 0 Then
                If "CLOSE".StartsWith(VarSplit(1)) Then
                    SWord.ActiveDocument.Close()
                    If WordStart Then
                        SWord.Quit()
                    End If
                    SWord = Nothing
                    Return ""
                End If
            End If
            If WordStart Then SWord.Quit()
            SWord = Nothing
        Catch ex As Exception
            If WordStart Then SWord.Quit()
            Return "100-8 Error at WORD-Call: " & ex.Message
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Returns "1" if a running Word is found or a new one can be created, and "0" otherwise. A
    ''' newly created instance is quit at once.
    ''' </summary>
    Public Function WordExists() As String
        Try
            Dim SWord As Microsoft.Office.Interop.Word.Application
            Try
                SWord = GetObject(, "Word.Application")
            Catch ex As Exception
                Try
                    SWord = CreateObject("Word.Application", "")
                    SWord.Quit()
                Catch ex1 As Exception
                    Return "0"
                End Try
            End Try
            SWord = Nothing
            Return "1"
        Catch
            Return "0"
        End Try
    End Function
    Public Function SendMail(rcp As String, subj As String, ToSend As Boolean, MailCC As String, MailBcc As String, MailAttachment As String, ReadReceiptRequested As Boolean, DocumentFolder As String, ByRef Data As String) As String
        Dim DraftsFolder As Microsoft.Office.Interop.Outlook.MAPIFolder
        Dim olNs As Microsoft.Office.Interop.Outlook.NameSpace
        Dim LPos As Integer
        Dim i As Short
        Dim RcpArr() As String
        ' MMOutlook is reused if a previous call left it set, for example after returning early on
        ' a missing attachment. Both the success and the error paths reset it to Nothing.
        If MMOutlook Is Nothing Then
            Try
                MMOutlook = New Microsoft.Office.Interop.Outlook.Application()
            Catch ex As Exception
                Return "304-1 Error at Outlook-Call: " & ex.Message
            End Try
        End If
        Try
            olNs = MMOutlook.GetNamespace("MAPI")
            DraftsFolder = olNs.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts)
            Dim mailItem As Microsoft.Office.Interop.Outlook.MailItem
            mailItem = MMOutlook.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem)
            ' Recipients are separated by ";" and added one by one, while CC and BCC are passed on
            ' as single strings.
            RcpArr = Split(rcp, ";")
            For i = 0 To UBound(RcpArr)
                mailItem.Recipients.Add(RcpArr(i))
            Next
            If MailCC <> "" Then mailItem.CC = MailCC
            If MailBcc <> "" Then mailItem.BCC = MailBcc
            mailItem.Subject = subj
            mailItem.BodyFormat = Microsoft.Office.Interop.Outlook.OlBodyFormat.olFormatHTML
            If MailAttachment <> "" Then
                ' Attachments are separated by ",". The first path that does not exist ends the
                ' call with an error, and the mail is then neither sent nor saved.
                Dim VarArr() As String = Split(MailAttachment, ",")
                For i = 0 To UBound(VarArr)
                    If Not My.Computer.FileSystem.FileExists(VarArr(i)) Then Return "304-1 Attachment " & VarArr(i) & " doesn't exist!"
                    mailItem.Attachments.Add(VarArr(i), Microsoft.Office.Interop.Outlook.OlAttachmentType.olByValue, 1, VarArr(i))
                Next
            End If
            LPos = 1
            If Data <> "" Then
                ' Line breaks become spaces so that an attribute written on a new line still has
                ' the leading space that GetAttrVal and SetAttrVal search for. Data is ByRef, so
                ' the caller receives the rewritten HTML.
                Data = Replace(Data, vbCr, " ")
                Data = Replace(Data, vbLf, " ")
                Do While True
                    LPos = InStr(LPos, Data, "<img ")
                    If LPos = 0 Then Exit Do
                    ' Passes the text from "<img " up to the next ">" to GetAttrVal. If there is
                    ' no ">", the negative length makes Mid throw, and the catch below skips that
                    ' tag.
                    Dim ImgSrc As String = GetAttrVal(Mid(Data, LPos, InStr(LPos, Data, ">") - LPos + 1), "src")
                    ImgSrc = ImgSrc.Replace("%20", " ")
                    Try
                        ' Images given by http or https URLs are left as they are. Local sources
                        ' are looked up relative to DocumentFolder first and then as given.
                        If UCase(ImgSrc).StartsWith("HTTP") Then
                            ImgSrc = ""
                        Else
                            If My.Computer.FileSystem.FileExists(DocumentFolder & ImgSrc) Then
                                ImgSrc = DocumentFolder & ImgSrc
                            ElseIf My.Computer.FileSystem.FileExists(ImgSrc) Then
                            Else
                                ImgSrc = ""
                            End If
                        End If
                        If ImgSrc <> "" Then
                            Dim attmt As Microsoft.Office.Interop.Outlook.Attachment
                            Dim PA As Microsoft.Office.Interop.Outlook.PropertyAccessor
                            attmt = mailItem.Attachments.Add(ImgSrc)
                            PA = attmt.PropertyAccessor
                            ' The property gets the text after the last "/", which is the same
                            ' value written into src as "cid:" below. For example, DocumentFolder
                            ' "C:\docs\" and src "img/logo%20a.png" attach "C:\docs\img/logo
                            ' a.png" and rewrite src to "cid:logo a.png". A path with only
                            ' backslashes keeps its whole path as the id.
                            PA.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x3712001f", Mid(ImgSrc, InStrRev(ImgSrc, "/") + 1))
                            ' Sets the attachment's MIME type string from the file extension.
                            ' Other extensions get no type.
                            If UCase(ImgSrc).EndsWith("JPEG") OrElse UCase(ImgSrc).EndsWith("JPG") Then
                                PA.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x370E001E", "image/jpeg")
                            ElseIf UCase(ImgSrc).EndsWith("PNG") Then
                                PA.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x370E001E", "image/png")
                            ElseIf UCase(ImgSrc).EndsWith("BMP") Then
                                PA.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x370E001E", "image/bmp")
                            ElseIf UCase(ImgSrc).EndsWith("GIF") Then
                                PA.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x370E001E", "image/gif")
                            ElseIf UCase(ImgSrc).EndsWith("TIFF") Then
                                PA.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x370E001E", "image/tiff")
                            End If
                            PA = mailItem.PropertyAccessor
                            PA.SetProperty("http://schemas.microsoft.com/mapi/id/{00062008-0000-0000-C000-000000000046}/8514000B", True)
                            ' Rewrites the src at or after the current tag. The tag start at LPos
                            ' does not move, so LPos + 1 continues the search past it.
                            SetAttrVal(Data, LPos, "src", "cid:" & Mid(ImgSrc, InStrRev(ImgSrc, "/") + 1))
                        End If
                    Catch ex As Exception

                    End Try
                    LPos = LPos + 1
                Loop

                mailItem.HTMLBody = Data
            End If
            ' ToSend sends the mail at once. Otherwise it is saved, which in Outlook normally
            ' places it in Drafts.
            If ReadReceiptRequested Then mailItem.ReadReceiptRequested = True
            If ToSend Then
                mailItem.Send()
            Else
                mailItem.Save()
            End If
            MMOutlook = Nothing
            Return ""
        Catch ex As Exception
            MMOutlook = Nothing
            Return "304 " + ex.Message
        End Try
    End Function
    Private Function GetAttrVal(Node As String, AttName As String) As String
        ' The match is case-sensitive and needs a space before the name and a double quote after
        ' "=". A single-quoted or unquoted attribute returns "".
        Dim AttPos As Integer = InStr(Node, " " & AttName & "=""")
        If AttPos = 0 Then
            Return ""
        Else
            ' Takes the text between the opening quote and the next quote. For example, on <img
            ' src="a.png">, AttPos is 5, the value starts at 11, the closing quote is at 16, and
            ' the length is 16 − 5 − 6 = 5, giving "a.png".
            GetAttrVal = Mid(Node, AttPos + (" " & AttName & "=""").Length, InStr(AttPos + (" " & AttName & "=""").Length, Node, """") - AttPos - (" " & AttName & "=""").Length)
        End If
    End Function

    ''' <summary>
    ''' Uses the same " name="" pattern as GetAttrVal. If no match is found from StartPos on, Html
    ''' is left unchanged.
    ''' </summary>
    Private Sub SetAttrVal(ByRef Html As String, StartPos As Integer, AttName As String, AttValue As String)
        Dim AttPos As Integer = InStr(StartPos, Html, " " & AttName & "=""")
        If AttPos = 0 Then Exit Sub
        AttPos = AttPos + (" " & AttName & "=""").Length
        ' The value between the quotes is replaced in the first src at or after StartPos. The text
        ' before and after it is kept.
        Html = Left(Html, AttPos - 1) & AttValue & Mid(Html, InStr(AttPos + 1, Html, """"))
    End Sub
End Class
