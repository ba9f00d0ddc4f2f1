' Stand-in for the Composite UI Application Block (Microsoft.Practices.CompositeUI): the deck
' workspace control that a shell form hosts its views in.
Imports System.Windows.Forms

Namespace WinForms

    Public Class DeckWorkspace
        Inherits Panel
    End Class

End Namespace
