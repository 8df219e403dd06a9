' The module's commands (Execute) run through the server as example/ starts it: numbering,
' work-order status, warehouse documents, the planning report, codes and the structure update.
Imports Example.Program

''' <summary>A callback that records the steps and messages and answers questions as set.</summary>
Public Class TestCallback
    Implements ISAFCallback
    ''' <summary>
    ''' Holds the kind of each Notify in call order, so tests can check the first and last step of a
    ''' command; the id, text and step count are dropped.
    ''' </summary>
    Public ReadOnly Notifies As New List(Of enuSAFNotifies)
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Given back for every question, whatever its style; Yes unless a test sets No to turn a
    ''' question down.
    ''' </summary>
    Public Answer As MsgBoxResult = MsgBoxResult.Yes

    Public Sub Notify(ByVal id As Integer, ByVal what As enuSAFNotifies, Optional ByVal text As String = "", Optional ByVal steps As Integer = 0) Implements ISAFCallback.Notify
        Notifies.Add(what)
    End Sub

    ''' <summary>
    ''' Keeps the text before answering, so a test can compare everything the command showed, in
    ''' order, with the exact messages it expects.
    ''' </summary>
    Public Function MsgBox(ByVal id As Integer, ByVal text As String, ByVal style As MsgBoxStyle) As MsgBoxResult Implements ISAFCallback.MsgBox
        Messages.Add(text)
        Return Answer
    End Function
End Class

Public Module CommandHost

    ''' <summary>
    ''' Runs the statements one by one, in the order given, through the server's connection, so a
    ''' later insert can refer to rows made by an earlier one.
    ''' </summary>
    Public Sub Sql(ByVal server As SAFServer, ByVal ParamArray statements() As String)
        For Each statement As String In statements
            server.Connection.ExecuteSQL(statement)
        Next
    End Sub

    ''' <summary>Execute on a new object of the type, as example/'s exec: ID/1, the callback, more params.</summary>
    Public Function Exec(ByVal server As SAFServer, ByVal safType As String, ByVal command As String, ByVal id As Integer, Optional ByVal callback As ISAFCallback = Nothing, Optional ByVal more As String = "") As (Result As Object, Params As ISAFParams)
        ' The ID goes in with the extra index "1", the form example/'s exec uses, and is the
        ' record the command works on (0 where the command needs none).
        Dim params As ISAFParams = server.newISAFParams()
        ParamsValue(params, "ID", "1") = id
        If callback IsNot Nothing Then ParamsValue(params, "CallBack") = callback
        ' Each space-separated item is split at "=", so a value cannot hold a space or "=", and an
        ' item without "=" throws on the missing second part.
        For Each pair As String In more.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            ParamsValue(params, pair.Split("="c)(0)) = pair.Split("="c)(1)
        Next
        ' A fresh object of the type runs each command; Execute takes the params ByRef, so outputs
        ' such as ReturnID and FailedMessage are read back from the same params.
        Dim result As Object = server.CreateObject(safType).Execute(command, params)
        Return (result, params)
    End Function

    ''' <summary>The rows of a query as example/'s show prints them.</summary>
    Public Function Lines(ByVal server As SAFServer, ByVal query As String) As String
        ' Rows are joined with a line feed; the expected texts in the tests show each row as
        ' Name=Value pairs separated by spaces, with NULL for a null.
        Return String.Join(vbLf, Rows(server.InitObject(query)))
    End Function

    ''' <summary>
    ''' Null when the command did not finish; the numbering and report tests use that to tell
    ''' success from a quiet stop.
    ''' </summary>
    Public Function ReturnID(ByVal r As (Result As Object, Params As ISAFParams)) As Object
        Return ParamsValue(r.Params, "ReturnID")
    End Function

    ''' <summary>The first column of the first row.</summary>
    Public Function Value(ByVal server As SAFServer, ByVal query As String) As Object
        ' Reads the first field by its name through the default Field property; a COUNT(*) comes
        ' back as a Long, which is why the asserts compare with 0L or 3L.
        Dim obj As ISAFObject = Row(server, query)
        Return obj(obj.Fields(0).Name)
    End Function

End Module

''' <summary>
''' Every test builds its own server with NewServer or one of the builders below, so no data carries
''' over from one test to another.
''' </summary>
Public Class CommandTests

#Region "Numbering (MOOrder, MOWorkOrder AfterUpdate)"

    ''' <summary>Series 1: fiscal window 2023-01-02..2024-12-31 from BRAccountingYear, counters
    ''' 5/41/100, EndNum 9999. Series 2: its own period 2024-03-01..2024-03-31, EndNum 99.</summary>
    Private Shared Sub MakeSeries(ByVal s As SAFServer)
        ' 'MO''-' is the SQL form of a quote inside a literal, so series 1 numbers begin MO'- and
        ' the tests show that the quote survives numbering; series 2 leaves BeginNum unset.
        Sql(s, "INSERT INTO BRAccountingYear (AccYearBegin) VALUES ('2023-01-01 00:00:00'), ('2024-12-31 00:00:00')",
            "INSERT INTO GRDocSeries (IDGRDocType, BeginNum, EndNum, SDLastNoPrev, SDLastNoNow, SDLastNoNext, DocNoBegin) VALUES (1, 0, 9999, 5, 41, 100, 'MO''-')",
            "INSERT INTO GRDocSeries (IDGRDocType, BeginPeriod, EndPeriod, EndNum, SDLastNoPrev, SDLastNoNow, SDLastNoNext, DocNoBegin) VALUES (1, '2024-03-01 00:00:00', '2024-03-31 00:00:00', 99, 0, 3, 120, 'B')")
    End Sub

    <Fact>
    Public Sub MOOrder_AfterUpdate_NumbersFromTheCounterChosenByExpectedDate()
        Dim s As SAFServer = NewServer()
        MakeSeries(s)
        ' Series 1 dates: before the window, its first day, its last day, after it; series 2:
        ' after its own period, then its last day. IDs 1 to 6 follow this order.
        Sql(s, "INSERT INTO MOOrder (SourceDocNo, IDGRDocSeries, ExpectedDate) VALUES ('', 1, '2023-01-01 00:00:00'), ('', 1, '2023-01-02 00:00:00'), ('', 1, '2024-12-31 00:00:00'), ('', 1, '2025-01-01 00:00:00'), ('', 2, '2024-06-01 00:00:00'), ('', 2, '2024-03-31 00:00:00')")
        For id As Integer = 1 To 6
            Assert.Equal(id, CInt(ReturnID(Exec(s, "MOOrder", "AfterUpdate", id))))
        Next
        ' Before the window takes SDLastNoPrev 5+1, inside takes SDLastNoNow 41+1 then 42+1, after
        ' takes SDLastNoNext 100+1; series 2 gives 120+1 and 3+1. Width follows EndNum: 9999 pads
        ' to four digits (0006), 99 to two (04).
        Assert.Equal("SourceDocNo=MO'-0006" & vbLf & "SourceDocNo=MO'-0042" & vbLf & "SourceDocNo=MO'-0043" & vbLf & "SourceDocNo=MO'-0101" & vbLf & "SourceDocNo=B121" & vbLf & "SourceDocNo=B04",
                     Lines(s, "SELECT SourceDocNo FROM MOOrder ORDER BY ID"), ignoreCase:=True)
        ' Each counter that issued a number went up once per order it numbered; the others keep
        ' their start values.
        Assert.Equal("SDLastNoPrev=6 SDLastNoNow=43 SDLastNoNext=101" & vbLf & "SDLastNoPrev=0 SDLastNoNow=4 SDLastNoNext=121",
                     Lines(s, "SELECT SDLastNoPrev, SDLastNoNow, SDLastNoNext FROM GRDocSeries ORDER BY ID"), ignoreCase:=True)
    End Sub

    <Fact>
    Public Sub MOOrder_Saved_KeepsItsNumberOrGetsOneFromItsSeries()
        Dim s As SAFServer = NewServer(True)
        MakeSeries(s)
        ' An order saved with its own number keeps it; the check below shows that neither saving
        ' nor AfterUpdate moves series 1's counters in that case.
        Dim id As Integer = Add(s, "MOOrder", "SOURCEDOCNO=X-1", "IDGRDOCSERIES=1", "EXPECTEDDATE=2024-06-01", "QUANTITY=1")
        ' Inside the caller's own transaction, which AfterUpdate leaves open.
        s.Connection.BeginTrans()
        Sql(s, "UPDATE MOOrder SET Quantity=2 WHERE ID=" & id)
        Assert.Equal(id, CInt(ReturnID(Exec(s, "MOOrder", "AfterUpdate", id))))
        s.Connection.CommitTrans()
        Assert.Equal("SourceDocNo=X-1 Quantity=2", Lines(s, "SELECT SourceDocNo, Quantity FROM MOOrder WHERE ID=" & id), ignoreCase:=True)
        Assert.Equal("SDLastNoPrev=5 SDLastNoNow=41 SDLastNoNext=100", Lines(s, "SELECT SDLastNoPrev, SDLastNoNow, SDLastNoNext FROM GRDocSeries WHERE ID=1"), ignoreCase:=True)
        ' No number given, and 2024-06-01 lies inside series 1's window, so saving alone takes
        ' SDLastNoNow 41+1 and the order reads MO'-0042.
        id = Add(s, "MOOrder", "IDGRDOCSERIES=1", "EXPECTEDDATE=2024-06-01", "QUANTITY=1")
        Assert.Equal("MO'-0042", CStr(Value(s, "SELECT SourceDocNo FROM MOOrder WHERE ID=" & id)))
    End Sub

    <Fact>
    Public Sub MOWorkOrder_AfterUpdate_StatusFromCompletionsThenNumberedOnce()
        Dim s As SAFServer = NewServer()
        MakeSeries(s)
        ' Saving the work order numbers it at once from series 1 (inside the window, so MO'-0042)
        ' and leaves Status empty while it has no completions.
        Dim wo As Integer = Add(s, "MOWorkOrder", "IDGRDOCSERIES=1", "DOCDATE=2024-06-01")
        Assert.Equal("Status= SourceDocNo=MO'-0042", Lines(s, "SELECT Status, SourceDocNo FROM MOWorkOrder"), ignoreCase:=True)
        ' Completion statuses against the work order's status: D,C,D gives C; D,R,C gives R; a
        ' status outside these (X) gives empty; all D gives D.
        For Each c As String() In {({"D,C,D", "C"}), ({"D,R,C", "R"}), ({"D,X,C", ""}), ({"D,D", "D"})}
            Sql(s, "DELETE FROM MOCompletion")
            For Each st As String In c(0).Split(","c)
                Sql(s, "INSERT INTO MOCompletion (IDMOWorkOrder, Status) VALUES (" & wo & ", '" & st & "')")
            Next
            Assert.Equal(wo, CInt(ReturnID(Exec(s, "MOWorkOrder", "AfterUpdate", wo))))
            Assert.Equal(c(1), CStr(Value(s, "SELECT Status FROM MOWorkOrder")))
        Next
        ' Inside the caller's own transaction, which AfterUpdate leaves open.
        s.Connection.BeginTrans()
        ' With no completions left, AfterUpdate empties the status again.
        Sql(s, "DELETE FROM MOCompletion")
        Assert.Equal(wo, CInt(ReturnID(Exec(s, "MOWorkOrder", "AfterUpdate", wo))))
        s.Connection.CommitTrans()
        Assert.Equal("", CStr(Value(s, "SELECT Status FROM MOWorkOrder")))
        ' After five AfterUpdate runs the number is still MO'-0042 and SDLastNoNow stays 42, so
        ' the work order took a number only once.
        Assert.Equal("SourceDocNo=MO'-0042 SDLastNoNow=42", Lines(s, "SELECT W.SourceDocNo, S.SDLastNoNow FROM MOWorkOrder W, GRDocSeries S WHERE S.ID=1"), ignoreCase:=True)
    End Sub

    <Fact>
    Public Sub MOOrder_AfterUpdate_FailingBeforeItsNumber_EndsQuietly()
        Dim s As SAFServer = NewServer()
        MakeSeries(s)
        ' No ExpectedDate is given. The test expects no ReturnID, an empty number and no exception
        ' out of Execute.
        Sql(s, "INSERT INTO MOOrder (SourceDocNo, IDGRDocSeries) VALUES ('', 1)")
        Assert.Null(ReturnID(Exec(s, "MOOrder", "AfterUpdate", 1)))
        Assert.Equal("", CStr(Value(s, "SELECT SourceDocNo FROM MOOrder")))
    End Sub

#End Region

#Region "MOWorkOrder CreateWarehouseDoc"

    ''' <summary>Order 1 (series 1, DDProduction) with operations 10 -> 20; work order 1 with one
    ''' completion of operation 20 (status C, 2024-06-03, 2 tables) and two materials; the work
    ''' order's status made 'C' by its AfterUpdate. Series 2 is PDReceiptD, 3 SDExpenseD.</summary>
    Private Shared Function ProductionServer() As SAFServer
        Dim s As SAFServer = NewServer()
        ' GRDocType rows 1 to 3 match series 1 to 3. The Owner option points at company 1, whose
        ' name and address become the document's partner, and user 1's employee 7 becomes its
        ' IDEREmployee.
        Sql(s, "INSERT INTO GRDocType (SAFType, DocName) VALUES ('DDProduction', 'DDProduction'), ('PDReceiptD', 'PDReceiptD'), ('SDExpenseD', 'SDExpenseD')",
            "INSERT INTO GRDocSeries (IDGRDocType, EndNum) VALUES (1, 999), (2, 999), (3, 999)",
            "INSERT INTO GRArticle (Code, Name, ArticleType, IDGRUnit) VALUES ('TBL', 'Table', 'P', 1), ('WOOD', 'Wood', 'M', 2), ('NAIL', 'Nail', 'M', 3)",
            "INSERT INTO DRStore (Code, Name) VALUES ('S1', 'Main')",
            "INSERT INTO GRCompany (Name, LocationAddr) VALUES ('Own', 'Street 1')",
            "INSERT INTO SAFOption (Category, Name, OptValue) VALUES ('Owner', 'GRCompany', '1')",
            "INSERT INTO SAFUser (Name, IDEREmployee) VALUES ('u', 7)",
            "INSERT INTO MOOrder (SourceDocNo, IDGRDocSeries, ExpectedDate) VALUES ('O1', 1, '2024-06-01 00:00:00')")
        ' Operation 10 names 20 as its next operation. Operation 20 gets ID 2 and is the one the
        ' completion below finishes, so it ends order 1's route.
        Add(s, "MOOperation", "IDMOORDER=1", "OPNO=10", "NEXTOPNO=20")
        Add(s, "MOOperation", "IDMOORDER=1", "OPNO=20")
        Add(s, "MOWorkOrder", "DOCDATE=2024-06-01")
        Add(s, "MOCompletion", "IDMOWORKORDER=1", "IDMOOPERATION=2", "STATUS=C", "ENDDATE=2024-06-03", "IDGRARTICLE=1", "IDDRSTORE=1", "QUANTITY=2")
        Add(s, "MOMaterial", "IDMOCOMPLETION=1", "IDGRARTICLE=2", "IDDRSTORE=1", "QUANTITY=4", "IDGRUNIT=2")
        Add(s, "MOMaterial", "IDMOCOMPLETION=1", "IDGRARTICLE=3", "IDDRSTORE=1", "QUANTITY=16", "IDGRUNIT=3")
        ' CreateWarehouseDoc refuses a work order whose status is not C (first Refuses case), so
        ' the builder runs AfterUpdate to set it from the completion.
        Exec(s, "MOWorkOrder", "AfterUpdate", 1)
        Return s
    End Function

    <Fact>
    Public Sub CreateWarehouseDoc_MakesTheProductionDocumentAndFinishesTheWork()
        Dim s As SAFServer = ProductionServer()
        Dim cb As New TestCallback
        ' The callback collects the steps and any questions; ReturnID then holds the ID of the
        ' document made.
        Dim r = Exec(s, "MOWorkOrder", "CreateWarehouseDoc", 1, cb)
        Assert.True(CBool(r.Result))
        Assert.Equal(1, CInt(ParamsValue(r.Params, "ReturnID")))
        Assert.Empty(cb.Messages)
        ' Progress runs from Analyzing to Executed, and no question or error reaches the callback
        ' on this path.
        Assert.Equal(enuSAFNotifies.Analyzing, cb.Notifies.First())
        Assert.Equal(enuSAFNotifies.Executed, cb.Notifies.Last())
        ' DocDate and DealDate come from the completion's EndDate (2024-06-03), not from the work
        ' order's DocDate 2024-06-01; the type and series come from order 1's series 1.
        Assert.Equal("ID=1 IDGRProject=0 IDGRCompany=1 DocDate=2024-06-03 DealDate=2024-06-03 IDEREmployee=7 IDSAFUser=1 IDGRDocType=1 IDGRDocSeries=1 IDGRCurrency=0 IDPartner=1 PartnerName=Own PartnerAddr=Street 1",
                     Lines(s, "SELECT * FROM GDocument"), ignoreCase:=True)
        ' The output row first, then the material rows tied to it.
        Assert.Equal("ID=1 IDGDocument=1 IDDoc=1 SourceIDFirst=1 IDFirst=NULL IDGRArticle=1 Quantity=2 IDReceiverStore=1 IDSenderStore=NULL" & vbLf &
                     "ID=2 IDGDocument=NULL IDDoc=1 SourceIDFirst=1 IDFirst=1 IDGRArticle=2 Quantity=4 IDReceiverStore=NULL IDSenderStore=1" & vbLf &
                     "ID=3 IDGDocument=NULL IDDoc=1 SourceIDFirst=1 IDFirst=1 IDGRArticle=3 Quantity=16 IDReceiverStore=NULL IDSenderStore=1",
                     Lines(s, "SELECT ID, IDGDocument, IDDoc, SourceIDFirst, IDFirst, IDGRArticle, Quantity, IDReceiverStore, IDSenderStore FROM DDStoreDRow ORDER BY ID"), ignoreCase:=True)
        ' The finished completion turns D and is tied to a row of the new document; the work order
        ' follows it to D.
        Assert.Equal("Status=D IDDoc=1", Lines(s, "SELECT C.Status, R.IDDoc FROM MOCompletion C LEFT JOIN DDStoreDRow R ON R.ID=C.IDDDStoreDRow"), ignoreCase:=True)
        Assert.Equal("D", CStr(Value(s, "SELECT Status FROM MOWorkOrder")))
        ' The working table named after the work order's ID (tmpMOWorkOrder_1) is gone once the
        ' command ends.
        Assert.Equal(0L, Value(s, "SELECT COUNT(*) FROM sqlite_master WHERE name='tmpMOWorkOrder_1'"))
    End Sub

    <Fact>
    Public Sub CreateWarehouseDoc_OneDocumentPerDateAndType_PredecessorMergedIntoItsSuccessor()
        Dim s As SAFServer = ProductionServer()
        ' Order 2 uses series 2 (PDReceiptD) and order 3 series 3 (SDExpenseD); their operations
        ' get IDs 3 and 4, and the completions below get IDs 2 and 3.
        Sql(s, "INSERT INTO MOOrder (SourceDocNo, IDGRDocSeries, ExpectedDate) VALUES ('O2', 2, '2024-06-01 00:00:00'), ('O3', 3, '2024-06-01 00:00:00')")
        Add(s, "MOOperation", "IDMOORDER=2", "OPNO=10")
        Add(s, "MOOperation", "IDMOORDER=3", "OPNO=10")
        Add(s, "MOCompletion", "IDMOWORKORDER=1", "IDMOOPERATION=3", "STATUS=C", "ENDDATE=2024-06-03", "IDGRARTICLE=1", "IDDRSTORE=1", "QUANTITY=5")
        Add(s, "MOCompletion", "IDMOWORKORDER=1", "IDMOOPERATION=4", "STATUS=C", "ENDDATE=2024-06-04", "IDGRARTICLE=2", "IDDRSTORE=1", "QUANTITY=3")
        ' Operation 10 of order 1, finished in work order 2, goes with its successor's document.
        Add(s, "MOWorkOrder", "DOCDATE=2024-06-01")
        ' Completion 4 finishes operation ID 1 (OpNo 10 of order 1, predecessor of operation 20),
        ' in another work order and on an earlier date.
        Add(s, "MOCompletion", "IDMOWORKORDER=2", "IDMOOPERATION=1", "STATUS=C", "EXDOCTYPE=C", "ENDDATE=2024-06-02", "IDGRARTICLE=2", "IDDRSTORE=1", "QUANTITY=4")
        ' Only work order 1 is asked for; completion 4 of work order 2 still comes into the
        ' result.
        Assert.True(CBool(Exec(s, "MOWorkOrder", "CreateWarehouseDoc", 1, New TestCallback).Result))
        ' Only output rows have IDGDocument set, so the inner join leaves the material rows out.
        ' Completion 4 sits in the DDProduction document of 2024-06-03 beside completion 1, not
        ' under its own date 2024-06-02; the PDReceiptD row receives into the store, while the
        ' SDExpenseD row of 2024-06-04 sends from it.
        Assert.Equal("IDGRDocType=1 DocDate=2024-06-03 IDGDocument=1 SourceIDFirst=1 IDReceiverStore=1 IDSenderStore=NULL" & vbLf &
                     "IDGRDocType=1 DocDate=2024-06-03 IDGDocument=1 SourceIDFirst=4 IDReceiverStore=1 IDSenderStore=NULL" & vbLf &
                     "IDGRDocType=2 DocDate=2024-06-03 IDGDocument=2 SourceIDFirst=2 IDReceiverStore=1 IDSenderStore=NULL" & vbLf &
                     "IDGRDocType=3 DocDate=2024-06-04 IDGDocument=3 SourceIDFirst=3 IDReceiverStore=NULL IDSenderStore=1",
                     Lines(s, "SELECT D.IDGRDocType, D.DocDate, R.IDGDocument, R.SourceIDFirst, R.IDReceiverStore, R.IDSenderStore FROM DDStoreDRow R INNER JOIN GDocument D ON D.ID=R.IDGDocument ORDER BY D.IDGRDocType, R.SourceIDFirst"), ignoreCase:=True)
        ' One document for each pair of date and type: three in all, although there are four
        ' completions.
        Assert.Equal(3L, Value(s, "SELECT COUNT(*) FROM GDocument"))
        ' Each DISTINCT gives a single row, so every completion and both work orders end as D,
        ' including work order 2, which was not named.
        Assert.Equal("Status=D" & vbLf & "Status=D", Lines(s, "SELECT DISTINCT Status FROM MOCompletion UNION ALL SELECT DISTINCT Status FROM MOWorkOrder"), ignoreCase:=True)
    End Sub

    ''' <summary>Each refusal leaves no document and the work unfinished. answer: the callback's
    ''' answer, or "none" for no callback; messages: what the callback was shown.</summary>
    <Theory>
    <InlineData("UPDATE MOWorkOrder SET Status=''", "Yes", "Mes_NotCompletedWorkOrder", "Mes_NotCompletedWorkOrder")>
    <InlineData("INSERT INTO MOCompletion (IDMOWorkOrder, IDMOOperation, Status, EndDate, IDGRArticle, IDDRStore, Quantity) VALUES (2, 1, 'R', '2024-06-02 00:00:00', 2, 1, 4)", "No", "Mes_ExistsUnfinshedOp", "")>
    <InlineData("INSERT INTO MOCompletion (IDMOWorkOrder, IDMOOperation, Status, EndDate, IDGRArticle, IDDRStore, Quantity) VALUES (2, 1, 'R', '2024-06-02 00:00:00', 2, 1, 4)", "none", "", "")>
    <InlineData("UPDATE MOMaterial SET IDDRStore=NULL WHERE ID=2", "Yes", "Err_StoreIDMissing", "Err_StoreIDMissing")>
    <InlineData("UPDATE MOCompletion SET Status='D'", "Yes", "Mes_MissingFinshedOp", "Mes_MissingFinshedOp")>
    Public Sub CreateWarehouseDoc_Refuses(ByVal change As String, ByVal answer As String, ByVal messages As String, ByVal failed As String)
        ' Cases: status cleared gives Mes_NotCompletedWorkOrder; an unfinished R completion of the
        ' predecessor operation raises Mes_ExistsUnfinshedOp, answered No or with no callback at
        ' all; a material without a store gives Err_StoreIDMissing; completions already D give
        ' Mes_MissingFinshedOp.
        Dim s As SAFServer = ProductionServer()
        Sql(s, change)
        ' "none" runs the command with no callback, so any question goes unanswered and the
        ' refusal leaves no message.
        Dim cb As TestCallback = If(answer = "none", Nothing, New TestCallback With {.Answer = If(answer = "No", MsgBoxResult.No, MsgBoxResult.Yes)})
        Dim r = Exec(s, "MOWorkOrder", "CreateWarehouseDoc", 1, cb)
        ' NotEqual rather than False, so that both False and an empty result count as a refusal.
        Assert.NotEqual(True, r.Result)
        If cb IsNot Nothing Then Assert.Equal(messages, String.Join("|", cb.Messages))
        ' A question turned down leaves no FailedMessage, while a refusal by rule leaves the same
        ' text the callback was shown.
        Assert.Equal(failed, CStr(If(ParamsValue(r.Params, "FailedMessage", "1"), "")))
        Assert.Equal(0L, Value(s, "SELECT COUNT(*) FROM GDocument"))
        Assert.Equal(0L, Value(s, "SELECT COUNT(*) FROM DDStoreDRow"))
        ' Expected 0: the completion stays tied to no document row.
        Assert.Equal(0, CInt(Value(s, "SELECT IDDDStoreDRow FROM MOCompletion WHERE ID=1")))
    End Sub

    <Fact>
    Public Sub CreateWarehouseDoc_DocumentThatFailsIsValid_ReportsTheDocumentsError()
        Dim s As SAFServer = ProductionServer()
        ' The trigger aborts every insert into GDocument with its own text, so the document fails
        ' while it is saved.
        Sql(s, "CREATE TRIGGER NoDocuments BEFORE INSERT ON GDocument BEGIN SELECT RAISE(ABORT, 'documents closed'); END")
        Dim cb As New TestCallback
        Dim r = Exec(s, "MOWorkOrder", "CreateWarehouseDoc", 1, cb)
        Assert.NotEqual(True, r.Result)
        Dim message As String = CStr(ParamsValue(r.Params, "FailedMessage", "1"))
        ' The message is Err_CreateDoc, a CR-LF, then the database's error text; the callback is
        ' shown that same text once.
        Assert.StartsWith("Err_CreateDoc" & vbCrLf, message)
        Assert.Contains("documents closed", message)
        Assert.Equal({message}, cb.Messages)
        ' Completion 1 keeps its C, so the failed document leaves no finished work behind.
        Assert.Equal("C", CStr(Value(s, "SELECT Status FROM MOCompletion WHERE ID=1")))
    End Sub

#End Region

#Region "MPReport"

    ''' <summary>Work centres 1 and 2 on a Monday-Friday 8-hour calendar; orders (sales document 1)
    ''' 1: table, 2024-06-05, operation at WC1 of 2:30 + 0:30 setup with 4 wood; 2: chair,
    ''' 2024-06-06, operation at WC2 of 25 hours with 6 wood; 3: table, 2024-07-20, operation at WC1
    ''' of 1 hour ending 2024-07-19, no material.</summary>
    Private Shared Function ReportServer() As SAFServer
        Dim s As SAFServer = NewServer()
        ' One sales document (ID 1) for all three orders. Article 2 (WOOD) is the material of the
        ' first two operations.
        Sql(s, "INSERT INTO GRArticle (Code, Name) VALUES ('TBL', 'Table'), ('WOOD', 'Wood'), ('CHR', 'Chair')",
            "INSERT INTO GRProject (Code, Name) VALUES ('P1', 'One'), ('P2', 'Two')",
            "INSERT INTO GDocument (DocDate) VALUES ('2024-05-01 00:00:00')",
            "INSERT INTO MOOrder (SourceDocNo, ExpectedDate, IDGRArticle, IDSDOrder) VALUES ('O1', '2024-06-05 00:00:00', 1, 1), ('O2', '2024-06-06 00:00:00', 3, 1), ('O3', '2024-07-20 00:00:00', 1, 1)")
        Add(s, "MRCapacity", "CODE=CAP", "NAME=Week")
        ' WD2 to WD6 set: datepart dw in SqlDialect counts 1 = Sunday, so WD2 is Monday;
        ' 2024-06-03 gives dw 2 and is the first workday of the report week.
        Add(s, "MRCapacityRow", "IDMRCAPACITY=1", "WD2=True", "WD3=True", "WD4=True", "WD5=True", "WD6=True", "HOURCOUNT=8")
        Add(s, "MRWorkCentre", "CODE=WC1", "NAME=Press", "IDMRCAPACITY=1")
        Add(s, "MRWorkCentre", "CODE=WC2", "NAME=Saw", "IDMRCAPACITY=1")
        ' The durations are dates on the day-0 OLE base 1899-12-30, so 02:30 plus a 00:30 setup
        ' makes 3 hours (ResourceQty 3).
        Add(s, "MOOperation", "IDMOORDER=1", "IDMRWORKCENTRE=1", "EXPECTEDBEGIN=2024-06-03", "EXPECTEDEND=2024-06-04", "DURATION=1899-12-30 02:30", "SETUPDURATION=1899-12-30 00:30")
        ' One day past the base plus 01:00 makes 24 + 1 = 25 hours, which the report shows as
        ' ResourceQty 25.
        Add(s, "MOOperation", "IDMOORDER=2", "IDMRWORKCENTRE=2", "EXPECTEDBEGIN=2024-06-04", "EXPECTEDEND=2024-06-05", "DURATION=1899-12-31 01:00")
        Add(s, "MOOperation", "IDMOORDER=3", "IDMRWORKCENTRE=1", "EXPECTEDBEGIN=2024-07-18", "EXPECTEDEND=2024-07-19", "DURATION=1899-12-30 01:00")
        Add(s, "MOBOM", "IDMOOPERATION=1", "IDGRARTICLE=2", "QUANTITY=4")
        Add(s, "MOBOM", "IDMOOPERATION=2", "IDGRARTICLE=2", "QUANTITY=6")
        Return s
    End Function

    <Fact>
    Public Sub MakeReport_OperationsDayHoursTotalsAndLinks()
        Dim s As SAFServer = ReportServer()
        ' 2024-06-03 to 2024-06-09 is Monday to Sunday. Grouping by work centre gives one report
        ' row for each work centre.
        Dim rep As Integer = Add(s, "MPReport", "BEGINDATE=2024-06-03", "ENDDATE=2024-06-09", "WORKCENTREGROUP=True")
        Dim cb As New TestCallback
        Assert.Equal(rep, CInt(ReturnID(Exec(s, "MPReport", "MakeReport", rep, cb))))
        Assert.Empty(cb.Messages)
        ' Order 3 lies outside the dates; hours are Duration + SetupDuration.
        Assert.Equal("IDMOOrder=1 IDMaterial=2 IDMRWorkCentre=1 MaterialQty=4 ResourceQty=3 IDMPReportRow=1" & vbLf &
                     "IDMOOrder=2 IDMaterial=2 IDMRWorkCentre=2 MaterialQty=6 ResourceQty=25 IDMPReportRow=2",
                     Lines(s, "SELECT IDMOOrder, IDMaterial, IDMRWorkCentre, MaterialQty, ResourceQty, IDMPReportRow FROM MPReportOperation ORDER BY ID"), ignoreCase:=True)
        ' Each work centre gets one day row for each of the 7 dates; 5 weekdays × 8 = 40 hours,
        ' and Saturday 2024-06-08 holds 0.
        Assert.Equal("IDMRWorkCentre=1 N=7 H=40 Sat=0" & vbLf & "IDMRWorkCentre=2 N=7 H=40 Sat=0",
                     Lines(s, "SELECT IDMRWorkCentre, COUNT(*) AS N, SUM(HourCount) AS H, SUM(CASE WHEN CDay='2024-06-08 00:00:00' THEN HourCount ELSE 0 END) AS Sat FROM MPReportDay GROUP BY IDMRWorkCentre"), ignoreCase:=True)
        ' BeginPeriod is the operation's ExpectedBegin, EndPeriod the order's ExpectedDate;
        ' ResourceTotal is the week's 40 hours; IDGRArticle stays NULL because only work centres
        ' are grouped.
        Assert.Equal("ID=1 IDGRArticle=NULL IDMRWorkCentre=1 BeginPeriod=2024-06-03 EndPeriod=2024-06-05 MaterialQty=4 ResourceQty=3 ResourceTotal=40" & vbLf &
                     "ID=2 IDGRArticle=NULL IDMRWorkCentre=2 BeginPeriod=2024-06-04 EndPeriod=2024-06-06 MaterialQty=6 ResourceQty=25 ResourceTotal=40",
                     Lines(s, "SELECT ID, IDGRArticle, IDMRWorkCentre, BeginPeriod, EndPeriod, MaterialQty, ResourceQty, ResourceTotal FROM MPReportRow ORDER BY ID"), ignoreCase:=True)

        ' A second run replaces the report's rows rather than adding to them.
        Exec(s, "MPReport", "MakeReport", rep)
        Assert.Equal("MaterialQty=4 ResourceQty=3" & vbLf & "MaterialQty=6 ResourceQty=25",
                     Lines(s, "SELECT MaterialQty, ResourceQty FROM MPReportRow ORDER BY ID"), ignoreCase:=True)

        ' The article, work-centre and end-date (DateFilter D) filters keep only order 3.
        Dim filtered As Integer = Add(s, "MPReport", "GRARTICLEIDS=1", "WORKCENTREIDS=1", "DATEFILTER=D", "BEGINDATE=2024-07-19", "ENDDATE=2024-07-19")
        Exec(s, "MPReport", "MakeReport", filtered)
        Assert.Equal("IDMOOrder=3 ResourceQty=1", Lines(s, "SELECT IDMOOrder, ResourceQty FROM MPReportOperation WHERE IDMPReport=" & filtered), ignoreCase:=True)
        ' One workday, Friday 2024-07-19, of 8 hours gives ResourceTotal 8; this report has one
        ' row, holding article 1 and work centre 1.
        Assert.Equal("IDGRArticle=1 IDMRWorkCentre=1 ResourceQty=1 ResourceTotal=8", Lines(s, "SELECT IDGRArticle, IDMRWorkCentre, ResourceQty, ResourceTotal FROM MPReportRow WHERE IDMPReport=" & filtered), ignoreCase:=True)
    End Sub

    <Fact>
    Public Sub MakeReport_PeriodGroupD_TotalsPerTerm()
        Dim s As SAFServer = ReportServer()
        ' PERIODGROUP D with grouping by article gives one row for each article and day of the
        ' order's ExpectedDate. Orders 1 and 3 share the table but fall on different days, so they
        ' stay apart.
        Dim rep As Integer = Add(s, "MPReport", "BEGINDATE=2024-06-01", "ENDDATE=2024-07-31", "PERIODGROUP=D", "GRARTICLEGROUP=True")
        Assert.Equal(rep, CInt(ReturnID(Exec(s, "MPReport", "MakeReport", rep, New TestCallback))))
        Assert.Equal("IDGRArticle=1 BeginPeriod=2024-06-05 EndPeriod=2024-06-05 ResourceQty=3 IDMOOrder=1" & vbLf &
                     "IDGRArticle=1 BeginPeriod=2024-07-20 EndPeriod=2024-07-20 ResourceQty=1 IDMOOrder=3" & vbLf &
                     "IDGRArticle=3 BeginPeriod=2024-06-06 EndPeriod=2024-06-06 ResourceQty=25 IDMOOrder=2",
                     Lines(s, "SELECT R.IDGRArticle, R.BeginPeriod, R.EndPeriod, R.ResourceQty, O.IDMOOrder FROM MPReportRow R LEFT JOIN MPReportOperation O ON O.IDMPReportRow=R.ID ORDER BY R.IDGRArticle, R.BeginPeriod"), ignoreCase:=True)
    End Sub

    <Fact>
    Public Sub MakeReport_IdentifierListNotOfNumbers_StopsWithItsMessage()
        Dim s As SAFServer = ReportServer()
        Dim rep As Integer = Add(s, "MPReport", "BEGINDATE=2024-06-01", "ENDDATE=2024-07-31")
        ' Stored straight into the table so that the report's own save does not see it; MakeReport
        ' must find it while it reads the lists.
        Sql(s, "UPDATE MPReport SET GRArticleIDs='1;DELETE FROM MOOrder' WHERE ID=" & rep)
        Dim cb As New TestCallback
        Dim r = Exec(s, "MPReport", "MakeReport", rep, cb)
        Assert.Null(ParamsValue(r.Params, "ReturnID"))
        ' The list is refused with a single message naming it, before any row is written, so
        ' MOOrder still has all 3 orders.
        Assert.Contains("Invalid identifier list: 1;DELETE FROM MOOrder", Assert.Single(cb.Messages))
        Assert.Equal(0L, Value(s, "SELECT COUNT(*) FROM MPReportOperation"))
        Assert.Equal(3L, Value(s, "SELECT COUNT(*) FROM MOOrder"))
        ' A report's ID that is not a number finds no report.
        For Each command As String In {"MakeReport", "AfterUpdate"}
            Dim p As ISAFParams = s.newISAFParams()
            ' An ID that is not a number: MakeReport reports Mes_ReportError, AfterUpdate shows
            ' nothing, and neither gives a ReturnID.
            ParamsValue(p, "ID", "1") = "R" & rep
            cb = New TestCallback
            ParamsValue(p, "CallBack") = cb
            s.CreateObject("MPReport").Execute(command, p)
            Assert.Null(ParamsValue(p, "ReturnID"))
            Assert.Equal(If(command = "MakeReport", {"Mes_ReportError"}, {}), cb.Messages.ToArray())
        Next
    End Sub

    <Fact>
    Public Sub MPReport_AfterUpdate_FillsTheCodesInTheListsOrder()
        Dim s As SAFServer = ReportServer()
        ' Codes follow the order of the IDs in each list, not the order of the IDs themselves:
        ' '2,1' gives WC2,WC1. A space after a comma is allowed, and project 9, which does not
        ' exist, is left out.
        Sql(s, "INSERT INTO MPReport (WorkCentreIDs, MaterialIDs, GRArticleIDs, GRProjectIDs) VALUES ('2,1', '2', '3, 1', '2,9,1')")
        Assert.Equal(1, CInt(ReturnID(Exec(s, "MPReport", "AfterUpdate", 1))))
        Assert.Equal("WorkCentreCodes=WC2,WC1 MaterialCodes=WOOD ArticleCodes=CHR,TBL ProjectCodes=P2,P1",
                     Lines(s, "SELECT WorkCentreCodes, MaterialCodes, ArticleCodes, ProjectCodes FROM MPReport"), ignoreCase:=True)
    End Sub

#End Region

#Region "MOFillOrder UpdateTableStruc"

    ''' <summary>option: Database/LastStrucChange (an OLE date number; 3..41099 lies inside the
    ''' window); the rows left after UpdateTableStruc with that Action.</summary>
    <Theory>
    <InlineData("41099", "Update_Table", 0)>
    <InlineData("3", "Update_Table", 0)>
    <InlineData("41100", "Update_Table", 2)>
    <InlineData("2", "Update_Table", 2)>
    <InlineData("20000", "Other", 2)>
    Public Sub MOFillOrder_UpdateTableStruc_DropsTheTableOnlyInsideTheWindow(ByVal lastChange As String, ByVal action As String, ByVal rowsLeft As Integer)
        ' Cases: the bounds 3 and 41099 drop the table (0 rows), 2 and 41100 just outside keep
        ' both rows, and an Action other than Update_Table keeps them whatever the date.
        Dim s As SAFServer = NewServer()
        Add(s, "MOFillOrder", "NAME=a")
        Add(s, "MOFillOrder", "NAME=b")
        Sql(s, "UPDATE SAFOption SET OptValue = '" & lastChange & "' WHERE Category = 'Database' AND Name = 'LastStrucChange'")
        ' Run on no record (ID 0); the Action goes in through the extra params.
        Exec(s, "MOFillOrder", "UpdateTableStruc", 0, more:="Action=" & action)
        Assert.Equal(CLng(rowsLeft), Value(s, "SELECT COUNT(*) FROM MOFillOrder"))
        ' Made again by the structure update: a new record saves.
        Add(s, "MOFillOrder", "NAME=c")
    End Sub

    <Fact>
    Public Sub Start_RecordsItsStructureChange_SoAnOldDateDropsMOFillOrderOnce()
        Dim s As SAFServer = NewServer()
        Add(s, "MOFillOrder", "NAME=a")
        Sql(s, "UPDATE SAFOption SET OptValue = '41000' WHERE Category = 'Database' AND Name = 'LastStrucChange'")
        ' A new server on the same database file: with 41000 inside the window, this first start
        ' drops MOFillOrder and row a with it.
        s = Start(s.Database.Connection.DataSource, 1)
        Add(s, "MOFillOrder", "NAME=b")
        ' The first start stored today's OLE date number as LastStrucChange, and the test expects
        ' that value to lie past 41099, so this second start keeps row b.
        s = Start(s.Database.Connection.DataSource, 1)
        Assert.Equal("NAME=b", Lines(s, "SELECT Name FROM MOFillOrder"), ignoreCase:=True)
        ' The option holds today's number as text, in the same form Date.Today.ToOADate() gives.
        Assert.Equal("OptValue=" & Date.Today.ToOADate(), Lines(s, "SELECT OptValue FROM SAFOption WHERE Category = 'Database'"), ignoreCase:=True)
    End Sub

#End Region

End Class
