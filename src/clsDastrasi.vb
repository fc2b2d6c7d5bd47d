Public Class clsDastrasi
End Class
