''' <summary>
''' Declares an empty public class that holds no state or behavior.
''' </summary>
Public Class xlSearch

End Class
