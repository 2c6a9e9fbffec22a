''' <summary>
''' Declares an empty public class that defines no members or behaviour.
''' </summary>
Public Class Immagini

End Class
