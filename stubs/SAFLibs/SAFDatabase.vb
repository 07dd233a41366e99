' Stand-in for the host program's database layer: a connection on a SQLite file that opens tables
' and SELECT statements as record sets and reads the users' options.
Imports Microsoft.Data.Sqlite

Namespace SAFTypeLibNET

    ''' <summary>The stand-in's connection is its own application object (Parent).</summary>
    Public Class SAFConnect
        Implements ISAFConnect, ISAFApplication

        Private ReadOnly Connection As SqliteConnection

        Public Sub New(DatabaseFile As String, UserID As Integer)
            Connection = New SqliteConnection("Data Source=" & DatabaseFile)
            Connection.Open()
            Me.UserID = UserID
        End Sub

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID

        Public ReadOnly Property Parent As ISAFApplication Implements ISAFConnect.Parent
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Source is a table name, giving all its rows, or a SELECT statement, which runs as written.
        ''' </summary>
        Public Function InitObject(Source As String, Arg2 As String, Arg3 As String, Arg4 As String, RecordSetType As SAFRecordSetType) As ISAFObject Implements ISAFApplication.InitObject
            Using Command = Connection.CreateCommand()
                Command.CommandText = If(Source.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase), Source, "SELECT * FROM " & Source)
                Return New SAFRecordSet(Me, Command, Source)
            End Using
        End Function

        ''' <summary>The user's option from table SAFOPTION, or DefaultValue where there is none.</summary>
        Public Function GetOption(UserID As Integer, Name As String, Table As String, DefaultValue As Object, Flag As Boolean) As Object Implements ISAFConnect.GetOption
            Using Command = Connection.CreateCommand()
                Command.CommandText = "SELECT VALUE FROM SAFOPTION WHERE IDUSER=$user AND NAME=$name"
                Command.Parameters.AddWithValue("$user", UserID)
                Command.Parameters.AddWithValue("$name", Name)
                Dim Value = Command.ExecuteScalar()
                Return If(Value Is Nothing, DefaultValue, Value)
            End Using
        End Function
    End Class

    ''' <summary>A query's rows held in memory; FirstRec, NextRec and Find move the current record.</summary>
    Friend Class SAFRecordSet
        Implements ISAFObject

        Private ReadOnly Table As New DataTable()
        Private Position As Integer

        Public Sub New(Connect As ISAFConnect, Command As SqliteCommand, Source As String)
            SAFConnect = Connect
            SAFType = Source
            Using Reader = Command.ExecuteReader()
                Table.Load(Reader)
            End Using
        End Sub

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Public ReadOnly Property Filter As String = "" Implements ISAFObject.Filter

        Public ReadOnly Property Field(Name As String) As Object Implements ISAFObject.Field
            Get
                Return Table.Rows(Position)(Name)
            End Get
        End Property

        Public Sub FirstRec() Implements ISAFObject.FirstRec
            Position = 0
        End Sub

        Public Sub NextRec() Implements ISAFObject.NextRec
            Position += 1
        End Sub

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return Position >= Table.Rows.Count
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return Table.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' Moves to the first record from Start on that matches Criteria, such as "Code='PUIT'"; past
        ''' the last record where none does.
        ''' </summary>
        Public Function Find(Criteria As String, Start As Integer) As Boolean Implements ISAFObject.Find
            Dim Matches = Table.Select(Criteria).Select(Function(Row) Table.Rows.IndexOf(Row)).Where(Function(Index) Index >= Start)
            Position = If(Matches.Any(), Matches.Min(), Table.Rows.Count)
            Return Not EOF
        End Function
    End Class

End Namespace
