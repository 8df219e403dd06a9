' Exposes a manufacturing-operation record set to COM clients through ISAFObject by handing almost
' every call to an inner ISAFObject held in mData. The SAFConnect setter must run first: on its
' first call it obtains mData from the connection, makes this object mData's parent, passes the
' connection on, and runs InitFields to define the columns, links and base query. After that,
' navigation, editing, filtering and querying go straight to mData. Attributes answers a few keys
' itself (index layout, child relations, cached error text, grid and modify flags), IsValid keeps
' the inner error text for later reads, and Execute and dotted Field writes add small steps on top
' of the inner object.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' ClassInterfaceType.None stops a class interface from being generated, so COM clients reach the
''' object only through ISAFObject, the default interface. Every member below is a private explicit
''' implementation, so .NET callers must also cast to ISAFObject. The ProgId is the name used for
''' late-bound creation.
''' </summary>
<ComVisible(True), ProgId("MOOperation_NET.MOOperation"), ClassInterface(ClassInterfaceType.None), ComDefaultInterface(GetType(ISAFObject))> Public Class MOOperation
    Implements ISAFObject

    ''' <summary>
    ''' Set by the SAFConnect setter. Execute and the SAF_INDEXES attribute use it to create
    ''' parameter objects, so both throw a NullReferenceException if they are called before a
    ''' connection is assigned.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner object that does the real work. It stays Nothing until the first SAFConnect
    ''' assignment, so any delegating member called before then throws.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Kept only for the Parent property. It is not passed to mData, whose own parent is always
    ''' this wrapper.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Written only when IsValid finds the record invalid, and read back through the
    ''' SAFErrorDescription attribute. A later successful check leaves the previous text in place.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' When the caller gives no parameter set, one is created from the connection. Because params
    ''' is ByRef, the caller gets that new object back. A nonzero pID is stored under the name "ID"
    ''' with second key "1". For example, Execute("X", , 42) sends a fresh set holding 42 there.
    ''' When the caller does supply params, pID is not applied.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        Return mData.Execute(name, params)
    End Function
    ''' <summary>
    ''' Clears the field list and rebuilds it from scratch, then sets the base query. The SAFConnect
    ''' setter calls it once, when mData is created. Plain columns come first and link fields after
    ''' them. Each field is built with newField, configured, and then passed to Add; lField is
    ''' reused for the next field.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()
            Dim lField As ISAFField
            lField = .newField
            With lField
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeHidden) = True
                ' ID is the only field given the primary index. It is read-only and hidden, and it
                ' is the column that the "Clustered" and "Primary" entries in SAF_INDEXES name.
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Hidden, but not read-only and not mandatory, so the record can be saved without
                ' it.
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeHidden) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "STATUS"
                .FType = SAFDataType.SAFText
                ' Size 1 limits STATUS to a single character; EXDOCTYPE further down uses the same
                ' shape.
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "SHIFT"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "SETUPDURATION"
                ' SETUPDURATION, REALDURATION and DURATION are all stored with the date type, not
                ' a numeric type.
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)


            lField = .newField
            With lField
                .Name = "SAFETYLEADTIME"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "REALDURATION"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "QUANTITY"
                ' QUANTITY and LOSSPERCENTAGE use the currency type, so they hold fixed-point
                ' decimals rather than whole numbers.
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "OPNO"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
                ' Matches the I_MOOperation_OPNO entry that SAF_INDEXES reports.
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' NEXTOPNO has no index of its own here. SAF_INDEXES still lists it as the second
                ' column of a composite index after IDMOOrder.
                .Name = "NEXTOPNO"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "NAME"
                .FType = SAFDataType.SAFText
                ' The only field marked Indispensable as well as Mandatory. Its text is capped at
                ' 127 characters.
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeIndispensable) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "LOSSPERCENTAGE"
                .FType = SAFDataType.SAFCurrency
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "LEADTIME"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "EXPECTEDEND"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "EXPECTEDBEGIN"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "EXDOCTYPE"
                .FType = SAFDataType.SAFText
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "DURATION"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                .Name = "DESCRIPTION"
                ' Memo text has no Size, unlike the SAFText fields above.
                .FType = SAFDataType.SAFMemo
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeMandatory) = True
            End With
            .Add(lField)
            lField = .newField
            With lField
                ' Each hidden, internal ID* column holds the key that one of the lookup link
                ' fields below reads through its LinkProperty.Value.
                .Name = "IDSDORDER"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeHidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeInternal) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDMOORDER"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeHidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeInternal) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDMROPERATION"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeHidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeInternal) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDMRROUTE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeHidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeInternal) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDMRWORKCENTRE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeHidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeInternal) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDEREMPLOYEE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeHidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeInternal) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDGRARTICLE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeHidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeInternal) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' The only foreign-key column with no IndexType, and SAF_INDEXES also lists no
                ' index for it.
                .Name = "IDDRSTORE"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeHidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeInternal) = True
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "IDMRWORKCENTREOP"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeHidden) = True
                .Attributes(ISAFFieldAttributeEnum.ISAFFieldAttributeInternal) = True
                .IndexType = IndexTypeEnum.SAFNormalIndex
            End With
            .Add(lField)

            ' In each lookup link, LinkProperty.Name repeats the column on the left of LinkQuery
            ' and Value names a column of this record. SDORDER is the one link that matches on
            ' IDREF rather than ID.
            lField = .newField
            With lField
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
            .Add(lField)

            ' Looks up the parent order by matching its ID against this record's IDMOORDER.
            lField = .newField
            With lField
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
            .Add(lField)

            lField = .newField
            With lField
                .Name = "MROPERATION"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MROPERATION"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMROPERATION"

                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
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
            .Add(lField)

            lField = .newField
            With lField
                .Name = "MRWORKCENTRE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRWORKCENTRE"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMRWORKCENTRE"

                End With
            End With
            .Add(lField)

            ' Unlike the lookups, this link points the other way. LinkProperty.Name is the column
            ' in the child table and Value is this record's own ID, and the Clustered, Members and
            ' Owned flags are combined. The lowercase .name is the same member as .Name, because
            ' Visual Basic ignores case.
            lField = .newField
            With lField
                .name = "MOCOMPLETION"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MOCOMPLETION"
                .LinkAttributes = LinkAttributeEnum.LinkClustered Or LinkAttributeEnum.LinkMembers Or LinkAttributeEnum.LinkOwned
                .LinkQuery = "IDMOOPERATION=<?>"
                With .LinkProperty
                    .Name = "IDMOOPERATION"
                    .Value = "ID"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                ' Same child-collection shape as MOCOMPLETION. Together the two match the two rows
                ' that the SAFRelations attribute returns.
                .name = "MOBOM"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MOBOM"
                .LinkAttributes = LinkAttributeEnum.LinkClustered Or LinkAttributeEnum.LinkMembers Or LinkAttributeEnum.LinkOwned
                .LinkQuery = "IDMOOPERATION=<?>"
                With .LinkProperty
                    .Name = "IDMOOPERATION"
                    .Value = "ID"
                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
                .Name = "EREMPLOYEE"
                .FType = SAFDataType.SAFLink
                .LinkObject = "EREMPLOYEE"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDEREMPLOYEE"

                End With
            End With
            .Add(lField)

            lField = .newField
            With lField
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
            .Add(lField)

            lField = .newField
            With lField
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
            .Add(lField)

            lField = .newField
            With lField
                .Name = "MRWORKCENTREOP"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRWORKCENTREOP"
                .LinkAttributes = LinkAttributeEnum.laLookup
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMRWORKCENTREOP"

                End With
            End With
            .Add(lField)
        End With
        ' The base query is set only after the fields exist. Callers can replace it through the
        ' Query property.
        mData.Query = "SELECT * FROM MOOPERATION"
    End Sub
    ''' <summary>
    ''' A fixed type name that does not depend on the data or the connection.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "MOOperation"
        End Get
    End Property
    ''' <summary>
    ''' InitFields has already defined the columns by the time this can run, because both depend on
    ''' the SAFConnect assignment.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Return mData.Update()
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function
    ''' <summary>
    ''' The offset and the optional start position go to mData unchanged.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
    ''' <summary>
    ''' The defaults (member query on, not deep, not local) apply only when the caller omits them;
    ''' the values are then passed through as they are.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property
    ''' <summary>
    ''' The default of -1 rows and the other defaults are passed through without change.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Reads always go straight to mData. Writes may be routed to a linked object, as explained
    ''' below.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Non-string objects are assigned by reference and everything else by value through
            ' the Field setter. This keeps COM reference and value semantics apart; strings are
            ' references in .NET but values in COM.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A dotted name writes through a linked object. For "MOORDER.NAME", pos is 8, Left
                ' gives "MOORDER" and Mid gives "NAME". Only the first dot splits the name, so any
                ' further dots are left for the linked object to resolve. The dotted path is
                ' examined only for plain values, because object values take the branch above.
                If InStr(1, pIndex, ".") > 0 Then
                    ' The SAF_FORCE_LINK flag is set on mData directly, not through this wrapper's
                    ' Attributes, and it stays True after the write.
                    mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                    Dim pos = InStr(1, pIndex, ".")
                    Dim obj As ISAFObject
                    ' The text before the dot must name a field that returns an ISAFObject, such
                    ' as a link field. If it names a plain column, the conversion to ISAFObject
                    ' fails.
                    obj = mData.Field(Left(pIndex, pos - 1))
                    obj.Field(Mid(pIndex, pos + 1)) = value
                Else
                    mData.Field(pIndex) = value
                End If
            End If
        End Set
    End Property
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property
    ''' <summary>
    ''' When the inner check fails, its error text is copied into mErrorDescription before False is
    ''' returned. When the check passes, the result is True whether or not the cursor is at EOF.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim ret = mData.IsValid()
            If Not ret Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            End If
            If mData.EOF Then
                Return True
            Else
                Return ret
            End If
        End Get
    End Property
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property
    ''' <summary>
    ''' Six keys are answered here without asking mData; every other key falls through to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.SAF_INDEXES
                    ' Builds a new parameter set on every call, so it needs mSAFConnect. The first
                    ' key is the index name, and each Field_n gives the column at position n. For
                    ' example, I_MOOperation_IDMOOrder_NextOpNo gets Field_1 = IDMOOrder and
                    ' Field_2 = NextOpNo.
                    Dim params = mSAFConnect.Parent.newISAFParams()
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_MOOperation_IDMOOrder_NextOpNo", "Field_1") = "IDMOOrder"
                    SAFServFunctions.ParamsValue(params, "I_MOOperation_IDMOOrder_NextOpNo", "Field_2") = "NextOpNo"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_MOOperation_OPNO", "Field_1") = "OPNO"
                    SAFServFunctions.ParamsValue(params, "I_MOOperation_IDSDORDER", "Field_1") = "IDSDORDER"
                    SAFServFunctions.ParamsValue(params, "I_MOOperation_IDMOORDER", "Field_1") = "IDMOORDER"
                    SAFServFunctions.ParamsValue(params, "I_MOOperation_IDMROPERATION", "Field_1") = "IDMROPERATION"
                    SAFServFunctions.ParamsValue(params, "I_MOOperation_IDMRROUTE", "Field_1") = "IDMRROUTE"
                    SAFServFunctions.ParamsValue(params, "I_MOOperation_IDMRWORKCENTRE", "Field_1") = "IDMRWORKCENTRE"
                    SAFServFunctions.ParamsValue(params, "I_MOOperation_IDEREMPLOYEE", "Field_1") = "IDEREMPLOYEE"
                    SAFServFunctions.ParamsValue(params, "I_MOOperation_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    SAFServFunctions.ParamsValue(params, "I_MOOperation_IDMRWORKCENTREOP", "Field_1") = "IDMRWORKCENTREOP"
                    Return params
                Case ISAFObjectAttributeEnum.SAFRelations
                    ' The bounds (1, 2) give 2 rows and 3 columns, indexed from 0. Each row holds
                    ' the child object name, its foreign-key column, and a Boolean flag, which is
                    ' False for both rows here.
                    Dim relations(1, 2) As Object
                    relations(0, 0) = "MOCompletion"
                    relations(0, 1) = "IDMOOPERATION"
                    relations(0, 2) = False
                    relations(1, 0) = "MOBOM"
                    relations(1, 1) = "IDMOOPERATION"
                    relations(1, 2) = False
                    Return relations
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    ' Returns the text saved by the last failed IsValid, not a fresh value from
                    ' mData.
                    Return mErrorDescription
                ' The preview grid and modify flags are always False here, whatever mData holds.
                Case ISAFObjectAttributeEnum.ISAFObjectAttributeEnablePreviewGrid
                    Return False
                Case ISAFObjectAttributeEnum.ISAFObjectAttributeEnableModify
                    Return False
                Case ISAFObjectAttributeEnum.ISAFObjectAttributePreviewGridFormat
                    ' A fixed format value that replaces whatever mData would report.
                    Return 1056
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Both branches make the same assignment, so every write goes to mData. Writing one of
            ' the six keys answered above still changes only mData, and the getter keeps returning
            ' its local value.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If
        End Set
    End Property
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' The new connection is stored on every assignment. Only the first assignment creates
            ' mData, so later ones do not reach the inner object.
            mSAFConnect = value
            If mData Is Nothing Then
                ' A Nothing value throws at this point. The inner object gets its parent and
                ' connection before InitFields runs, so the fields are built on an object that is
                ' already connected.
                mData = value.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = value
                InitFields()
            End If
        End Set
    End Property
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Changes only this wrapper's own parent; mData's parent stays this object.
            mParent = value
        End Set
    End Property
End Class
