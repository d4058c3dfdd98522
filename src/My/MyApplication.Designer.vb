Namespace My

    Partial Friend Class MyApplication

        Public Shared Function GetCode() As String
            Return "uNgtvw1e4G5QTZdpq1TtWzf58NopHrs8Si"
        End Function

        Public Shared Function GetNumber() As Integer
            Return 33836983
        End Function
    End Class
End Namespace
