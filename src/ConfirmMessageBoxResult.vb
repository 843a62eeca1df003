''' <summary>The answer of AutoMapConfirmMessageBox; NotSet until one of its buttons is pressed.</summary>
Public Enum ConfirmMessageBoxResult
    NotSet
    Yes
    YesToAll
    No
    NoToAll
End Enum
