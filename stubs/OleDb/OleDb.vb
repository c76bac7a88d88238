' Stand-in for System.Data.OleDb, which Mono does not implement (src/App.vbproj compiles this file only
' when it is not built on Windows). It holds only the members that the Active Users screen calls and
' hands them on to System.Data.SqlClient, as SQL Server's own OLE DB provider (SQLNCLI11) would.
Imports System.Data.SqlClient

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Connection As SqlConnection

        ' The connection string less its Provider part is SqlClient's.
        Public Sub New(ByVal connectionString As String)
            Dim builder As New Common.DbConnectionStringBuilder() With {.ConnectionString = connectionString}
            builder.Remove("Provider")
            Connection = New SqlConnection(builder.ConnectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ' OleDb binds parameters by position, so the name is not used.
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly Command As SqlCommand
        Public ReadOnly Property Parameters As New OleDbParameterCollection()

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Command = New SqlCommand(commandText, connection.Connection)
        End Sub

        ' The n-th ? of the command text becomes @pn and takes the n-th parameter's value.
        Public Function ExecuteReader() As OleDbDataReader
            Dim commandText As New Text.StringBuilder()
            For Each character As Char In Command.CommandText
                If character = "?"c Then
                    Dim parameterName As String = "@p" & (Command.Parameters.Count + 1)
                    Command.Parameters.AddWithValue(parameterName, Parameters.Values(Command.Parameters.Count))
                    commandText.Append(parameterName)
                Else
                    commandText.Append(character)
                End If
            Next
            Command.CommandText = commandText.ToString()
            Return New OleDbDataReader(Command.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly Reader As SqlDataReader

        Friend Sub New(ByVal reader As SqlDataReader)
            Me.Reader = reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Reader.HasRows
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Reader(name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Reader.Dispose()
        End Sub
    End Class

End Namespace
