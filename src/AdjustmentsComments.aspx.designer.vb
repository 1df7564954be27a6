Partial Public Class AdjustmentsComments
End Class
