Imports System.Configuration
Imports System.Data.SqlClient

Namespace Global.BD
    ''' <summary>
    ''' La conexion a la base: su cadena es el connectionStrings "SentProducto" del programa que llama.
    ''' </summary>
    Public Class ABD
        Private Function CadenaConexion() As String
            Return ConfigurationManager.ConnectionStrings("SentProducto").ConnectionString
        End Function

        Public Sub Abrir(ByVal conn As SqlConnection)
            conn.ConnectionString = CadenaConexion()
            conn.Open()
        End Sub

        Public Function Abrir() As SqlConnection
            Dim conn As New SqlConnection
            Abrir(conn)
            Return conn
        End Function

        Public Sub Cerrar(ByVal conn As SqlConnection)
            conn.Close()
        End Sub
    End Class
End Namespace
