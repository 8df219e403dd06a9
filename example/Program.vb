' The host program: starts the Manufacturing module on the stand-in server the way the framework's
' server does (objects by ProgId, a connection, the structure update), then runs one command.
'   dotnet run --project example -- <database file> <command> ... [--user N]
Imports System.Reflection

Public Module Program

    ''' <summary>
    ''' MOOrder only anchors the assembly: ModuleTypes scans this assembly for its classes, and
    ''' Start reads the Manufacturing.sql resource from it.
    ''' </summary>
    Private ReadOnly ModuleAssembly As Assembly = GetType(Mellaria.SAF.SAFManufacturing.MOOrder).Assembly

    ''' <summary>The SAF types of the module: every class that carries a ProgId.</summary>
    Public Function ModuleTypes() As List(Of String)
        ' Only exported types that carry a ProgId attribute count, and only their short Name is
        ' kept, because that is the form server.CreateObject is given in Start.
        Return ModuleAssembly.GetExportedTypes().Where(Function(t) t.GetCustomAttribute(Of Runtime.InteropServices.ProgIdAttribute)() IsNot Nothing).Select(Function(t) t.Name).ToList()
    End Function

    ''' <summary>Opens the server on the file, runs ClearUp and UpdateTableStruc for each object,
    ''' then installs the module's own view and function and records the date of the change.</summary>
    Public Function Start(ByVal path As String, ByVal userID As Integer) As SAFServer
        Dim server As New SAFServer(path, userID)
        For Each name As String In ModuleTypes()
            ' Each object gets ClearUp and then UpdateTableStruc, with Action set to Update_Table,
            ' before the SQL resource runs after the loop.
            Dim obj As ISAFObject = server.CreateObject(name)
            obj.Execute("ClearUp")
            Dim params As ISAFParams = server.newISAFParams()
            ParamsValue(params, "Action") = "Update_Table"
            obj.Execute("UpdateTableStruc", params)
        Next
        Using reader As New IO.StreamReader(ModuleAssembly.GetManifestResourceStream("Manufacturing.sql"))
            ' Multiline lets ^ and $ match at each line, so a line holding only GO (upper case,
            ' since IgnoreCase is not set) separates the statements. With Windows line endings,
            ' \s* takes the \r before $ matches.
            For Each statement As String In Text.RegularExpressions.Regex.Split(reader.ReadToEnd(), "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
                ' Blank pieces, such as the text after a final GO, are skipped rather than sent to
                ' the connection.
                If statement.Trim() <> "" Then server.Connection.ExecuteSQL(statement)
            Next
        End Using
        ' The structure was updated today: the general option Database/LastStrucChange (an OLE date), one row.
        Dim today As String = CStr(Date.Today.ToOADate())
        ' The UPDATE comes first, and a row is inserted only when it changed none. IFNULL makes a
        ' NULL IDSAFUser count as the general option (user 0). The INSERT lists @p1, @p2, @p0 so
        ' the same three arguments fall into Category, Name and OptValue.
        If server.Database.Execute("UPDATE SAFOption SET OptValue = @p0 WHERE IFNULL(IDSAFUser, 0) = 0 AND Category = @p1 AND Name = @p2", today, "Database", "LastStrucChange") = 0 Then
            server.Database.Execute("INSERT INTO SAFOption (IDSAFUser, Category, Name, OptValue) VALUES (0, @p1, @p2, @p0)", today, "Database", "LastStrucChange")
        End If
        Return server
    End Function

    ''' <summary>The error text of an object whose save or delete failed.</summary>
    Public Function ErrorText(ByVal obj As ISAFObject) As String
        Dim text As String = SAFObjectImpl.ErrorOf(obj)
        ' A refusal that left no error text still prints a word after "error: ".
        Return If(text = "", "refused", text)
    End Function

    Private Function Show(ByVal v As Object) As String
        ' A value exactly at midnight prints as a date alone. One at 08:30 prints with its time.
        If TypeOf v Is Date Then Return CDate(v).ToString(If(CDate(v).TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"))
        ' DBNull prints as NULL. Callers wrap possibly Nothing values in If(x, "") before they get
        ' here.
        Return If(IsDBNull(v), "NULL", CStr(v))
    End Function

    ''' <summary>Sets Field=Value pairs (dotted names allowed), saves, and runs AfterUpdate.</summary>
    Public Function Save(ByVal server As SAFServer, ByVal obj As ISAFObject, ByVal pairs As IEnumerable(Of String)) As String
        For Each pair As String In pairs
            ' The split count of 2 keeps later '=' in the value: "Note=a=b" sets Note to "a=b". A
            ' pair without '=' has no kv(1) and throws, which Main reports as an error.
            Dim kv() As String = pair.Split("="c, 2)
            obj(kv(0)) = kv(1)
        Next
        ' AfterUpdate runs only after a successful Update. A refusal returns here with the
        ' object's error text.
        If Not obj.Update() Then Return "error: " & ErrorText(obj)
        Dim params As ISAFParams = server.newISAFParams()
        ' ID is read after Update, so for an added record it is the key the save produced.
        ParamsValue(params, "ID", "1") = obj("ID")
        obj.Execute("AfterUpdate", params)
        Return "ID=" & Show(obj("ID"))
    End Function

    Public Function Rows(ByVal obj As ISAFObject) As List(Of String)
        Dim lines As New List(Of String)
        ' Rows reads from the current record on and leaves the object at EOF. Link fields are left
        ' out because their value is an object, not a printable value.
        Do While Not obj.EOF
            lines.Add(String.Join(" ", obj.Fields.Where(Function(f) Not f.IsLink).Select(Function(f) f.Name & "=" & Show(obj(f.Name)))))
            obj.NextRec()
        Loop
        Return lines
    End Function

    ''' <summary>Answers the module's questions on the console: Notify prints the step, MsgBox
    ''' prints the text and answers Yes.</summary>
    Private Class ConsoleCallback
        Implements ISAFCallback
        Public Sub Notify(ByVal id As Integer, ByVal what As enuSAFNotifies, Optional ByVal text As String = "", Optional ByVal steps As Integer = 0) Implements ISAFCallback.Notify
            ' The text and step count are ignored. Only the kind of notification is printed.
            Console.WriteLine("notify: " & what.ToString())
        End Sub
        Public Function MsgBox(ByVal id As Integer, ByVal text As String, ByVal style As MsgBoxStyle) As MsgBoxResult Implements ISAFCallback.MsgBox
            Console.WriteLine("message: " & text)
            ' Every question gets Yes, so a command that asks for confirmation goes ahead without
            ' input.
            Return MsgBoxResult.Yes
        End Function
    End Class

    Public Function Main(ByVal args() As String) As Integer
        Dim list As New List(Of String)(args)
        Dim userID As Integer = 1
        ' --user may stand anywhere. Removing it with its value keeps the positions used below:
        ' the database file at 0, the command at 1, its arguments from 2.
        Dim u As Integer = list.IndexOf("--user")
        If u >= 0 Then
            userID = CInt(list(u + 1))
            list.RemoveRange(u, 2)
        End If
        ' Exit codes: 2 for usage or an unknown command, 1 for an exception inside Run, 0
        ' otherwise.
        If list.Count < 2 Then
            Console.WriteLine("usage: <database file> add|set|show|delete|exec|sql ... [--user N]")
            Return 2
        End If
        ' Start sits outside the Try, so an exception while opening the server or updating the
        ' structure leaves Main instead of printing "error: ".
        Dim server As SAFServer = Start(list(0), userID)
        Try
            Return Run(server, list(1), list.Skip(2).ToList())
        Catch ex As Exception
            Console.WriteLine("error: " & ex.Message)
            Return 1
        End Try
    End Function

    Private Function Run(ByVal server As SAFServer, ByVal command As String, ByVal rest As List(Of String)) As Integer
        Select Case command
            Case "add"
                ' The filter 0=1 matches no row: the object is opened only for its fields, and
                ' AddNew starts the record Save fills.
                Dim obj As ISAFObject = server.InitObject(rest(0), , "0=1")
                obj.AddNew()
                Console.WriteLine(Save(server, obj, rest.Skip(1)))
            Case "set"
                ' CInt turns the second argument into the number in "ID=n". A non-number throws,
                ' and Main prints it.
                Dim obj As ISAFObject = server.InitObject(rest(0), , "ID=" & CInt(rest(1)))
                ' EOF right after opening means the ID matched no row.
                Console.WriteLine(If(obj.EOF, "not found", Save(server, obj, rest.Skip(2))))
            Case "show"
                ' The optional second argument is passed as the filter as given. Without it, an
                ' empty filter is passed.
                For Each line As String In Rows(server.InitObject(rest(0), , If(rest.Count > 1, rest(1), "")))
                    Console.WriteLine(line)
                Next
            Case "delete"
                Dim obj As ISAFObject = server.InitObject(rest(0), , "ID=" & CInt(rest(1)))
                Console.WriteLine(If(obj.EOF, "not found", If(obj.Delete(), "deleted", "error: " & ErrorText(obj))))
            Case "exec"
                ' Argument layout: type, command, record ID, then Field=Value pairs. For example,
                ' "exec MOOrder Cmd 5 Qty=2" runs Cmd with ID 5, the console callback and Qty set
                ' to "2".
                Dim obj As ISAFObject = server.CreateObject(rest(0))
                Dim params As ISAFParams = server.newISAFParams()
                ParamsValue(params, "ID", "1") = CInt(rest(2))
                ParamsValue(params, "CallBack") = New ConsoleCallback
                For Each pair As String In rest.Skip(3)
                    Dim kv() As String = pair.Split("="c, 2)
                    ParamsValue(params, kv(0)) = kv(1)
                Next
                Dim result As Object = obj.Execute(rest(1), params)
                ' Results are read back from the params after Execute. If(..., "") gives Show a
                ' string when a value is absent.
                Console.WriteLine("ReturnID=" & Show(If(ParamsValue(params, "ReturnID"), "")))
                Console.WriteLine("FailedMessage=" & Show(If(ParamsValue(params, "FailedMessage", "1"), "")))
                Console.WriteLine("Result=" & Show(If(result, "")))
            Case "sql"
                ' Text starting with "select" (in any case, after leading spaces) is opened as a
                ' query and printed row by row. Anything else, including a WITH ... SELECT, goes
                ' to ExecuteSQL, and its row count is printed.
                If rest(0).TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase) Then
                    For Each line As String In Rows(server.InitObject(rest(0)))
                        Console.WriteLine(line)
                    Next
                Else
                    Console.WriteLine(server.Connection.ExecuteSQL(rest(0)) & " row(s)")
                End If
            Case Else
                Console.WriteLine("unknown command: " & command)
                Return 2
        End Select
        Return 0
    End Function

End Module
