' Stand-in for the host program's data server (not to be had): ISAFServer, ISAFConnect and
' ISAFObject over an SQLite database file. A new file gets the host's schema from schema.sql.
Imports System.IO
Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET

Namespace SAFServer

    Public Class SqliteServer
        Implements ISAFServer, ISAFConnect

        Private ReadOnly mConnection As SqliteConnection

        Public Sub New(DatabaseFile As String)
            Dim isNew As Boolean = Not File.Exists(DatabaseFile)
            mConnection = New SqliteConnection("Data Source=" & DatabaseFile)
            mConnection.Open()
            If isNew Then
                Using reader As New StreamReader(GetType(SqliteServer).Assembly.GetManifestResourceStream("schema.sql"))
                    ExecuteSQL(reader.ReadToEnd())
                End Using
            End If
        End Sub

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return Me
            End Get
        End Property

        Public Sub ExecuteSQL(SQL As String, Optional Options As SQLExecuteEnum = SQLExecuteEnum.sqlExecNoRecords) Implements ISAFConnect.ExecuteSQL
            Using command As New SqliteCommand(SQL, mConnection)
                command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' A SELECT source runs as given; any other source is the table of that SAF type, read with
        ''' the filter as WHERE and the order as ORDER BY.
        ''' </summary>
        Public Function InitObject(Source As String, Optional Order As String = "", Optional Filter As String = "", Optional Fields As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.Dynamic) As ISAFObject Implements ISAFServer.InitObject
            Dim SQL As String = Source
            If Not Source.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase) Then
                SQL = "SELECT * FROM " & Source
                If Filter <> "" Then SQL &= " WHERE " & Filter
                If Order <> "" Then SQL &= " ORDER BY " & Order
            End If
            Return New SqliteObject(Me, Source, Order, Filter, Query(SQL))
        End Function

        Friend Function Query(SQL As String, Optional ID As Object = Nothing) As DataTable
            Using command As New SqliteCommand(SQL, mConnection)
                command.Parameters.AddWithValue("@id", ID)
                Dim table As New DataTable
                Using reader = command.ExecuteReader()
                    table.Load(reader)
                End Using
                Return table
            End Using
        End Function
    End Class

    Public Class SqliteObject
        Implements ISAFObject

        Private ReadOnly mServer As SqliteServer
        Private ReadOnly mTable As DataTable
        Private mPosition As Integer

        Friend Sub New(Server As SqliteServer, SAFType As String, Order As String, Filter As String, Table As DataTable)
            mServer = Server
            Me.SAFType = SAFType
            Me.Order = Order
            Me.Filter = Filter
            mTable = Table
        End Sub

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mServer
            End Get
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
        Public ReadOnly Property Order As String Implements ISAFObject.Order
        Public ReadOnly Property Filter As String Implements ISAFObject.Filter

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mTable.Rows.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mPosition >= mTable.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' A dotted name such as WRPerson.EREmployee.IdentityCode follows the column ID&lt;Table&gt;
        ''' from row to row; a link of 0 or to no row gives Nothing.
        ''' </summary>
        Public Function Field(Name As String) As Object Implements ISAFObject.Field
            Dim parts = Name.Split("."c)
            Dim row As DataRow = mTable.Rows(mPosition)
            For Each linked In parts.Take(parts.Length - 1)
                Dim id As Object = row("ID" & linked)
                If IsDBNull(id) OrElse CLng(id) = 0 Then Return Nothing
                Dim rows = mServer.Query("SELECT * FROM " & linked & " WHERE ID = @id", id).Rows
                If rows.Count = 0 Then Return Nothing
                row = rows(0)
            Next
            Return row(parts.Last())
        End Function

        Public Function Find(Criteria As String) As Boolean Implements ISAFObject.Find
            Dim found = mTable.Select(Criteria)
            If found.Length > 0 Then mPosition = mTable.Rows.IndexOf(found(0))
            Return found.Length > 0
        End Function

        Public Sub NextRec() Implements ISAFObject.NextRec
            mPosition += 1
        End Sub
    End Class

End Namespace
