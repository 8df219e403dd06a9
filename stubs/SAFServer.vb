' Stand-in for the SAF framework's server and connection, over one SQLite database file. The real
' server (and its SQL Server database) can't be had; this one creates the module's objects by
' ProgId, hands them a connection and does the database work they ask of it.
Imports System.Reflection
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.Server

    ''' <summary>The server: what ISAFConnect.Parent returns.</summary>
    Public Class SAFServer
        Implements ISAFServer

        Public ReadOnly Database As SAFDatabase
        Public ReadOnly Connection As SAFConnect
        ' The licensed modules are off unless a caller's own code switches them on.
        Private ReadOnly mAttributes As New Dictionary(Of SAFServerAttributeEnum, Object)

        Public Sub New(ByVal path As String, ByVal userID As Integer)
            Database = New SAFDatabase(path)
            Connection = New SAFConnect(Me, userID)
        End Sub

        Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
            Return New SAFParams
        End Function

        Public Function Translate(ByVal key As String, Optional ByVal fromLanguage As SAFLanguageEnum = 0, Optional ByVal toLanguage As SAFLanguageEnum = 0) As String Implements ISAFServer.Translate
            Dim text As Object = Database.Scalar("SELECT Text FROM SAFText WHERE Name = @p0", key)
            Return If(text Is Nothing OrElse IsDBNull(text), key, CStr(text))
        End Function

        ''' <summary>A query (SELECT...) or an object of a type with its filter and order; params
        ''' given as an array are the values of the query's or the filter's @p0, @p1...</summary>
        Public Function InitObject(ByVal source As String, Optional ByVal params As Object = Nothing, Optional ByVal filter As String = "", Optional ByVal order As String = "", Optional ByVal rsType As SAFRecordSetType = 0) As ISAFObject Implements ISAFServer.InitObject
            Dim obj As ISAFObject
            If source.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase) Then
                obj = New SAFObjectImpl(Connection)
                obj.Query = source
            Else
                obj = CreateObject(source, TryCast(params, ISAFParams))
                obj.Filter = filter
                obj.Order = order
            End If
            If TypeOf params Is Object() Then obj.Attributes(SAFRoles.QueryArgs) = params
            obj.Init()
            Return obj
        End Function

        ''' <summary>A module class by its ProgId "Name_NET.Name"; else a host table of that name;
        ''' else a document type named in GRDocType.DocName, over GDocument.</summary>
        Public Function CreateObject(ByVal safType As String, Optional ByVal params As ISAFParams = Nothing) As ISAFObject Implements ISAFServer.CreateObject
            Dim cls As Type = FindClass(safType & "_NET." & safType)
            If cls IsNot Nothing Then
                Dim obj As ISAFObject = CType(Activator.CreateInstance(cls), ISAFObject)
                obj.SAFConnect = Connection
                Return obj
            End If
            Dim table As String = safType
            If Database.TableColumns(table).Count = 0 AndAlso Database.Scalar("SELECT COUNT(*) FROM GRDocType WHERE DocName = @p0", safType) > 0 Then table = "GDocument"
            If Database.TableColumns(table).Count = 0 Then Throw New ArgumentException("Unknown SAF type: " & safType)
            Return SAFObjectImpl.HostObject(Connection, table)
        End Function

        ''' <summary>The class whose ProgId matches, without case, among the loaded assemblies.</summary>
        Public Shared Function FindClass(ByVal progId As String) As Type
            For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If asm.IsDynamic Then Continue For
                For Each t As Type In asm.GetExportedTypes()
                    Dim a = t.GetCustomAttribute(Of System.Runtime.InteropServices.ProgIdAttribute)()
                    If a IsNot Nothing AndAlso String.Equals(a.Value, progId, StringComparison.OrdinalIgnoreCase) Then Return t
                Next
            Next
            Return Nothing
        End Function

        Public Property Attributes(ByVal index As SAFServerAttributeEnum) As Object Implements ISAFServer.Attributes
            Get
                Dim v As Object = Nothing
                Return If(mAttributes.TryGetValue(index, v), v, False)
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property
    End Class

    ''' <summary>A user's connection to the server and its database.</summary>
    Public Class SAFConnect
        Implements ISAFConnect

        Private ReadOnly mServer As SAFServer
        Private ReadOnly mUserID As Integer
        Private ReadOnly mAttributes As New Dictionary(Of ISAFConnectAttributeEnum, Object)

        Public Sub New(ByVal server As SAFServer, ByVal userID As Integer)
            mServer = server
            mUserID = userID
        End Sub

        Public ReadOnly Property Database As SAFDatabase
            Get
                Return mServer.Database
            End Get
        End Property

        Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
            Return New SAFObjectImpl(Me)
        End Function

        Public ReadOnly Property Parent As ISAFServer Implements ISAFConnect.Parent
            Get
                Return mServer
            End Get
        End Property

        Public Function ExecuteSQL(ByVal sql As String, Optional ByVal mode As SQLExecuteEnum = 0) As Object Implements ISAFConnect.ExecuteSQL
            Return Database.Execute(sql)
        End Function

        Public Function GetOption(ByVal IDOpt As Integer, ByVal Section As String, ByVal Entry As String, Optional ByVal DefVal As Object = Nothing, Optional ByVal NoDefaultInit As Boolean = False) As Object Implements ISAFConnect.GetOption
            Return GetUserOption(IDOpt, Section, Entry, DefVal, NoDefaultInit)
        End Function

        ''' <summary>SAFOption: the user's row first, then the general one (no user), else DefVal.</summary>
        Public Function GetUserOption(Optional ByVal IDUser As Integer = 0, Optional ByVal Section As String = "", Optional ByVal Entry As String = "", Optional ByVal DefVal As Object = Nothing, Optional ByVal NoDefaultInit As Boolean = False) As Object Implements ISAFConnect.GetUserOption
            Dim v As Object = Database.Scalar("SELECT OptValue FROM SAFOption WHERE Category = @p0 AND Name = @p1 AND IFNULL(IDSAFUser, 0) IN (@p2, 0) ORDER BY IFNULL(IDSAFUser, 0) DESC LIMIT 1", Section, Entry, IDUser)
            Return If(v Is Nothing OrElse IsDBNull(v), DefVal, v)
        End Function

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return mUserID
            End Get
        End Property

        Public Sub BeginTrans(Optional ByVal transType As SAFTransactionType = 0) Implements ISAFConnect.BeginTrans
            Database.BeginTrans()
        End Sub

        Public Sub CommitTrans(Optional ByVal all As Boolean = False) Implements ISAFConnect.CommitTrans
            Database.CommitTrans()
        End Sub

        Public Sub Rollback() Implements ISAFConnect.Rollback
            Database.Rollback()
        End Sub

        ''' <summary>Stored procedures are reached only on Azure; SQLite has none.</summary>
        Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing) As Object Implements ISAFConnect.Execute
            Throw New NotSupportedException(name & " is not supported")
        End Function

        Public ReadOnly Property DBType As DBTypeEnum Implements ISAFConnect.DBType
            Get
                Return DBTypeEnum.SAF_dbSQLite
            End Get
        End Property

        ''' <summary>The audit level of an entry (SAFOption), masked; 0 where none is set.</summary>
        Public Function GetAudit(ByVal IDUser As Integer, ByVal Section As String, ByVal Entry As String, ByVal DefVal As Integer, ByVal mask As Integer) As Integer Implements ISAFConnect.GetAudit
            Return CInt(GetUserOption(IDUser, Section, Entry, DefVal)) And mask
        End Function

        Public Sub WriteLog(ByVal action As LogActionEnum, ByVal safType As String, ByVal id As Integer, ByVal text As String) Implements ISAFConnect.WriteLog
            Database.Execute("INSERT INTO SAFLog (IDSAFUser, Action, SAFType, IDObject, Text, LogDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", mUserID, CInt(action), safType, id, text, Now)
        End Sub

        Public Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
            Get
                Dim v As Object = Nothing
                Return If(mAttributes.TryGetValue(index, v), v, Nothing)
            End Get
            Set(ByVal value As Object)
                mAttributes(index) = value
            End Set
        End Property
    End Class

    ''' <summary>The SQLite database: the module's SQL, translated from the SQL Server dialect, and
    ''' the server's own parameterised SQL. Dates are stored as text that sorts as dates.</summary>
    Public Class SAFDatabase
        Public ReadOnly Connection As SqliteConnection
        Public ReadOnly Dialect As New SqlDialect
        Private mDepth As Integer

        Public Sub New(ByVal path As String)
            Connection = New SqliteConnection("Data Source=" & path)
            Connection.Open()
            SqlDialect.Register(Connection)
            HostSchema.Ensure(Connection)
        End Sub

        Public Shared Function DateText(ByVal d As Date, ByVal withTime As Boolean) As String
            Return If(withTime, d, d.Date).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A value as SQLite stores it: dates as text, Booleans as 0 and 1.</summary>
        Public Shared Function DbValue(ByVal v As Object) As Object
            If v Is Nothing Then Return DBNull.Value
            If TypeOf v Is Date Then Return DateText(CDate(v), True)
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            Return v
        End Function

        ''' <summary>A command: module SQL (no args) is translated first; server SQL takes @p0...</summary>
        Private Function Command(ByVal sql As String, ByVal args() As Object) As SqliteCommand
            Dim cmd As SqliteCommand = Connection.CreateCommand()
            cmd.CommandText = If(args.Length = 0, Dialect.Translate(sql), sql)
            For i As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, DbValue(args(i)))
            Next
            Return cmd
        End Function

        Public Function Execute(ByVal sql As String, ByVal ParamArray args() As Object) As Integer
            Using cmd As SqliteCommand = Command(sql, args)
                If cmd.CommandText.Trim() = "" Then Return 0
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function Scalar(ByVal sql As String, ByVal ParamArray args() As Object) As Object
            Using cmd As SqliteCommand = Command(sql, args)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>The rows of a query, each a case-insensitive map of column to value; dates
        ''' (columns declared DATETIME or DATE) come back as Date, Booleans as Boolean.</summary>
        Public Function Query(ByVal sql As String, ByVal ParamArray args() As Object) As List(Of Dictionary(Of String, Object))
            Dim rows As New List(Of Dictionary(Of String, Object))
            Using cmd As SqliteCommand = Command(sql, args), r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To r.FieldCount - 1
                        row(r.GetName(i)) = FromDb(r.GetValue(i), TypeOfDecl(r.GetDataTypeName(i)))
                    Next
                    rows.Add(row)
                End While
            End Using
            Return rows
        End Function

        ''' <summary>The field type of a declared column type.</summary>
        Public Shared Function TypeOfDecl(ByVal decl As String) As SAFDataType
            Select Case decl.ToUpperInvariant()
                Case "DATETIME", "DATE" : Return SAFDataType.SAFDate
                Case "BOOLEAN", "BIT" : Return SAFDataType.SAFBoolean
                Case "INTEGER", "INT" : Return SAFDataType.SAFLong
                Case "REAL", "NUMERIC" : Return SAFDataType.SAFDouble
                Case Else : Return SAFDataType.SAFText
            End Select
        End Function

        ''' <summary>A stored value as the field type reads it.</summary>
        Public Shared Function FromDb(ByVal v As Object, ByVal ftype As SAFDataType) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            Select Case ftype
                Case SAFDataType.SAFDate
                    If TypeOf v Is Date Then Return v
                    If TypeOf v Is String Then Return Date.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture)
                    Return Date.FromOADate(CDbl(v) + 2)
                Case SAFDataType.SAFBoolean
                    Return CBool(v)
                Case SAFDataType.SAFShort, SAFDataType.SAFLong
                    If TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(v)
            End Select
            Return v
        End Function

        ''' <summary>The columns of a table; none when it doesn't exist.</summary>
        Public Function TableColumns(ByVal table As String) As Dictionary(Of String, String)
            Dim cols As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each row In Query("SELECT name, type FROM pragma_table_info(@p0)", table)
                cols(CStr(row("name"))) = CStr(row("type"))
            Next
            Return cols
        End Function

        ''' <summary>A nested BeginTrans is a savepoint.</summary>
        Public Sub BeginTrans()
            RunPlain(If(mDepth = 0, "BEGIN", "SAVEPOINT s" & mDepth))
            mDepth += 1
        End Sub

        Public Sub CommitTrans()
            If mDepth = 0 Then Throw New InvalidOperationException("No transaction is open")
            mDepth -= 1
            RunPlain(If(mDepth = 0, "COMMIT", "RELEASE s" & mDepth))
        End Sub

        ''' <summary>With no transaction open there is nothing to roll back.</summary>
        Public Sub Rollback()
            If mDepth = 0 Then Return
            mDepth -= 1
            RunPlain(If(mDepth = 0, "ROLLBACK", "ROLLBACK TO s" & mDepth & "; RELEASE s" & mDepth))
        End Sub

        Private Sub RunPlain(ByVal sql As String)
            RunPlain(Connection, sql)
        End Sub

        ''' <summary>Runs SQLite SQL as it is.</summary>
        Public Shared Sub RunPlain(ByVal conn As SqliteConnection, ByVal sql As String)
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class

End Namespace
