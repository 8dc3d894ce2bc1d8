Class Application

End Class
