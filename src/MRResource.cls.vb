' Defines a COM-visible business object for resource records that implements ISAFObject by
' wrapping an inner ISAFObject taken from the connection and forwarding nearly every member to it.
' Assigning SAFConnect creates that inner object, makes this class its parent, and builds the
' field layout and base query in InitFields. Most other members dereference the inner object, so
' SAFConnect must be set before them. The class adds its own rules around the delegation: IsValid
' requires a Code, Update fills DXCode, stamps TS, clears a flag bit and checks unique fields, and
' Attributes answers index, relation and error queries itself. Option Compare Text makes the VB
' string comparisons here case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib

''' <summary>
''' With ClassInterfaceType.None and ISAFObject as the default interface, COM clients reach this
''' class only through ISAFObject, created by the ProgId below. That is why every member can be
''' Private yet still callable.
''' </summary>
<ClassInterfaceAttribute(ClassInterfaceType.None), _
    ProgId("MRResource_NET.MRResource"), _
    ComVisibleAttribute(True), _
    System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject))> _
  Public Class MRResource
    Implements SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Connection used to create mData, to make parameter sets and to translate messages. It also
    ''' gives access to user options.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner generic object that holds the records, cursor and field definitions. Almost every
    ''' ISAFObject member here just forwards to it. It is Nothing until SAFConnect is first
    ''' assigned.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property. No other logic in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Error text reported through Attributes(SAFErrorDescription) in place of mData's own. IsValid
    ''' and a failed unique check in Update write it, and nothing here clears it.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
      Get
        ' An invalid inner object makes this one invalid too, and its error text is copied so
        ' callers reading this object's error description see it.
        If Not mData.IsValid Then
          mErrorDescription = CStr(mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription))
          Return False
        End If
        ' At EOF there is no current record to check, so an empty or past-the-end set counts as
        ' valid.
        If mData.EOF Then
          Return True
        Else
          ' Both DBNull and an empty string fail. The message is the translated field label
          ' followed directly by the translated "must have a value" text.
          If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
            mErrorDescription = mSAFConnect.Parent.Translate("Code") & _
                mSAFConnect.Parent.Translate("Err_MustHaveAValue")
            Return False
          End If
          Return True
        End If
      End Get
    End Property

    ''' <summary>
    ''' Every command name goes through the Case Else branch straight to mData.Execute, so this adds
    ''' no commands of its own. It only supplies default parameters.
    ''' </summary>
    Private Function Execute(name As String, Optional ByRef params As ISAFParams = Nothing, _
                             Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
      ' Because params is ByRef, a parameter set created here is also handed back to a caller that
      ' passed a Nothing variable. A pID of 0 means "no ID", so the parameter is then left unset.
      If params Is Nothing Then
        params = mSAFConnect.Parent.newISAFParams
        If pID <> 0 Then _
            ParamsValue(params, "ID", "1") = pID
      End If
      Select Case name
        Case Else
          Return mData.Execute(name, params)
      End Select
    End Function

    ''' <summary>
    ''' Rebuilds mData's field list from scratch, so it must run before any records are read. Clear
    ''' removes earlier definitions, and each block then makes a field with newField, sets its type
    ''' and attributes, and adds it. Fields are added in this order.
    ''' </summary>
    Private Sub InitFields()
      Dim lFields As ISAFFields
      Dim lField As ISAFField

      lFields = mData.Fields
      lFields.Clear()

      ' ID is the read-only system primary key. The link fields below match their child and lookup
      ' rows against it or against the ID* foreign keys.
      lField = lFields.newField
      With lField
        .Name = "ID"

        .FType = SAFDataType.SAFLong
        .Attributes( _
                     ISAFFieldAttributeEnum.SAFReadOnly) = True

        .Attributes(ISAFFieldAttributeEnum.SAFSys_Field) = True
        .IndexType = IndexTypeEnum.SAFPrimaryIndex
      End With
      lFields.Add(lField)


      lField = lFields.newField
      With lField
        ' SYS_FLAGS is a bit set. Update clears its 256 bit before each save.
        .Name = "SYS_FLAGS"

        .FType = SAFDataType.SAFShort

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFSys_Field) = True
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "RECORD_STATE"

        .FType = SAFDataType.SAFText
        .Size = 1

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFMapped) = True
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "USED"

        .FType = SAFDataType.SAFBoolean

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFMapped) = True
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        ' TS is overwritten with the current time by Update on each save.
        .Name = "TS"

        .FType = SAFDataType.SAFDate

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFSys_Field) = True
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "SETUPCOSTREF"

        .FType = SAFDataType.SAFDouble

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFMapped) = True
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "SETUPCOST"

        .FType = SAFDataType.SAFDouble

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFMapped) = True
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "OPERATORS"

        .FType = SAFDataType.SAFDouble

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFMapped) = True
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "NAME"

        .FType = SAFDataType.SAFText
        .Size = 127

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFRequired) = True

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFMapped) = True
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        ' DXCODE is required, yet Update fills it when it is empty. It either generates a value or
        ' copies CODE, depending on a user option.
        .Name = "DXCODE"

        .FType = SAFDataType.SAFText
        .Size = 127

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFRequired) = True

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFMapped) = True
        ' DXCODE has a unique index, matching U_MRResource_DXCODE in SAF_INDEXES; Update
        ' also checks it through CheckUniqueFields.
        .IndexType = IndexTypeEnum.SAFUniqueIndex
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "DESCRIPTION"

        .FType = SAFDataType.SAFMemo


        .Attributes( _
                     ISAFFieldAttributeEnum.SAFMapped) = True
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "COSTREF"

        .FType = SAFDataType.SAFDouble

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFMapped) = True
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "COST"

        .FType = SAFDataType.SAFDouble

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFMapped) = True
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "CODE"

        .FType = SAFDataType.SAFText

        .Size = 127

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFRequired) = True

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFMapped) = True
        ' CODE has a unique index, matching U_MRResource_CODE in SAF_INDEXES.
        .IndexType = IndexTypeEnum.SAFUniqueIndex
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        ' The three ID* foreign keys each get a normal index. Each one is also the value side of a
        ' lookup link below.
        .Name = "IDMRCAPACITY"

        .FType = SAFDataType.SAFLong

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFSys_Field) = True

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFIndexed) = True
        .IndexType = IndexTypeEnum.SAFNormalIndex
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "IDWORKER"

        .FType = SAFDataType.SAFLong

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFSys_Field) = True

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFIndexed) = True
        .IndexType = IndexTypeEnum.SAFNormalIndex
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "IDMRWORKCENTRE"

        .FType = SAFDataType.SAFLong

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFSys_Field) = True

        .Attributes( _
                     ISAFFieldAttributeEnum.SAFIndexed) = True
        .IndexType = IndexTypeEnum.SAFNormalIndex
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        ' Owned, clustered member link. The child MRRESOURCEROW rows are those whose IDMRRESOURCE
        ' equals this record's ID, with <?> replaced by the LinkProperty value.
        .Name = "MRRESOURCEROW"

        .FType = SAFDataType.SAFLink

        .LinkObject = "MRRESOURCEROW"
        .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkClustered Or SAFTypeLibNET.LinkAttributeEnum.LinkMembers Or SAFTypeLibNET.LinkAttributeEnum.LinkOwned
        .LinkQuery = "IDMRRESOURCE=<?>"
        With .LinkProperty
          .Name = "IDMRRESOURCE"
          .Value = "ID"
        End With
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        ' Lookup links resolve one related record by matching its ID to the foreign key named in
        ' LinkProperty.Value. For example, WORKER fetches the EREMPLOYEE row whose ID equals
        ' IDWORKER.
        .Name = "MRCAPACITY"

        .FType = SAFDataType.SAFLink

        .LinkObject = "MRCAPACITY"
        .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDMRCAPACITY"
        End With
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "WORKER"

        .FType = SAFDataType.SAFLink

        .LinkObject = "EREMPLOYEE"
        .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDWORKER"
        End With
      End With
      lFields.Add(lField)

      lField = lFields.newField
      With lField
        .Name = "MRWORKCENTRE"

        .FType = SAFDataType.SAFLink

        .LinkObject = "MRWORKCENTRE"
        .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
        .LinkQuery = "ID=<?>"
        With .LinkProperty
          .Name = "ID"
          .Value = "IDMRWORKCENTRE"
        End With
      End With
      lFields.Add(lField)


      ' Base query over the whole table. Filter, Order and Requery are all handled by mData on top
      ' of it.
      mData.Query = "SELECT * FROM MRRESOURCE"
    End Sub

    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
      Get
        SAFType = "MRResource"
      End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
      Return mData.Init
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew

      ISAFObject_AddNew = mData.AddNew()

    End Function

    ''' <summary>
    ''' Prepares the pending edit, refuses the save if a unique field clashes, and otherwise returns
    ''' mData.Update's result.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
      Dim uniqueFieldsError As String

      ' An empty DXCode gets a value from GetDXCode. Otherwise, when the UpdateRegisterXML user
      ' option (default 0) is true, a filled DXCode is overwritten with Code.
      If IsDBNull(mData.Field("DXCode")) OrElse CStr(mData.Field("DXCode")) = "" Then
        mData.Field("DXCode") = GetDXCode(mData)
      ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0)) Then
        mData.Field("DXCode") = mData.Field("Code")
      End If
      mData.Field("TS") = Now
      ' Clears only the 256 bit and keeps the rest. For example, 260 And (260 Xor 256) = 260 And 4
      ' = 4, while 5 And (5 Xor 256) = 5 And 261 = 5.
      mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And _
          (CInt(mData.Field("SYS_FLAGS")) Xor 256)

      ' A non-empty string from CheckUniqueFields means a clash and is used as the error text. An
      ' empty string lets the save go ahead.
      uniqueFieldsError = CheckUniqueFields(mData)
      If uniqueFieldsError <> "" Then
        ' CancelUpdate discards the pending edit, including the DXCode and TS set above. The error
        ' goes onto mData after read-only is cleared, and into this object's ErrorDescription;
        ' mData.Update is never called.
        ISAFObject_CancelUpdate()
        mData.Attributes(ISAFObjectAttributeEnum.SAFOIsNew) = False
        mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription) = uniqueFieldsError
        mErrorDescription = uniqueFieldsError
        Return False
      End If

      ISAFObject_Update = mData.Update
    End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
      Return mData.CancelUpdate()
    End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
      Return mData.Delete()
    End Function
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
    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
      Get
        Return mData.Count
      End Get
    End Property
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
      Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
      Return mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
      Return mData.ChangeStructure(newFields)
    End Function
    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements ISAFObject.LinkProperty
      Get
        Return mData.LinkProperty
      End Get
    End Property
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
      Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements ISAFObject.Fields
      Get
        Return mData.Fields
      End Get
    End Property
    ''' <summary>
    ''' Reads go straight to mData. Writes either pass through or, for a dotted name, are routed
    ''' into a linked object.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
      Get
        Return mData.Field(pIndex)
      End Get
      Set(ByVal Value As Object)
        ' Object values other than strings are assigned by reference. Strings and plain values go
        ' through the Field setter.
        If IsReference(Value) AndAlso Not TypeOf Value Is String Then
          mData.Field(pIndex) = Value
        ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
          ' SAF_FORCE_LINK is set on mData before the linked field is read.
          mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
          Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
          With CType(mData.Field(Left(pIndex, pos - 1)), SAFTypeLibNET.ISAFObject)
            .Field(Mid(pIndex, pos + 1)) = Value
          End With
        Else
          mData.Field(pIndex) = Value
        End If
      End Set
    End Property
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
      Get
        Return mData.Order
      End Get
      Set(ByVal Value As String)
        mData.Order = Value
      End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
      Get
        Return mData.Filter

      End Get
      Set(ByVal Value As String)
        mData.Filter = Value

      End Set
    End Property
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
      Get
        Return mData.Query
      End Get
      Set(ByVal Value As String)
        mData.Query = Value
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
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
      Get
        Return mData.Bookmark

      End Get
      Set(ByVal Value As Object)
        mData.Bookmark = Value
      End Set
    End Property
    ''' <summary>
    ''' Answers index layout, relations and error text itself. The two refresh-related flags are
    ''' always False, and every other attribute comes from mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
      Get
        Select Case index
          ' Index description matching the IndexType settings in InitFields. Clustered and primary
          ' are on ID, unique indexes are on DXCODE and CODE, and there are plain indexes on the
          ' three foreign keys.
          Case ISAFObjectAttributeEnum.SAF_INDEXES
            Dim params As ISAFParams
            params = mSAFConnect.Parent.newISAFParams
            ParamsValue(params, "Clustered") = "ID"
            ParamsValue(params, "Primary") = "ID"
            ParamsValue(params, "U_MRResource_DXCODE", "Unique") = True
            ParamsValue(params, "U_MRResource_DXCODE", "Field_1") = "DXCODE"
            ParamsValue(params, "U_MRResource_CODE", "Unique") = True
            ParamsValue(params, "U_MRResource_CODE", "Field_1") = "CODE"
            ParamsValue(params, "I_MRResource_IDMRCAPACITY", "Field_1") = "IDMRCAPACITY"
            ParamsValue(params, "I_MRResource_IDWORKER", "Field_1") = "IDWORKER"
            ParamsValue(params, "I_MRResource_IDMRWORKCENTRE", "Field_1") = "IDMRWORKCENTRE"
            Return params

          Case ISAFObjectAttributeEnum.SAFRelations
            ' Dimensions (2, 2) give a 3 by 3 array. Each row holds a related object name, its
            ' column referring to this resource, and a flag that is False only for MRResourceRow.
            Dim relations(2, 2) As Object

            relations(0, 0) = "MRResourceRow"
            relations(0, 1) = "IDMRRESOURCE"
            relations(0, 2) = False

            relations(1, 0) = "MOCompletion"
            relations(1, 1) = "IDMRRESOURCE"
            relations(1, 2) = True

            relations(2, 0) = "MOWorkOrder"
            relations(2, 1) = "IDMRRESOURCE"
            relations(2, 2) = True

            Return relations

          Case ISAFObjectAttributeEnum.SAFErrorDescription
            ' Returns this object's error text, not mData's, so messages from IsValid and Update
            ' are what callers see.
            Return mErrorDescription
          Case ISAFObjectAttributeEnum.SAFNeedingChildRefreshed
            Return False
          Case ISAFObjectAttributeEnum.SAFRowsConsistent
            Return False
          Case Else
            Return mData.Attributes(index)
        End Select
      End Get
      Set(ByVal Value As Object)
        ' Both branches store the value unchanged on mData, so every attribute write goes to the
        ' inner object.
        If IsReference(Value) AndAlso Not TypeOf Value Is String Then
          mData.Attributes(index) = Value
        Else
          mData.Attributes(index) = Value
        End If
      End Set
    End Property
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
      Get
        Return mData.Tag

      End Get
      Set(ByVal Value As Object)
        mData.Tag = Value
      End Set
    End Property
    ''' <summary>
    ''' The setter builds mData only on the first assignment. A later assignment replaces
    ''' mSAFConnect alone, while mData keeps its first connection and field layout.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements ISAFObject.SAFConnect
      Get
        Return mSAFConnect
      End Get
      Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
        mSAFConnect = Value
        If mData Is Nothing Then
          mData = mSAFConnect.GetISAFObjectImpl()
          ' mData is given this class as its parent and then its connection, and only after that
          ' are the fields built on it.
          mData.Parent = Me
          mData.SAFConnect = mSAFConnect
          InitFields()
        End If
      End Set
    End Property
    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements ISAFObject.Parent
      Get
        Return mParent
      End Get
      Set(ByVal Value As SAFTypeLibNET.ISAFObject)
        mParent = Value
      End Set
    End Property
  End Class
