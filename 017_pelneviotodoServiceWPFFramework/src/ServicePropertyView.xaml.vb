Public Class ServicePropertyView

End Class
