Partial Class ReporteFoliosForm

End Class
