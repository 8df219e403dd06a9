' Defines the column layout of a capacity-row table and exposes it as a COM object by forwarding
' almost every ISAFObject call to an inner data object. Callers must assign SAFConnect first,
' because that is where the inner object is created, given this wrapper as its parent, and filled
' with fields and a default query by InitFields. Most members then pass straight through to that
' inner object. Execute, the Field setter, IsValid and Attributes add their own logic: default
' parameters, dotted link paths, capturing error text, and answering some attribute keys locally.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' No class interface is generated, so COM clients reach the object through ISAFObject as its
''' default interface, created by the registered ProgId.
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("MRCapacityRow_NET.MRCapacityRow")>
<ComVisible(True)>
<ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject))>
Public Class MRCapacityRow
    Implements ISAFObject

    ''' <summary>
    ''' Connection supplied through the SAFConnect property; it is also used to build parameter
    ''' collections in Execute and Attributes.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the fields, query and cursor; every forwarded member depends on it,
    ''' and it stays Nothing until SAFConnect is assigned.
    ''' </summary>
    Dim mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; the inner object's parent is this wrapper
    ''' instead.
    ''' </summary>
    Dim mParent As ISAFObject

    ''' <summary>
    ''' Error text copied from the inner object when IsValid fails, returned later through
    ''' Attributes(SAFErrorDescription).
    ''' </summary>
    Dim mErrorDescription As String = ""

    ''' <summary>
    ''' Forwards a named command to the inner object. When no parameters are passed it builds a
    ''' fresh collection, and because params is ByRef the caller receives that collection back.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' pID is used as a Boolean, so only a nonzero id is stored. For example, Execute("X",
            ' Nothing, 42) sends a collection holding ID 42, while pID 0 sends an empty
            ' collection.
            If pID Then ParamsValue(params, "ID", 1) = pID
        End If

        Return mData.Execute(name, params)
    End Function

    ''' <summary>
    ''' Builds the field list on the inner object, then sets its query. It is called once, from the
    ''' SAFConnect setter, right after the inner object is created.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            ' Clearing first means the inner object ends up with exactly the fields declared
            ' below.
            .Clear()
            Dim field = .newField()
            ' ID is read-only, clustered and the primary index, which matches the "Primary" entry
            ' that Attributes(SAF_INDEXES) reports.
            With field
                .Name = "ID"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_ReadOnly) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Clustered) = True
                .IndexType = IndexTypeEnum.SAFPrimaryIndex
            End With
            .Add(field)

            field = .newField()
            ' SYS_FLAGS is clustered but not marked as a user field, unlike the data columns that
            ' follow.
            With field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Clustered) = True
            End With
            .Add(field)

            field = .newField()
            ' Seven Boolean user fields, WD7 down to WD1, are added in descending order, each with
            ' the same type and attributes.
            With field
                .Name = "WD7"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "WD6"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "WD5"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)
            field = .newField()
            With field
                .Name = "WD4"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)
            field = .newField()
            With field
                .Name = "WD3"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "WD2"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "WD1"
                .FType = SAFDataType.SAFBoolean
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)


            field = .newField()
            ' TYPE and SCHEDULE are both 127-character text fields flagged Concatenated as well as
            ' UserField.
            With field
                .Name = "TYPE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Concatenated) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "SCHEDULE"
                .FType = SAFDataType.SAFText
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Concatenated) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "HOURCOUNT"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "FREQUENCY"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "ENDDATE"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "DESCRIPTION"
                .FType = SAFDataType.SAFText
                .Size = 255
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "CMONTH"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "CDAY"
                .FType = SAFDataType.SAFShort
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)

            field = .newField()
            With field
                .Name = "BEGINDATE"
                .FType = SAFDataType.SAFDate
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_UserField) = True
            End With
            .Add(field)


            field = .newField()
            ' IDMRCAPACITY is the clustered key that Attributes(SAF_INDEXES) reports. It is also
            ' queriable, and the MRCAPACITY link below reads its value.
            With field
                .Name = "IDMRCAPACITY"
                .FType = SAFDataType.SAFLong
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Clustered) = True
                .Attributes(ISAFFieldAttributeEnum.SAFFieldAttribute_Queriable) = True
            End With
            .Add(field)

            field = .newField()
            ' MRCAPACITY is a lookup link to the MRCAPACITY object rather than a stored value.
            ' Field("MRCAPACITY") therefore yields a linked object, which the dotted-path logic in
            ' the Field setter depends on.
            With field
                .Name = "MRCAPACITY"
                .FType = SAFDataType.SAFLink
                .LinkObject = "MRCAPACITY"
                .LinkAttributes = LinkAttributeEnum.laLookup
                ' The placeholder is filled from the link property, whose Name ID on the target
                ' takes its Value from this row's IDMRCAPACITY field.
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDMRCAPACITY"
                End With
            End With
            .Add(field)

        End With

        ' The query is set after the fields are defined, so it is in place before Init or Requery
        ' runs against the inner object.
        mData.Query = "SELECT * FROM MRCAPACITYROW"
    End Sub

    ''' <summary>
    ''' Fixed type name for this wrapper, independent of the inner object.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            Return "MRCapacityRow"
        End Get
    End Property

    ''' <summary>
    ''' Init, AddNew, Update, CancelUpdate and Delete pass straight through and return the inner
    ''' object's success flag.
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
    ''' Navigation members forward their arguments unchanged, so cursor position and BOF/EOF state
    ''' live entirely in the inner object.
    ''' </summary>
    Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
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
    ''' All three requery options are passed through unchanged. The defaults are member query on,
    ''' deep off and local off.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional memberQuery As Boolean = True, Optional deep As Boolean = False, Optional localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery

        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The default of -1 rows and the other optional arguments go to the inner object as given.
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
    ''' Reads always come from the inner object. Writes treat a dotted name as a path into a linked
    ''' object.
    ''' </summary>
    Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(value As Object)
            ' Non-string reference values, such as objects, are assigned directly, and the name is
            ' never split.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                mData.Field(pIndex) = value
            Else
                'determinar si trabaja sobre link
                If InStr(1, pIndex, ".") > 0 Then
                    ' The force-link attribute is set on the inner object before the link field is
                    ' read, so it already applies when the linked object is fetched.
                    mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                    ' Splits at the first dot only. For "A.B.C", pos is 2, the link field is "A",
                    ' and "B.C" is written as the field name on the linked object.
                    Dim pos = InStr(1, pIndex, ".")
                    Dim objLink As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    objLink.Field(Mid(pIndex, pos + 1)) = value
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
        Set(value As String)
            mData.Order = value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(value As String)
            mData.Filter = value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(value As String)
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
    ''' Delegates validation. On failure the inner object's error description is saved, so it can be
    ''' read back through Attributes.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            Dim ret = mData.IsValid

            If Not ret Then
                ' The text is taken right after the failed check, while the inner object still
                ' holds it.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            ElseIf mData.EOF Then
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
        Set(value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' A new parameter collection is built on each request. It names the clustered and
                ' primary fields declared in InitFields.
                Case ISAFObjectAttributeEnum.SAF_INDEXES 'Retorna atributos de campos del Row
                    Dim params As ISAFParams
                    params = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(params, "Clustered") = "IDMRCapacity"
                    ParamsValue(params, "Primary") = "ID"
                    Return params
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' Virtual and Cached are always reported as False for this object, whatever the
                ' inner object holds.
                Case ISAFObjectAttributeEnum.SAFObject_Virtual 'es virtual el objeto?
                    Return False
                Case ISAFObjectAttributeEnum.SAFObject_Cached 'está en Cache?
                    Return False
                Case Else
                    ' Every other attribute key is read from the inner object.
                    Return mData.Attributes(index)
            End Select

        End Get
        Set(value As Object)
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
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
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning the connection creates the inner object on first use only. Later assignments
    ''' update this wrapper's reference but leave the inner object with the connection it was given
    ''' when created.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(value As ISAFConnect)
            mSAFConnect = value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' The parent is set to this wrapper before the connection and fields, so the inner
                ' object refers back to the COM-visible object.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Stores the caller-supplied parent without passing it to the inner object.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class
