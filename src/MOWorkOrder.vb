' Wraps a generic ISAFObject implementation, created from the connection, as the work order
' business object. It defines the field list, indexes and relations, forwards most interface
' members to that inner object, and adds two operations reached through Execute. AfterUpdate
' derives the order's Status from its MOCompletion rows; when the order has a series but no
' SourceDocNo, it draws the next number from a GRDocSeries counter inside a nested transaction.
' CreateWarehouseDoc collects completed operations and their predecessors in a per-user scratch
' table, creates one warehouse document per EndDate, document type and series, and writes its
' rows, then sets completions and the order to Status D. The SAFConnect property must be set
' before anything else, because that is where the inner object and its fields are created. Option
' Compare Text makes every string comparison in the VB code case-insensitive, including the Select
' Case in Execute and the DocType and Status checks.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' With ClassInterfaceType.None, COM clients see only ISAFObject, so COM callers can reach the
''' public AfterUpdate and CreateWarehouseDoc only by name through Execute. The ProgId is the name
''' under which the class is registered for creation.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject))>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("MOWorkOrder_NET.MOWorkOrder")>
Public Class MOWorkOrder
	Implements ISAFObject
	''' <summary>
	''' Connection supplied through the SAFConnect property; every SQL statement, option lookup,
	''' translation and new object in this class goes through it.
	''' </summary>
	Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object, created once from the connection; the field list, data, navigation and
    ''' most attributes live here, and the interface members forward to it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
	''' <summary>
	''' Filled by IsValid and returned through Attributes(SAFErrorDescription).
	''' </summary>
	Private mErrorDescription As String = ""

    ''' <summary>
    ''' Status is the lowest rank among the order's completions, where D ranks 4, C ranks 3, R ranks
    ''' 2 and anything else ranks 1, mapped back to a letter. For example, completions D, D and C
    ''' give 3, so C; a single completion with another status gives 1 and an empty Status. An order
    ''' with no completions also gets an empty Status through the left join. The function value is
    ''' never assigned, so callers get Nothing.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams)
        ' Any failure jumps to ErrLabel, which rolls back the numbering transaction if it is open,
        ' and ReturnID is then not set. ID 0 skips all work.
        On Error GoTo ErrLabel

1:      Dim ID As Integer = ParamsValue(pParams, "ID", "1")
        ' Marks that the nested transaction is open, so the handler knows whether to roll back.
        Dim InTrans As Boolean

2:      If ID <> 0 Then

3:          mSAFConnect.ExecuteSQL("update O" & vbCrLf &
            "set [Status]=case C.minStatus when 4 then N'D' when 3 then N'C' when 2 then N'R' else N'' end" & vbCrLf &
            "from MOWorkOrder O" & vbCrLf &
            " left join (select IDMOWorkOrder, min(case [status] when N'D' then 4 when N'C' then 3 when N'R' then 2 else 1 end) as minStatus" & vbCrLf &
            "  from MOCompletion" & vbCrLf &
            "  group by IDMOWorkOrder) C on O.ID=C.IDMOWorkOrder" & vbCrLf &
            "where O.ID=" & ID, SQLExecuteEnum.SQLInsUpdDelExec)

            ' Numbering runs only while SourceDocNo is empty and a series is set, so an order is
            ' numbered once and later saves keep its number.
            Dim oWO As ISAFObject
4:          oWO = mSAFConnect.Parent.InitObject("SELECT SourceDocNo, IDGRDocSeries, DocDate FROM MOWorkOrder WHERE ID=" & ID, "", "", "", SAFRecordSetType.SAFForwardRecordSet)
5:          If Not oWO.EOF Then
6:              Dim IDGRDocSeries As Integer = oWO("IDGRDocSeries")

7:              If CStr(oWO("SourceDocNo")) = "" And Not IDGRDocSeries = 0 Then
                    ' Forward-only read of the series before its counter is raised, so
                    ' Field(CounterField) below still holds the old counter value.
                    Dim oSeries As ISAFObject
8:                  oSeries = mSAFConnect.Parent.InitObject("SELECT BeginPeriod, EndPeriod, EndNum, SDLastNoPrev, SDLastNoNow, SDLastNoNext, DocNoBegin " &
                    "FROM GRDocSeries WHERE ID=" & IDGRDocSeries, "", "", "", SAFRecordSetType.SAFForwardRecordSet)
9:                  With oSeries
10:                     If Not .EOF Then
                            ' Fiscal bounds come from GetFiscalDates; a series BeginPeriod or
                            ' EndPeriod later than the start of 1900 replaces them, and a series
                            ' date at or before that cutoff leaves the fiscal value in place.
                            Dim Begin As Date
                            Dim Last As Date
                            ' Picks one of three counters by DocDate: a date before Begin uses
                            ' SDLastNoPrev, a date after Last uses SDLastNoNext, and a date on or
                            ' between the bounds uses SDLastNoNow, so each period numbers on its
                            ' own within one series.
                            Dim CounterField As String

11:                         GetFiscalDates(Begin, Last)

12:                         If CDate(.Field("BeginPeriod")) > #1900-1-1# Then
13:                             Begin = .Field("BeginPeriod")
14:                         End If
15:                         If CDate(.Field("EndPeriod")) > #1900-1-1# Then
16:                             Last = .Field("EndPeriod")
17:                         End If

18:                         If CDate(oWO("DocDate")) < Begin Then
19:                             CounterField = "SDLastNoPrev"
20:                         ElseIf CDate(oWO("DocDate")) > Last Then
21:                             CounterField = "SDLastNoNext"
22:                         Else
23:                             CounterField = "SDLastNoNow"
24:                         End If

25:                         mSAFConnect.BeginTrans(SAFTransactionType.SAF_transNestedTrans)
                            ' Set right after BeginTrans so a failure in either UPDATE rolls back
                            ' the counter. A counter of 0 becomes BeginNum, or 1 when BeginNum is
                            ' 0; any other counter rises by 1. The number is DocNoBegin followed
                            ' by the old counter plus 1, zero-padded to the length of EndNum while
                            ' the old counter does not exceed EndNum. For example, old counter 41
                            ' with EndNum 9999 gives 0042, and old counter 10000 gives 10001
                            ' unpadded. Quotes in DocNoBegin are doubled for the SQL literal.
                            InTrans = True

26:                         mSAFConnect.ExecuteSQL("UPDATE GRDocSeries SET " & CounterField &
                                "=case when " & CounterField & "=0 then case when BeginNum=0 then 1 else BeginNum end else " & CounterField & "+1 end " &
                                " WHERE ID=" & IDGRDocSeries, SQLExecuteEnum.SAF_sqlDefault)

27:                         mSAFConnect.ExecuteSQL("UPDATE MOWorkOrder SET SourceDocNo=N'" & Replace(CStr(.Field("DocNoBegin")), "'", "''") &
                                If(CInt(.Field(CounterField)) > CInt(.Field("EndNum")), CStr(CInt(.Field(CounterField)) + 1), Format(CInt(.Field(CounterField)) + 1, New String("0"c, Len(CStr(.Field("EndNum")))))) &
                                "' WHERE ID=" & ID, SQLExecuteEnum.sqlExecuteNoRecords)

28:                         mSAFConnect.CommitTrans()
                            ' Cleared after CommitTrans so the handler, which the success path
                            ' also reaches, does not roll back committed work.
                            InTrans = False
29:                     End If
30:                 End With
31:                 oSeries = Nothing
32:             End If
33:         End If
34:         oWO = Nothing


35:         ParamsValue(pParams, "ReturnID") = ID
        End If

' The success path reaches this label as well. Only a failure between BeginTrans and CommitTrans
' rolls back, undoing the counter increase; a Rollback error is ignored.
ErrLabel:
        On Error Resume Next
36:     If InTrans Then mSAFConnect.Rollback()
    End Function

    ''' <summary>
    ''' Reads accounting-year starts newest first: pEnd gets the newest start and pBegin the day
    ''' after the second-newest. Both keep the default date literal when the table is empty, and
    ''' pBegin keeps it when there is only one row. With both at the default and no series periods,
    ''' any later DocDate counts as after Last and uses SDLastNoNext.
    ''' </summary>
    Private Sub GetFiscalDates(ByRef pBegin As Date, ByRef pEnd As Date)
        pBegin = #1899-12-30#
        pEnd = #1899-12-30#
        With mSAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin DESC", "", "", "", SAFRecordSetType.SAFDynaset)
            If Not .EOF Then
                pEnd = .Field("AccYearBegin")
                .NextRec()
                If Not .EOF Then
                    pBegin = CDate(.Field("AccYearBegin")).AddDays(1)
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Runs for the order in ID and refuses unless its Status is C. It builds the scratch table,
    ''' checks for unfinished operations and missing stores, and creates one document per group. It
    ''' then marks completions and orders D and drops the table. Progress goes to the optional
    ''' callback. Returns True only when the whole run finishes; deliberate stops and errors leave
    ''' the function value unset and show vFailedMessage through the callback, which also stores it
    ''' as FailedMessage. ReturnID is set to the input ID on every exit.
    ''' </summary>
    Public Function CreateWarehouseDoc(ByRef pParams As ISAFParams)
        ' True when the run reaches ErrLabel on purpose, either finished or stopped with its own
        ' message, so the handler keeps that message instead of building the generic Err_CreateDoc
        ' text from the error's label and description.
        Dim vOK As Boolean
        ' Message shown at the end; empty means nothing is shown, as after a successful run or
        ' when the user declines to continue.
        Dim vFailedMessage As String = ""

        ' Optional target for progress and dialogs, taken from the CallBack parameter; every use
        ' is guarded, so the method also runs without a user interface.
        Dim vCallBack As ISAFCallback = Nothing
        On Error GoTo ErrLabel
1:      If pParams.Exists("CallBack") Then
2:          vCallBack = ParamsValue(pParams, "CallBack")
3:      End If

4:      If Not vCallBack Is Nothing Then
5:          vCallBack.Notify(1001, enuSAFNotifies.Analyzing, , 7)
6:          vCallBack.Notify(1001, enuSAFNotifies.Executing)
7:      End If

        ' Cycle counter for the chain walk. Cycle 1 holds the order's operations with Status C,
        ' and each pass i adds as cycle i+1 every operation whose NextOpNo equals the OpNo of a
        ' cycle i row in the same IDMOOrder. These predecessors are taken without a Status or work
        ' order filter, and IDMOCompletion2 keeps each row's own completion. A predecessor with
        ' ExDocType C and its successor's document type takes the successor's EndDate, and also
        ' its completion when it is a material row, so it joins the same document. Twenty passes
        ' allow at most 21 cycles.
        Dim i As Short
8:      Dim IDSAFUser As Integer = mSAFConnect.UserID
        ' Because predecessors are collected regardless of status, the count of rows whose Status
        ' is not C finds unfinished operations earlier in the chain. With a callback, the user is
        ' asked; No is the default and ends the run without a message. Without a callback, the run
        ' stops.
        Dim iMOWorkOrderID, IDDoc As Integer
        ' TableName is per user, for example tmpMOWorkOrder_7 for user 7, so runs of different
        ' users do not share a table. DocType is the GRDocType.DocName of each group. It is both
        ' the object name passed to InitObject and the branch that writes DDStoreDRow rows:
        ' DDProduction, PDReceiptD, or any other name handled as an expense.
        Dim TableName, DocType As String

9:      iMOWorkOrderID = ParamsValue(pParams, "ID", "1")

        ' Reused for several snapshots in turn. The order must first have Status C, which
        ' AfterUpdate sets when no completion ranks below C and at least one is C. The store check
        ' runs only when at least one of the four user-option stores is 0, and then fails if any
        ' scratch row has no IDDRStore. The grouping query yields one document per distinct
        ' EndDate, IDGRDocType and IDGRDocSeries. The company is the GRCompany whose ID is the
        ' numeric Owner/GRCompany option, and finding no group at all ends with
        ' Mes_MissingFinshedOp.
        Dim oDoc As ISAFObject

10:     oDoc = mSAFConnect.Parent.InitObject("select [Status] from MOWorkOrder where ID=" & iMOWorkOrderID, "", "", "", SAFRecordSetType.SAFSnapshot)
11:     If CStr(oDoc("Status")) <> "C" Then
12:         vFailedMessage = mSAFConnect.Parent.Translate("Mes_NotCompletedWorkOrder", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage)
13:         vOK = True
14:         GoTo ErrLabel
15:     End If
16:     oDoc = Nothing

17:     Dim IDDRStoreTo As Integer = mSAFConnect.GetUserOption(IDSAFUser, "PDReceiptD", "DRStore", 0)
18:     Dim IDDRStoreFrom As Integer = mSAFConnect.GetUserOption(IDSAFUser, "SDExpenseD", "DRStore", 0)
19:     Dim IDDRRecStore As Integer = mSAFConnect.GetUserOption(IDSAFUser, "DDProduction", "ReceiverStore", 0)
20:     Dim IDDRSendStore As Integer = mSAFConnect.GetUserOption(IDSAFUser, "DDProduction", "SenderStore", 0)

21:     TableName = "tmpMOWorkOrder_" & IDSAFUser

        ' A table left by an earlier run of the same user, including a run that stopped before the
        ' final drop, is removed first; errors are ignored here, so any problem surfaces at CREATE
        ' TABLE instead.
        On Error Resume Next
22:     mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TableName & "', N'U') IS NOT NULL DROP TABLE " & TableName, SQLExecuteEnum.sqlExecuteNoRecords)
        On Error GoTo ErrLabel

23:     mSAFConnect.ExecuteSQL("CREATE TABLE " & TableName & " (ID int identity, cycle int, IDMOCompletion int NULL, IDMOMaterial int NULL, IDMOWorkOrder int NULL, [Status] nvarchar(1) NULL, ExDocType nvarchar(1) NULL, EndDate datetime NULL, Quantity decimal(19, 5) NULL, IDGRArticle int NULL, IDDRStore int NULL, IDGRUnit int NULL, IDGRDocType int NULL, IDGRDocSeries int NULL, IDMOOperation int NULL, IDMOOrder int NULL, OpNo int NULL, NextOpNo int NULL, DocID int NULL, IDMOCompletion2 int NULL)", SQLExecuteEnum.SQLInsUpdDelExec)

24:     If Not vCallBack Is Nothing Then
25:         vCallBack.Notify(1001, enuSAFNotifies.Executing)
26:     End If

27:     mSAFConnect.ExecuteSQL("insert into " & TableName & " (cycle, IDMOCompletion, IDMOMaterial, IDMOWorkOrder, [Status], ExDocType, EndDate, IDGRArticle, IDDRStore, IDGRUnit, Quantity, IDGRDocType, IDGRDocSeries, IDMOOperation, IDMOOrder, OpNo, NextOpNo, IDMOCompletion2)" & vbCrLf &
        "select 1, IDMOCompletion, IDMOMaterial, IDMOWorkOrder, [Status], ExDocType, EndDate, IDGRArticle, IDDRStore, IDGRUnit, Quantity, IDGRDocType, IDGRDocSeries, IDMOOperation, IDMOOrder, OpNo, NextOpNo, IDMOCompletion" & vbCrLf &
        "from MOWorkOrder_Operations" & vbCrLf &
        "where IDMOWorkOrder=" & iMOWorkOrderID & " and [Status]=N'C'", SQLExecuteEnum.SQLInsUpdDelExec)
28:     For i = 1 To 20
29:         mSAFConnect.ExecuteSQL("insert into " & TableName & " (cycle, IDMOCompletion, EndDate, IDMOMaterial, IDMOWorkOrder, [Status], ExDocType, IDGRArticle, IDDRStore, IDGRUnit, Quantity, IDGRDocType, IDGRDocSeries, IDMOOperation, IDMOOrder, OpNo, NextOpNo, IDMOCompletion2)" & vbCrLf &
            "select " & i + 1 & vbCrLf &
            "	, case when T.IDGRDocType=O.IDGRDocType and O.ExDocType=N'C' and O.IDMOMaterial is not null then T.IDMOCompletion else O.IDMOCompletion end" & vbCrLf &
            "	, case when T.IDGRDocType=O.IDGRDocType and O.ExDocType=N'C' then T.EndDate else O.EndDate end" & vbCrLf &
            "	, O.IDMOMaterial, O.IDMOWorkOrder, O.[Status], O.ExDocType, O.IDGRArticle, O.IDDRStore, O.IDGRUnit, O.Quantity, O.IDGRDocType, O.IDGRDocSeries, O.IDMOOperation, O.IDMOOrder, O.OpNo, O.NextOpNo, O.IDMOCompletion" & vbCrLf &
            "from MOWorkOrder_Operations O" & vbCrLf &
            "	inner join (select cycle, IDMOOrder, OpNo, IDGRDocType, IDMOCompletion, EndDate from " & TableName & " group by cycle, IDMOOrder, OpNo, IDGRDocType, IDMOCompletion, EndDate) T on T.IDMOOrder=O.IDMOOrder and T.OpNo=O.NextOpNo" & vbCrLf &
            "where T.cycle=" & i, SQLExecuteEnum.SQLInterconnectionExec)
30:     Next
31:     If Not vCallBack Is Nothing Then
32:         vCallBack.Notify(1001, enuSAFNotifies.Executing)
33:     End If

34:     oDoc = mSAFConnect.Parent.InitObject("select count(*) as C from " & TableName & " where [Status]<>N'C'", "", "", "", SAFRecordSetType.SAFSnapshot)
35:     If CInt(oDoc("C")) > 0 Then
36:         If Not vCallBack Is Nothing Then
37:             If vCallBack.MsgBox(IDSAFUser, mSAFConnect.Parent.Translate("Mes_ExistsUnfinshedOp", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage), MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then
38:                 vOK = True
39:                 GoTo ErrLabel
40:             End If
41:         Else
42:             vFailedMessage = mSAFConnect.Parent.Translate("Mes_ExistsUnfinshedOp", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage)
43:             GoTo ErrLabel
44:         End If
45:     End If
46:     oDoc = Nothing

47:     If IDDRStoreTo = 0 Or IDDRStoreFrom = 0 Or IDDRRecStore = 0 Or IDDRSendStore = 0 Then
48:         oDoc = mSAFConnect.Parent.InitObject("select count(*) as C from " & TableName & " where IDDRStore is null", "", "", "", SAFRecordSetType.SAFSnapshot)
49:         If CInt(oDoc("C")) > 0 Then
50:             vFailedMessage = mSAFConnect.Parent.Translate("Err_StoreIDMissing", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage)
51:             vOK = True
52:             GoTo ErrLabel
53:         End If
54:         oDoc = Nothing
55:     End If

56:     If Not vCallBack Is Nothing Then
57:         vCallBack.Notify(1001, enuSAFNotifies.Executing)
58:     End If

59:     oDoc = mSAFConnect.Parent.InitObject("select T.EndDate, T.IDGRDocType, T.IDGRDocSeries, DT.SAFType, DT.DocName, C.ID as IDGRCompany, C.Name, C.LocationAddr" & vbCrLf &
            "from " & TableName & " T" & vbCrLf &
            " inner join GRDocType DT with (nolock) on DT.ID=T.IDGRDocType" & vbCrLf &
            " left join (select top 1 cast(OptValue as int) as ID from SAFOption with (nolock) where Category=N'Owner' and Name=N'GRCompany' and isnumeric(OptValue)=1) O on O.ID is not null" & vbCrLf &
            " left join GRCompany C with (nolock) on C.ID=O.ID" & vbCrLf &
            "group by T.EndDate, T.IDGRDocType, T.IDGRDocSeries, DT.SAFType, DT.DocName, C.ID, C.Name, C.LocationAddr", "", "", "", SAFRecordSetType.SAFSnapshot)

60:     If oDoc.EOF Then
61:         vFailedMessage = mSAFConnect.Parent.Translate("Mes_MissingFinshedOp", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage)
62:         vOK = True
63:         GoTo ErrLabel
64:     End If

        ' One new document per group, created through InitObject with the condition 0=1, which
        ' matches no rows. Logging is disabled while the document is built and enabled again
        ' before the IsValid exit and after the rows are written. If IsValid fails, the document's
        ' SAFErrorDescription is appended to Err_CreateDoc. After Update, DocID marks those
        ' scratch rows of the group that have Status C, and only these rows reach DDStoreDRow and
        ' MOCompletion.
        Dim oGDoc As ISAFObject
        ' For DDProduction, product rows (no IDMOMaterial) go in first, with IDGDocument set and
        ' SourceIDFirst as their completion. Material rows follow with IDGDocument NULL and
        ' IDFirst pointing at the product row whose SourceIDFirst equals the material's
        ' IDMOCompletion, so this insert order is required. Completions named by IDMOCompletion2
        ' that now have a row of this document then get Status D and that row's ID. The params
        ' carry the new ID and IsCreated to the document's own AfterUpdate, and a log entry is
        ' written when GetAudit returns 8.
        Dim oGD As ISAFParams

65:     While oDoc.EOF = False
66:         DocType = oDoc("DocName")

67:         oGDoc = mSAFConnect.Parent.InitObject(DocType, "", "0=1", "", SAFRecordSetType.SAFDynaset)
68:         With oGDoc
69:             .Execute("DisableLogging")

70:             .AddNew()
71:             .Field("DocDate") = oDoc("EndDate")
72:             .Field("DealDate") = oDoc("EndDate")
73:             .Field("IDEREmployee") = GetEmployeeID(mSAFConnect)
74:             .Field("IDSAFUser") = IDSAFUser
75:             .Field("IDGRDocType") = oDoc("IDGRDocType")
76:             .Field("IDGRDocSeries") = oDoc("IDGRDocSeries")

77:             .Field("IDGRCurrency") = CInt(mSAFConnect.GetOption(0, "GRCurrency", "BaseCurrency", 0))

78:             .Field("IDPartner") = oDoc("IDGRCompany")
79:             .Field("IDGRCompany") = oDoc("IDGRCompany")
80:             .Field("PartnerName") = oDoc("Name")
81:             .Field("PartnerAddr") = oDoc("LocationAddr")

82:             .Update()

83:             If Not .IsValid Then
84:                 vFailedMessage = mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage) & vbCrLf & CStr(.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription))
85:                 .Execute("EnableLogging")

86:                 vOK = True : GoTo ErrLabel
87:             End If
88:             IDDoc = .Field("ID")

89:             mSAFConnect.ExecuteSQL("update " & TableName & vbCrLf &
                " set DocID=" & IDDoc & vbCrLf &
                "where EndDate=" & SQLDate(oDoc("EndDate"), False, True) & " and [Status]=N'C'" & vbCrLf &
                " and IDGRDocType=" & CStr(oDoc("IDGRDocType")) & " and IDGRDocSeries=" & CStr(oDoc("IDGRDocSeries")), SQLExecuteEnum.SQLInsUpdDelExec)

90:             If DocType = "DDProduction" Then
91:                 mSAFConnect.ExecuteSQL("insert into DDStoreDRow (IDGDocument, IDDoc, SourceIDFirst, DocDate, Name, ArticleType, IDGRArticle, IDGRUnit, Quantity, BaseQuantity, IDReceiverStore, IDGRCompany)" & vbCrLf &
                        "select " & IDDoc & ", " & IDDoc & ", T.IDMOCompletion, T.EndDate, A.Name, A.ArticleType, A.ID, A.IDGRUnit, T.Quantity, T.Quantity, isnull(T.IDDRStore," & If(IDDRStoreTo = 0, "NULL", CStr(IDDRRecStore)) & "), D.IDGRCompany" & vbCrLf &
                        "from " & TableName & " T" & vbCrLf &
                        " inner join GRArticle A with (nolock) on A.ID=T.IDGRArticle" & vbCrLf &
                        " inner join GDocument D with (nolock) on D.ID=" & IDDoc & vbCrLf &
                        "where T.DocID=" & IDDoc & vbCrLf &
                        " and IDMOMaterial is null", SQLExecuteEnum.SQLInsUpdDelExec)
92:                 mSAFConnect.ExecuteSQL("insert into DDStoreDRow (IDGDocument, IDDoc, SourceIDFirst, IDFirst, DocDate, Name, ArticleType, IDGRArticle, IDGRUnit, Quantity, BaseQuantity, IDSenderStore, IDGRCompany)" & vbCrLf &
                        "select NULL, " & IDDoc & ", T.IDMOCompletion2, R.ID, T.EndDate, A.Name, A.ArticleType, A.ID, A.IDGRUnit, T.Quantity, T.Quantity, isnull(T.IDDRStore," & If(IDDRStoreTo = 0, "NULL", CStr(IDDRSendStore)) & "), D.IDGRCompany" & vbCrLf &
                        "from " & TableName & " T" & vbCrLf &
                        " inner join GRArticle A with (nolock) on A.ID=T.IDGRArticle" & vbCrLf &
                        " inner join GDocument D with (nolock) on D.ID=" & IDDoc & vbCrLf &
                        " inner join DDStoreDRow R with (nolock) on D.ID=R.IDGDocument" & vbCrLf &
                        "where T.DocID=" & IDDoc & " and T.IDMOMaterial is not null and R.SourceIDFirst=T.IDMOCompletion", SQLExecuteEnum.SQLInsUpdDelExec)
93:             ElseIf DocType = "PDReceiptD" Then
94:                 mSAFConnect.ExecuteSQL("insert into DDStoreDRow (IDGDocument, IDDoc, SourceIDFirst, DocDate, Name, ArticleType, IDGRArticle, IDGRUnit, Quantity, BaseQuantity, IDReceiverStore, IDGRCompany)" & vbCrLf &
                        "select " & IDDoc & ", " & IDDoc & ", T.IDMOCompletion, T.EndDate, A.Name, A.ArticleType, A.ID, A.IDGRUnit, T.Quantity, T.Quantity, isnull(T.IDDRStore," & If(IDDRStoreTo = 0, "NULL", CStr(IDDRStoreTo)) & "), D.IDGRCompany" & vbCrLf &
                        "from " & TableName & " T" & vbCrLf &
                        " inner join GRArticle A with (nolock) on A.ID=T.IDGRArticle" & vbCrLf &
                        " inner join GDocument D with (nolock) on D.ID=" & IDDoc & vbCrLf &
                        "where T.DocID=" & IDDoc, SQLExecuteEnum.SQLInsUpdDelExec)
95:             Else ' "SDExpenseD"
96:                 mSAFConnect.ExecuteSQL("insert into DDStoreDRow (IDGDocument, IDDoc, SourceIDFirst, DocDate, Name, ArticleType, IDGRArticle, IDGRUnit, Quantity, BaseQuantity, IDSenderStore, IDGRCompany)" & vbCrLf &
                        "select " & IDDoc & ", " & IDDoc & ", T.IDMOCompletion, T.EndDate, A.Name, A.ArticleType, A.ID, A.IDGRUnit, T.Quantity, T.Quantity, isnull(T.IDDRStore," & If(IDDRStoreTo = 0, "NULL", CStr(IDDRStoreFrom)) & "), D.IDGRCompany" & vbCrLf &
                        "from " & TableName & " T" & vbCrLf &
                        " inner join GRArticle A with (nolock) on A.ID=T.IDGRArticle" & vbCrLf &
                        " inner join GDocument D with (nolock) on D.ID=" & IDDoc & vbCrLf &
                        "where T.DocID=" & IDDoc, SQLExecuteEnum.SQLInsUpdDelExec)
97:             End If
98:             mSAFConnect.ExecuteSQL("update C" & vbCrLf &
                "set [Status]=N'D', IDDDStoreDRow=R.ID" & vbCrLf &
                "from " & TableName & " T inner join MOCompletion C on C.ID=T.IDMOCompletion2" & vbCrLf &
                " inner join DDStoreDRow R with (nolock) on C.ID=R.SourceIDFirst" & vbCrLf &
                "where T.DocID=" & IDDoc & " and R.IDDoc=" & IDDoc, SQLExecuteEnum.SQLInsUpdDelExec)

99:             oGD = mSAFConnect.Parent.newISAFParams()
100:            ParamsValue(oGD, "ID", "1") = IDDoc
101:            ParamsValue(oGD, "IsCreated") = True
102:            .Execute("AfterUpdate", oGD)
103:            If mSAFConnect.GetAudit(0, "Document", DocType, 0, 8) = 8 Then
104:                mSAFConnect.WriteLog(LogActionEnum.SAFLogUpdate, DocType, IDDoc, DocType & " Created ID:" & IDDoc & " from MOWorkOrder ID:" & iMOWorkOrderID)
105:            End If
106:            .Execute("EnableLogging")
107:        End With
108:        oGDoc = Nothing

109:        oDoc.NextRec()
110:    End While
111:    oDoc = Nothing

112:    If Not vCallBack Is Nothing Then
113:        vCallBack.Notify(1001, enuSAFNotifies.Executing)
114:        vCallBack.Notify(1001, enuSAFNotifies.Executing)
115:    End If

116:    mSAFConnect.ExecuteSQL("update O" & vbCrLf &
        "set [Status]=N'D'" & vbCrLf &
        "from MOWorkOrder O" & vbCrLf &
        "where O.ID in(select distinct IDMOWorkOrder from " & TableName & " X)" & vbCrLf &
        " and not exists(select * from MOCompletion C with (nolock) where O.ID=C.IDMOWorkOrder and C.[Status]<>N'D')", SQLExecuteEnum.SQLInsUpdDelExec)

117:    If Not vCallBack Is Nothing Then
118:        vCallBack.Notify(1001, enuSAFNotifies.Executing)
119:    End If

120:    If Trim(TableName) <> "" Then
121:        mSAFConnect.ExecuteSQL("IF OBJECT_ID (N'" & TableName & "', N'U') IS NOT NULL DROP TABLE " & TableName, SQLExecuteEnum.sqlExecuteNoRecords)
122:    End If

123:    CreateWarehouseDoc = True
124:    vOK = True

' Reached in three ways: the end of a full run and deliberate stops, both with vOK True, and
' runtime errors, with vOK False. Erl returns the numeric label of the failing statement, which
' appears in parentheses in the generic message, so the numbered labels must stay on their
' statements. Both Erl and Err.Description are read before On Error Resume Next, which clears the
' Err object.
ErrLabel:
125:    Dim vErl As Integer = Erl()
126:    Dim vErrDescription As String = Err.Description
        ' Errors in cleanup and in the callback calls are ignored, so the callback still gets the
        ' closing Executed notification when a message box or notification fails.
        On Error Resume Next

127:    If Not vOK Then
128:        vFailedMessage = mSAFConnect.Parent.Translate("Err_CreateDoc", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage) & " (" & vErl & ")" & vbCrLf & vErrDescription
129:    End If

130:    oGD = Nothing
131:    oDoc = Nothing

132:    ParamsValue(pParams, "ReturnID") = ParamsValue(pParams, "ID", "1")

133:    If Not vCallBack Is Nothing Then
134:        vCallBack.Notify(1001, enuSAFNotifies.Executing)
135:        If vFailedMessage <> "" Then
136:            vCallBack.MsgBox(1001, vFailedMessage, MsgBoxStyle.Information)
137:            ParamsValue(pParams, "FailedMessage", "1") = vFailedMessage
138:        End If
139:        vCallBack.Notify(1001, SAFTypeLibNET.enuSAFNotifies.Executed)
140:    End If
    End Function

    ''' <summary>
    ''' Entry point for the two custom operations; other names go to the inner object's Execute.
    ''' When no params are given, a new set is made, with pID as ID when it is nonzero. Under Option
    ''' Compare Text the names match without regard to case, so afterupdate also runs AfterUpdate.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If

        Select Case name
            Case Is = "AfterUpdate"
                Return AfterUpdate(params)
            Case Is = "CreateWarehouseDoc"
                Return CreateWarehouseDoc(params)
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Builds the field list on the inner object and sets its base query; it is called once, when
    ''' SAFConnect is first set, and Clear makes the list start empty. For each SAFLink field,
    ''' LinkQuery tests the field named by LinkProperty.Name, and LinkProperty.Value names the field
    ''' of this record that feeds it. So GRDOCSERIES goes from IDGRDOCSERIES to a series ID, while
    ''' MOCOMPLETION goes the other way, from this ID to the completions' IDMOWORKORDER. Fields
    ''' given SAFNormalIndex must also be listed under SAF_INDEXES.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()
            Dim f As ISAFField

            f = .newField()
            With f
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                ' ID is key, not null and the primary index, matching Clustered and Primary under
                ' SAF_INDEXES.
                .Attributes(ISAFFieldAttributeEnum.SAFKey) = True
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "TS"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.SAFSystem) = True
            End With
            .Add(f)

            f = .newField()
            With f
                ' Single letter written by AfterUpdate (D, C, R or empty) and set to D by
                ' CreateWarehouseDoc, which requires C before it runs.
                .Name = "STATUS"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.SAFSystem) = True
            End With
            .Add(f)

            f = .newField()
            With f
                ' Filled once by the numbering in AfterUpdate as DocNoBegin plus the padded
                ' counter; only an empty value lets that numbering run.
                .Name = "SOURCEDOCNO"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFSysLanguageDependence) = True
                .Attributes(ISAFFieldAttributeEnum.SAFSystem) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "EXPLANATION"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.SAFSystem) = True
            End With
            .Add(f)

            f = .newField()
            With f
                ' Compared with the fiscal or series period to choose which counter numbers the
                ' order.
                .Name = "DOCDATE"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.SAFSystem) = True
            End With
            .Add(f)

            f = .newField()
            With f
                ' Series used for numbering; AfterUpdate skips numbering when it is 0.
                .Name = "IDGRDOCSERIES"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "IDEREMPLOYEE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With
            .Add(f)

            f = .newField()
            With f
                ' A second employee reference; the WORKER link resolves it against EREMPLOYEE,
                ' just as the EREMPLOYEE link resolves IDEREMPLOYEE.
                .Name = "IDWORKER"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "IDMRRESOURCE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "IDMRWORKCENTRE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFNotNull) = True
                .Attributes(ISAFFieldAttributeEnum.SAFRequired) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "GRDOCSERIES"

                .FType = SAFDataType.SAFLink
                .LinkObject = "GRDOCSERIES"
                .LinkAttributes = 16384

                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRDOCSERIES"
                End With
            End With
            .Add(f)

            f = .newField()
            With f
                ' Selects the completions whose IDMOWORKORDER equals this order's ID; the same
                ' object and field pair appears under SAFRelations.
                .Name = "MOCOMPLETION"

                .FType = SAFDataType.SAFLink
                .LinkObject = "MOCOMPLETION"
                .LinkAttributes = 8195

                .LinkQuery = "IDMOWORKORDER=<?>"
                With .LinkProperty
                    .Name = "IDMOWORKORDER"
                    .Value = "ID"
                End With
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "EREMPLOYEE"

                .FType = SAFDataType.SAFLink
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = 16384

                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLOYEE"
                End With
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "WORKER"

                .FType = SAFDataType.SAFLink
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = 16384

                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDWORKER"
                End With
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "MRRESOURCE"

                .FType = SAFDataType.SAFLink
                .LinkObject = "MRRESOURCE"
                .LinkAttributes = 16384

                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMRRESOURCE"
                End With
            End With
            .Add(f)

            f = .newField()
            With f
                .Name = "MRWORKCENTRE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRWORKCENTRE"
                .LinkAttributes = 16384

                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMRWORKCENTRE"
                End With
            End With
            .Add(f)
        End With

        ' Base query over all work orders, set after the fields so the inner object has both.
        mData.Query = "SELECT * FROM MOWORKORDER"
    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "MOWorkOrder"
        End Get
    End Property

    ''' <summary>
    ''' This member and the navigation, edit and query members that follow only forward to the inner
    ''' object, so they fail until SAFConnect has been set and has created it.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Return mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to the inner object. On a write, a dotted name such as MRRESOURCE.ID is
    ''' split at the first dot: SAF_FORCE_LINK is set on the inner object, the link field before the
    ''' dot is read as an object, and the rest of the name is assigned on that object.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Strings are reference types, so they are excluded here to let a string value with a
            ' dotted name still take the link path; other objects are stored directly under the
            ' full name.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                Dim pos As Integer = InStr(1, pIndex, ".")
                Dim objLink As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                objLink.Field(Mid(pIndex, pos + 1)) = value
            Else
                mData.Field(pIndex) = value
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    ''' <summary>
    ''' A failed check keeps the last error so that Attributes(SAFErrorDescription) can return it.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            ' Once the first check passes, both remaining returns give True, so the result always
            ' equals mData.IsValid. mErrorDescription is not cleared on success, so the text of
            ' the last failure stays readable afterwards.
            Dim retVal As Boolean = mData.IsValid
            If Not retVal Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            End If
            If mData.EOF Then Return True
            Return retVal
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    ''' <summary>
    ''' SAF_INDEXES names the clustered and primary key and one index per SAFNormalIndex
    ''' field of InitFields. Keep both lists in step.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal Index As ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            Dim params As ISAFParams

            ' Indexes, relations, the error text and three fixed values are answered here; every
            ' other attribute comes from the inner object.
            Select Case Index
                Case Is = ISAFObjectAttributeEnum.SAF_INDEXES
                    params = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_MOWorkOrder_IDGRDOCSERIES", "Field_1") = "IDGRDOCSERIES"
                    ParamsValue(params, "I_MOWorkOrder_IDMRRESOURCE", "Field_1") = "IDMRRESOURCE"
                    ParamsValue(params, "I_MOWorkOrder_IDMRWORKCENTRE", "Field_1") = "IDMRWORKCENTRE"
                    Return params
                Case Is = ISAFObjectAttributeEnum.SAFRelations
                    ' A single row of three entries: the related object, its field that refers to
                    ' this order, and False.
                    Dim relations(0, 2)

                    relations(0, 0) = "MOCompletion"
                    relations(0, 1) = "IDMOWORKORDER"
                    relations(0, 2) = False
                    Return relations
                Case Is = ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                Case Is = ISAFObjectAttributeEnum.SAFDeleteReadOnly
                    Return False
                Case Is = ISAFObjectAttributeEnum.SAFSecClassField
                    Return False
                Case Is = ISAFObjectAttributeEnum.SAFStdForm
                    Return 1068
            End Select

            Return mData.Attributes(Index)
        End Get
        Set(ByVal value As Object)
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(Index) = value
            Else
                mData.Attributes(Index) = value
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = value

			' The first set, while mData is Nothing, creates the inner object, gives it this
			' wrapper as Parent and the connection, then defines the fields. Later sets replace
			' only mSAFConnect and do not pass the new connection to the inner object.
			If mData Is Nothing Then
				mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				Call InitFields
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned only; mData.Parent is set to this wrapper separately, in the SAFConnect
    ''' setter.
    ''' </summary>
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            mParent = value
        End Set
    End Property
End Class
