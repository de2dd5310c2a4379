''' <summary>
''' Eight mail baskets, Inbox (0) through Newsletters (7), so Inbox is the default.
''' </summary>
Public Enum MailBasket
    Inbox
    Unknown
    Sent
    Drafts
    Outbox
    Deleted
    Spam
    Newsletters
End Enum
