' Wraps a generic ISAFObject, mData, obtained from the connection, as the manufacturing-order
' business object, and forwards most interface members to it. The SAFConnect setter must run
' first: it builds mData, makes this class its parent and defines the columns and links through
' InitFields. Update checks that a manufacturing module is on and that a document series is set
' before saving. AfterUpdate then gives an unnumbered order its number from that series' counter
' inside a nested transaction. Error messages travel through mData's SAFErrorDescription attribute
' into mErrorDescription, which is what callers read back.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' COM clients see only ISAFObject members; every implementation here is Private, so the class is
''' reached through that interface and not by its own member names.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None), ProgId("MOOrder_NET.MOOrder"), ComDefaultInterface(GetType(ISAFObject))> Public Class MOOrder
    Implements ISAFObject

    ''' <summary>
    ''' Set only through the SAFConnect property; every method that translates messages, reads
    ''' options or runs SQL goes through it.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that stores the rows and fields; created on the first SAFConnect assignment and
    ''' not replaced afterwards.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; nothing else here reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Last message copied by IsValid or Update; the Attributes getter returns it in place of
    ''' mData's own attribute, and it stays until the next failure overwrites it.
    ''' </summary>
    Private mErrorDescription As String = ""


#Region "Validation"
    ''' <summary>
    ''' Checks run in order and the first failure wins: mData's own check, then the EOF shortcut,
    ''' then the SourceDocNo rule.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                ' Copy the inner message so the Attributes getter, which reads mErrorDescription,
                ' reports it.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            End If

            'if dataset is in EOF, then we return True because we already called IsValid and this routine isn't gonna add more lines to the object...
            If mData.EOF Then Return True

            'validate MOOrder here: a new order may come without a number, which AfterUpdate gives it from its series
            If Not CBool(mData.Attributes(ISAFObjectAttributeEnum.SAFOIsNew)) AndAlso (IsDBNull(mData.Field("SourceDocNo")) OrElse CStr(mData.Field("SourceDocNo")) = "") Then
                ' Translated field name and translated error are joined with no separator, so any
                ' spacing has to come from the translation texts. A null SourceDocNo and an empty
                ' one both fail; a new record passes even when empty.
                mErrorDescription = mSAFConnect.Parent.Translate("SourceDocNo", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage)
                Return False
            End If

            Return True
        End Get
    End Property
#End Region

#Region "Update"
    ''' <summary>
    ''' Both checks run before either result is acted on, so a missing series is reported even when
    ''' the module check has already failed, and its message is the one kept.
    ''' </summary>
    Private Function Update() As Boolean Implements ISAFObject.Update
        Dim varError As Boolean
        ' Uses And, not AndAlso, so both server attributes are read; the order is refused only
        ' when both modules are off. Example: basic module on and advanced off gives False And
        ' True, which is False, so no error.
        If Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAF_saModuleManufacturing)) And _
          Not CBool(mSAFConnect.Parent.Attributes(SAFServerAttributeEnum.SAF_saModuleManufacturingAdvanced)) Then

            ' Messages go to mData's attribute, and from there to mErrorDescription below. When the
            ' series check also fails, its message replaces this one.
            mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription) = mSAFConnect.Parent.Translate("Mes_ManufacturingModuleDisabled", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage)
            varError = True
        End If

        ' A series of 0 means none is chosen on the record; the user's GRDocSeries option, default
        ' 0, is the fallback.
        If CInt(mData.Field("IDGRDocSeries")) = 0 Then
            Dim varDocSeries As Integer = CInt(mSAFConnect.GetUserOption(mSAFConnect.UserID, "MOOrder", "GRDocSeries", 0, False))
            If varDocSeries = 0 Then
                mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription) = mSAFConnect.Parent.Translate("MOOrder", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage) & " - " & mSAFConnect.Parent.Translate("Err_DocSeriesMissing", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage)
                varError = True
            Else
                ' Stored on the record so AfterUpdate later finds a nonzero IDGRDocSeries and can
                ' number the order. When the module check has already failed, this value is
                ' dropped by the CancelUpdate below.
                mData.Field("IDGRDocSeries") = varDocSeries
            End If
        End If

        ' On failure mData.Update is never called, so nothing reaches the table; the pending edit
        ' is cancelled instead.
        If varError Then 'something went wrong
            mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
            ISAFObject_CancelUpdate()
            ' Marking the record not new means a later IsValid applies the SourceDocNo rule to it.
            mData.Attributes(ISAFObjectAttributeEnum.SAFOIsNew) = False
            Update = False
        Else
            ' The save result comes straight from mData.
            Update = mData.Update()
        End If
    End Function
#End Region

    ''' <summary>
    ''' Numbers a saved order only when its SourceDocNo is empty and it has a series; an order that
    ''' already has a number keeps it. Reached through Execute("AfterUpdate"), which fills the ID
    ''' param when only an ID is given.
    ''' </summary>
    Public Function AfterUpdate(ByRef pParams As ISAFParams) As Object
        ' Any error jumps to ExitSub, skipping the remaining steps. ExitSub runs on every exit and
        ' rolls back only the nested transaction left open by an error. Errors from Rollback there
        ' are ignored. No return value is assigned, so callers receive Nothing.
        On Error GoTo ExitSub
        Dim varID As Integer, varInTrans As Boolean
        ' ID is read from subkey "1", the slot Execute writes; an ID of 0 skips all work and
        ' leaves ReturnID unset.
        varID = CInt(SAFServFunctions.ParamsValue(pParams, "ID", "1"))

        If varID Then
            Dim varRS As ISAFObject, varSS As ISAFObject
            ' Reads the stored row again, so the series assigned by Update and the ExpectedDate as
            ' saved are what count.
            varRS = mSAFConnect.Parent.InitObject("SELECT SourceDocNo, IDGRDocSeries, ExpectedDate FROM MOOrder WHERE ID=" & varID, "", "", "", SAFRecordSetType.SAFForwardRecordSet)
            If Not varRS.EOF Then
                Dim varIDDocSeries As Integer = CInt(varRS.Field("IDGRDocSeries"))
                ' Both conditions are needed: an order with a number, or with no series, is left
                ' untouched, and only the Azure step and ReturnID follow.
                If CStr(varRS.Field("SourceDocNo")) = "" And varIDDocSeries <> 0 Then
                    varSS = mSAFConnect.Parent.InitObject("SELECT BeginPeriod, EndPeriod, EndNum, SDLastNoPrev, SDLastNoNow, SDLastNoNext, DocNoBegin FROM GRDocSeries WHERE ID=" & varIDDocSeries, "", "", "", SAFRecordSetType.SAFForwardRecordSet)
                    With varSS
                        Dim dDateBegin As Date, dDateEnd As Date, varCounterField As String
                        If Not .EOF Then
                            ' Fiscal dates are the default; each series period bound later than
                            ' the 1900 floor then replaces its side, so a series with its own
                            ' period ignores the accounting years.
                            GetFiscalDates(dDateBegin, dDateEnd)

                            If CDate(.Field("BeginPeriod")) > #1/1/1900# Then
                                dDateBegin = CDate(.Field("BeginPeriod"))
                            End If
                            If CDate(.Field("EndPeriod")) > #1/1/1900# Then
                                dDateEnd = CDate(.Field("EndPeriod"))
                            End If

                            ' ExpectedDate picks one of three counters: before the period uses
                            ' SDLastNoPrev, after it SDLastNoNext, and on either bound or between
                            ' them SDLastNoNow, since both comparisons are strict.
                            If CDate(varRS.Field("ExpectedDate")) < dDateBegin Then
                                varCounterField = "SDLastNoPrev"
                            ElseIf CDate(varRS.Field("ExpectedDate")) > dDateEnd Then
                                varCounterField = "SDLastNoNext"
                            Else
                                varCounterField = "SDLastNoNow"
                            End If

                            ' The nested transaction covers the counter update and the order
                            ' update together; varInTrans lets ExitSub roll both back if either
                            ' fails.
                            mSAFConnect.BeginTrans(SAFTransactionType.SAF_transNestedTrans)
                            varInTrans = True
                            ' A counter of 0 is set to BeginNum, or to 1 when BeginNum is also 0.
                            ' Any other value is incremented by one. The counter column name comes
                            ' from varCounterField, so only the three SDLastNo names chosen above ever
                            ' reach this SQL.
                            mSAFConnect.ExecuteSQL("UPDATE GRDocSeries SET " & varCounterField & "=case when " & varCounterField & "=0 then case when BeginNum=0 then 1 else BeginNum end else " & varCounterField & "+1 end WHERE ID=" & varIDDocSeries, SQLExecuteEnum.SAF_sqlDefault)
                            ' The number is DocNoBegin, with quotes doubled for the N'...'
                            ' literal, followed by varSS's counter value plus one, zero-padded to
                            ' the digit count of EndNum while that counter is not above EndNum.
                            ' Example: DocNoBegin "MO-", EndNum 9999 and a counter of 41 give
                            ' "MO-0042"; a counter of 12000 gives "MO-12001" unpadded. Format
                            ' never truncates, so a counter of 9999 still yields "MO-10000".
                            mSAFConnect.ExecuteSQL("UPDATE MOOrder SET SourceDocNo=N'" & Replace(CStr(.Field("DocNoBegin")), "'", "''") & If(CInt(.Field(varCounterField)) > CInt(.Field("EndNum")), CStr(CInt(.Field(varCounterField)) + 1), Format(CInt(.Field(varCounterField)) + 1, New String("0"c, Len(CStr(.Field("EndNum")))))) & "' WHERE ID=" & varID, SQLExecuteEnum.sqlExecuteNoRecords)
                            ' Clearing varInTrans right after the commit keeps ExitSub from
                            ' rolling back work that is already committed.
                            mSAFConnect.CommitTrans(False)
                            varInTrans = False
                        End If
                    End With
                    varSS = Nothing
                End If
            End If
            varRS = Nothing

            ' Only for the Azure database type, the stored procedure MOOrder_AfterUpdate is run
            ' with this order's ID in its first parameter slot and a second slot declared without
            ' a value.
            If mSAFConnect.DBType = DBTypeEnum.SAF_dbMicrosoftAzure Then
                On Error GoTo ExitSub
                Dim varParams As ISAFParams = mSAFConnect.Parent.newISAFParams
                SAFServFunctions.ParamsValue(varParams, "Name") = "MOOrder_AfterUpdate"
                SAFServFunctions.ParamsValue(varParams, "SPParams", "1", "Type") = 3
                SAFServFunctions.ParamsValue(varParams, "SPParams", "1", "Direction") = 1
                SAFServFunctions.ParamsValue(varParams, "SPParams", "1", "Value") = varID
                SAFServFunctions.ParamsValue(varParams, "SPParams", "2", "Type") = 3
                SAFServFunctions.ParamsValue(varParams, "SPParams", "2", "Direction") = 2
                mSAFConnect.Execute("ExecuteSP", varParams)
                If CInt(SAFServFunctions.ParamsValue(varParams, "SPParams", "2", "Value")) <> varID Then
                End If
            End If
            ' Reached only when no error jumped to ExitSub, so ReturnID is set only on success.
            SAFServFunctions.ParamsValue(pParams, "ReturnID") = varID
        End If
ExitSub:
        On Error Resume Next
        If varInTrans Then mSAFConnect.Rollback()
    End Function

#Region "Fiscal Dates Helper"
    ''' <summary>
    ''' Derives the current fiscal period from the two newest AccYearBegin values: the end is the
    ''' newest start date and the begin is the day after the previous start. Example: starts A newer
    ''' than B give a period from B plus one day through A. With one accounting year the begin keeps
    ''' its default, and with none both do, so AfterUpdate then picks SDLastNoNext for any later
    ''' ExpectedDate unless the series supplies its own bounds.
    ''' </summary>
    Private Sub GetFiscalDates(ByRef dDateBegin As Date, ByRef dDateEnd As Date)
        Dim varBR As ISAFObject
        dDateBegin = #12/30/1899# : dDateEnd = #12/30/1899#
        ' Sorted newest first, so the first row read is the latest year and NextRec steps to the
        ' one before it.
        varBR = mSAFConnect.Parent.InitObject("SELECT AccYearBegin FROM BRAccountingYear ORDER BY AccYearBegin DESC", "", "", "", SAFRecordSetType.SAFDynaset)
        With varBR
            If Not .EOF Then
                dDateEnd = CDate(.Field("AccYearBegin"))
                .NextRec()
                If Not .EOF Then
                    dDateBegin = CDate(.Field("AccYearBegin")).AddDays(1)
                End If
            End If
        End With
        varBR = Nothing
    End Sub
#End Region


#Region "General Methods"

    ''' <summary>
    ''' Name matching in Select Case is case-insensitive under Option Compare Text, so "afterupdate"
    ''' also reaches the local routine. pID is used only when no params are passed; it goes into ID
    ''' subkey "1", where AfterUpdate reads it, and a pID of 0 leaves the new params empty.
    ''' </summary>
    Private Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            If pID Then
                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
            End If
        End If

        Select Case name
            Case "AfterUpdate"
                Execute = AfterUpdate(params)
            Case Else
                ' Every other name goes to mData with pID 0, since any ID is already inside
                ' params.
                Execute = mData.Execute(name, params, 0)
        End Select
    End Function

#End Region

#Region "InitFields"
    ''' <summary>
    ''' Rebuilds mData's column list from scratch and sets its query; called from the SAFConnect
    ''' setter when mData is first created. The fields given an IndexType here must match the list
    ''' built for SAF_INDEXES in Attributes.
    ''' </summary>
    Private Sub InitFields()
        Dim varFields As ISAFFields
        Dim varField As ISAFField
        varFields = mData.Fields
        varFields.Clear()

        varField = varFields.newField

        With varField
            .Name = "ID"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAF_fdClusteredIndex) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_fdPrimaryKey) = True
            .IndexType = IndexTypeEnum.SAFPrimaryIndex
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFShort
            .Attributes(ISAFFieldAttributeEnum.SAF_fdPrimaryKey) = True
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "TYPE"
            .FType = SAFDataType.SAFText
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAF_fdSearched) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_fdNotNull) = True
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "STATUS"
            .FType = SAFDataType.SAFText
            ' One-character column, as is EXDOCTYPE below.
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAF_fdNotNull) = True
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "SOURCEDOCNO"
            .FType = SAFDataType.SAFText
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAF_fdSearched) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_fdNotNull) = True
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "QUANTITY"
            .FType = SAFDataType.SAFDouble
            .Attributes(ISAFFieldAttributeEnum.SAF_fdNotNull) = True
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "PRODUCTIONDATE"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAF_fdNotNull) = True
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "EXPECTEDDATE"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAF_fdNotNull) = True
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "EXDOCTYPE"
            .FType = SAFDataType.SAFText
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAF_fdNotNull) = True
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "DOCGUID"
            .FType = SAFDataType.SAFGUID
            .Attributes(ISAFFieldAttributeEnum.SAF_fdPrimaryKey) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "DESCRIPTION"
            .FType = SAFDataType.SAFMemo
            .Attributes(ISAFFieldAttributeEnum.SAF_fdNotNull) = True
        End With
        varFields.Add(varField)
        ''''''''''''''''''''''''''''''''
        ' Defining Integer Fields
        ''''''''''''''''''''''''''''''''
        varField = varFields.newField
        With varField
            .Name = "IDSDORDER"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAF_fdPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_fdHidden) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "IDDRSTORE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAF_fdPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_fdHidden) = True
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "IDSDORDERROW"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAF_fdPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_fdHidden) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "IDGRDOCSERIES"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAF_fdPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_fdHidden) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAF_fdPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_fdHidden) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "IDMRROUTE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAF_fdPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAF_fdHidden) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        varFields.Add(varField)

        ''''''''''''''''''''''''''''''''
        ' Defining Reference Fields
        ''''''''''''''''''''''''''''''''
        varField = varFields.newField
        ' Lookup link: LinkProperty pairs the target column IDREF with this record's IDSDORDER
        ' column; the other lookups below pair the target's ID with their own ID column the same
        ' way.
        With varField
            .Name = "SDORDER"
            .FType = SAFDataType.SAFLink
            .LinkObject = "SDORDER"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "IDREF=<?>"
            With .LinkProperty
                .Name = "IDREF"
                .Value = "IDSDORDER"
            End With
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "MOOPERATION"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MOOPERATION"
            ' Unlike the lookups, the operations link is clustered, member and owned, keyed by
            ' IDMOORDER pointing back to this order's ID; MOOperation is also the first entry in
            ' SAFRelations.
            .LinkAttributes = LinkAttributeEnum.LinkClustered Or LinkAttributeEnum.LinkMembers Or LinkAttributeEnum.LinkOwned
            .LinkQuery = "IDMOORDER=<?>"
            With .LinkProperty
                .Name = "IDMOORDER"
                .Value = "ID"
            End With
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "DRSTORE"
            .FType = SAFDataType.SAFLink
            .LinkObject = "DRSTORE"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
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
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "GRDOCSERIES"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRDOCSERIES"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRDOCSERIES"
            End With
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "GRARTICLE"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        varFields.Add(varField)

        varField = varFields.newField
        With varField
            .Name = "MRROUTE"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MRROUTE"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDMRROUTE"
            End With
        End With
        varFields.Add(varField)

        'query or filter
        mData.Query = "SELECT * FROM MOORDER"
    End Sub


#End Region

#Region " Delegate functions "

    ''' <summary>
    ''' Fixed type name, the same text used as the user-option section in Update.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "MOOrder"
        End Get
    End Property


    ''' <summary>
    ''' Delegates to mData, which by then holds the fields InitFields defined.
    ''' </summary>
    Private Function Init() As Boolean Implements ISAFObject.Init
        Init = mData.Init
    End Function


    Private Function AddNew() As Boolean Implements ISAFObject.AddNew
        AddNew = mData.AddNew
    End Function


    ''' <summary>
    ''' Also called by Update's failure path to drop the pending edit.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        ISAFObject_CancelUpdate = mData.CancelUpdate
    End Function


    Private Function Delete() As Boolean Implements ISAFObject.Delete
        Delete = mData.Delete
    End Function


    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Move = mData.Move(off, start)
    End Function


    Private Function FirstRec() As Boolean Implements ISAFObject.FirstRec
        FirstRec = mData.FirstRec
    End Function


    Private Function LastRec() As Boolean Implements ISAFObject.LastRec
        LastRec = mData.LastRec
    End Function


    Private Function PrevRec() As Boolean Implements ISAFObject.PrevRec
        PrevRec = mData.PrevRec
    End Function


    Private Function NextRec() As Boolean Implements ISAFObject.NextRec
        NextRec = mData.NextRec
    End Function


    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Count = mData.Count
        End Get
    End Property


    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function


    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Find = mData.Find(vFind, direction)
    End Function


    Private Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        ChangeStructure = mData.ChangeStructure(newFields)
    End Function


    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            LinkProperty = mData.LinkProperty
        End Get
    End Property


    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
    End Function


    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Fields = mData.Fields
        End Get
    End Property


    Private Property Item(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Item = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object values go straight to mData even for dotted names; only plain values such as
            ' strings and numbers take the dotted path.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name is split at its first dot, found with binary compare:
                ' "SDORDER.IDREF" sets IDREF on the linked object returned by the SDORDER field,
                ' after forcing mData to link. Text after the first dot is passed on whole, so any
                ' further dots are left to the linked object.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                    Dim varPos As Integer, varRS As ISAFObject
                    varPos = InStr(1, pIndex, ".", CompareMethod.Binary)
                    varRS = mData.Field(Left(pIndex, varPos - 1))
                    varRS.Field(Mid(pIndex, varPos + 1)) = Value
                Else
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property


    Private Property OrderProp() As String Implements ISAFObject.Order
        Get
            OrderProp = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property


    Private Property FilterProp() As String Implements ISAFObject.Filter
        Get
            FilterProp = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property


    Private Property QueryProp() As String Implements ISAFObject.Query
        Get
            QueryProp = mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property


    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            BOF = mData.BOF
        End Get
    End Property


    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            EOF = mData.EOF
        End Get
    End Property


    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Bookmark = mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property


    ''' <summary>
    ''' Four attributes are answered here and every other one goes to mData.
    ''' </summary>
    Private Property [Attributes](ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' Each index named here is one that InitFields gives an IndexType; adding an
                ' indexed field means adding it in both places. IDDRSTORE has none in either.
                Case ISAFObjectAttributeEnum.SAF_INDEXES
                    Dim varPar As ISAFParams
                    varPar = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(varPar, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(varPar, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(varPar, "I_MOOrder_DOCGUID", "Field_1") = "DOCGUID"
                    SAFServFunctions.ParamsValue(varPar, "I_MOOrder_IDSDORDER", "Field_1") = "IDSDORDER"
                    SAFServFunctions.ParamsValue(varPar, "I_MOOrder_IDSDORDERROW", "Field_1") = "IDSDORDERROW"
                    SAFServFunctions.ParamsValue(varPar, "I_MOOrder_IDGRDOCSERIES", "Field_1") = "IDGRDOCSERIES"
                    SAFServFunctions.ParamsValue(varPar, "I_MOOrder_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    SAFServFunctions.ParamsValue(varPar, "I_MOOrder_IDMRROUTE", "Field_1") = "IDMRROUTE"
                    Attributes = varPar

                Case ISAFObjectAttributeEnum.SAFRelations
                    ' Bounds of 2 give a 3 by 3 array: one row per related object, holding its
                    ' name, the column that refers to this order, and False.
                    Dim varRelations(2, 2)
                    varRelations(0, 0) = "MOOperation" : varRelations(0, 1) = "IDMOORDER" : varRelations(0, 2) = False
                    varRelations(1, 0) = "MPReport" : varRelations(1, 1) = "IDMOORDER" : varRelations(1, 2) = False
                    varRelations(2, 0) = "MPReportOperation" : varRelations(2, 1) = "IDMOORDER" : varRelations(2, 2) = False
                    Attributes = varRelations
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    ' Reads the local copy, not mData's attribute, so a message written through
                    ' the setter shows here only after IsValid or Update copies it.
                    Attributes = mErrorDescription


                Case ISAFObjectAttributeEnum.SAF_oaCanSubst
                    Attributes = False


                Case ISAFObjectAttributeEnum.SAF_oaCanLink
                    Attributes = False


                Case Else
                    'Delegate
                    Attributes = mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Both branches hand the value to mData unchanged, so writing one of the four
            ' attributes the getter answers locally does not change what the getter returns.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property


    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Tag = mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property


    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            SAFConnect = mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' Must be set before any other member is used. Only the first assignment creates mData
            ' and calls InitFields; a later one replaces mSAFConnect here but leaves mData holding
            ' the connection it was given first.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
