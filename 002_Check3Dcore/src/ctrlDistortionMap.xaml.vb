Partial Public Class ctrlDistortionMap

End Class
