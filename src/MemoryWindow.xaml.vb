' Code-behind for the MemoryWindow window, which adds no members of its own.
Option Explicit On

Public Class MemoryWindow

End Class
