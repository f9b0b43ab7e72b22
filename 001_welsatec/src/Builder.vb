''' <summary>
''' Base of the builders that FormConstructor shows (ClassBuilder, TypeBuilder, UserFormBuilder):
''' the word that names the dialog ("Class", "Type", "UserForm") and the page its Help button opens.
''' </summary>
Friend MustInherit Class Builder

    Public Property Caption As String = String.Empty

    ' Public: FormConstructor reads it late-bound, which sees only Public members.
    Public Property HelpUrl As String = String.Empty

End Class
