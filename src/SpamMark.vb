''' <summary>
''' Three kinds of spam mark: Address (0), Domain (1) and Subject (2).
''' </summary>
Public Enum SpamMark
    Address
    Domain
    Subject
End Enum
