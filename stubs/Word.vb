' Stand-in for Microsoft Word, a host program that can't be had here (there is no COM). It holds
' only the members that ZENLATO.COC calls. Printing writes "<ActivePrinter>: <document name>" to
' standard output; a background job does so only once it has spooled, and not at all when Word is
' quit before that. SaveAs cannot convert, so it writes a one-line file naming the format, the
' encoding where one is given, and the document.
Namespace Microsoft.Office.Interop.Word
    <System.Runtime.InteropServices.ProgId("Word.Application")>
    Public Class Application
        Public Property Visible As Boolean
        Friend Property HasQuit As Boolean
        Public Property ActivePrinter As String = "Default Printer"
        Public Property ActiveDocument As Document
        Public ReadOnly Property ActiveWindow As New Window
        Public ReadOnly Property Documents As Documents

        Public Sub New()
            Documents = New Documents(Me)
        End Sub

        Public Sub Run(MacroName As String)
            Throw New InvalidOperationException("Unable to run the specified macro: " & MacroName)
        End Sub

        Public Sub Quit()
            HasQuit = True
            ActiveDocument = Nothing
        End Sub
    End Class

    Public Class Documents
        Private ReadOnly Word As Application
        Private Added As Integer

        Friend Sub New(Word As Application)
            Me.Word = Word
        End Sub

        Public Function Open(FileName As String) As Document
            If Not IO.File.Exists(FileName) Then Throw New IO.FileNotFoundException("This file could not be found.", FileName)
            Word.ActiveDocument = New Document(Word, IO.Path.GetFileName(FileName))
            Return Word.ActiveDocument
        End Function

        ''' <summary>A document made from a template is a new one, named as Word names new documents.</summary>
        Public Function Add(Template As String) As Document
            If Not IO.File.Exists(Template) Then Throw New IO.FileNotFoundException("This file could not be found.", Template)
            Added += 1
            Word.ActiveDocument = New Document(Word, "Document" & Added)
            Return Word.ActiveDocument
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Application As Application
        Friend ReadOnly Property Name As String
        Public Property Saved As Boolean

        Friend Sub New(Word As Application, Name As String)
            Application = Word
            Me.Name = Name
        End Sub

        Public Sub PrintOut(Background As Boolean)
            Dim Line As String = Application.ActivePrinter & ": " & Name
            If Not Background Then
                Console.WriteLine(Line)
            Else
                Threading.Tasks.Task.Delay(500).ContinueWith(Sub(Spooled) If Not Application.HasQuit Then Console.WriteLine(Line))
            End If
        End Sub

        Public Sub SaveAs(FileName As String, FileFormat As WdSaveFormat, Optional Encoding As Object = Nothing)
            Dim Line As String = FileFormat.ToString()
            If Encoding IsNot Nothing Then Line &= " " & Encoding.ToString()
            IO.File.WriteAllText(FileName, Line & " " & Name & Environment.NewLine)
        End Sub

        Public Sub Close()
            If Application.ActiveDocument Is Me Then Application.ActiveDocument = Nothing
        End Sub
    End Class

    Public Class Window
        Public ReadOnly Property View As New View
    End Class

    Public Class View
        Public Property Type As WdViewType
    End Class

    Public Enum WdViewType
        wdPrintView = 3
    End Enum

    Public Enum WdSaveFormat
        wdFormatDocument = 0
        wdFormatRTF = 6
        wdFormatFilteredHTML = 10
        wdFormatXMLDocument = 12
        wdFormatPDF = 17
        wdFormatXPS = 18
    End Enum
End Namespace

Namespace Microsoft.Office.Core
    Public Enum MsoEncoding
        msoEncodingUTF8 = 65001
    End Enum
End Namespace
