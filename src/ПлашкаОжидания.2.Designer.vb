Partial Friend Class ПлашкаОжидания
End Class
