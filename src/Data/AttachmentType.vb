Namespace Data
    ''' <summary>
    ''' The kind of object an attachment belongs to (Attachment.LinkType, with Attachment.LinkID the
    ''' object's key). The number names the storage folder: attachments\{type}\{link id}\.
    ''' </summary>
    Public Enum AttachmentType
        Sale = 1
        Client = 2
        Dealer = 3
        User = 4
        Note = 5
        Job = 6
        Project = 7
        SupplierCommissionInvoice = 8
    End Enum
End Namespace
