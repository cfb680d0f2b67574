Partial Public Class ctrlImageDetails

End Class
