Partial Class GradingPage
    Inherits PageBase

End Class
