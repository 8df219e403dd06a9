' Implements a COM-visible report-row business object that wraps an inner ISAFObject obtained from
' the connection and forwards almost every interface member to it. Assigning SAFConnect is the
' required first call: the first assignment creates the inner object, makes this wrapper its
' parent and builds the field schema. Any other member used before that dereferences a Nothing
' mData and throws. The class adds its own logic in only a few places: default parameters in
' Execute, dotted-name routing in the Field setter, error capture in IsValid, and the index,
' relation, error-text and flag answers in Attributes.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' ClassInterfaceType.None means COM clients get no generated class interface, so through COM they
''' reach this object only through the ISAFObject members below.
''' </summary>
<ComVisible(True), ProgId("MPReportRow_NET.MPReportRow"), ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject)), ClassInterface(ClassInterfaceType.None)> Public Class MPReportRow
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Set by every SAFConnect assignment and used to create the inner object and new parameter
    ''' sets.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that receives the forwarded calls; it is created once, in the SAFConnect
    ''' setter, and holds the fields built by InitFields.
    ''' </summary>
    Dim mData As ISAFObject
    ''' <summary>
    ''' Stored and returned only; it is separate from mData.Parent, which is always this wrapper.
    ''' </summary>
    Dim mParent As ISAFObject
    ''' <summary>
    ''' Stays empty until IsValid fails, and is not cleared by a later successful check, so
    ''' Attributes can return the last failure text.
    ''' </summary>
    Dim mErrorDescription As String = ""

    ''' <summary>
    ''' If the caller passes no params, a new set is created from the connection's parent. Because
    ''' params is ByRef, the caller sees that new object. When params is supplied, pID is ignored
    ''' even if it is nonzero.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' A pID of 0 counts as absent, so no ID entry is written for it.
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If

        Select Case name
        End Select

        ' The command name is passed unchanged to the inner object, which produces the result.
        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Clears any existing fields on mData and rebuilds the full schema in a fixed order, then sets
    ''' the base query. It runs only from the SAFConnect setter, after mData exists.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As ISAFFields
        fields = mData.Fields
        fields.Clear()

        Dim field As ISAFField
        field = fields.newField()
        With field
            .Name = "ID"
            .FType = SAFDataType.SAFLong
            ' ID is the key and is read-only; the primary index here matches the Primary and
            ' Clustered entries reported for SAF_INDEXES.
            .Attributes(ISAFFieldAttributeEnum.SAFKeyFieldAttribute) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNOTEDITABLEFieldAttribute) = True
            .IndexType = IndexTypeEnum.SAFPrimaryIndex
        End With
        fields.Add(field)

        ' SYS_FLAGS is read-only to callers but, unlike the totals below, is not marked
        ' non-persistent.
        field = fields.newField
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFShort
            .Attributes(ISAFFieldAttributeEnum.SAFNOTEDITABLEFieldAttribute) = True
        End With
        fields.Add(field)

        ' This field and the next five (four decimals and two dates) carry
        ' SAFFieldIsNotPersistent, which sets them apart from the stored columns.
        field = fields.newField
        With field
            .Name = "RESOURCETOTAL"
            .FType = SAFDataType.SAFDecimal
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsNotPersistent) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "RESOURCEQTY"
            .FType = SAFDataType.SAFDecimal
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsNotPersistent) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "MATERIALQTY"
            .FType = SAFDataType.SAFDecimal
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsNotPersistent) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "MATERIALBALANCE"
            .FType = SAFDataType.SAFDecimal
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsNotPersistent) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "ENDPERIOD"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsNotPersistent) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "BEGINPERIOD"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFFieldIsNotPersistent) = True
        End With
        fields.Add(field)

        ' IDMPREPORT and the four Id fields after it are read-only and NOT NULL; each one is
        ' paired with a link field further down through that link's LinkProperty value.
        field = fields.newField
        With field
            .Name = "IDMPREPORT"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNOTEDITABLEFieldAttribute) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNOTNULLFieldAttribute) = True
            ' This index must stay in step with the I_MPReportRow_IDMPREPORT entry returned for
            ' SAF_INDEXES.
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGRPROJECT"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNOTEDITABLEFieldAttribute) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNOTNULLFieldAttribute) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNOTEDITABLEFieldAttribute) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNOTNULLFieldAttribute) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDMATERIAL"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNOTEDITABLEFieldAttribute) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNOTNULLFieldAttribute) = True
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "IDMRWORKCENTRE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFNOTEDITABLEFieldAttribute) = True
            .Attributes(ISAFFieldAttributeEnum.SAFNOTNULLFieldAttribute) = True
        End With
        fields.Add(field)

        ' A lookup link to MPREPORT: its LinkProperty pairs the linked object's ID with this row's
        ' IDMPREPORT column, and the query uses the same ID column.
        field = fields.newField
        With field
            .Name = "MPREPORT"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MPREPORT"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDMPREPORT"
            End With
        End With
        fields.Add(field)

        ' Unlike the lookup links, this one points the other way, pairing the linked object's
        ' IDMPREPORTROW with this row's ID. Its clustered, members and owned flags correspond to
        ' the MPReportOperation entry returned for SAFRelations.
        field = fields.newField
        With field
            .Name = "MPREPORTOPERATION"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MPREPORTOPERATION"
            .LinkAttributes = LinkAttributeEnum.LinkClustered Or LinkAttributeEnum.LinkMembers Or LinkAttributeEnum.LinkOwned
            .LinkQuery = "IDMPREPORTROW=<?>"
            With .LinkProperty
                .Name = "IDMPREPORTROW"
                .Value = "ID"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
            .Name = "GRPROJECT"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPROJECT"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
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
        fields.Add(field)

        ' MATERIAL uses the same GRARTICLE object as the GRARTICLE link but is keyed by
        ' IDMATERIAL, so one row can refer to two different articles.
        field = fields.newField
        With field
            .Name = "MATERIAL"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDMATERIAL"
            End With
        End With
        fields.Add(field)

        field = fields.newField
        With field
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
        fields.Add(field)

        ' The base query is set after all the fields exist; Requery and Filter later work on top
        ' of this SELECT.
        mData.Query = "SELECT * FROM MPREPORTROW"

    End Sub

    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ' A fixed type name, independent of the ProgId.
            Return "MPReportRow"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    ''' <summary>
    ''' From here on, record, navigation and cursor members pass straight to mData. Results on empty
    ''' sets and at BOF or EOF are whatever the inner object returns.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = mData.AddNew()
    End Function

    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ISAFObject_Update = mData.Update()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    ''' <summary>
    ''' The optional start is passed through as given, including Nothing.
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
    ''' The defaults (member query on, not deep, not local) also apply when the call reaches mData.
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
    ''' A rows value of -1 is the default and is forwarded unchanged along with the other arguments.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ' Reads do not split dotted names; the whole name, dots included, goes to the inner
            ' object.
            Return mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Object values other than strings are assigned as references. Names containing a dot
            ' are routed to a linked object. Every other value goes through the Field setter on this
            ' object's own data.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' SAF_FORCE_LINK is set on mData before the link field is read. It is not reset
                ' afterwards, so it stays set for later calls.
                mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                ' Only the first dot splits the name. For example, "MPREPORT.ID" gives pos = 9, so
                ' the link field is "MPREPORT" and "ID" is written on the linked object. Any
                ' further dots stay in the part passed on.
                Dim pos As Integer = InStr(1, pIndex, ".")
                Dim objLink As ISAFObject
                ' The part before the dot must name a link field, because its value is used as an
                ' ISAFObject.
                objLink = mData.Field(Left(pIndex, pos - 1))
                objLink.Field(Mid(pIndex, pos + 1)) = value
            Else
                mData.Field(pIndex) = value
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

    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim result As Boolean

            result = mData.IsValid()

            ' On failure the inner object's error text is copied now, because
            ' Attributes(SAFErrorDescription) returns this cached copy rather than asking mData.
            If Not result Then
                ' The error text is kept so a later read of SAFErrorDescription can
                ' return it.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            End If

            ' Reaching this point means result is True, so the row is reported valid whether or
            ' not the cursor is at EOF.
            If mData.EOF Then
                Return True
            Else
                Return result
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

    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' A new parameter set is built on every read: clustered and primary indexes on ID,
                ' plus a named index whose Field_1 is IDMPREPORT.
                Case ISAFObjectAttributeEnum.SAF_INDEXES
                    Dim params As SAFParamsTypeLib.ISAFParams
                    params = mSAFConnect.Parent.newISAFParams
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ParamsValue(params, "I_MPReportRow_IDMPREPORT", "Field_1") = "IDMPREPORT"
                    Return params

                Case ISAFObjectAttributeEnum.SAFRelations
                    ' A 1x3 array (bounds 0..0 and 0..2) describing one relation: the related
                    ' type, its column that refers to this row's ID, and a False flag.
                    Dim relations(0, 2) As Object
                    relations(0, 0) = "MPReportOperation"
                    relations(0, 1) = "IDMPREPORTROW"
                    relations(0, 2) = False
                    Return relations

                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    ' Returns the text cached by IsValid, not the inner object's current value; it
                    ' is empty if no check has failed.
                    Return mErrorDescription

                ' This flag and the next one always read False from this wrapper, whatever mData
                ' holds.
                Case ISAFObjectAttributeEnum.SAFPrototypeObjAttrEnum
                    Return False

                Case ISAFObjectAttributeEnum.SAFShowNewLoadedFieldsAttribute
                    Return False

                Case Else
                    ' Every other attribute, including SAF_FORCE_LINK, is read from the inner
                    ' object.
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Object values other than strings are assigned by reference, and everything else goes
            ' through the Attributes setter, as in the Field setter.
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
            ' The tag is stored on the inner object, so the wrapper and mData share one value.
            mData.Tag = value
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' Each assignment replaces the stored connection, but the inner object is created only
            ' once. Later assignments do not update mData.SAFConnect.
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' The inner object gets this wrapper as its parent and the connection before
                ' InitFields runs, because InitFields works through mData.Fields and sets
                ' mData.Query.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            ' Stored only; changing it does not affect the inner object's parent.
            mParent = value
        End Set
    End Property

End Class
