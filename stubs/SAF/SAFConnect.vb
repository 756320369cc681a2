' Stand-in of the host framework: the connection it hands to each business object, on one SQLite
' database file. It keeps user options, audit levels and the log in tables of its own.

Imports System.IO
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Microsoft.Data.Sqlite

Namespace SAFTypeLibNET

    Public Class SAFConnect
        Implements ISAFConnect

        ''' <summary>
        ''' How dates are stored: text that sorts and compares as the date does.
        ''' </summary>
        Friend Const DateFormat As String = "yyyy-MM-dd HH:mm:ss"

        Private ReadOnly mConnection As SqliteConnection
        Private ReadOnly mParent As SAFApplication
        Private ReadOnly mUserID As Integer
        Private ReadOnly mAttributes As New Dictionary(Of ISAFConnectAttributeEnum, Object)

        ''' <summary>
        ''' Opens (or creates) the store and adds the host's own tables and the application's
        ''' Schema.sql, when the application folder has one, where they are missing.
        ''' </summary>
        Public Sub New(ByVal databaseFile As String, Optional ByVal userID As Integer = 1)
            mConnection = New SqliteConnection("Data Source=" & databaseFile)
            mConnection.Open()
            mUserID = userID
            mParent = New SAFApplication(Me)
            Run("CREATE TABLE IF NOT EXISTS SAF_USEROPTION (ID INTEGER PRIMARY KEY AUTOINCREMENT, USERID INTEGER NOT NULL DEFAULT 0, OBJECTNAME TEXT, OPTIONNAME TEXT, VALUE)")
            Run("CREATE TABLE IF NOT EXISTS SAF_AUDIT (ID INTEGER PRIMARY KEY AUTOINCREMENT, GROUPNAME TEXT, OBJECTNAME TEXT, LEVEL INTEGER)")
            Run("CREATE TABLE IF NOT EXISTS SAF_LOG (ID INTEGER PRIMARY KEY AUTOINCREMENT, ACTION INTEGER, OBJECTNAME TEXT, RECORDID INTEGER, TEXT TEXT, CODE TEXT, USERID INTEGER, TS TEXT)")
            Dim schema = Path.Combine(AppContext.BaseDirectory, "Schema.sql")
            If File.Exists(schema) Then Run(File.ReadAllText(schema))
        End Sub

        Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
            Return New SAFObjectImpl()
        End Function

        Public ReadOnly Property Parent As ISAFApplication Implements ISAFConnect.Parent
            Get
                Return mParent
            End Get
        End Property

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return mUserID
            End Get
        End Property

        Public Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
            Get
                Return mAttributes.GetValueOrDefault(index)
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property

        ''' <summary>
        ''' Runs a statement written for SQL Server, rewritten for SQLite; returns the rows changed.
        ''' </summary>
        Public Function ExecuteSQL(ByVal sql As String, Optional ByVal options As SQLExecuteEnum = 0) As Object Implements ISAFConnect.ExecuteSQL
            Return Run(TSql.Rewrite(sql))
        End Function

        ''' <summary>
        ''' "CreateView" replaces the view params("Name") with params("Select").
        ''' </summary>
        Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing) As Object Implements ISAFConnect.Execute
            If name <> "CreateView" Then Throw New NotSupportedException("The connection has no action " & name)
            Dim view = CStr(ParamsValue(params, "Name"))
            Run("DROP VIEW IF EXISTS [" & view & "]")
            Run("CREATE VIEW [" & view & "] AS " & TSql.Rewrite(CStr(ParamsValue(params, "Select"))))
            Return True
        End Function

        ''' <summary>
        ''' The audit level stored for the group and object, or 0.
        ''' </summary>
        Public Function GetAudit(Optional ByVal userID As Integer = 0, Optional ByVal group As String = "", Optional ByVal objectName As String = "", Optional ByVal recordID As Integer = 0, Optional ByVal level As Integer = 0) As Integer Implements ISAFConnect.GetAudit
            Dim stored = Scalar("SELECT LEVEL FROM SAF_AUDIT WHERE GROUPNAME = @p0 COLLATE NOCASE AND OBJECTNAME = @p1 COLLATE NOCASE", group, objectName)
            Return If(stored Is Nothing OrElse IsDBNull(stored), 0, CInt(stored))
        End Function

        ''' <summary>
        ''' The option stored for this user, else for every user (user 0), else defaultValue.
        ''' </summary>
        Public Function GetUserOption(Optional ByVal userID As Integer = 0, Optional ByVal objectName As String = "", Optional ByVal optionName As String = "", Optional ByVal defaultValue As Object = Nothing, Optional ByVal refresh As Boolean = False) As Object Implements ISAFConnect.GetUserOption
            Dim stored = Scalar("SELECT VALUE FROM SAF_USEROPTION WHERE USERID IN (@p0, 0) AND OBJECTNAME = @p1 COLLATE NOCASE AND OPTIONNAME = @p2 COLLATE NOCASE ORDER BY USERID DESC LIMIT 1", userID, objectName, optionName)
            Return If(stored Is Nothing, defaultValue, stored)
        End Function

        Public Sub WriteLog(ByVal action As LogActionEnum, ByVal objectName As String, ByVal recordID As Integer, ByVal text As String, ByVal code As String, Optional ByVal level As Integer = 0) Implements ISAFConnect.WriteLog
            Run("INSERT INTO SAF_LOG (ACTION, OBJECTNAME, RECORDID, TEXT, CODE, USERID, TS) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", action, objectName, recordID, text, code, mUserID, Now)
        End Sub

        Private Function Command(ByVal sql As String, ByVal values() As Object) As SqliteCommand
            Dim cmd = mConnection.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, ToDb(values(i)))
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' A value as the store keeps it: dates as sortable text, yes/no as 1/0, Nothing as NULL.
        ''' </summary>
        Friend Shared Function ToDb(ByVal value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is Date Then Return CDate(value).ToString(DateFormat, Globalization.CultureInfo.InvariantCulture)
            If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
            If TypeOf value Is [Enum] Then Return CInt(value)
            Return value
        End Function

        Friend Function Run(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Using cmd = Command(sql, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' The first column of the first row, or Nothing when there is no row.
        ''' </summary>
        Friend Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
            Using cmd = Command(sql, values)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' The column names and the rows of a query.
        ''' </summary>
        Friend Function Read(ByVal sql As String, ByVal ParamArray values() As Object) As (Columns As List(Of String), Rows As List(Of Object()))
            Dim columns As New List(Of String), rows As New List(Of Object())
            Using cmd = Command(sql, values), reader = cmd.ExecuteReader()
                For i = 0 To reader.FieldCount - 1
                    columns.Add(reader.GetName(i))
                Next
                Do While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    rows.Add(row)
                Loop
            End Using
            Return (columns, rows)
        End Function

        ''' <summary>
        ''' The columns of a table or view; empty when the store has none of that name.
        ''' </summary>
        Friend Function Columns(ByVal table As String) As List(Of String)
            Return Read("SELECT name FROM pragma_table_info(@p0)", table).Rows.Select(Function(row) CStr(row(0))).ToList()
        End Function

    End Class

End Namespace
