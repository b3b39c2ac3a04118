''' <summary>
''' The compact installer window: the game form with its standard controls, on which an installer
''' lays out its own.
''' </summary>
Public Class i68FifaCompactForm
    Inherits i68FifaForm
End Class
