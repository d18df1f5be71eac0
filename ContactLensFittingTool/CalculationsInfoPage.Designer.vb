Partial Public Class CalculationsInfoPage
End Class
