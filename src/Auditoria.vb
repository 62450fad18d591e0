Imports System.Data.SqlClient

Namespace Global.SentAuditoria
    Public Class Auditoria
        ''' <summary>
        ''' Escribe una fila de AUDITORIA con el comando del que llama, y asi dentro de su transaccion.
        ''' </summary>
        Public Sub InsertarTabla(ByVal operacion As String, ByVal clave As String, ByVal detalle As String,
                                 ByVal alta As Integer, ByVal baja As Integer, ByVal modificacion As Integer,
                                 ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)
            ' The AUD_ prefix keeps these names apart from parameters the caller's command may
            ' already hold; all of them go to the server with this insert.
            Dim valores As New List(Of SqlParameter) From {
                New SqlParameter("@AUD_OPERACION", operacion), New SqlParameter("@AUD_CLAVE", clave),
                New SqlParameter("@AUD_DETALLE", detalle), New SqlParameter("@AUD_ALTA", alta),
                New SqlParameter("@AUD_BAJA", baja), New SqlParameter("@AUD_MODIFICACION", modificacion),
                New SqlParameter("@AUD_CODUSUARIO", codUsuario), New SqlParameter("@AUD_CODEMPRESA", codEmpresa)}
            ' CommandText is overwritten and not restored, so a caller reusing cmd must set its
            ' own text again; FECGRA takes the server's clock.
            cmd.CommandText = "INSERT INTO AUDITORIA (OPERACION, CLAVE, DETALLE, ALTA, BAJA, MODIFICACION, CODUSUARIO, CODEMPRESA, FECGRA) " &
                              "VALUES (@AUD_OPERACION, @AUD_CLAVE, @AUD_DETALLE, @AUD_ALTA, @AUD_BAJA, @AUD_MODIFICACION, @AUD_CODUSUARIO, @AUD_CODEMPRESA, GETDATE())"
            cmd.Parameters.AddRange(valores.ToArray)
            Try
                ' Runs on cmd's connection and transaction, so rolling back the caller's
                ' transaction also drops this row.
                cmd.ExecuteNonQuery()
            Finally
                ' Removing only these objects leaves the caller's parameters as they were, even
                ' when the insert throws.
                For Each p As SqlParameter In valores
                    cmd.Parameters.Remove(p)
                Next
            End Try
        End Sub
    End Class
End Namespace
