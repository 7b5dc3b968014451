''' <summary>
''' Holds the Tipo enumeration, stored as a Short, whose only value is Articolo = 1.
''' </summary>
Public Class ComponentiDistintaBase

    Public Enum Tipo As Short
        Articolo = 1
    End Enum

End Class
