' Stand-in for Microsoft Outlook, a host program that can't be had here (there is no COM). It holds
' only the members that ZENLATO.COC calls. Save() keeps a mail as a new text file in Outlook/Drafts
' under the system's temp folder, Send() in Outlook/Outbox there.
Namespace Microsoft.Office.Interop.Outlook
    Public Class Application
        Public Function GetNamespace(Type As String) As [NameSpace]
            Return New [NameSpace]
        End Function

        ''' <summary>
        ''' ItemType is ignored and a MailItem always comes back, unlike Outlook, which creates an
        ''' item of whatever type is asked for.
        ''' </summary>
        Public Function CreateItem(ItemType As OlItemType) As Object
            Return New MailItem
        End Function
    End Class

    Public Class [NameSpace]
        ''' <summary>
        ''' FolderType is ignored and a bare, empty folder object is returned, whereas Outlook
        ''' returns the mailbox's default folder of that type.
        ''' </summary>
        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
            Return New MAPIFolder
        End Function
    End Class

    Public Class MAPIFolder
    End Class

    Public Class MailItem
        Public ReadOnly Property Recipients As New Recipients
        Public ReadOnly Property Attachments As New Attachments
        Public ReadOnly Property PropertyAccessor As New PropertyAccessor
        Public Property CC As String
        Public Property BCC As String
        Public Property Subject As String
        Public Property BodyFormat As OlBodyFormat
        Public Property HTMLBody As String
        Public Property ReadReceiptRequested As Boolean

        Public Sub Save()
            Keep("Drafts")
        End Sub

        Public Sub Send()
            Keep("Outbox")
        End Sub

        Private Sub Keep(Folder As String)
            Dim Text As New Text.StringBuilder
            Text.AppendLine("To: " & String.Join("; ", Recipients.Names))
            Text.AppendLine("CC: " & CC)
            Text.AppendLine("BCC: " & BCC)
            Text.AppendLine("Subject: " & Subject)
            Text.AppendLine("ReadReceiptRequested: " & ReadReceiptRequested)
            For Each Item As Attachment In Attachments.Items
                Text.AppendLine("Attachment: " & Item.Source & Item.PropertyAccessor.ToString())
            Next
            Text.AppendLine("Property:" & PropertyAccessor.ToString())
            Text.AppendLine()
            Text.Append(HTMLBody)
            Dim Place As String = IO.Path.Combine(IO.Path.GetTempPath(), "Outlook", Folder)
            IO.Directory.CreateDirectory(Place)
            IO.File.WriteAllText(IO.Path.Combine(Place, Guid.NewGuid().ToString() & ".txt"), Text.ToString())
        End Sub
    End Class

    Public Class Recipients
        Friend ReadOnly Names As New List(Of String)

        ''' <summary>
        ''' This gives back nothing, while Outlook's Recipients.Add returns the new Recipient.
        ''' </summary>
        Public Sub Add(Name As String)
            Names.Add(Name)
        End Sub
    End Class

    Public Class Attachments
        Friend ReadOnly Items As New List(Of Attachment)

        Public Function Add(Source As String, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Attachment
            If Not IO.File.Exists(Source) Then Throw New IO.FileNotFoundException("Cannot find this file.", Source)
            Items.Add(New Attachment With {.Source = Source})
            Return Items(Items.Count - 1)
        End Function
    End Class

    Public Class Attachment
        Friend Source As String
        Public ReadOnly Property PropertyAccessor As New PropertyAccessor
    End Class

    Public Class PropertyAccessor
        Private ReadOnly Values As New List(Of String)

        Public Sub SetProperty(SchemaName As String, Value As Object)
            Values.Add(" " & SchemaName & "=" & Value.ToString())
        End Sub

        ''' <summary>The properties set, each as " SchemaName=Value".</summary>
        Public Overrides Function ToString() As String
            Return String.Concat(Values)
        End Function
    End Class

    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Enum OlDefaultFolders
        olFolderDrafts = 16
    End Enum

    Public Enum OlBodyFormat
        olFormatHTML = 2
    End Enum

    Public Enum OlAttachmentType
        olByValue = 1
    End Enum
End Namespace
