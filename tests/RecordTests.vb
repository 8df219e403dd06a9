' The record jobs 1-23 (add, read, change, delete of each type) and the engine rules they rest
' on, run through the server as example/ starts it.
Public Class RecordTests

    ''' <summary>
    ''' Loads type t filtered to the single row with that ID, leaving InitObject's middle argument
    ''' at its default; when no row has the ID the object is at EOF, which Remove asserts against
    ''' before deleting.
    ''' </summary>
    Private Shared Function Open(ByVal s As SAFServer, ByVal t As String, ByVal id As Integer) As ISAFObject
        Return s.InitObject(t, , "ID=" & id)
    End Function

    ''' <summary>
    ''' With the empty default filter this counts every row of the type, which the checks after
    ''' cascading deletes use to prove that owned rows went too.
    ''' </summary>
    Private Shared Function Count(ByVal s As SAFServer, ByVal t As String, Optional ByVal filter As String = "") As Integer
        Return s.InitObject(t, , filter).Count
    End Function

    ''' <summary>Sets fields of a record and saves it as example/ does: "ID=n" or "error: text".</summary>
    Private Shared Function SetFields(ByVal s As SAFServer, ByVal t As String, ByVal id As Integer, ByVal ParamArray pairs() As String) As String
        ' Callers compare the whole returned string: a successful save of an existing record
        ' returns "ID=" with the same id, and a refusal returns "error: " followed by the object's
        ' error text.
        Return Example.Program.Save(s, Open(s, t, id), pairs)
    End Function

    ''' <summary>Adds a record as example/ does and reads every field back.</summary>
    Private Shared Function AddCheck(ByVal s As SAFServer, ByVal t As String, ByVal ParamArray pairs() As String) As Integer
        ' Children are added with the parent's new ID in their link field, so callers must add
        ' parents first.
        Dim id As Integer = TestHost.Add(s, t, pairs)
        Dim obj As ISAFObject = Open(s, t, id)
        For Each p As String In pairs
            ' The limit of 2 keeps any "=" inside the value in kv(1), and "IDMOORDER=3" splits
            ' into "IDMOORDER" and "3".
            Dim kv() As String = p.Split("="c, 2)
            ' Both sides carry the type and field name, so a failure names the record and field.
            ' Comparing through CStr means "Quantity=5" matches a numeric 5 and "WD2=True" matches
            ' a Boolean True.
            Assert.Equal(t & "." & p, t & "." & kv(0) & "=" & CStr(obj(kv(0))))
        Next
        Return id
    End Function

    ''' <summary>Deletes a record as example/ does: "" or the error text.</summary>
    Private Shared Function Remove(ByVal s As SAFServer, ByVal t As String, ByVal id As Integer) As String
        Dim obj As ISAFObject = Open(s, t, id)
        ' A missing ID fails here with the type and ID in the message, rather than showing up as a
        ' delete result.
        Assert.False(obj.EOF, t & " " & id)
        ' Success gives "", so callers assert "" for a delete and the exact text, such as
        ' "Err_RecordInUse: SDOrderRow", for a refusal.
        Return If(obj.Delete(), "", Example.Program.ErrorText(obj))
    End Function

    ''' <summary>For each (type, ID, Field=Value), leaves first: changes the field and reads it
    ''' back; then deletes each record and checks it is gone.</summary>
    Private Shared Sub ChangeAndDelete(ByVal s As SAFServer, ByVal recs() As (T As String, ID As Integer, Change As String))
        ' All changes run before any delete, so every record is still present while it is changed;
        ' deletes then follow array order, which callers arrange children before parents.
        For Each r In recs
            ' A save that does not return the record's own ID, including an error string, fails
            ' with the type shown on both sides.
            Assert.Equal(r.T & " ID=" & r.ID, r.T & " " & SetFields(s, r.T, r.ID, r.Change))
            Dim kv() As String = r.Change.Split("="c, 2)
            ' Reads the record fresh by ID, so the check sees the stored value: "Quantity=4"
            ' expects CStr of the field to be "4".
            Assert.Equal(kv(1), CStr(Open(s, r.T, r.ID)(kv(0))))
        Next
        For Each r In recs
            Assert.Equal(r.T & " ", r.T & " " & Remove(s, r.T, r.ID))
            ' Filtering on the ID proves the row itself is gone, whatever other rows of the type
            ' remain.
            Assert.Equal(0, Count(s, r.T, "ID=" & r.ID))
        Next
    End Sub

    ''' <summary>The save rules of the coded master data: a DXCode is made, also where SQL left
    ''' it NULL, and bit 256 of SYS_FLAGS is cleared, other bits kept.</summary>
    Private Shared Sub CheckCodedSave(ByVal s As SAFServer, ByVal t As String, ByVal id As Integer)
        ' Raw SQL bypasses the object layer, so the save below must make a DXCode even though none
        ' is present.
        s.Connection.ExecuteSQL("UPDATE " & t & " SET DXCODE=NULL WHERE ID=" & id)
        ' 257 is 256 + 1, so both the bit that must be cleared and one that must survive are set.
        Assert.Equal(t & " ID=" & id, t & " " & SetFields(s, t, id, "SYS_FLAGS=257"))
        Dim obj As ISAFObject = Open(s, t, id)
        ' 257 with bit 256 cleared leaves 1, so the stored value must be exactly "1".
        Assert.Equal(t & " 1", t & " " & CStr(obj("SYS_FLAGS")))
        Assert.NotEqual("", CStr(obj("DXCODE")))
    End Sub

    ''' <summary>
    ''' Inserts a user option with value '1' for user 1. Without it an MOOrder save fails with
    ''' "MOOrder - Err_DocSeriesMissing"; with it the order's IDGRDOCSERIES becomes 1.
    ''' </summary>
    Private Shared Sub SeriesOption(ByVal s As SAFServer)
        s.Connection.ExecuteSQL("INSERT INTO SAFOption (IDSAFUser, Category, Name, OptValue) VALUES (1, 'MOOrder', 'GRDocSeries', '1')")
    End Sub

    ' Jobs 1-7.
    <Fact>
    Public Sub OrderFamily_AddReadChangeDelete()
        ' With the True argument MOOrder saves are not refused for the module; NewServer() alone
        ' refuses them with Mes_ManufacturingModuleDisabled.
        Dim s As SAFServer = TestHost.NewServer(True)
        SeriesOption(s)
        Dim order As Integer = AddCheck(s, "MOOrder", "SourceDocNo=MO1", "Quantity=5")
        Dim op As Integer = AddCheck(s, "MOOperation", "IDMOORDER=" & order, "Name=Cut", "OpNo=10")
        Dim bom As Integer = AddCheck(s, "MOBOM", "IDMOOPERATION=" & op, "Quantity=4")
        Dim wo As Integer = AddCheck(s, "MOWorkOrder", "SourceDocNo=WO1", "Explanation=Rush")
        Dim done As Integer = AddCheck(s, "MOCompletion", "IDMOOPERATION=" & op, "IDMOWORKORDER=" & wo, "Quantity=2")
        Dim mat As Integer = AddCheck(s, "MOMaterial", "IDMOCOMPLETION=" & done, "Quantity=3")
        Dim fill As Integer = AddCheck(s, "MOFillOrder", "Name=Fill", "Quantity=3")
        ' Material goes before its completion, the completion before the operation and work order,
        ' and BOM before operation before order, so no delete is refused by a child still pointing
        ' at its parent.
        ChangeAndDelete(s, {("MOMaterial", mat, "Quantity=4"), ("MOCompletion", done, "Quantity=1"), ("MOWorkOrder", wo, "Explanation=Late"),
                            ("MOBOM", bom, "Quantity=6"), ("MOFillOrder", fill, "Quantity=9"), ("MOOperation", op, "Name=Bend"), ("MOOrder", order, "Quantity=7")})
    End Sub

    ' Jobs 8-11.
    <Fact>
    Public Sub ReportFamily_AddReadChangeDelete()
        Dim s As SAFServer = TestHost.NewServer()
        Dim rep As Integer = AddCheck(s, "MPReport", "PeriodName=Week", "PeriodCount=2")
        Dim row As Integer = AddCheck(s, "MPReportRow", "IDMPREPORT=" & rep, "MaterialQty=2")
        Dim op As Integer = AddCheck(s, "MPReportOperation", "IDMPREPORT=" & rep, "IDMPREPORTROW=" & row, "ResourceQty=1")
        Dim day As Integer = AddCheck(s, "MPReportDay", "IDMPREPORT=" & rep, "HourCount=8")
        ' An operation's term is a date, as MakeReport fills it.
        Assert.Equal("ID=" & op, SetFields(s, "MPReportOperation", op, "TERM=2024-06-05"))
        ' VB date literals are month/day/year, so this literal matches the ISO text saved above.
        ' CDate shows the field is read back as a date.
        Assert.Equal(#6/5/2024#, CDate(Open(s, "MPReportOperation", op)("TERM")))
        ChangeAndDelete(s, {("MPReportOperation", op, "ResourceQty=2"), ("MPReportDay", day, "HourCount=6"),
                            ("MPReportRow", row, "MaterialQty=3"), ("MPReport", rep, "PeriodCount=3")})
    End Sub

    ' Jobs 14, 15, 17, 18, 21, 22, 23.
    <Fact>
    Public Sub CapacityWorkCentreResource_AddReadChangeDelete()
        Dim s As SAFServer = TestHost.NewServer()
        Dim cap As Integer = AddCheck(s, "MRCapacity", "Code=CAP1", "Name=Standard")
        Dim capRow As Integer = AddCheck(s, "MRCapacityRow", "IDMRCAPACITY=" & cap, "WD2=True", "HourCount=8")
        Dim wc As Integer = AddCheck(s, "MRWorkCentre", "Code=WC1", "Name=Press", "IDMRCAPACITY=" & cap)
        Dim wcOp As Integer = AddCheck(s, "MRWorkCentreOp", "Code=OP1", "Name=Cut", "IDMRWORKCENTRE=" & wc)
        Dim wcTime As Integer = AddCheck(s, "MRWorkCentreTime", "Code=T1", "IDMRWORKCENTREOP=" & wcOp, "MinQuantity=1", "MaxQuantity=10")
        Dim res As Integer = AddCheck(s, "MRResource", "Code=R1", "Name=Robot", "IDMRWORKCENTRE=" & wc, "IDMRCAPACITY=" & cap)
        Dim resRow As Integer = AddCheck(s, "MRResourceRow", "IDMRRESOURCE=" & res, "WD1=True", "HourCount=4")
        ' Each coded type is checked after AddCheck has created it, since CheckCodedSave opens an
        ' existing ID.
        CheckCodedSave(s, "MRCapacity", cap)
        CheckCodedSave(s, "MRWorkCentre", wc)
        CheckCodedSave(s, "MRWorkCentreOp", wcOp)
        CheckCodedSave(s, "MRResource", res)
        ChangeAndDelete(s, {("MRResourceRow", resRow, "HourCount=5"), ("MRResource", res, "Name=Arm"), ("MRWorkCentreTime", wcTime, "MaxQuantity=20"),
                            ("MRWorkCentreOp", wcOp, "Name=Bend"), ("MRWorkCentre", wc, "Name=Lathe"), ("MRCapacityRow", capRow, "HourCount=6"), ("MRCapacity", cap, "Name=Night")})
    End Sub

    ' Jobs 12, 13, 16, 19, 20, with MRBOM's delete rule: refused while a sales row points at it,
    ' else its rows go with it.
    <Fact>
    Public Sub RouteAndBOM_AddReadChangeDelete()
        Dim s As SAFServer = TestHost.NewServer()
        ' Later fields use IDGRARTICLE=1, the ID this first article row is expected to get in a
        ' fresh database.
        s.Connection.ExecuteSQL("INSERT INTO GRArticle (Code, Name) VALUES ('A1', 'Table')")
        Dim route As Integer = AddCheck(s, "MRRoute", "Code=RT1", "Name=Main")
        Dim op As Integer = AddCheck(s, "MROperation", "IDMRROUTE=" & route, "OpNo=10", "Name=Milling")
        Dim rel As Integer = AddCheck(s, "MRRouteArtRel", "IDMRROUTE=" & route, "IDGRARTICLE=1", "Priority=1")
        Dim bom As Integer = AddCheck(s, "MRBOM", "Code=B1", "IDGRARTICLE=1", "IDMRROUTE=" & route)
        Dim bomRow As Integer = AddCheck(s, "MRBOMRow", "IDMRBOM=" & bom, "IDMROPERATION=" & op, "Quantity=4")
        CheckCodedSave(s, "MRRoute", route)
        ChangeAndDelete(s, {("MRBOMRow", bomRow, "Quantity=5"), ("MRBOM", bom, "Description=Main")})
        ' A second BOM with its own row tests the delete rule separately from the ChangeAndDelete
        ' run above.
        bom = AddCheck(s, "MRBOM", "Code=B2", "IDMRROUTE=" & route)
        AddCheck(s, "MRBOMRow", "IDMRBOM=" & bom, "Quantity=1")
        ' Any SDOrderRow holding the BOM's ID counts as a reference, so the delete below must be
        ' refused.
        s.Connection.ExecuteSQL("INSERT INTO SDOrderRow (IDMRBOM) VALUES (" & bom & ")")
        Assert.Equal("Err_RecordInUse: SDOrderRow", Remove(s, "MRBOM", bom))
        ' Removes every sales row, so nothing points at the BOM any more.
        s.Connection.ExecuteSQL("DELETE FROM SDOrderRow")
        Assert.Equal("", Remove(s, "MRBOM", bom))
        ' The first BOM's row was already deleted, so this counts all rows: zero proves the BOM's
        ' delete took its own row.
        Assert.Equal(0, Count(s, "MRBOMRow"))
        ChangeAndDelete(s, {("MRRouteArtRel", rel, "Priority=2"), ("MROperation", op, "Name=Drill"), ("MRRoute", route, "Name=Alt")})
    End Sub

    Private Shared Function Linked(ByVal obj As ISAFObject, ByVal field As String) As ISAFObject
        ' A link field's value is itself an object of the linked type, so it can be indexed by
        ' field or counted.
        Return CType(obj(field), ISAFObject)
    End Function

    <Fact>
    Public Sub LinkFields_LookUpTheParentAndCollectTheChildren()
        Dim s As SAFServer = TestHost.NewServer()
        s.Connection.ExecuteSQL("INSERT INTO GRArticle (Code, Name) VALUES ('A1', 'Table')")
        Dim cap As Integer = TestHost.Add(s, "MRCapacity", "Code=CAP1")
        Dim row As Integer = TestHost.Add(s, "MRCapacityRow", "IDMRCAPACITY=" & cap)
        TestHost.Add(s, "MRCapacityRow", "IDMRCAPACITY=" & cap)
        TestHost.Add(s, "MRCapacityRow", "IDMRCAPACITY=0")
        Dim bom As Integer = TestHost.Add(s, "MRBOM", "Code=B1", "IDGRARTICLE=1")
        Assert.Equal("CAP1", CStr(Linked(Open(s, "MRCapacityRow", row), "MRCAPACITY")("CODE")))
        Assert.Equal(2, Linked(Open(s, "MRCapacity", cap), "MRCAPACITYROW").Count)
        Assert.Equal("A1", CStr(Linked(Open(s, "MRBOM", bom), "GRARTICLE")("Code")))
    End Sub

    <Fact>
    Public Sub DottedWrite_SavesTheLinkedRecordWithUpdate()
        Dim s As SAFServer = TestHost.NewServer()
        Dim cap As Integer = TestHost.Add(s, "MRCapacity", "Code=CAP1")
        TestHost.Add(s, "MRCapacity", "Code=CAP2")
        Dim row As Integer = TestHost.Add(s, "MRCapacityRow", "IDMRCAPACITY=" & cap)
        ' The dotted name writes the linked capacity through the row, and one save stores both:
        ' the row's HourCount and the capacity's NAME.
        Assert.Equal("ID=" & row, SetFields(s, "MRCapacityRow", row, "HourCount=7", "MRCAPACITY.NAME=Night"))
        Assert.Equal("Night", CStr(Open(s, "MRCapacity", cap)("NAME")))
        Assert.Equal(7, CInt(Open(s, "MRCapacityRow", row)("HOURCOUNT")))
        ' The linked class's refusal comes back as the error text.
        Assert.Equal("error: CODE: Err_NotUnique", SetFields(s, "MRCapacityRow", row, "MRCAPACITY.CODE=CAP2"))
        ' The refused dotted write leaves the capacity's code as it was.
        Assert.Equal("CAP1", CStr(Open(s, "MRCapacity", cap)("CODE")))
    End Sub

    <Fact>
    Public Sub Delete_TakesOwnedRowsAndIsRefusedWhileARecordPointsHere()
        Dim s As SAFServer = TestHost.NewServer()
        Dim cap As Integer = TestHost.Add(s, "MRCapacity", "Code=CAP1")
        TestHost.Add(s, "MRCapacityRow", "IDMRCAPACITY=" & cap)
        Dim wc As Integer = TestHost.Add(s, "MRWorkCentre", "Code=WC1", "IDMRCAPACITY=" & cap)
        Dim wcOp As Integer = TestHost.Add(s, "MRWorkCentreOp", "Code=OP1", "IDMRWORKCENTRE=" & wc)
        TestHost.Add(s, "MRWorkCentreTime", "Code=T1", "IDMRWORKCENTREOP=" & wcOp)
        ' The work centre still points at the capacity, so the delete is refused and names the
        ' referencing type.
        Assert.Equal("Err_RecordInUse: MRWorkCentre", Remove(s, "MRCapacity", cap))
        ' The refusal also left the owned capacity row in place.
        Assert.Equal(1, Count(s, "MRCapacityRow"))
        Assert.Equal("", Remove(s, "MRWorkCentre", wc))
        ' Deleting the work centre took its operation and, through it, that operation's time row.
        Assert.Equal(0, Count(s, "MRWorkCentreOp") + Count(s, "MRWorkCentreTime"))
        Assert.Equal("", Remove(s, "MRCapacity", cap))
        ' With the referencing work centre gone, the capacity delete succeeds and takes its row.
        Assert.Equal(0, Count(s, "MRCapacityRow"))
    End Sub

    <Fact>
    Public Sub RefusedSaveOrDelete_ChangesNothing()
        Dim s As SAFServer = TestHost.NewServer()
        Dim cap As Integer = TestHost.Add(s, "MRCapacity", "Code=CAP1")
        Dim row As Integer = TestHost.Add(s, "MRCapacityRow", "IDMRCAPACITY=" & cap, "HourCount=11")
        ' The error is the linked capacity's own, and the row's HourCount change is not stored
        ' either.
        Assert.Equal("error: CodeErr_MustHaveAValue", SetFields(s, "MRCapacityRow", row, "HourCount=99", "MRCAPACITY.CODE="))
        Assert.Equal(11, CInt(Open(s, "MRCapacityRow", row)("HOURCOUNT")))
        ' The same refusal on a new row leaves the count at the one row added above.
        Assert.Equal("error: CodeErr_MustHaveAValue", Example.Program.Save(s, NewRecord(s, "MRCapacityRow"), {"IDMRCAPACITY=" & cap, "MRCAPACITY.CODE="}))
        Assert.Equal(1, Count(s, "MRCapacityRow"))
        ' The second operation of the work centre is in use: its first and that one's time stay.
        Dim wc As Integer = TestHost.Add(s, "MRWorkCentre", "Code=WC1")
        Dim first As Integer = TestHost.Add(s, "MRWorkCentreOp", "Code=OP1", "IDMRWORKCENTRE=" & wc)
        TestHost.Add(s, "MRWorkCentreTime", "Code=T1", "IDMRWORKCENTREOP=" & first)
        Dim second As Integer = TestHost.Add(s, "MRWorkCentreOp", "Code=OP2", "IDMRWORKCENTRE=" & wc)
        ' The fill order points at the second operation only, yet the whole work centre delete is
        ' refused.
        TestHost.Add(s, "MOFillOrder", "IDMRWORKCENTREOP=" & second)
        Assert.Equal("Err_RecordInUse: MOFillOrder", Remove(s, "MRWorkCentre", wc))
        ' 1 work centre + 2 operations + 1 time: nothing was removed, including the first
        ' operation and its time.
        Assert.Equal(4, Count(s, "MRWorkCentre") + Count(s, "MRWorkCentreOp") + Count(s, "MRWorkCentreTime"))
    End Sub

    <Fact>
    Public Sub UniqueCodes_AreRefused()
        Dim s As SAFServer = TestHost.NewServer()
        For Each t As String In {"MRCapacity", "MRResource", "MRRoute", "MRWorkCentre"}
            Dim id As Integer = TestHost.Add(s, t, "Code=C1")
            Dim dx As String = CStr(Open(s, t, id)("DXCODE"))
            Assert.Equal(t & " error: CODE: Err_NotUnique", t & " " & Example.Program.Save(s, NewRecord(s, t), {"Code=C1"}))
            ' A fresh Code with a copied DXCode is still refused, on DXCODE.
            Assert.Equal(t & " error: DXCODE: Err_NotUnique", t & " " & Example.Program.Save(s, NewRecord(s, t), {"Code=C2", "DXCode=" & dx}))
            ' The refused save's message is the object's own error text, before any IsValid.
            Dim dup As ISAFObject = NewRecord(s, t)
            dup("Code") = "C1"
            Assert.False(dup.Update())
            ' Calling Update directly gives the text without the "error: " prefix that
            ' Program.Save adds.
            Assert.Equal(t & " CODE: Err_NotUnique", t & " " & CStr(dup.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)))
            ' Each of the three refused saves left only the first record.
            Assert.Equal(1, Count(s, t))
        Next
        ' The unique index of the table refuses it too.
        TestHost.Add(s, "MRBOM", "Code=B1")
        ' MRBOM is not in the loop's list; here the refusal comes from the table's index, so only
        ' the prefix is asserted.
        Assert.StartsWith("error: ", Example.Program.Save(s, NewRecord(s, "MRBOM"), {"Code=B1"}))
        Assert.Equal(1, Count(s, "MRBOM"))
    End Sub

    Private Shared Function NewRecord(ByVal s As SAFServer, ByVal t As String) As ISAFObject
        ' The filter "0=1" selects no rows, so AddNew starts a blank record without loading
        ' existing data.
        Dim obj As ISAFObject = s.InitObject(t, , "0=1")
        obj.AddNew()
        Return obj
    End Function

    <Fact>
    Public Sub IsValid_RefusesARecordWithoutItsCode()
        Dim s As SAFServer = TestHost.NewServer(True)
        SeriesOption(s)
        For Each t As String In {"MRBOM", "MRCapacity", "MRResource", "MRRoute", "MRWorkCentre", "MRWorkCentreOp", "MRWorkCentreTime"}
            ' Each of the seven types refuses an empty Code on a new record, and nothing is
            ' stored.
            Assert.Equal(t & " error: CodeErr_MustHaveAValue", t & " " & Example.Program.Save(s, NewRecord(s, t), {"Code="}))
            Assert.Equal(0, Count(s, t))
        Next
        Dim cap As Integer = TestHost.Add(s, "MRCapacity", "Code=CAP1")
        Assert.Equal("error: CodeErr_MustHaveAValue", SetFields(s, "MRCapacity", cap, "Code="))
        Dim order As Integer = TestHost.Add(s, "MOOrder", "SourceDocNo=MO1")
        ' MOOrder's required field is SourceDocNo, and an existing order refuses to clear it.
        Assert.Equal("error: SourceDocNoErr_MustHaveAValue", SetFields(s, "MOOrder", order, "SourceDocNo="))
        ' The refused change left the stored value in place.
        Assert.Equal("MO1", CStr(Open(s, "MOOrder", order)("SourceDocNo")))
    End Sub

    <Fact>
    Public Sub MOOrder_SaveIsRefusedWhileBothModulesAreOff()
        Dim s As SAFServer = TestHost.NewServer()
        SeriesOption(s)
        ' With neither manufacturing module on, even a complete new order is refused before
        ' anything is stored.
        Assert.Equal("error: Mes_ManufacturingModuleDisabled", Example.Program.Save(s, NewRecord(s, "MOOrder"), {"SourceDocNo=MO1"}))
        Assert.Equal(0, Count(s, "MOOrder"))
        Dim refused As ISAFObject = NewRecord(s, "MOOrder")
        Assert.False(refused.Update())
        Assert.Equal("Mes_ManufacturingModuleDisabled", CStr(refused.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)))
        ' Turning the advanced module on is enough for the same save to succeed through
        ' TestHost.Add.
        s.Attributes(SAFServerAttributeEnum.SAF_saModuleManufacturingAdvanced) = True
        TestHost.Add(s, "MOOrder", "SourceDocNo=MO1")
    End Sub

    <Fact>
    Public Sub MOOrder_TakesItsSeriesFromTheUserOption()
        Dim s As SAFServer = TestHost.NewServer(True)
        ' The module flag is on here, but with no series option the save is refused naming the
        ' type.
        Assert.Equal("error: MOOrder - Err_DocSeriesMissing", Example.Program.Save(s, NewRecord(s, "MOOrder"), {"SourceDocNo=MO1"}))
        SeriesOption(s)
        Dim id As Integer = TestHost.Add(s, "MOOrder", "SourceDocNo=MO1")
        ' The order takes series ID 1, the OptValue inserted by SeriesOption.
        Assert.Equal(1, CInt(Open(s, "MOOrder", id)("IDGRDOCSERIES")))
    End Sub

    ''' <summary>New, changed and empty, as the classes that answer them read them: the engine's state.</summary>
    <Fact>
    Public Sub NewChangedAndEmpty_AreTheEnginesState()
        Dim s As SAFServer = TestHost.NewServer()
        Assert.True(CBool(NewRecord(s, "MOCompletion").Attributes(ISAFObjectAttributeEnum.SAFOIsNew)))
        Assert.True(CBool(NewRecord(s, "MOFillOrder").Attributes(ISAFObjectAttributeEnum.SAFOIsNew)))
        Assert.True(CBool(NewRecord(s, "MRRouteArtRel").Attributes(ISAFObjectAttributeEnum.SAFOIsNew)))
        ' With no filter and no rows in a new server, InitObject yields an empty object.
        Assert.True(CBool(s.InitObject("MRRouteArtRel").Attributes(ISAFObjectAttributeEnum.SAF_ObjectIsEmpty)))
        Dim done As ISAFObject = Open(s, "MOCompletion", TestHost.Add(s, "MOCompletion", "Quantity=2"))
        Dim fill As ISAFObject = Open(s, "MOFillOrder", TestHost.Add(s, "MOFillOrder", "Quantity=3"))
        ' Freshly opened saved records are not dirty; Or makes the check fail if either one is.
        Assert.False(CBool(done.Attributes(ISAFObjectAttributeEnum.SAFOIsDirty)) Or CBool(fill.Attributes(ISAFObjectAttributeEnum.SAFOIsDirty)))
        done("Quantity") = 1
        fill("Quantity") = 1
        ' Assigning a field marks each object dirty, and And requires both.
        Assert.True(CBool(done.Attributes(ISAFObjectAttributeEnum.SAFOIsDirty)) And CBool(fill.Attributes(ISAFObjectAttributeEnum.SAFOIsDirty)))
    End Sub

End Class
