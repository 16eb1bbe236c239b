Namespace CalraRen.Messages
Partial Public Class Driver

End Class
End Namespace
