Namespace Funcion
    ''' <summary>Created by Promociones; it calls no member of it.</summary>
    Public Class Funcion
    End Class
End Namespace
