Partial Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta

End Class
