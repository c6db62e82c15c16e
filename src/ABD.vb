Imports System.Configuration
Imports System.Data.SqlClient
Namespace BD
    ''' <summary>
    ''' Opens and closes the connections that Promociones uses. The server and database come from
    ''' the connection string named "PriroDex" in the calling program's App.config.
    ''' </summary>
    Public Class ABD
        Public Function Abrir() As SqlConnection
            Dim cnn As New SqlConnection(ConfigurationManager.ConnectionStrings("PriroDex").ConnectionString)
            cnn.Open()
            Return cnn
        End Function
        Public Sub Cerrar(ByVal cnn As SqlConnection)
            cnn.Close()
        End Sub
    End Class
End Namespace
