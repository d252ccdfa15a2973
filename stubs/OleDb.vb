' Stand-in for the OLE DB provider SQLNCLI11 (Mono does not implement OleDbConnection): hands each
' command on to SqlClient, binding the "?" values in order as @P1, @P2 ...
Namespace System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Connection As SqlClient.SqlConnection

        Public Sub New(ByVal ConnectionString As String)
            ' The Provider keyword, which the real OleDbConnection needs in order to pick a
            ' provider, is removed here, so the rest of the string must be one that SqlClient
            ' accepts.
            Connection = New SqlClient.SqlConnection(Regex.Replace(ConnectionString, "Provider=[^;]*;", ""))
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Private ReadOnly Command As SqlClient.SqlCommand

        Public Sub New(ByVal Query As String, ByVal Connection As OleDbConnection)
            Dim Parts = Query.Split("?"c)
            Query = Parts(0)
            For i = 1 To Parts.Length - 1
                Query &= "@P" & i & Parts(i)
            Next
            Command = New SqlClient.SqlCommand(Query, Connection.Connection)
        End Sub

        ''' <summary>
        ''' This returns the SqlClient collection rather than an OleDbParameterCollection, so added
        ''' parameters are SqlParameter objects.
        ''' </summary>
        Public ReadOnly Property Parameters As SqlClient.SqlParameterCollection
            Get
                Return Command.Parameters
            End Get
        End Property

        Public Function ExecuteReader() As OleDbDataReader
            For i = 0 To Parameters.Count - 1
                Parameters(i).ParameterName = "@P" & (i + 1)
            Next
            Return New OleDbDataReader(Command.ExecuteReader())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Command.Dispose()
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable
        Private ReadOnly Reader As SqlClient.SqlDataReader

        Friend Sub New(ByVal Reader As SqlClient.SqlDataReader)
            Me.Reader = Reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Reader.HasRows
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Name As String) As Object
            Get
                Return Reader(Name)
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
