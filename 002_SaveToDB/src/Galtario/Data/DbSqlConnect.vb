Imports System.Data.Common
Imports System.Data.Odbc

Namespace Galtario.Data

    ''' <summary>
    ''' Opens the ADO.NET connections of DbObjectConnection with the add-in's timeouts, and keeps
    ''' one open while KeepConnectionOpened is set (moving through rows with the arrow keys).
    ''' </summary>
    Friend NotInheritable Class DbSqlConnect
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The folder of the Excel program.
        ''' </summary>
        Friend Shared Property ExecutablePath As String
        ''' <summary>
        ''' Seconds; 0 keeps the provider's default.
        ''' </summary>
        Friend Shared Property ConnectionTimeout As Integer
        ''' <summary>
        ''' Seconds; 0 keeps the provider's default.
        ''' </summary>
        Friend Shared Property CommandTimeout As Integer

        Private Shared _KeptConnection As DbConnection
        Private Shared _KeptConnectionString As String
        Private Shared _KeepConnectionOpened As Boolean
        ''' <summary>
        ''' While set, Close leaves the last opened connection open and Open hands it out again
        ''' for the same connection string; clearing it closes that connection.
        ''' </summary>
        Friend Shared Property KeepConnectionOpened As Boolean
            Get
                Return _KeepConnectionOpened
            End Get
            Set(ByVal value As Boolean)
                _KeepConnectionOpened = value
                If Not value AndAlso _KeptConnection IsNot Nothing Then
                    _KeptConnection.Dispose()
                    _KeptConnection = Nothing
                    _KeptConnectionString = Nothing
                End If
            End Set
        End Property

        ''' <summary>
        ''' An open connection for the object's connection; server messages go to infoMessage when
        ''' given (ODBC). Hand it back with Close.
        ''' </summary>
        Friend Shared Function Open(ByVal connection As DbObjectConnection,
                                    Optional ByVal infoMessage As EventHandler(Of DbInfoMessageEventArgs) = Nothing) As DbConnection
            Dim connectionString = connection.ConnectionString
            If _KeepConnectionOpened AndAlso _KeptConnection IsNot Nothing AndAlso
                String.Equals(_KeptConnectionString, connectionString, StringComparison.Ordinal) AndAlso
                _KeptConnection.State = ConnectionState.Open Then
                Return _KeptConnection
            End If
            Dim result = connection.CreateConnection()
            Dim odbc = TryCast(result, OdbcConnection)
            If ConnectionTimeout > 0 AndAlso odbc IsNot Nothing Then odbc.ConnectionTimeout = ConnectionTimeout
            If infoMessage IsNot Nothing AndAlso odbc IsNot Nothing Then
                AddHandler odbc.InfoMessage, Sub(sender, e) infoMessage(sender, New DbInfoMessageEventArgs(e.Message))
            End If
            result.Open()
            If _KeepConnectionOpened Then
                If _KeptConnection IsNot Nothing Then _KeptConnection.Dispose()
                _KeptConnection = result
                _KeptConnectionString = connectionString
            End If
            Return result
        End Function

        ''' <summary>
        ''' Closes a connection from Open unless it is the one kept open.
        ''' </summary>
        Friend Shared Sub Close(ByVal dbConnection As DbConnection)
            If dbConnection Is Nothing OrElse dbConnection Is _KeptConnection Then Return
            dbConnection.Dispose()
        End Sub

        ''' <summary>
        ''' A command on the connection with the command timeout.
        ''' </summary>
        Friend Shared Function CreateCommand(ByVal dbConnection As DbConnection, ByVal commandText As String) As DbCommand
            Dim command = dbConnection.CreateCommand()
            command.CommandText = commandText
            If CommandTimeout > 0 Then command.CommandTimeout = CommandTimeout
            Return command
        End Function

    End Class

End Namespace
