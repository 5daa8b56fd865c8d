Partial Public Class GlobalSettings
    Inherits BasePage

End Class
