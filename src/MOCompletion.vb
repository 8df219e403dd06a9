Imports Mellaria.SAF
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' Exposed to COM only through ISAFObject; ClassInterfaceType.None means no class interface is
''' generated, so COM clients reach members only by casting to ISAFObject.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.ProgId("MOCompletion_NET.MOCompletion"), _
System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject)), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class MOCompletion
    Implements SAFTypeLibNET.ISAFObject

    Private mSAFConnect As SAFTypeLibNET.ISAFConnect
    ''' <summary>
    ''' Created once, in the SAFConnect setter; every interface member forwards here, so none of
    ''' them may be called before SAFConnect has been assigned.
    ''' </summary>
    Private mData As SAFTypeLibNET.ISAFObject
    Private mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Holds the text of the last failed IsValid check; it is not cleared when a later check
    ''' succeeds.
    ''' </summary>
    Private mErrorDescription As String = ""

    ''' <summary>
    ''' params is ByRef, so when it is Nothing the caller gets back the params object built here;
    ''' mData always receives 0 as its pID.
    ''' </summary>
    Function Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        'Nothing means a new empty params
        If params Is Nothing Then
            ' Needs mSAFConnect, so SAFConnect must already be set.
            params = mSAFConnect.Parent.newISAFParams
            ' pID is applied only to a freshly created params; when the caller passes its own
            ' params, pID is ignored.
            If pID <> 0 Then SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If
        Return mData.Execute(name, params, 0)
    End Function


    ''' <summary>
    ''' Builds the metadata for the record; it runs once, from the SAFConnect setter, after mData
    ''' has its Parent and SAFConnect.
    ''' </summary>
    Private Sub InitFields()
        Dim fieldList As SAFTypeLibNET.ISAFFields
        Dim field As SAFTypeLibNET.ISAFField

        fieldList = mData.Fields
        ' Clearing first keeps a repeated call from adding every field a second time.
        fieldList.Clear()

        ' Each field is a new instance from newField; the variable is reassigned before every With
        ' block, so no settings carry over between fields.
        field = fieldList.newField

        With field
            .Name = "ID"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFISAutoIncrement) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsPrimaryKey) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFPrimaryIndex
        End With
        fieldList.Add(field)

        field = fieldList.newField

        With field
            .Name = "SYS_FLAGS"
            .FType = SAFTypeLibNET.SAFDataType.SAFShort
            ' SAFIIsPrimaryKey is set on many fields, but only ID carries IndexType SAFPrimaryIndex and
            ' is named as Primary and Clustered in the class attributes.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsPrimaryKey) = True
        End With
        fieldList.Add(field)

        field = fieldList.newField
        With field
            .Name = "STATUS"
            .FType = SAFTypeLibNET.SAFDataType.SAFText
            .Size = 1
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFINotNullable) = True
        End With
        fieldList.Add(field)



        field = fieldList.newField
        With field
            .Name = "SORTNO"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFINotNullable) = True
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "REALQUANTITY"
            .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFINotNullable) = True
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "REALPRODQUANTITY"
            .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFINotNullable) = True
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "QUANTITY"
            .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFINotNullable) = True
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "PRODQUANTITY"
            .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFINotNullable) = True
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "LOSSQUANTITY"
            .FType = SAFTypeLibNET.SAFDataType.SAFCurrency
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFINotNullable) = True
        End With
        fieldList.Add(field)

        field = fieldList.newField
        With field
            .Name = "EXDOCTYPE"
            .FType = SAFTypeLibNET.SAFDataType.SAFText
            .Size = 1
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFINotNullable) = True
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "ENDTIME"
            .FType = SAFTypeLibNET.SAFDataType.SAFDate
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFINotNullable) = True
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "ENDDATE"
            .FType = SAFTypeLibNET.SAFDataType.SAFDate
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFINotNullable) = True
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "DESCRIPTION"
            .FType = SAFTypeLibNET.SAFDataType.SAFMemo
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFINotNullable) = True
        End With
        fieldList.Add(field)

        field = fieldList.newField
        With field
            .Name = "BEGINTIME"
            .FType = SAFTypeLibNET.SAFDataType.SAFDate
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFINotNullable) = True
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "BEGINDATE"
            .FType = SAFTypeLibNET.SAFDataType.SAFDate
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFINotNullable) = True
        End With
        fieldList.Add(field)

        field = fieldList.newField
        With field
            .Name = "IDMOOPERATION"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsPrimaryKey) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsRequired) = True
            ' Each field given IndexType SAFNormalIndex has a matching I_MOCompletion_ entry in the
            ' SAF_INDEXES params; keep the two lists in step when adding or removing an
            ' index.
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "IDMOWORKORDER"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsPrimaryKey) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsRequired) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "IDWORKER"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsPrimaryKey) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsRequired) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "IDWORKER2"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsPrimaryKey) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsRequired) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "IDMRRESOURCE"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsPrimaryKey) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsRequired) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "IDDDSTOREDROW"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsPrimaryKey) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsRequired) = True
            .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFNormalIndex
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "IDGRARTICLE"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsPrimaryKey) = True
            ' IDGRARTICLE and IDDRSTORE get no IndexType and no index entry in the class
            ' attributes.
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsRequired) = True
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "IDDRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.SAFLong
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsPrimaryKey) = True
            .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFIIsRequired) = True
        End With
        fieldList.Add(field)

        field = fieldList.newField
        With field
            .Name = "MOOPERATION"
            .FType = SAFTypeLibNET.SAFDataType.SAFLink
            ' LinkQuery "ID=<?>" is filled from the LinkProperty: the linked MOOPERATION record
            ' whose ID equals this record's IDMOOPERATION.
            .LinkObject = "MOOPERATION"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDMOOPERATION"
            End With
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "MOMATERIAL"
            .FType = SAFTypeLibNET.SAFDataType.SAFLink
            .LinkObject = "MOMATERIAL"
            ' The flags are combined with +, which gives the same result as Or only while each
            ' flag is a distinct bit; adding a flag twice would produce a different value.
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.LinkClustered Or SAFTypeLibNET.LinkAttributeEnum.LinkMembers Or SAFTypeLibNET.LinkAttributeEnum.LinkOwned
            ' Reverse direction from the other links: MOMATERIAL rows whose IDMOCOMPLETION equals
            ' this record's ID.
            .LinkQuery = "IDMOCOMPLETION=<?>"
            With .LinkProperty
                .Name = "IDMOCOMPLETION"
                .Value = "ID"
            End With
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "MOWORKORDER"
            .FType = SAFTypeLibNET.SAFDataType.SAFLink
            .LinkObject = "MOWORKORDER"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDMOWORKORDER"
            End With
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            ' WORKER and WORKER2 both link to EREMPLOYEE, told apart only by the key field named
            ' in LinkProperty.Value.
            .Name = "WORKER"
            .FType = SAFTypeLibNET.SAFDataType.SAFLink
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER"
            End With
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "WORKER2"
            .FType = SAFTypeLibNET.SAFDataType.SAFLink
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDWORKER2"
            End With
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "MRRESOURCE"
            .FType = SAFTypeLibNET.SAFDataType.SAFLink
            .LinkObject = "MRRESOURCE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDMRRESOURCE"
            End With
        End With
        fieldList.Add(field)


        field = fieldList.newField
        With field
            .Name = "DDSTOREDROW"
            .FType = SAFTypeLibNET.SAFDataType.SAFLink
            .LinkObject = "DDSTOREDROW"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDDSTOREDROW"
            End With
        End With
        fieldList.Add(field)

        field = fieldList.newField
        With field
            .Name = "GRARTICLE"
            .FType = SAFTypeLibNET.SAFDataType.SAFLink
            .LinkObject = "GRARTICLE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRARTICLE"
            End With
        End With
        fieldList.Add(field)

        field = fieldList.newField
        With field
            .Name = "DRSTORE"
            .FType = SAFTypeLibNET.SAFDataType.SAFLink
            .LinkObject = "DRSTORE"
            .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.laLookup
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRSTORE"
            End With
        End With
        fieldList.Add(field)
        ' Set after the field list is complete.
        mData.Query = "SELECT * FROM MOCOMPLETION"
    End Sub

#Region "ISAFObject interface functions"

    Private ReadOnly Property SAFType As String Implements SAFTypeLibNET.ISAFObject.SAFType
        Get
            ' This type name differs from the ProgId "MOCompletion_NET.MOCompletion".
            Return "MOCompletion"
        End Get
    End Property

    ''' <summary>
    ''' This member and those below forward straight to mData; the behaviour on empty sets, EOF or
    ''' failure is whatever mData does.
    ''' </summary>
    Private Function Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
        Return mData.AddNew
    End Function

    Private Function Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
        Return mData.Update
    End Function
    Private Function CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
        Return mData.Delete

    End Function

    Private Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
        Return mData.LastRec
    End Function


    Private Function PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
        Return mData.NextRec
    End Function



    Private ReadOnly Property Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
        Get
            Return mData.Count

        End Get
    End Property

    Private Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function


    Private Function Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFFindForward) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' rows = -1 is passed through unchanged.
    ''' </summary>
    Private Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fieldNames As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fieldNames, includeBookmarks)
    End Function

    'get metadata for instance used to produce types descriptions
    Private ReadOnly Property Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property


    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
        Get
            'simple Get on the specified pindex
            Return mData.Field(pIndex)
        End Get

        Set(ByVal value As Object)
            'the following set is really ambiguous. mData can be either local or a Proxy
            'If mData is local, pIndex can be a field name or a navigation pattern string: 
            'in the navigation pattern form part is an object field name (the navigation path) and part is a field of the navigated object
            'the navigation is assumed to stop at the first object encountered
            'If mData is the Proxy it cannot handle a navigation pattern
            'so a priori we cannot determine how mData will use the pindex parameter
            'ex. says that Order is a field that can be of Object type
            'this means that obj.Order = ISAFObject in UIs should work very well in any case (navigation or not)
            'but this has not the ISAFObject style
            'normally one would write obj.Order.Field("CODE") = ...
            'but if mData is local, then the latter form violates the type of Order stated in metadata
            'note that in the navigation pattern case the type is necessarely an object
            'also note that the navigation pattern is an extension of QBF filter language
            'sometimes what has been done is making the two pIndex forms indistinguishables
            'this is being accomplished by checking runtime type of value
            'if it is an object then pIndex should be a simple fieldname
            'else if pIndex happens to be name of an object field AND the value is other than an object
            'it is trivial to check if an object field name for that particular instance coincides
            'since in this case it isn't an object field name (it would have been treated in the previous condition)
            'the pIndex argument should be assumed to be in navigation pattern form (supposing of course that
            'the desired behaviour for the interface developer is that of modifying instances of objects in memory
            'rather that changing the state of the underlying DB)
            'It is responsibility of the interface developer to make sure he does not set a scalar to an object field, or vice versa
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                ' A non-String reference (for example an ISAFObject) goes to the property Set
                ' path. String is excluded because, although it is a .NET reference type, COM
                ' treats it as a scalar.
                mData.Field(pIndex) = value

            Else

                ' A dot marks a navigation pattern. Only the first dot splits it: the part before
                ' must name an object field, and everything after is passed on to the navigated
                ' object.
                If InStr(1, pIndex, ".") > 0 Then
                    ' Navigation reading is switched on before the object field is read, and this
                    ' code never switches it back off.
                    mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                    ' For example, "MOOPERATION.CODE": pdot = 12, Left(…, 11) = "MOOPERATION",
                    ' Mid(…, 13) = "CODE". For "A.B.C" the sub-path "B.C" is passed on to A.
                    Dim pdot As Integer = InStr(1, pIndex, ".")
                    Dim objLink As SAFTypeLibNET.ISAFObject
                    ' If the linked record is absent and this yields Nothing, the next line
                    ' throws.
                    objLink = mData.Field(Left(pIndex, pdot - 1))
                    objLink.Field(Mid(pIndex, pdot + 1)) = value
                Else
                    'will throw an error if pIndex is a navigation pattern and mData is the Proxy
                    mData.Field(pIndex) = value
                End If
            End If


        End Set
    End Property

    Private Property Order() As String Implements SAFTypeLibNET.ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal value As String)
            mData.Order = value
        End Set
    End Property

    Private Property Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property Query() As String Implements SAFTypeLibNET.ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal value As String)
            mData.Query = value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private ReadOnly Property IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
        Get
            Dim result As Boolean
            result = mData.IsValid()
            If Not result Then
                ' The error text is copied here, and Attributes(SAFErrorDescription) returns this
                ' copy rather than mData's own attribute.
                mErrorDescription = CStr(mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription))
                Return False
            End If
            ' Reached only when mData.IsValid() returned True, so both paths return True.
            If mData.EOF Then Return True
            Return result
        End Get
    End Property

    Private Property Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get

        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
        Get
            ' The cases below answer here; any other index falls through to
            ' mData.Attributes.
            Select Case index

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAF_INDEXES
                    Dim params As SAFParamsTypeLib.ISAFParams
                    ' A new params object is built on every read, so changes a caller makes to it
                    ' are not kept.
                    params = mSAFConnect.Parent.newISAFParams
                    SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    SAFServFunctions.ParamsValue(params, "Primary") = "ID"
                    SAFServFunctions.ParamsValue(params, "I_MOCompletion_IDMOOPERATION", "Field_1") = "IDMOOPERATION"
                    SAFServFunctions.ParamsValue(params, "I_MOCompletion_IDMOWORKORDER", "Field_1") = "IDMOWORKORDER"
                    SAFServFunctions.ParamsValue(params, "I_MOCompletion_IDWORKER", "Field_1") = "IDWORKER"
                    SAFServFunctions.ParamsValue(params, "I_MOCompletion_IDWORKER2", "Field_1") = "IDWORKER2"
                    SAFServFunctions.ParamsValue(params, "I_MOCompletion_IDMRRESOURCE", "Field_1") = "IDMRRESOURCE"
                    SAFServFunctions.ParamsValue(params, "I_MOCompletion_IDDDSTOREDROW", "Field_1") = "IDDDSTOREDROW"

                    Return params

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFRelations
                    Dim relations As Object(,)
                    ' Bounds (0, 2) give one row and three columns: the collection object name,
                    ' its foreign key field back to this record, and a False flag.
                    relations = New Object(0, 2) {}
                    relations(0, 0) = "MOMaterial"
                    relations(0, 1) = "IDMOCOMPLETION"
                    relations(0, 2) = False
                    Return relations

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription

                ' Dirty and new are the state of mData.
                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFOIsDirty
                    Return mData.Attributes(index)

                Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFOIsNew
                    Return mData.Attributes(index)
            End Select

            Return mData.Attributes(index)

        End Get
        Set(ByVal value As Object)
            ' Same split as in the Field setter: non-String references use the Set path, while
            ' scalars and Strings use the Attributes setter.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.Attributes(index) = value
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
        Get
            Return mData.Tag
        End Get

        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFConnect)
            mSAFConnect = value

            ' mData is created only on the first assignment. A later SAFConnect assignment updates
            ' mSAFConnect, which Execute and the class attributes use, but mData keeps the
            ' connection it was first given.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent and SAFConnect go onto mData before InitFields, which reads mData.Fields.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As SAFTypeLibNET.ISAFObject)
            ' Stored separately from mData.Parent, which always points to this wrapper.
            mParent = value
        End Set
    End Property

#End Region

End Class
