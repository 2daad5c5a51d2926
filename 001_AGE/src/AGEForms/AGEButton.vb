' Suppresses focus rectangles by making ShowFocusCues always return False.
Namespace AGEForms
Class AGEButton
    Inherits Button
    Protected Overrides ReadOnly Property ShowFocusCues() As Boolean
        Get
            Return False
        End Get
    End Property
End Class
End Namespace
