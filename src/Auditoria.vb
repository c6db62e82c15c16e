Namespace VelneLin
    ''' <summary>Created by Promociones; it calls no member of it.</summary>
    Public Class Auditoria
    End Class
End Namespace
