' Presents the MRROUTEARTREL record set through the ISAFObject interface. It does this by wrapping
' an inner ISAFObject that the connection supplies and passing nearly every member on to it.
' Setting SAFConnect must come first: it creates the inner object, points that object's Parent
' back at this wrapper, and defines the thirteen fields and the default query. Most other members
' use mData or mSAFConnect and fail until that has happened. The wrapper adds its own logic only
' in Execute, in the Field setter's handling of dotted names, in IsValid's error capture, and in
' the SAF_INDEXES and SAFErrorDescription attributes.
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients reach the object
''' only through ISAFObject, which is named below as the default interface.
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("MRRouteArtRel_NET.MRRouteArtRel")>
<ComVisible(True)>
<ComDefaultInterface(GetType(ISAFObject))>
Public Class MRRouteArtRel
	Implements ISAFObject

	''' <summary>
	''' Connection given through SAFConnect; Execute and the SAF_INDEXES attribute build their
	''' parameter objects from its Parent.
	''' </summary>
	Private mSAFConnect As ISAFConnect
	''' <summary>
	''' Inner object that holds the records and fields; it is Nothing until SAFConnect is first set,
	''' and it is created only once.
	''' </summary>
	Private mData As ISAFObject
	''' <summary>
	''' Used only by the Parent property; it is not passed on to mData, whose Parent is this
	''' wrapper.
	''' </summary>
	Private mParent As ISAFObject
	''' <summary>
	''' Error text copied from mData when IsValid fails; the SAFErrorDescription attribute returns
	''' it, and a later successful check does not clear it.
	''' </summary>
	Private mErrorDescription As String = ""
	
	''' <summary>
	''' Passes a named command on to mData. When the caller gives no params, a new set is built from
	''' the connection and, for a nonzero pID, pID is stored through ParamsValue with "ID" and "1".
	''' Because params is ByRef, the caller's variable then holds that new set. When params are
	''' given, pID is ignored.
	''' </summary>
	Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
	If params Is Nothing Then
	params = mSAFConnect.Parent.newISAFParams
		If pID <> 0 Then
		SAFServFunctions.ParamsValue(params, "ID", "1") = pID
	    End If
	End If
		
		Return mData.Execute(name, params)
	
	End Function
	
	''' <summary>
	''' Rebuilds the field list from scratch, calling Clear first so that a repeat call does not add
	''' duplicates. The order of the Add calls sets the field order: the key and system flags, then
	''' the displayable values, then the three required ID columns, then three lookup links. The
	''' method ends by setting the default query, which the Query property can later replace.
	''' </summary>
	Private Sub InitFields()
	Dim NewField As ISAFField, pFields As ISAFFields
	  pFields = mData.Fields
	  pFields.Clear()
	  
		NewField = pFields.newField()
		' ID
		With NewField
		    .Name = "ID"
		    .FType = SAFDataType.SAFLong
		    ' ID is both the clustered key and the primary index, matching the "Clustered" and
		    ' "Primary" entries that SAF_INDEXES returns.
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldIsClusterKey) = True
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldIsSystem) = True
		    .IndexType = IndexTypeEnum.SAFPrimaryIndex
		End With
		pFields.Add(NewField)
		NewField = pFields.newField()
		' FLAGS
		With NewField
		    .Name = "SYS_FLAGS"
		    .FType = SAFDataType.SAFShort
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldIsSystem) = True
		End With
		pFields.Add(NewField)
		NewField = pFields.newField()
		' SAFETYLEADTIME
		With NewField
		    .Name = "SAFETYLEADTIME"
		    .FType = SAFDataType.SAFLong
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldCanDisplay) = True
		End With
		pFields.Add(NewField)
		NewField = pFields.newField()
		' PRIORITY
		With NewField
		    .Name = "PRIORITY"
		    .FType = SAFDataType.SAFLong
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldCanDisplay) = True
		End With
		pFields.Add(NewField)
		NewField = pFields.newField()
		' LEADTIME
		With NewField
		    .Name = "LEADTIME"
		    .FType = SAFDataType.SAFLong
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldCanDisplay) = True
		End With
		pFields.Add(NewField)
		NewField = pFields.newField()
		' EXDOCTYPE
		With NewField
		    .Name = "EXDOCTYPE"
		    .FType = SAFDataType.SAFText
		    ' EXDOCTYPE holds a single character, while DESCRIPTION below allows up to 255.
		    .Size = 1
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldCanDisplay) = True
		End With
		pFields.Add(NewField)
		NewField = pFields.newField()
		' DESCRIPTION
		With NewField
		    .Name = "DESCRIPTION"
		    .FType = SAFDataType.SAFText
		    .Size = 255
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldCanDisplay) = True
		End With
		pFields.Add(NewField)
		NewField = pFields.newField()
		' IDGRARTICLE
		With NewField
		    .Name = "IDGRARTICLE"
		    .FType = SAFDataType.SAFLong
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldIsSystem) = True
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldIsRequired) = True
		    ' This and IDMRROUTE get secondary indexes. They must match the index list returned
		    ' for SAF_INDEXES. IDDRSTORE has no index.
		    .IndexType = IndexTypeEnum.SAFNormalIndex
		End With
		pFields.Add(NewField)
		NewField = pFields.newField()
		' IDMRROUTE
		With NewField
		    .Name = "IDMRROUTE"
		    .FType = SAFDataType.SAFLong
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldIsSystem) = True
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldIsRequired) = True
		    .IndexType = IndexTypeEnum.SAFNormalIndex
		End With
		pFields.Add(NewField)
		NewField = pFields.newField()
		' IDDRSTORE
		With NewField
		    .Name = "IDDRSTORE"
		    .FType = SAFDataType.SAFLong
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldIsSystem) = True
		    .Attributes(ISAFFieldAttributeEnum.SAF_FieldIsRequired) = True
		End With
		pFields.Add(NewField)
		NewField = pFields.newField()
		' GRARTICLE
		With NewField
		    ' Each link field names a target object and the lookup query "ID=<?>". Its
		    ' LinkProperty pairs the name ID with the column IDGRARTICLE, which ties the lookup to
		    ' this record's IDGRARTICLE value. MRROUTE and DRSTORE follow the same pattern with
		    ' their own ID columns.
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
		pFields.Add(NewField)
		NewField = pFields.newField()
		' MRROUTE
		With NewField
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
		pFields.Add(NewField)
		NewField = pFields.newField()
		' DRSTORE
		With NewField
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
		pFields.Add(NewField)
		
		mData.Query = "SELECT * FROM MRROUTEARTREL"
	
	End Sub
	
	Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
		Get
			' A fixed type name; it is not read from mData.
			ISAFObject_SAFType = "MRRouteArtRel"
		End Get
	End Property
	
	Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
           ISAFObject_Init = mData.Init
	End Function
	
	Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
           ISAFObject_AddNew = mData.AddNew
	End Function
	
	Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
           ISAFObject_Update = mData.Update
	End Function
	
	Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
           ISAFObject_CancelUpdate = mData.CancelUpdate
	End Function
	
	Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
           ISAFObject_Delete = mData.Delete
	End Function
	
	''' <summary>
	''' Pass-through; start defaults to Nothing and is forwarded unchanged.
	''' </summary>
	Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
           ISAFObject_Move = mData.Move(off, start)
	End Function
	
	Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
		ISAFObject_FirstRec = mData.FirstRec
	End Function
	
	Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
		ISAFObject_LastRec = mData.LastRec
	End Function
	
	Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
		ISAFObject_PrevRec = mData.PrevRec
	End Function
	
	Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
		ISAFObject_NextRec = mData.NextRec
	End Function
	
	Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
		Get
			ISAFObject_Count = mData.Count
		End Get
	End Property
	
	''' <summary>
	''' The defaults are forwarded as they are: member query on, deep and local off.
	''' </summary>
	Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
		ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
	End Function
	
	Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindForward) As Boolean Implements ISAFObject.Find
           ISAFObject_Find = mData.Find(vFind, direction)
	End Function
	
	Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
           ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
	End Function
	
	Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
		Get
			ISAFObject_LinkProperty = mData.LinkProperty
		End Get
	End Property
	
	''' <summary>
	''' rows defaults to -1 and is passed on unchanged, with bookmarks included unless the caller
	''' turns them off.
	''' </summary>
	Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
           ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
	End Function
	
	Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
		Get
			' Returns mData's field collection, the one InitFields filled.
			ISAFObject_Fields = mData.Fields
		End Get
	End Property
	
	''' <summary>
	''' Reads go straight to mData, so a dotted name is resolved there; only writes use the split
	''' below.
	''' </summary>
	Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
	    Get
	        ISAFObject_Field = mData.Field(pIndex)
	    End Get
	    Set(ByVal value As Object)
	        ' Objects other than strings are passed by reference assignment. Strings and plain
	        ' values go through the Field setter.
	        If IsReference(value) AndAlso Not TypeOf value Is String Then
	            ' A reference value takes this branch even when pIndex contains a dot, so it never
	            ' reaches the linked-object handling.
	            mData.Field(pIndex) = value
	        Else
	            ' A dotted name writes into a linked object. For "MRROUTE.NAME", InStr finds the
	            ' dot at 8, Left gives "MRROUTE" and Mid from 9 gives "NAME", so NAME is set on
	            ' the object returned by the MRROUTE link field. Only the first dot is split here.
	            If InStr(1, pIndex, ".") > 0 Then
	                ' SAF_FORCE_LINK is turned on before the link field is read and stays on
	                ' afterward.
	                mData.Attributes(ISAFObjectAttributeEnum.SAF_FORCE_LINK) = True
	                Dim pos As Integer
	                pos = InStr(1, pIndex, ".")
	                Dim objLink As ISAFObject
	                objLink = mData.Field(Left(pIndex, pos - 1))
	                objLink.Field(Mid(pIndex, pos + 1)) = value
	            Else
	                mData.Field(pIndex) = value
	            End If
	        End If
	    End Set
	End Property
	
	Private Property ISAFObject_Order() As String Implements ISAFObject.Order
		Get
			ISAFObject_Order = mData.Order
		End Get
		Set(ByVal value As String)
			mData.Order = value
		End Set
	End Property
	
	Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal value As String)
			mData.Filter = value
		End Set
	End Property
	
	Private Property ISAFObject_Query() As String Implements ISAFObject.Query
		Get
			ISAFObject_Query = mData.Query
		End Get
		Set(ByVal value As String)
			mData.Query = value
		End Set
	End Property
	
	
	
	Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
		Get
			ISAFObject_BOF = mData.BOF
		End Get
	End Property
	
	Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
		Get
			ISAFObject_EOF = mData.EOF
		End Get
	End Property
	
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
		Get
			' Returns at once on mData's own verdict and keeps its error text so that the
			' SAFErrorDescription attribute can report it. Past that check result is True, so the
			' EOF exit and the last line both return True.
			Dim result As Boolean
			result = mData.IsValid
			If Not result Then
			  mErrorDescription = CType(mData.Attributes(ISAFObjectAttributeEnum.SAFErrorDescription), String)
			  ISAFObject_IsValid = False
			  Exit Property
			End If
			If mData.EOF Then
			  ISAFObject_IsValid = True
			  Exit Property
			End If
			ISAFObject_IsValid = result
		End Get
	End Property
	
	Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
		Get
			ISAFObject_Bookmark = mData.Bookmark
		End Get
		Set(ByVal value As Object)
			mData.Bookmark = value
		End Set
	End Property
	
	
	Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
		Get
			Dim params As ISAFParams
			
			Select Case index
				' The index list is built fresh from the connection's params on each read. Each
				' secondary index entry lists its single column under Field_1, and those columns
				' are the two that InitFields marks with SAFNormalIndex.
				Case ISAFObjectAttributeEnum.SAF_INDEXES
					params = mSAFConnect.Parent.newISAFParams
					SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
					SAFServFunctions.ParamsValue(params, "Primary") = "ID"
					SAFServFunctions.ParamsValue(params, "I_MRRouteArtRel_IDGRARTICLE", "Field_1") = "IDGRARTICLE"
					SAFServFunctions.ParamsValue(params, "I_MRRouteArtRel_IDMRROUTE", "Field_1") = "IDMRROUTE"
					ISAFObject_Attributes = params
					Exit Property
				' Returns the wrapper's own copy, which is set only by a failed IsValid, rather
				' than mData's current description.
				Case ISAFObjectAttributeEnum.SAFErrorDescription
					ISAFObject_Attributes = mErrorDescription
				  Exit Property
				' IsNew and IsEmpty read what the engine holds.
				' Attributes not listed here come from mData.
				Case ISAFObjectAttributeEnum.SAFOIsNew
					ISAFObject_Attributes = mData.Attributes(index)
					Exit Property
				Case ISAFObjectAttributeEnum.SAF_ObjectIsEmpty
					ISAFObject_Attributes = mData.Attributes(index)
					Exit Property
			End Select
			
			ISAFObject_Attributes = mData.Attributes(index)
		End Get
		Set(ByVal value As Object)
			' This uses the same split as the Field setter: objects by reference assignment, other
			' values through the Attributes setter.
			If IsReference(value) AndAlso Not TypeOf value Is String Then
			  mData.Attributes(index) = value
			Else
			  mData.Attributes(index) = value
			End If
		End Set
	End Property
	
	Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
		Get
			ISAFObject_Tag = mData.Tag
		End Get
		Set(ByVal value As Object)
			mData.Tag = value
		End Set
	End Property
	
	Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
		Set(ByVal value As ISAFConnect)
			' Setting this again changes the connection used by Execute and SAF_INDEXES, but mData
			' keeps the connection it got on the first assignment, because the block below runs
			' only while mData is Nothing.
			mSAFConnect = value
			If mData Is Nothing Then
			  mData = mSAFConnect.GetISAFObjectImpl
			  mData.Parent = Me
			  mData.SAFConnect = mSAFConnect
			  ' InitFields runs only after mData exists and has its Parent and connection set,
			  ' since it reads and fills mData.Fields.
			  Call InitFields()
			End If
		End Set
	End Property
	
	Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
		Get
			ISAFObject_Parent = mParent
		End Get
		Set(ByVal value As ISAFObject)
			' Stored here only; mData is not told about this parent.
			mParent = value
		End Set
	End Property
	
	
End Class
