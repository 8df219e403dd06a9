' Exposes a COM-visible ISAFObject that hands nearly all work to an inner ISAFObject, mData,
' obtained from the connection. Assigning SAFConnect creates mData, makes this wrapper its parent
' and builds the field schema and base query through InitFields, so that assignment must come
' before any other member, because all of them dereference mData. The wrapper adds its own
' behaviour in a few places: IsValid requires a Code value, Attributes returns fixed index,
' relation and editor settings, and Field assignment accepts dotted names that write through a
' link field. mErrorDescription is shared between IsValid and Attributes.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports System.Runtime.InteropServices


<ClassInterface(ClassInterfaceType.None)>
<ComVisible(True)>
<ComDefaultInterface(GetType(ISAFObject))>
<ProgId("MRBOM_NET.MRBOM")>
Public Class MRBOM

    Implements ISAFObject
    ''' <summary>
    ''' The connection whose Parent supplies translations and new parameter sets; the setter below
    ''' assigns it.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' The inner object that every navigation, data and most attribute calls are forwarded to; it
    ''' stays Nothing until SAFConnect is first assigned.
    ''' </summary>
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the last message written by IsValid, which Attributes returns for SAFErrorDescription.
    ''' </summary>
    Private mErrorDescription As String = ""
    ''' <summary>
    ''' The checks run in order: the inner object's own validity comes first, a position past the
    ''' last record counts as valid, and only then must Code be neither DBNull nor an empty string.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If mData.IsValid = False Then
                ' The data object's error is copied so that SAFErrorDescription reports it through
                ' this wrapper.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription)
                Return False
            End If
            If mData.EOF Then
                Return True
            End If
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message joins two translated strings with nothing between them.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFUserLanguage, SAFLanguageEnum.SAFSystemLanguage)
                Return False
            End If
            Return True
        End Get
    End Property

	''' <summary>
	''' When the caller passes no params, a new set is created; because params is ByRef, the caller
	''' receives that new set.
	''' </summary>
	Private Function ISAFObject_Execute(name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
		' build default parameters
		If params Is Nothing Then
			params = mSAFConnect.Parent.newISAFParams
			' The Integer is converted to Boolean, so a pID of 0 leaves ID unset and any other
			' value is stored under "ID" at index 1.
			If pID Then ParamsValue(params, "ID", 1) = pID

		End If

		Return mData.Execute(name, params)
	End Function

    ''' <summary>
    ''' Clears and rebuilds the schema in mData, then sets the base query; the SAFConnect setter
    ''' runs it once, after mData exists.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As ISAFFields = mData.Fields
        fields.Clear()
        Dim field As ISAFField

        field = fields.newField
        With field
            .Name = "ID"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.READ_ONLY) = True
            .Attributes(ISAFFieldAttributeEnum.NO_WRITE) = True
            ' ID is the primary key and is flagged both READ_ONLY and NO_WRITE.
            .IndexType = IndexTypeEnum.SAFPrimaryIndex
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFShort
            .Attributes(ISAFFieldAttributeEnum.NO_WRITE) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "DESCRIPTION"
            .FType = SAFDataType.SAFText
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.NULL_VALUE) = True
            .Attributes(ISAFFieldAttributeEnum.COLUMN_EDITABLE) = True
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "CODE"
            .FType = SAFDataType.SAFText
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.NULL_VALUE) = True
            .Attributes(ISAFFieldAttributeEnum.COLUMN_EDITABLE) = True
            ' The unique index on CODE matches U_MRBOM_CODE in the SAF_INDEXES attribute, and
            ' IsValid requires this value.
            .IndexType = IndexTypeEnum.SAFUniqueIndex
        End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "IDGRARTICLE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.NO_WRITE) = True
			' IDGRARTICLE and IDMRROUTE are NOT_NULL and indexed, matching the I_MRBOM_ entries
			' returned for SAF_INDEXES.
			.Attributes(ISAFFieldAttributeEnum.NOT_NULL) = True
            .IndexType = IndexTypeEnum.SAFNormalIndex
		End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "IDMRROUTE"
            .FType = SAFDataType.SAFLong
            .Attributes(ISAFFieldAttributeEnum.NO_WRITE) = True
			.Attributes(ISAFFieldAttributeEnum.NOT_NULL) = True
			.IndexType = IndexTypeEnum.SAFNormalIndex
		End With
        fields.Add(field)
        field = fields.newField
        With field
            .Name = "MRBOMROW"
            .FType = SAFDataType.SAFLink
            .LinkObject = "MRBOMROW"
			' Clustered, member and owned flags are combined with Or into one value.
			.LinkAttributes = LinkAttributeEnum.LinkClustered Or LinkAttributeEnum.LinkMembers Or LinkAttributeEnum.LinkOwned
            ' Owned member link: rows whose IDMRBOM equals this record's ID.
            .LinkQuery = "IDMRBOM=<?>"
			.LinkProperty.Name = "IDMRBOM"
			.LinkProperty.Value = "ID"
		End With
        fields.Add(field)
		field = fields.newField
		With field
			.Name = "GRARTICLE"
			.FType = SAFDataType.SAFLink
			.LinkObject = "GRARTICLE"
			.LinkAttributes = LinkAttributeEnum.laLookup
			' The article is looked up by the value in IDGRARTICLE. Name and Value are the reverse
			' of the member link above.
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDGRARTICLE"
		End With
		fields.Add(field)
		field = fields.newField
		With field
			.Name = "MRROUTE"
			.FType = SAFDataType.SAFLink
			.LinkObject = "MRROUTE"
			' Same lookup pattern as GRARTICLE, keyed by IDMRROUTE.
			.LinkAttributes = LinkAttributeEnum.laLookup
			.LinkQuery = "ID=<?>"
			.LinkProperty.Name = "ID"
			.LinkProperty.Value = "IDMRROUTE"
		End With
		fields.Add(field)

		' Reads every column of the MRBOM table; Order, Filter and Query remain open to change
		' through the properties below.
		mData.Query = "SELECT * FROM MRBOM"
	End Sub

    Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
        Get
            ' A fixed type name, independent of mData.
            Return "MRBOM"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function
    ''' <summary>
    ''' AddNew through GetRows forward unchanged to mData, so their results and record position come
    ''' from the inner object.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
		Return mData.AddNew 
	End Function
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
		Return mData.Update 
	End Function
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
		Return mData.CancelUpdate 
	End Function
    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete
    End Function
    Private Function ISAFObject_Move(off As Integer, Optional start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function
    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function
    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function
    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function
    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function
    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property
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
    Private Function ISAFObject_GetRows(Optional rows As Integer = -1, Optional start As Object = Nothing, Optional fields As Object = Nothing, Optional includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property
    ''' <summary>
    ''' Get forwards directly, so a dotted name is resolved only by mData.
    ''' </summary>
    Private Property ISAFObject_Field(pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set


            ' Non-string object values go straight to mData without any dotted-name handling.
            If IsReference(Value) AndAlso TypeOf Value IsNot String Then
                mData.Field(pIndex) = Value
            Else
                ' Only the first dot splits the name; for example "GRARTICLE.CODE" has the dot at
                ' position 10, giving link field "GRARTICLE" from Left(…, 9) and "CODE" from
                ' Mid(…, 11) for the linked object.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' SAF_FORCE_LINK is set on mData before the link field is read.
                    mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
                    Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    ' The part before the dot has to name a field whose value is an ISAFObject,
                    ' such as a link field; otherwise the conversion fails or the next call is
                    ' made on Nothing.
                    Dim objLink As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    objLink.Field(Mid(pIndex, pos + 1)) = Value
                Else
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(pOrder As String)
            mData.Order = pOrder
        End Set
    End Property
    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(pFilter As String)
            mData.Filter = pFilter
        End Set
    End Property
    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(pQuery As String)
            mData.Query = pQuery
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
        Set(pBookmark As Object)
            mData.Bookmark = pBookmark
        End Set
    End Property
    ''' <summary>
    ''' Get returns fixed values for the listed attributes and forwards every other index to mData.
    ''' </summary>
    Private Property ISAFObject_Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                Case ISAFObjectAttributeEnum.SAF_INDEXES
                    ' Index definitions are assembled on every call, and their names and fields
                    ' match the index types set in InitFields.
                    Dim indexes As ISAFParams = mSAFConnect.Parent.newISAFParams
                    ParamsValue(indexes, "Clustered") = "ID"
                    ParamsValue(indexes, "Primary") = "ID"
                    ParamsValue(indexes, "U_MRBOM_CODE", "Unique") = True
                    ParamsValue(indexes, "U_MRBOM_CODE", "Field_1") = "CODE"
                    ParamsValue(indexes, "I_MRBOM_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
                    ParamsValue(indexes, "I_MRBOM_IDMRROUTE", "Field_1") = "IDMRROUTE"
                    Return indexes
                Case ISAFObjectAttributeEnum.SAFRelations
                    ' Each row holds an object name, its key field that refers to this record, and
                    ' a Boolean; the two rows differ only in that Boolean.
                    Return New Object(,) {{"MRBOMRow", "IDMRBOM", False}, {"SDOrderRow", "IDMRBOM", True}}
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                ' The editor attributes are constants, so a value set through the setter reaches
                ' mData but is not what Get returns for them.
                Case ISAFObjectAttributeEnum.EDITOR_EDIT
                    Return False
                Case ISAFObjectAttributeEnum.EDITOR_INSERT
                    Return False
                Case ISAFObjectAttributeEnum.EDITOR_FLAGS
                    Return 1050
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set

            ' Both branches pass the value to mData unchanged.
            If IsReference(Value) AndAlso TypeOf Value IsNot String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is stored on mData, not on the wrapper.
            Return mData.Tag
        End Get
        Set(pTag As Object)
            mData.Tag = pTag
        End Set
    End Property

    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(pObject As ISAFConnect)
            ' Each assignment replaces mSAFConnect, but mData is created only on the first one, so
            ' mData.SAFConnect keeps the first connection.
            mSAFConnect = pObject
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Setting Parent to Me gives the inner object a reference back to this wrapper.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                ' InitFields comes last because it needs mData to exist before it can read
                ' mData.Fields.
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' This parent is kept only in mParent and is separate from mData.Parent, which is this
    ''' wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(pObject As ISAFObject)
            mParent = pObject
        End Set
    End Property
End Class
