Public Class ObjectsHandler
End Class
