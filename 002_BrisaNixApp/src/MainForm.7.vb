Partial Friend NotInheritable Class MainForm
    Inherits Form

End Class
