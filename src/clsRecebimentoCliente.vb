' Loads a client's most recent payment period from a stored procedure into De and Ate. Set Cod_Cli
' first, then call Pesquisa_UltimoRecebimento, which reads the first row and passes it to
' CarregaDados. It returns False when no row comes back or an error is caught.
Imports System.data.SqlClient

Namespace BELVIFEN
Public Class clsRecebimentoCliente
    Public Cod_Cli As Integer = 0
    Public De, Ate As Date

    Public Function Pesquisa_UltimoRecebimento() As Boolean
        Dim Comd As SqlCommand
        Dim RS As SqlDataReader

        Dim cn As New SqlConnection

        cn.ConnectionString = StringConexao
        Try
            Comd = New SqlCommand("mov_recebimento_listar_ultimo_pgto", cn)
            Comd.CommandType = CommandType.StoredProcedure
            ' Cod_Cli is an Integer but is sent as SmallInt, so its value must fit that range.
            Comd.Parameters.Add(New SqlParameter("@cod_cli", SqlDbType.SmallInt))
            Comd.Parameters.Item("@cod_cli").Value = Me.Cod_Cli

            Comd.Connection.Open()

            ' CloseConnection ties the connection to the reader, and the Finally block still
            ' closes it if an error occurs first.
            RS = Comd.ExecuteReader(CommandBehavior.CloseConnection)
            If RS.Read = True Then
                Call CarregaDados(RS)
            Else
                RS.Close()
                Return False
            End If

            RS.Close()

            Return True
        Catch ex As Exception
            MsgBox(Err.Description)
            Return False
        Finally
            cn.Close()
        End Try

    End Function
    Public Sub CarregaDados(ByVal RS As SqlDataReader)
        With Me
            Try
                .De = CDate(RS("de"))
                .Ate = CDate(RS("ate"))
            Catch ex As Exception
                MsgBox(Err.Description)
            End Try
        End With
    End Sub
End Class
End Namespace
