' The module's own database objects (src/Manufacturing.sql) as example/ installs them, on rows
' made by the test.
Public Class SqlTests

    <Fact>
    Public Sub View_MOWorkOrder_Operations_OneRowPerCompletionAndPerMaterial()
        ' NewServer is called without licensed, so this view is read on an unlicensed server with
        ' a fresh database file.
        Dim s As SAFServer = NewServer()
        Sql(s, "INSERT INTO GRDocSeries (IDGRDocType) VALUES (5)",
            "INSERT INTO GRArticle (Code, IDGRUnit) VALUES ('TBL', 11), ('WOOD', 12)",
            "INSERT INTO MOOrder (SourceDocNo, IDGRDocSeries) VALUES ('O1', 1)")
        ' Only operation 1 names a next operation; operation 2 leaves NEXTOPNO unset, which the
        ' view shows as NextOpNo=0.
        Add(s, "MOOperation", "IDMOORDER=1", "OPNO=10", "NEXTOPNO=20")
        Add(s, "MOOperation", "IDMOORDER=1", "OPNO=20")
        ' Completion 1 has no material rows, so it gives one view row with IDMOMaterial NULL, and
        ' its IDGRUnit 12 comes from article 2.
        Add(s, "MOCompletion", "IDMOWORKORDER=7", "IDMOOPERATION=1", "STATUS=C", "EXDOCTYPE=C", "ENDDATE=2024-06-02", "IDGRARTICLE=2", "IDDRSTORE=3", "QUANTITY=4")
        ' With no EXDOCTYPE set, this completion and its material row show an empty ExDocType.
        Add(s, "MOCompletion", "IDMOWORKORDER=8", "IDMOOPERATION=2", "STATUS=R", "ENDDATE=2024-06-03", "IDGRARTICLE=1", "IDDRSTORE=4", "QUANTITY=2")
        ' The material hangs on completion 2 and gives it a second row carrying unit 13 from the
        ' material, not unit 11 from article 1.
        Add(s, "MOMaterial", "IDMOCOMPLETION=2", "IDGRARTICLE=2", "IDDRSTORE=5", "IDGRUNIT=13", "QUANTITY=6")
        ' A material row has its completion's work order, status, ExDocType, date and operation,
        ' its own article, store, unit and quantity; a completion row its article's unit.
        Assert.Equal(
            "IDMOCompletion=1 IDMOMaterial=NULL IDMOWorkOrder=7 Status=C ExDocType=C EndDate=2024-06-02 IDGRArticle=2 IDDRStore=3 IDGRUnit=12 Quantity=4 IDMOOperation=1 IDMOOrder=1 OpNo=10 NextOpNo=20 IDGRDocSeries=1 IDGRDocType=5" & vbLf &
            "IDMOCompletion=2 IDMOMaterial=NULL IDMOWorkOrder=8 Status=R ExDocType= EndDate=2024-06-03 IDGRArticle=1 IDDRStore=4 IDGRUnit=11 Quantity=2 IDMOOperation=2 IDMOOrder=1 OpNo=20 NextOpNo=0 IDGRDocSeries=1 IDGRDocType=5" & vbLf &
            "IDMOCompletion=2 IDMOMaterial=1 IDMOWorkOrder=8 Status=R ExDocType= EndDate=2024-06-03 IDGRArticle=2 IDDRStore=5 IDGRUnit=13 Quantity=6 IDMOOperation=2 IDMOOrder=1 OpNo=20 NextOpNo=0 IDGRDocSeries=1 IDGRDocType=5",
            Lines(s, "SELECT * FROM MOWorkOrder_Operations ORDER BY IDMOCompletion, IDMOMaterial"), ignoreCase:=True)
    End Sub

    <Fact>
    Public Sub DayResource_SumsTheCalendarRowsOfTheDaysWeekdayAndDates()
        Dim s As SAFServer = NewServer()
        Add(s, "MRCapacity", "CODE=CAP", "NAME=Week")
        ' This undated row adds 8 on every Monday to Friday, which is the Mon2=8 result.
        Add(s, "MRCapacityRow", "IDMRCAPACITY=1", "WD2=True", "WD3=True", "WD4=True", "WD5=True", "WD6=True", "HOURCOUNT=8")
        ' The dated Monday row adds 2 only inside June, so 06-03 gives 8+2=10 and 07-01 gives 8.
        Add(s, "MRCapacityRow", "IDMRCAPACITY=1", "WD2=True", "HOURCOUNT=2", "BEGINDATE=2024-06-01", "ENDDATE=2024-06-30")
        Add(s, "MRCapacityRow", "IDMRCAPACITY=1", "WD7=True", "HOURCOUNT=5", "BEGINDATE=2024-07-01")
        ' The end date counts inclusively: Sunday 06-09 gets 3, and 06-16 gets 0.
        Add(s, "MRCapacityRow", "IDMRCAPACITY=1", "WD1=True", "HOURCOUNT=3", "ENDDATE=2024-06-09")
        ' This undated Saturday row gives the 1 on 06-08, before the 07-01 row starts, and 5+1=6
        ' on 07-06.
        Sql(s, "INSERT INTO MRCapacityRow (IDMRCapacity, WD7, HourCount) VALUES (1, 1, 1)")
        Add(s, "MRWorkCentre", "CODE=WC1", "NAME=Press", "IDMRCAPACITY=1")
        ' This centre has no capacity, and the call with 2 returns 0.
        Add(s, "MRWorkCentre", "CODE=WC2", "NAME=Idle")
        ' 2024-06-03 and 2024-07-01 are Mondays, 06-08 and 07-06 Saturdays, 06-09 and 06-16 Sundays.
        Assert.Equal("Mon=10 Mon2=8 Sat=1 Sat2=6 Sun=3 Sun2=0 None=0",
            Lines(s, "SELECT dbo.DayResource({ d '2024-06-03'}, 1) AS Mon, dbo.DayResource({ d '2024-07-01'}, 1) AS Mon2," &
                " dbo.DayResource({ d '2024-06-08'}, 1) AS Sat, dbo.DayResource({ d '2024-07-06'}, 1) AS Sat2," &
                " dbo.DayResource({ d '2024-06-09'}, 1) AS Sun, dbo.DayResource({ d '2024-06-16'}, 1) AS Sun2, dbo.DayResource({ d '2024-06-03'}, 2) AS None"), ignoreCase:=True)
    End Sub

End Class
