' Stand-in for Keyhouse's KeyhouseData library, which no registry serves: only the members that
' KHPrintControl and the KHWPFMatSearch stand-in call. It runs their stored procedures through OleDb
' on the server and database named by the KeyhouseServer and KeyhouseDatabase settings.
Public Class KHData
    Private oConnection As OleDbConnection

    Public ReadOnly Property KeyhouseServer As String
        Get
            Return ConfigurationManager.AppSettings("KeyhouseServer")
        End Get
    End Property

    Public ReadOnly Property KeyhouseDatabase As String
        Get
            Return ConfigurationManager.AppSettings("KeyhouseDatabase")
        End Get
    End Property

    Public Function FillDataTable(ByVal sProcedure As String, ByVal oParam() As OleDbParameter) As DataTable
        Dim oDataTable As New DataTable
        Using oAdapter As New OleDbDataAdapter(CreateCommand(sProcedure, oParam))
            oAdapter.Fill(oDataTable)
        End Using
        Return oDataTable
    End Function

    Public Sub ExecuteNonQuery(ByVal sProcedure As String, ByVal oParam() As OleDbParameter)
        CreateCommand(sProcedure, oParam).ExecuteNonQuery()
    End Sub

    Public Sub CloseConnection()
        If oConnection IsNot Nothing Then oConnection.Close()
    End Sub

    ' The connection opens on first use and stays open until CloseConnection. OleDb binds the
    ' parameters by position, so they go on in the order the caller built them.
    Private Function CreateCommand(ByVal sProcedure As String, ByVal oParam() As OleDbParameter) As OleDbCommand
        If oConnection Is Nothing Then
            oConnection = New OleDbConnection("Provider=SQLOLEDB;Data Source=" & KeyhouseServer &
                                              ";Initial Catalog=" & KeyhouseDatabase & ";Integrated Security=SSPI")
        End If
        If oConnection.State <> ConnectionState.Open Then oConnection.Open()
        Dim oCommand As New OleDbCommand(sProcedure, oConnection)
        oCommand.CommandType = CommandType.StoredProcedure
        oCommand.Parameters.AddRange(oParam)
        Return oCommand
    End Function
End Class
