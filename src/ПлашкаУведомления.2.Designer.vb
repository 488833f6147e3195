Partial Friend Class ПлашкаУведомления
End Class
