Public Class PipeClassWindow

End Class
