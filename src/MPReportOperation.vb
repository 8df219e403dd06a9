Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
<ComDefaultInterface(GetType(ISAFObject))> _
<ProgId("MPReportOperation_NET.MPReportOperation")> _
Public Class MPReportOperation
    Implements ISAFObject
    
    '=========================================================================
    '= SAF Object Implementation 
    '= Don't modify anything else, 
    '= except for the InitFields() routine
    '=========================================================================
    
    '== Object module level variables
    Private mSAFConnect As ISAFConnect
    Private mData As ISAFObject
    Private mParent As ISAFObject
    Private mErrorDescription As String = ""

    '== Execute method ==
    Private Function ISAFObject_Execute(name As String, _
            Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object _
            Implements ISAFObject.Execute

	    ' The params object is created only when the caller passes none. Because params is ByRef,
	    ' the caller gets the new object back. A non-zero pID is stored under "ID" only in that
	    ' case; a params object supplied by the caller is passed on unchanged.
	    If params Is Nothing Then
	        params = mSAFConnect.Parent.newISAFParams()
	        If pID <> 0 Then
	                SAFServFunctions.ParamsValue(params, "ID", "1") = pID
	        End If
	    End If
	        
	    '----- Standard Case -----
	    ISAFObject_Execute = mData.Execute(name, params, 0)

    End Function

    '== Object initialization abstraction ==
    Private Sub InitFields()

        Dim FFields As ISAFFields
        Dim FField As ISAFField
        Dim FProp As ISAFProperty

        FFields = mData.Fields
        ' The field list is cleared first, so a repeated call rebuilds it instead of adding
        ' duplicate fields.
        FFields.Clear()

        FField = FFields.newField()
        With FField
            ' ID is the only key field. It matches the "Clustered" and "Primary" entries returned
            ' for SAF_INDEXES.
            .Name = "ID"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDKEY) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDMANDATORY) = True
            .IndexType = IndexTypeEnum.SAFPrimaryIndex
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFShort
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDMANDATORY) = True
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "TERM"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDSAVEHISTORY) = True
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "RESOURCEQTY"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDSAVEHISTORY) = True
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "MATERIALQTY"
            .FType = SAFDataType.SAFCurrency
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDSAVEHISTORY) = True
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "EXPECTEDBEGIN"
            .FType = SAFDataType.SAFDate
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDSAVEHISTORY) = True
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "IDMPREPORTROW"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDMANDATORY) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDINDEXED) = True
            ' The duplicate-allowing secondary index is for the many operation rows that can share
            ' one report row. It matches the I_MPReportOperation_IDMPREPORTROW entry in the init
            ' parameters.
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "IDMATERIAL"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDMANDATORY) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDINDEXED) = True
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "IDMPREPORT"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDMANDATORY) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDINDEXED) = True
            ' This index matches the I_MPReportOperation_IDMPREPORT entry in the init parameters.
            ' If a field or index name changes, both places must be changed.
            .IndexType = IndexTypeEnum.SAFNormalIndex
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "IDMRWORKCENTRE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDMANDATORY) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDINDEXED) = True
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "IDMOORDER"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDMANDATORY) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFIELDINDEXED) = True
        End With
        FFields.Add(FField)

        ' Each link field loads its object with LinkQuery "ID=<?>". The link property pairs the
        ' linked object's ID with the named id field of this record, so the id field it names must
        ' exist in this list.
        FField = FFields.newField()
        With FField
            .Name = "MPREPORTROW"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MPREPORTROW"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            FProp = .LinkProperty
            FProp.Name = "ID"
            FProp.Value = "IDMPREPORTROW"
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "MATERIAL"
            .FType = SAFDataType.SAFLink
            .LinkObject = "GRARTICLE"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            FProp = .LinkProperty
            FProp.Name = "ID"
            FProp.Value = "IDMATERIAL"
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "MPREPORT"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MPREPORT"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            FProp = .LinkProperty
            FProp.Name = "ID"
            FProp.Value = "IDMPREPORT"
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "MRWORKCENTRE"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MRWORKCENTRE"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            FProp = .LinkProperty
            FProp.Name = "ID"
            FProp.Value = "IDMRWORKCENTRE"
        End With
        FFields.Add(FField)

        FField = FFields.newField()
        With FField
            .Name = "MOORDER"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MOORDER"
            .LinkAttributes = LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            FProp = .LinkProperty
            FProp.Name = "ID"
            FProp.Value = "IDMOORDER"
        End With
        FFields.Add(FField)

        ' The base query is set after all fields are defined.
        mData.Query = "SELECT * FROM MPREPORTOPERATION"

    End Sub


    '=========================================================================
    '= Add any methods w/code or code that overrides Base Object Methods,here
    '=========================================================================

    '== SAFType property holds the type name of the object  ==
    Private ReadOnly Property ISAFObject_SAFType() As String _
        Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "MPReportOperation"
        End Get
    End Property


    '== Necessary for reporting process ==
    '== Add code with optional parameters as necessary ==
    Private Function ISAFObject_Init() As Boolean _
            Implements ISAFObject.Init

        ISAFObject_Init = mData.Init()

    End Function

    '== Basic object navigation, creation, movement, deletion ==
    Private Function ISAFObject_AddNew() As Boolean _
        Implements ISAFObject.AddNew

        ISAFObject_AddNew = mData.AddNew()

    End Function

    Private Function ISAFObject_Update() As Boolean _
            Implements ISAFObject.Update

        ISAFObject_Update = mData.Update()

    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean _
        Implements ISAFObject.CancelUpdate

        ISAFObject_CancelUpdate = mData.CancelUpdate()

    End Function

    Private Function ISAFObject_Delete() As Boolean _
        Implements ISAFObject.Delete

        ISAFObject_Delete = mData.Delete()

    End Function

    Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean _
        Implements ISAFObject.Move

        ISAFObject_Move = mData.Move(off, start)

    End Function

    Private Function ISAFObject_FirstRec() As Boolean _
        Implements ISAFObject.FirstRec

        ISAFObject_FirstRec = mData.FirstRec()

    End Function

    Private Function ISAFObject_LastRec() As Boolean _
        Implements ISAFObject.LastRec

        ISAFObject_LastRec = mData.LastRec()

    End Function

    Private Function ISAFObject_PrevRec() As Boolean _
        Implements ISAFObject.PrevRec

        ISAFObject_PrevRec = mData.PrevRec()

    End Function

    Private Function ISAFObject_NextRec() As Boolean _
        Implements ISAFObject.NextRec

        ISAFObject_NextRec = mData.NextRec()

    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer _
        Implements ISAFObject.Count
        Get
            ISAFObject_Count = mData.Count

        End Get
    End Property

    Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, _
            Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean _
            Implements ISAFObject.Requery

        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)

    End Function

    Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean _
        Implements ISAFObject.Find

        ISAFObject_Find = mData.Find(vFind, direction)

    End Function

    '== Report designer methods ==
    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean _
        Implements ISAFObject.ChangeStructure

        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)

    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty _
        Implements ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty

        End Get
    End Property

    '== Find column value in member in the executed query results ==
    Private Function ISAFObject_GetRows(Optional rows As Integer = -1, _
            Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object _
            Implements ISAFObject.GetRows

        ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)

    End Function

    '== Field attibutes/value/collection Methods ==
    '-- SAFFields collection
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields _
        Implements ISAFObject.Fields

        Get
            ISAFObject_Fields = mData.Fields

        End Get
    End Property

    '-- Field attibute setters/getters
    '   They operate on the first record of the recorset, so if the object
    '   is a recordset (array data), they will always return the value
    '   of the first record
    '   They also allow access to linked objects attributes
    '-- Do not change anything here
    Private Property ISAFObject_Field(pIndex As String) As Object _
            Implements ISAFObject.Field

        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set
            ' Object references other than strings are assigned through Field itself. Strings and
            ' plain values go through the Field setter. The dotted branch sends a value to a field of a
            ' linked object.
            If IsReference(value) AndAlso Not(TypeOf value Is String) Then
                mData.Field(pIndex) = value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' Link handling is switched on before the link field is read, so that the read
                ' below gets the linked object rather than a plain value.
                mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                Dim pos As Integer = InStr(1, pIndex, ".")
                Dim objLink As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                objLink.Field(Mid(pIndex, pos + 1)) = value
            Else
                mData.Field(pIndex) = value
            End If
        End Set
    End Property


    '== Query object manipulation (This needs to be in every object other than SAFObject)
    '-- Query Property set
    '-- Do not change anything here
    Private Property ISAFObject_Order() As String _
            Implements ISAFObject.Order

        Get
            ISAFObject_Order = mData.Order
        End Get
        Set(value As String)
            mData.Order = value
        End Set
    End Property

    '-- Filter property set
    '-- Do not change anything here
    Private Property ISAFObject_Filter() As String _
            Implements ISAFObject.Filter

        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String _
            Implements ISAFObject.Query

        '-- Query Property get (Can be used as required by object)
        '-- Do not change anything here
        Get
            ISAFObject_Query = mData.Query
        End Get

        '== Query object manipulation (This needs to be in every object other than SAFObject)
        '-- Query Property set (Can be used as required by object)
        '-- Do not change anything here
        Set(value As String)
            mData.Query = value
        End Set
    End Property

    '== Object current record position attributes/methods ==
    '-- Redefine Begin Of File for recordset objects if needed
    '-- Do not modify other members
    '-- Do not change anything here
    Private ReadOnly Property ISAFObject_BOF() As Boolean _
            Implements ISAFObject.BOF

        Get
            ISAFObject_BOF = mData.BOF
        End Get

    End Property

    '-- Redefine End Of File for recordset objects if needed
    '-- Do not modify other members
    '-- Do not change anything here
    Private ReadOnly Property ISAFObject_EOF() As Boolean _
            Implements ISAFObject.EOF

        Get
            ISAFObject_EOF = mData.EOF

        End Get

    End Property

    '== IsValid means EOF or BOF is false and attributes are ok, so this makes vb code that
    '== processes the object easier to read ==
    Private ReadOnly Property ISAFObject_IsValid() As Boolean _
        Implements ISAFObject.IsValid

        Get
            ISAFObject_IsValid = mData.IsValid

            'If no Error on Attributes, Leave!
            If Not(ISAFObject_IsValid) Then
                ' The error text is kept so that Attributes(SAFErrorDescription) can return
                ' it after IsValid has reported false.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Exit Property
            End If

            'If Object EOF then, force allways true for Iterators, Flow and RecordSets
            If mData.EOF Then
                ISAFObject_IsValid = True
                Exit Property
            End If

        End Get
    End Property

    '== Current record bookmark Methods ==
    '-- Do not change anything here
    Private Property ISAFObject_Bookmark() As Object _
            Implements ISAFObject.Bookmark

        Get
            ISAFObject_Bookmark = mData.Bookmark
        End Get
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property

    '== Object dynamic attributes Methods ==
    Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object _
            Implements ISAFObject.Attributes

        Get
            Select Case index

                '- This ones are mandatory -
                Case ISAFObjectAttributeEnum.SAF_INDEXES  'Init parameters
                    ' A new params object is built on every read, so changes a caller makes to it
                    ' do not carry over to the next read.
                    Dim params As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(params, "Clustered") = "ID"
                    ParamsValue(params, "Primary") = "ID"
                    ' The index name and its Field_1 column must match a field defined in
                    ' InitFields with a secondary index.
                    ParamsValue(params, "I_MPReportOperation_IDMPREPORTROW", "Field_1") = "IDMPREPORTROW"
                    ParamsValue(params, "I_MPReportOperation_IDMPREPORT", "Field_1") = "IDMPREPORT"
                    Return params

                Case ISAFObjectAttributeEnum.SAFErrorDescription   'Error description for IIsValid
                    Return mErrorDescription

                ' This object reports itself as writable and single-row-init whatever the generic
                ' object holds. Every other attribute is read from mData.
                Case ISAFObjectAttributeEnum.SAFAOBJECTREADONLY
                    Return False

                Case ISAFObjectAttributeEnum.SAFAOBJECTMULTIROWINIT
                    Return False

                Case Else
                    ISAFObject_Attributes = mData.Attributes(index)
            End Select

        End Get
        Set(value As Object)
            ' The same split as in the Field setter: non-string object references are assigned
            ' directly, and values go through the Attributes setter.
            If IsReference(value) AndAlso Not(TypeOf value Is String) Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If
        End Set
    End Property

    '== TAG Methods, so the obejcts keeps the connection around even if parent record goes away ==
    '-- Do not change anything here
    Private Property ISAFObject_Tag() As Object _
            Implements ISAFObject.Tag

        Get
            ISAFObject_Tag = mData.Tag
        End Get

        Set(value As Object)
            mData.Tag = value
        End Set

    End Property

    '== ISAFObject Methods -----------------------------------------------------------------
    '== Do not change anything else in this module ------------------------------------------
    '-- Set AND GET SAFConnect Property (also dims mData)
    Private Property ISAFObject_SAFConnect() As ISAFConnect _
            Implements ISAFObject.SAFConnect

        Get
            ISAFObject_SAFConnect = mSAFConnect
        End Get

        Set(value As ISAFConnect)
            mSAFConnect = value
            ' mData is created and its fields built only on the first assignment. Later
            ' assignments replace mSAFConnect but leave mData, its connection and its field list
            ' as they are. Until this setter has run, mData is Nothing and every delegating member
            ' fails.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and SAFConnect must be set on mData before InitFields runs, because
                ' InitFields reads mData.Fields and assigns mData.Query.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set

    End Property

    '- Set AND GET Parent Property
    Private Property ISAFObject_Parent() As ISAFObject _
            Implements ISAFObject.Parent

        Get
            ISAFObject_Parent = mParent

        End Get

        Set(value As ISAFObject)
            mParent = value

        End Set

    End Property


End Class
