Option Compare Text
Option Explicit On

Imports System.Collections.Generic
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Aggregates manufacturing order, operation and component rows into three report tables keyed by a
''' report ID, and exposes the report record itself as a COM-visible object. Almost every interface
''' member is forwarded to an inner object that the connection supplies the first time SAFConnect is
''' set, after InitFields has described the report's columns and child links. Execute sends
''' "MakeReport" to a rebuild that empties the report's child tables and refills them with four SQL
''' statements in a fixed order. It sends "AfterUpdate" to a step that turns the stored identifier
''' lists into code lists and saves the record. Both take the report ID from the first "ID"
''' parameter and hand back the saved ID as "ReturnID". Progress and failures go to an optional
''' callback.
''' </summary>
<ComVisible(True)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("MPReport_NET.MPReport")> _
Public Class MPReport
    Implements ISAFObject

    ''' <summary>
    ''' The connection must be assigned, through the SAFConnect property, before any other member is
    ''' used, because every method either queries through it or relies on mData, which is created in
    ''' that setter.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner implementation object that holds the fields, records and navigation state; nearly
    ''' every interface member simply forwards to it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Parent object assigned by the host; it is kept only here and is distinct from mData.Parent,
    ''' which is set to this instance.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the inner object's error text from the last failed IsValid check, so that it can be
    ''' read later through Attributes(SAFErrorDescription).
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' Rebuilds the report named by the first "ID" parameter, and the sequence must stay in order:
    ''' delete the old child rows, build the filter and grouping fragments, insert operations,
    ''' insert days, insert totals, then link operations to totals. The function never assigns a
    ''' return value, so callers get Nothing; the outcome is reported through "ReturnID" and the
    ''' callback.
    ''' </summary>
    Public Function MakeReport(ByRef pParams As ISAFParams)
        Dim fInserted As Boolean
        Dim vCriteria1 As String, vCriteria2 As String, vCriteria3 As String
        Dim vCriteria4 As String, vCriteria5 As String, vCriteria6 As String
        Dim vReport As ISAFObject
        Dim vWhere As String, vDimensions As String, vGroup As String
        Dim vCallBack As ISAFCallback = Nothing
        Dim sError As String = ""
        ' Any runtime error, including an invalid identifier list raised by IDList, jumps straight
        ' to handle, which shows the error text once the report is not marked as inserted.
        On Error GoTo handle
        ' The callback is optional; every Notify and MsgBox call below is guarded so that the
        ' rebuild also runs without one.
        If pParams.Exists("CallBack") Then vCallBack = ParamsValue(pParams, "CallBack")
        If Not vCallBack Is Nothing Then vCallBack.Notify(1001, enuSAFNotifies.Analyzing, , 7)
        ' With no "ID" parameter no case matches, nothing is deleted or inserted, and control
        ' falls through to handle, which shows the generic translated error.
        Select Case ParamsCount(pParams, "ID")
            Case Is >= 1
                ' Only the first ID is used even when several are passed; a snapshot is enough
                ' because the record is only read here.
                vReport = mSAFConnect.Parent.InitObject("SELECT * FROM MPReport WHERE ID=@p0", New Object() {ParamsValue(pParams, "ID", 1)}, , , SAFRecordSetType.SAFSnapshot)
                vCriteria1 = "" : vCriteria2 = "" : vCriteria3 = "" : vCriteria4 = "" : vCriteria5 = "" : vCriteria6 = "" : vDimensions = "" : vGroup = "" : vWhere = ""
                With vReport
                    ' A missing report is not a runtime error, so sError stays empty and the
                    ' handler shows the generic translated message instead.
                    If .EOF Then GoTo handle
                    If Not vCallBack Is Nothing Then vCallBack.Notify(1001, enuSAFNotifies.Executing)
                    '' BORRAR MPReport
                    mSAFConnect.ExecuteSQL("DELETE FROM MPReportRow WHERE IDMPReport=" & .Field("ID"), SQLExecuteEnum.ieAdoExecute)
                    ' The old child rows are removed first, so running the report again replaces
                    ' its previous output instead of adding to it.
                    mSAFConnect.ExecuteSQL("DELETE FROM MPReportDay WHERE IDMPReport=" & .Field("ID"), SQLExecuteEnum.ieAdoExecute)
                    mSAFConnect.ExecuteSQL("DELETE FROM MPReportOperation WHERE IDMPReport=" & .Field("ID"), SQLExecuteEnum.ieAdoExecute)
                    If Not vCallBack Is Nothing Then vCallBack.Notify(1001, enuSAFNotifies.Executing)
                    '' FECHA - BUILD CRITERIO1
                    If .Field("DateFilter") = "D" Then
                        ' DateFilter "D" (case-insensitive under Option Compare Text) filters on
                        ' the operation's expected end; any other value filters on the order's
                        ' expected date. Each bound is added only when its date is later than the
                        ' cut-off literal, so either bound may be used alone, and the dates are
                        ' written as ODBC date escapes.
                        If CDate(.Field("BeginDate")) > #1/1/1900# Then vCriteria1 = " AND R.ExpectedEnd>={ d '" & Format(.Field("BeginDate"), "yyyy-MM-dd") & "'}"
                        If CDate(.Field("EndDate")) > #1/1/1900# Then vCriteria1 = vCriteria1 & " AND R.ExpectedEnd<={ d '" & Format(.Field("EndDate"), "yyyy-MM-dd") & "'}"
                    Else
                        ' Each fragment begins with " AND " because the operation insert ends its
                        ' WHERE clause with "1=1", so any subset of fragments, including none,
                        ' still forms valid SQL.
                        If CDate(.Field("BeginDate")) > #1/1/1900# Then vCriteria1 = " AND D.ExpectedDate>={ d '" & Format(.Field("BeginDate"), "yyyy-MM-dd") & "'}"
                        If CDate(.Field("EndDate")) > #1/1/1900# Then vCriteria1 = vCriteria1 & " AND D.ExpectedDate<={ d '" & Format(.Field("EndDate"), "yyyy-MM-dd") & "'}"
                    End If
                    '' ARTICULOS - BUILD CRITERIO2
                    If Trim(.Field("GRArticleIDs")) <> "" Then vCriteria2 = " AND D.IDGRArticle IN (" & IDList(Trim(.Field("GRArticleIDs"))) & ")"
                    ' IDList rebuilds the comma list from parsed integers; an item that does not
                    ' parse raises an error and abandons the rebuild.
                    If Trim(.Field("GRArticleCatIDs")) <> "" Then vCriteria2 = vCriteria2 & " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE D.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & IDList(Trim(.Field("GRArticleCatIDs"))) & "))"
                    ' The category text is placed in an N'...' literal with each single quote
                    ' doubled, so a name such as O'Brien is written as O''Brien.
                    If Trim(.Field("GRArticleCtgr")) <> "" Then vCriteria2 = vCriteria2 & " AND EXISTS (SELECT * FROM GRArticleCatRel X INNER JOIN GRArticleCat Y ON Y.ID=X.IDGRArticleCat WHERE D.IDGRArticle=X.IDGRArticle AND Y.Category=N'" & Replace(Trim(.Field("GRArticleCtgr")), "'", "''") & "')"
                    '' MATERIALES - BUILD CRITERIO3
                    If Trim(.Field("MaterialIDs")) <> "" Then vCriteria3 = " AND B.IDGRArticle IN (" & IDList(Trim(.Field("MaterialIDs"))) & ")"
                    ' Material filters use alias B, the component row, so they only keep operation
                    ' rows that have a matching component line.
                    If Trim(.Field("MaterialCatIDs")) <> "" Then vCriteria3 = vCriteria3 & " AND EXISTS (SELECT * FROM GRArticleCatRel REL WHERE B.IDGRArticle=REL.IDGRArticle AND REL.IDGRArticleCat IN (" & IDList(Trim(.Field("MaterialCatIDs"))) & "))"
                    If Trim(.Field("MaterialCtgr")) <> "" Then vCriteria3 = vCriteria3 & " AND EXISTS (SELECT * FROM GRArticleCatRel X INNER JOIN GRArticleCat Y ON Y.ID=X.IDGRArticleCat WHERE B.IDGRArticle=X.IDGRArticle AND Y.Category=N'" & Replace(Trim(.Field("MaterialCtgr")), "'", "''") & "')"
                    '' PROYECTOS - BUILD CRITERIO4
                    If Trim(.Field("GRProjectIDs")) <> "" Then vCriteria4 = " AND SDR.IDGRProject IN (" & IDList(Trim(.Field("GRProjectIDs"))) & ")"
                    ' The project filters reference alias SDR, which exists only when the join
                    ' built just below is added to the statement.
                    If Trim(.Field("GRProjectCatIDs")) <> "" Then vCriteria4 = vCriteria4 & " AND EXISTS (SELECT * FROM GRProjectCatRel REL WHERE SDR.IDGRProject=REL.IDGRProject AND REL.IDGRProjectCat IN (" & IDList(Trim(.Field("GRProjectCatIDs"))) & "))"
                    If Trim(.Field("GRProjectCtgr")) <> "" Then vCriteria4 = vCriteria4 & " AND EXISTS (SELECT * FROM GRProjectCatRel X INNER JOIN GRProjectCat Y ON Y.ID=X.IDGRProjectCat WHERE SDR.IDGRProject=X.IDGRProject AND Y.Category=N'" & Replace(Trim(.Field("GRProjectCtgr")), "'", "''") & "')"
                    ' vCriteria6 is appended after the component join in the operation insert; the
                    ' order-row join is added only when a project filter needs SDR, so unfiltered
                    ' reports skip it.
                    If vCriteria4 <> "" Then vCriteria6 = vCriteria6 & " INNER JOIN SDOrderRow SDR ON SDR.ID=D.IDSDOrderRow"
                    '' CENTROS DE TRABAJO - BUILD CRITERIO5
                    If Trim(.Field("WorkCentreIDs")) <> "" Then vCriteria5 = " AND R.IDMRWorkCentre IN (" & IDList(Trim(.Field("WorkCentreIDs"))) & ")"

                    '' AGRUPAR POR
                    If .Field("GRArticleGroup") Then
                        ' Three strings are built in parallel: vDimensions fills the four
                        ' dimension columns plus BeginPeriod and EndPeriod of MPReportRow, vGroup
                        ' is the GROUP BY list, and vWhere later matches each operation to its
                        ' total row. In the totals insert R is MPReportOperation, but in the
                        ' linking UPDATE R is MPReportRow and RO is MPReportOperation, which is
                        ' why vWhere pairs R with D, RO and O.
                        vDimensions = ", D.IDGRArticle"
                        vGroup = ", D.IDGRArticle"
                        vWhere = " AND D.IDGRArticle=R.IDGRArticle"
                    Else
                        ' An ungrouped dimension still needs a NULL placeholder, so the select
                        ' list always supplies four dimension values in column order.
                        vDimensions = ", NULL"
                    End If
                    If .Field("MaterialGroup") Then
                        vDimensions = vDimensions & ", R.IDMaterial"
                        vGroup = vGroup & ", R.IDMaterial"
                        vWhere = vWhere & " AND RO.IDMaterial=R.IDMaterial"
                    Else
                        vDimensions = vDimensions & ", NULL"
                    End If
                    If .Field("WorkCentreGroup") Then
                        vDimensions = vDimensions & ", R.IDMRWorkCentre"
                        vGroup = vGroup & ", R.IDMRWorkCentre"
                        vWhere = vWhere & " AND RO.IDMRWorkCentre=R.IDMRWorkCentre"
                    Else
                        vDimensions = vDimensions & ", NULL"
                    End If
                    If .Field("GRProjectGroup") Then
                        vDimensions = vDimensions & ", O.IDGRProject"
                        vGroup = vGroup & ", O.IDGRProject"
                        ' Projects compare equal when both sides are NULL, so operations with no
                        ' project still link to the total row whose project is NULL.
                        vWhere = vWhere & " AND (O.IDGRProject=R.IDGRProject OR (O.IDGRProject IS NULL AND R.IDGRProject IS NULL))"
                    Else
                        vDimensions = vDimensions & ", NULL"
                    End If
                    ' Any non-empty PeriodGroup adds the term-range match to vWhere, but only "D"
                    ' (any case) adds the term itself as both BeginPeriod and EndPeriod and groups
                    ' by it.
                    If .Field("PeriodGroup") <> "" Then
                        If .Field("PeriodGroup") = "D" Then
                            vDimensions = vDimensions & ", R.Term, R.Term"
                            vGroup = vGroup & ", R.Term"
                        End If
                        vWhere = vWhere & " AND RO.Term BETWEEN R.BeginPeriod AND R.EndPeriod"
                    End If
                    ' When no dimension is grouped and PeriodGroup is not "D", all three strings
                    ' are replaced by the full default grouping on all four dimensions; this also
                    ' drops the term-range match that a non-"D" PeriodGroup may have added.
                    If vGroup = "" Then
                        vDimensions = ", D.IDGRArticle, R.IDMaterial, R.IDMRWorkCentre, O.IDGRProject, MIN(R.ExpectedBegin), MAX(D.ExpectedDate)"
                        vGroup = "D.IDGRArticle, R.IDMaterial, R.IDMRWorkCentre, O.IDGRProject"
                        vWhere = "D.IDGRArticle=R.IDGRArticle AND RO.IDMaterial=R.IDMaterial AND RO.IDMRWorkCentre=R.IDMRWorkCentre AND (O.IDGRProject=R.IDGRProject OR (O.IDGRProject IS NULL AND R.IDGRProject IS NULL))"
                    Else
                        ' Unless the rows are grouped by term, BeginPeriod and EndPeriod come from
                        ' the earliest expected begin and the latest expected order date, which
                        ' keeps the select list at six values after the ID.
                        vDimensions = vDimensions & If(.Field("PeriodGroup") = "D", "", ", MIN(R.ExpectedBegin), MAX(D.ExpectedDate)")
                        ' Strips the leading separators, for example ", D.IDGRArticle,
                        ' R.IDMaterial" becomes "D.IDGRArticle, R.IDMaterial" and " AND
                        ' D.IDGRArticle=R.IDGRArticle" becomes "D.IDGRArticle=R.IDGRArticle";
                        ' every branch that adds to vGroup also adds to vWhere, so neither is
                        ' empty here.
                        vGroup = Mid(vGroup, 3)
                        vWhere = Mid(vWhere, 6)
                    End If

                    '' INSERTAR LAS ENTRADAS (MPReportOperation)
                    mSAFConnect.ExecuteSQL( _
                        "insert into MPReportOperation (IDMPReport, IDMOOrder, IDMaterial, IDMRWorkCentre, Term, MaterialQty, ExpectedBegin, ResourceQty)" & vbCrLf & _
                        "select " & .Field("ID") & ", D.ID, B.IDGRArticle, R.IDMRWorkCentre, D.ExpectedDate, isnull(B.Quantity,0), R.ExpectedBegin" & vbCrLf & _
                        " , (datediff(mi,cast(-2 as datetime),case R.Duration when { d '1899-12-30'} then -2 else R.Duration end) + datediff(mi,cast(-2 as datetime),case R.SetupDuration when { d '1899-12-30'} then -2 else R.SetupDuration end))/60.0" & vbCrLf & _
                        "from MOOrder D with (nolock)" & vbCrLf & _
                        " inner join MOOperation R with (nolock) on D.ID=R.IDMOOrder" & vbCrLf & _
                        " left join MROperation O with (nolock) on O.ID=R.IDMROperation" & vbCrLf & _
                        " left join MOBOM B with (nolock) on R.ID=B.IDMOOperation" & vCriteria6 & vbCrLf & _
                        "where 1=1" & _
                            vCriteria1 & vCriteria2 & vCriteria4 & vCriteria3 & vCriteria5, SQLExecuteEnum.ieAdoCommandNoWait)
                    ' The statement above writes one operation row for each order, operation and
                    ' component line; the left join keeps operations without components, with a
                    ' NULL material and a quantity of 0. ResourceQty measures Duration and
                    ' SetupDuration in minutes from the same base that a zero-date duration is
                    ' mapped to, so such a duration counts as 0; for example 90 and 30 minutes
                    ' give (90+30)/60.0 = 2.0 hours.
                    If Not vCallBack Is Nothing Then vCallBack.Notify(1001, enuSAFNotifies.Executing)
                    '' INSERTAR LOS DÍAS
                    If CDate(.Field("BeginDate")) > #12/30/1899# AndAlso CDate(.Field("EndDate")) > #12/30/1899# Then
                        ' Runs only when both report dates are later than the cut-off literal. It
                        ' writes one row for each calendar day between BeginDate and EndDate for
                        ' every work centre present in the new operation rows, so it must follow
                        ' the operation insert and precede the totals, whose ResourceTotal sums
                        ' these hours.
                        mSAFConnect.ExecuteSQL( _
                        "INSERT INTO MPReportDay(IDMPReport, IDMRWorkCentre, CDay, HourCount)" & vbCrLf & _
                        "SELECT " & .Field("ID") & ", W.IDMRWorkCentre, D.SAFDate, dbo.DayResource(D.SAFDate,W.IDMRWorkCentre)" & vbCrLf & _
                        "FROM MPReport P" & vbCrLf & _
                        " INNER JOIN SAFDay D ON D.SAFDate BETWEEN P.BeginDate AND P.EndDate" & vbCrLf & _
                        " INNER JOIN (select IDMPReport, IDMRWorkCentre" & vbCrLf & _
                        " from MPReportOperation with (nolock)" & vbCrLf & _
                        " group by IDMPReport, IDMRWorkCentre) W ON P.ID=W.IDMPReport" & vbCrLf & _
                        "WHERE P.ID=" & .Field("ID"), SQLExecuteEnum.ieAdoCommandNoWait)
                    End If
                    ' The next statement groups the operation rows by vGroup and inserts the total
                    ' rows, setting MaterialBalance to 0 and rounding ResourceQty to one decimal.
                    ' ResourceTotal is the report's total day hours, narrowed to the row's work
                    ' centre only when WorkCentreGroup is set, and 0 when no day rows exist.
                    If Not vCallBack Is Nothing Then vCallBack.Notify(1001, enuSAFNotifies.Executing)
                    '' INSERTAR LOS TOTALES (MPReportRow)
                    mSAFConnect.ExecuteSQL( _
                           "INSERT INTO MPReportRow (IDMPReport, IDGRArticle, IDMaterial, IDMRWorkCentre, IDGRProject, BeginPeriod, EndPeriod, MaterialQty, MaterialBalance, ResourceQty, ResourceTotal)" & _
                           " SELECT " & .Field("ID") & vDimensions & ", SUM(R.MaterialQty), 0, round(SUM(R.ResourceQty),1), ISNULL((SELECT SUM(X.HourCount) FROM MPReportDay X WHERE X.IDMPReport=" & .Field("ID") & If(.Field("WorkCentreGroup"), " AND R.IDMRWorkCentre=X.IDMRWorkCentre", "") & "),0)" & _
                           " FROM MPReportOperation R WITH (NOLOCK) INNER JOIN MOOrder D WITH (NOLOCK) ON D.ID=R.IDMOOrder INNER JOIN GDocument O WITH (NOLOCK) ON O.ID=D.IDSDOrder" & _
                           " WHERE R.IDMPReport=" & .Field("ID") & _
                           " GROUP BY " & vGroup, SQLExecuteEnum.ieAdoCommandNoWait)
                    ' The next statement stores each operation row's total-row ID by matching on
                    ' vWhere, so it has to run after the totals insert; operations that match no
                    ' total row keep their link unset.
                    If Not vCallBack Is Nothing Then vCallBack.Notify(1001, enuSAFNotifies.Executing)
                    '' ACTUALIZAR ENLACE RapportOperation->MPReportRow
                    mSAFConnect.ExecuteSQL( _
                        "UPDATE RO SET IDMPReportRow=R.ID" & _
                        " FROM MPReportRow R WITH (NOLOCK) INNER JOIN MPReportOperation RO ON R.IDMPReport=RO.IDMPReport" & _
                        " INNER JOIN MOOrder D WITH (NOLOCK) ON D.ID=RO.IDMOOrder" & _
                        " INNER JOIN GDocument O WITH (NOLOCK) ON O.ID=D.IDSDOrder" & _
                        " WHERE " & vWhere, SQLExecuteEnum.ieAdoCommandNoWait)
                    If Not vCallBack Is Nothing Then vCallBack.Notify(1001, enuSAFNotifies.Executing)
                    ' The report ID is passed back to the caller through the same parameter set.
                    ParamsValue(pParams, "ReturnID") = .Field("ID")
                End With
                mSAFConnect.Attributes(ISAFConnectAttributeEnum.CacheCleanEntity) = "MPReportRow"
                ' This is reached only when every statement above ran without error, and it
                ' suppresses the error message box in the handler.
                fInserted = True
        End Select
' Success also falls through to this label, so the final Executed notification is sent on every
' path.
handle:
        ' Err.Description is non-empty only when an error caused the jump, and a successful run
        ' leaves sError empty.
        If Err.Description <> "" Then sError = sError & vbCrLf & Err.Description
        ' From here on errors are ignored, so a failing callback or translation cannot keep the
        ' cleanup and the final notification from running.
        On Error Resume Next
        vReport = Nothing
        If Not vCallBack Is Nothing Then
            vCallBack.Notify(1001, enuSAFNotifies.Executing)

            If Not fInserted Then
                ' An empty sError means the run stopped without a runtime error, because there was
                ' no ID or no matching report, so a translated generic text is shown.
                If sError = "" Then
                    vCallBack.MsgBox(1001, mSAFConnect.Parent.Translate("Mes_ReportError", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage), MsgBoxStyle.Exclamation)
                Else
                    vCallBack.MsgBox(1001, sError, MsgBoxStyle.Exclamation)
                End If
            End If
            vCallBack.Notify(1001, enuSAFNotifies.Executed)
        End If
    End Function

    ''' <summary>
    ''' Turns a comma list into integers written in invariant culture, for example "12, 7 ,-3"
    ''' becomes "12,7,-3". Any item that does not parse, including an empty one from "1,,2" or a
    ''' trailing comma, raises error 5 with the whole list in the message, so only digits, signs and
    ''' commas reach the SQL text.
    ''' </summary>
    Private Function IDList(ByVal pList As String) As String
        Dim vItems As New List(Of String)
        For Each vItem As String In Split(pList, ",")
            Dim vID As Long
            If Not Long.TryParse(Trim(vItem), NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, vID) Then
                Err.Raise(5, , "Invalid identifier list: " & pList)
            End If
            vItems.Add(vID.ToString(CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", vItems)
    End Function

    ''' <summary>
    ''' Loads the report given by the first "ID" parameter as an editable dynaset, fills its code
    ''' lists and returns the ID as "ReturnID" only when the save succeeded. The function assigns no
    ''' return value.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams)
        Dim vReport As ISAFObject
        ' SAFType supplies the type name, and the ID is passed as parameter @p0 of the "ID=@p0"
        ' condition.
        vReport = mSAFConnect.Parent.InitObject(SAFType, New Object() {ParamsValue(pParams, "ID", 1)}, "ID=@p0", , SAFRecordSetType.SAFDynaset)
        If FillCodes(vReport) Then ParamsValue(pParams, "ReturnID") = vReport("ID")
        vReport = Nothing
    End Function

    ''' <summary>
    ''' Fills the code lists from the identifier lists, in the lists' order, and saves the report.
    ''' Returns True when it was saved.
    ''' </summary>
    Private Function FillCodes(ByVal pReport As ISAFObject) As Boolean
        ' With no record loaded there is nothing to fill, so no fields are written and no
        ' "ReturnID" is set.
        If pReport.EOF Then Return False
        pReport("WorkCentreCodes") = CodeList("MRWorkCentre", pReport("WorkCentreIDs"))
        pReport("MaterialCodes") = CodeList("GRArticle", pReport("MaterialIDs"))
        pReport("ArticleCodes") = CodeList("GRArticle", pReport("GRArticleIDs"))
        pReport("ProjectCodes") = CodeList("GRProject", pReport("GRProjectIDs"))
        Return pReport.Update()
    End Function

    ''' <summary>
    ''' Maps a comma list of IDs to the matching Code values of pTable, in the list's order, and
    ''' joins them with commas. IDs without a match are skipped, and a repeated ID gives a repeated
    ''' code.
    ''' </summary>
    Private Function CodeList(ByVal pTable As String, ByVal pIDs As Object) As String
        Dim vCodes As New List(Of String)
        ' Concatenating an empty string lets a missing value compare as empty; an empty list
        ' returns "" without querying the table.
        If Trim(pIDs & "") = "" Then Return ""
        ' The whole ID and Code table is loaded once, and each ID is then looked up with Find on
        ' that recordset instead of running one query per ID.
        Dim vRS As ISAFObject = mSAFConnect.Parent.InitObject("SELECT ID, Code FROM " & pTable, , , , SAFRecordSetType.SAFSnapshot)
        ' IDList validates and normalizes the stored list first, so a malformed item raises an
        ' error and only integers are placed in the Find condition.
        For Each vID As String In Split(IDList(Trim(pIDs)), ",")
            If vRS.Find("ID=" & vID) Then vCodes.Add(vRS("Code"))
        Next
        Return String.Join(",", vCodes)
    End Function

    ''' <summary>
    ''' Entry point for named commands. Under Option Compare Text the name match is
    ''' case-insensitive, and unknown names go to the inner object.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        ' When the caller passes no parameters, a new set is created, and a non-zero pID becomes
        ' the first "ID" that both report commands read.
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID <> 0 Then
                ParamsValue(params, "ID", 1) = pID
            End If
        End If
        Select Case name
            Case "AfterUpdate"
                ISAFObject_Execute = AfterUpdate(params)
            Case "MakeReport"
                ISAFObject_Execute = MakeReport(params)
            Case Else
                ' Every name other than the two report commands is handled by the inner object
                ' with the same parameters.
                ISAFObject_Execute = mData.Execute(name, params)
        End Select
    End Function

    ''' <summary>
    ''' Describes the report's columns and child links on the inner object. Clear runs first, so
    ''' calling it again replaces the definition instead of adding to it, and the query is set after
    ''' the fields.
    ''' </summary>
    Private Sub InitFields()
        Dim mField As ISAFField
        With mData.Fields
            'Establecemos la colección de Campos
            .Clear()
            ' Each field follows the same pattern: newField, configure, then Add. The same
            ' variable is reused, so a field is finished before the next one is created.
            mField = .newField
            With mField
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.Indexed) = True
                .Attributes(ISAFFieldAttributeEnum.SysField) = True
                ' ID is the only field with a primary index, and the index attributes reported
                ' through Attributes also name ID as both clustered and primary.
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SysField) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "WORKCENTREIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "WORKCENTREGROUP"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "WORKCENTRECODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "PROJECTCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "PERIODNAME"
                .FType = SAFDataType.SAFText
                ' Text fields have a fixed size of 127, and those marked NotNull also allow an
                ' empty value.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.NotNull) = True
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "PERIODGROUP"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.NotNull) = True
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "PERIODCOUNT"
                .FType = SAFDataType.SAFDecimal
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "MATERIALIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "MATERIALGROUP"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "MATERIALCTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.NotNull) = True
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "MATERIALCODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "MATERIALCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRPROJECTIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRPROJECTGROUP"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRPROJECTCTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.NotNull) = True
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRPROJECTCATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRARTICLEIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRARTICLEGROUP"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRARTICLECTGR"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.NotNull) = True
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "GRARTICLECATIDS"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "ENDDATE"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "DATEFILTER"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.NotNull) = True
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "COMPLETE"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "BEGINDATE"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "ARTICLECODES"
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDSAFUSER"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SysField) = True
                .Attributes(ISAFFieldAttributeEnum.ForeignKey) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDSDORDERROW"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SysField) = True
                .Attributes(ISAFFieldAttributeEnum.ForeignKey) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDMOORDER"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SysField) = True
                .Attributes(ISAFFieldAttributeEnum.ForeignKey) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDSAFShortCut"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SysField) = True
                .Attributes(ISAFFieldAttributeEnum.ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "IDSAFForms"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SysField) = True
                .Attributes(ISAFFieldAttributeEnum.ForeignKey) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "CurrencyMode"
                .FType = SAFDataType.SAFText
                .Size = 10
                .Attributes(ISAFFieldAttributeEnum.CanBeEmpty) = True
            End With
            .Add(mField)
            mField = .newField
            With mField
                ' The three child tables emptied and refilled by MakeReport are declared here as
                ' owned, clustered member links loaded with "IDMPREPORT=<?>".
                .Name = "MPREPORTROW"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MPREPORTROW"
                .LinkAttributes = LinkAttributeEnum.LinkClustered Or LinkAttributeEnum.LinkMembers Or LinkAttributeEnum.LinkOwned
                .LinkQuery = "IDMPREPORT=<?>"
                ' The link property pairs the child's IDMPREPORT column with this object's ID
                ' field, so each child row joins to its report by ID.
                With .LinkProperty
                    .Name = "IDMPREPORT"
                    .Value = "ID"
                End With
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "MPREPORTDAY"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MPREPORTDAY"
                .LinkAttributes = LinkAttributeEnum.LinkClustered Or LinkAttributeEnum.LinkMembers Or LinkAttributeEnum.LinkOwned
                .LinkQuery = "IDMPREPORT=<?>"
                With .LinkProperty
                    .Name = "IDMPREPORT"
                    .Value = "ID"
                End With
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "SAFUSER"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SAFUSER"
                ' The lookup links run the other way: the target's ID is matched to a foreign-key
                ' field held on this report, such as IDSAFUSER.
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSAFUSER"
                End With
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "MPREPORTOPERATION"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MPREPORTOPERATION"
                .LinkAttributes = LinkAttributeEnum.LinkClustered Or LinkAttributeEnum.LinkMembers Or LinkAttributeEnum.LinkOwned
                .LinkQuery = "IDMPREPORT=<?>"
                With .LinkProperty
                    .Name = "IDMPREPORT"
                    .Value = "ID"
                End With
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "SDORDERROW"
                .FType = SAFDataType.SAFLink
                .LinkObject = "SDORDERROW"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDSDORDERROW"
                End With
            End With
            .Add(mField)
            mField = .newField
            With mField
                .Name = "MOORDER"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MOORDER"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMOORDER"
                End With
            End With
            .Add(mField)
        End With
        ' Records are loaded from the whole MPREPORT table unless a caller later replaces the
        ' query.
        mData.Query = "SELECT * FROM MPREPORT"
    End Sub

#Region "Implementing of interface methods ISAFObject."

    '-- Methods
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            ' This name is also the type that AfterUpdate passes to InitObject when it reloads a
            ' report.
            SAFType = "MPReport"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        ISAFObject_Init = mData.Init()
    End Function

    ''' <summary>
    ''' This member and the navigation members that follow forward straight to the inner object and
    ''' return its result unchanged.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' CheckIDFields runs on the inner object before the save; if it raises an error, Update on
        ' the inner object is never called.
        SAFServFunctions.CheckIDFields(mData)
        ISAFObject_Update = mData.Update()
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate()
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ISAFObject_Delete = mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ISAFObject_Move = mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        ISAFObject_FirstRec = mData.FirstRec()
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        ISAFObject_LastRec = mData.LastRec()
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        ISAFObject_PrevRec = mData.PrevRec()
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        ISAFObject_NextRec = mData.NextRec()
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    '-- Properties
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Non-string object values are assigned directly, even when the name contains a dot;
            ' only plain values follow the dotted-path branch.
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' A name such as "SAFUSER.Name" is split at its first dot. SAF_FORCE_LINK is set
                ' on the inner object first, then the value is written to field "Name" of the
                ' linked object "SAFUSER"; with "A.B.C" the object is A and the field is "B.C".
                mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                Dim vIndex As Integer
                vIndex = InStr(1, pIndex, ".", CompareMethod.Binary)
                With CType(mData(Left(pIndex, vIndex - 1)), ISAFObject)
                    .Field(Mid(pIndex, vIndex + 1)) = Value
                End With
            Else
                mData.Field(pIndex) = Value
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            ISAFObject_Query = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim bValid As Boolean

            ' When validation fails, the inner object's error text is kept so that
            ' Attributes(SAFErrorDescription) can return it after this call.
            bValid = mData.IsValid
            If Not bValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)

                ISAFObject_IsValid = False
            Else
                ' When the inner object is valid the result is True whether or not the position is
                ' past the last record.
                If mData.EOF Then
                    ISAFObject_IsValid = True
                Else
                    ISAFObject_IsValid = bValid
                End If
            End If

        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    '-- Attributes - Update the ISAFObjectAttributeEnum enumeration in SAFTypeLibNET
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' Some attributes are answered here with fixed values, and all others are read from
            ' the inner object.
            Select Case index
                Case ISAFObjectAttributeEnum.SAF_INDEXES
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ISAFObject_Attributes = params

                Case ISAFObjectAttributeEnum.SAFRelations
                    ' A 3 by 3 array, because VB bounds of 2 give indices 0 to 2. Each row holds a
                    ' child type, its foreign-key column to this report, and the flag False.
                    Dim vRelations(2, 2)
                    vRelations(0, 0) = "MPReportRow"
                    vRelations(0, 1) = "IDMPREPORT"
                    vRelations(0, 2) = False
                    vRelations(1, 0) = "MPReportDay"
                    vRelations(1, 1) = "IDMPREPORT"
                    vRelations(1, 2) = False
                    vRelations(2, 0) = "MPReportOperation"
                    vRelations(2, 1) = "IDMPREPORT"
                    vRelations(2, 2) = False
                    ISAFObject_Attributes = vRelations
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    ISAFObject_Attributes = mErrorDescription
                ' Both values are fixed as False, whatever state the inner object is in.
                Case ISAFObjectAttributeEnum.ObjectIsModified
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.ObjectCanBeEmpty
                    ISAFObject_Attributes = False
                Case ISAFObjectAttributeEnum.CheckQueries
                    ISAFObject_Attributes = 1058

                ' Every attribute not handled above, including any set through the setter below,
                ' is read back from the inner object.
                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Every value, object or not, is stored on the inner object unchanged.
            If IsReference(Value) AndAlso Not TypeOf (Value) Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
            ' Only the first assignment creates and sets up the inner object; later assignments
            ' replace the connection stored here, and mData keeps the connection it was first
            ' given.
            mSAFConnect = Value
            If mData Is Nothing Then
                ' The inner object is wired to this instance and to the connection before
                ' InitFields runs, because InitFields builds its fields through mData.
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            ISAFObject_Parent = mParent
        End Get
        Set(ByVal Value As SAFTypeLibNET.ISAFObject)
            ' The value is only stored and is not passed on to the inner object.
            mParent = Value
        End Set
    End Property

#End Region

End Class
