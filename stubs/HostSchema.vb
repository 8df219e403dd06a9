' Stand-in for the host program's database: the host tables the Manufacturing module reads and
' writes, with only the columns its SQL, links and documents use.
Imports Microsoft.Data.Sqlite

Namespace Mellaria.SAF.Server

    Public Module HostSchema

        Private Const Key As String = "ID INTEGER PRIMARY KEY AUTOINCREMENT, "
        Private Const NoDate As String = " DATETIME DEFAULT '1899-12-30 00:00:00'"

        ''' <summary>Each host table as name and column list; dates are DATETIME, stored as text in the form yyyy-MM-dd HH:mm:ss.</summary>
        Private ReadOnly Tables() As String = {
            "GRDocSeries (" & Key & "IDGRDocType INTEGER DEFAULT 0, BeginPeriod" & NoDate & ", EndPeriod" & NoDate & ", BeginNum INTEGER DEFAULT 0, EndNum INTEGER DEFAULT 0, SDLastNoPrev INTEGER DEFAULT 0, SDLastNoNow INTEGER DEFAULT 0, SDLastNoNext INTEGER DEFAULT 0, DocNoBegin TEXT DEFAULT '')",
            "BRAccountingYear (" & Key & "AccYearBegin DATETIME)",
            "GRDocType (" & Key & "SAFType TEXT, DocName TEXT)",
            "SAFOption (" & Key & "IDSAFUser INTEGER, Category TEXT, Name TEXT, OptValue TEXT)",
            "SAFUser (" & Key & "Name TEXT, IDEREmployee INTEGER)",
            "GRCompany (" & Key & "Name TEXT, LocationAddr TEXT)",
            "GRArticle (" & Key & "Code TEXT, Name TEXT, ArticleType TEXT, IDGRUnit INTEGER)",
            "GRArticleCat (" & Key & "Category TEXT)",
            "GRArticleCatRel (" & Key & "IDGRArticle INTEGER, IDGRArticleCat INTEGER)",
            "GRProject (" & Key & "Code TEXT, Name TEXT)",
            "GRProjectCat (" & Key & "Category TEXT)",
            "GRProjectCatRel (" & Key & "IDGRProject INTEGER, IDGRProjectCat INTEGER)",
            "GDocument (" & Key & "IDGRProject INTEGER, IDGRCompany INTEGER, DocDate DATETIME, DealDate DATETIME, IDEREmployee INTEGER, IDSAFUser INTEGER, IDGRDocType INTEGER, IDGRDocSeries INTEGER, IDGRCurrency INTEGER, IDPartner INTEGER, PartnerName TEXT, PartnerAddr TEXT)",
            "DDStoreDRow (" & Key & "IDGDocument INTEGER, IDDoc INTEGER, SourceIDFirst INTEGER, IDFirst INTEGER, DocDate DATETIME, Name TEXT, ArticleType TEXT, IDGRArticle INTEGER, IDGRUnit INTEGER, Quantity REAL, BaseQuantity REAL, IDReceiverStore INTEGER, IDSenderStore INTEGER, IDGRCompany INTEGER)",
            "SDOrder (" & Key & "IDREF INTEGER)",
            "SDOrderRow (" & Key & "IDGRProject INTEGER, IDMRBOM INTEGER, IDMRROUTE INTEGER)",
            "EREmployee (" & Key & "Code TEXT, Name TEXT)",
            "GRUnit (" & Key & "Code TEXT, Name TEXT)",
            "DRStore (" & Key & "Code TEXT, Name TEXT)",
            "SAFDay (SAFDate DATETIME PRIMARY KEY)",
            "SAFLog (" & Key & "IDSAFUser INTEGER, Action INTEGER, SAFType TEXT, IDObject INTEGER, Text TEXT, LogDate DATETIME)",
            "SAFText (" & Key & "Name TEXT, Text TEXT)"}

        ''' <summary>Creates the host tables that are missing; SAFDay gets one row per day of 1990-2060.</summary>
        Public Sub Ensure(ByVal conn As SqliteConnection)
            For Each t As String In Tables
                SAFDatabase.RunPlain(conn, "CREATE TABLE IF NOT EXISTS " & t)
            Next
            ' One statement, so one transaction.
            SAFDatabase.RunPlain(conn, "INSERT INTO SAFDay (SAFDate) WITH RECURSIVE D(X) AS (SELECT '1990-01-01' UNION ALL SELECT date(X, '+1 day') FROM D WHERE X < '2060-12-31')" &
                " SELECT X || ' 00:00:00' FROM D WHERE NOT EXISTS (SELECT 1 FROM SAFDay)")
        End Sub

    End Module

End Namespace
