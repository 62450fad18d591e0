Imports System.Data.SqlClient

Namespace Global.Funcion
    Public Class Funcion
        Dim ser As New BD.ABD

        ''' <summary>
        ''' El valor de campo en tabla, en la fila de esa empresa cuyo campoCodigo es codigo; "" si no hay.
        ''' </summary>
        Public Function Validar_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As String, ByVal codEmpresa As Long) As String
            Dim cnn As SqlConnection = Me.ser.Abrir
            Try
                Dim cmd As New SqlCommand("SELECT " & campo & " FROM " & tabla & " WHERE " & campoCodigo & " = @CODIGO AND CODEMPRESA = @CODEMPRESA", cnn)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
                Dim valor As Object = cmd.ExecuteScalar
                If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
                Return CStr(valor)
            Finally
                Me.ser.Cerrar(cnn)
            End Try
        End Function
    End Class
End Namespace
